' Builds an update of one competitor row's category, keyed by car ID and session ID, and also
' writes the manufacturer when a usable make is given. Both backend methods call GetUpdateSQL and
' ManufacturerIsValid, so the statement text and the parameter set agree on whether Manufacturer
' is written.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_CarUpdateMessage
    Inherits DB_AbstractUpdateMessage

    Private myCarID As String
    Private myNewCategoryID As String
    Private mySessionID As Guid

    Private myNewCarMake As String

    Public Sub New(aCarID As String, aNewCategoryID As String, aNewCarMake As String, aSessionID As Guid)
        myCarID = aCarID
        myNewCategoryID = aNewCategoryID
        myNewCarMake = aNewCarMake
        mySessionID = aSessionID
    End Sub

    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim anUpdateCMD As SqlCommand
        anUpdateCMD = New SqlCommand(GetUpdateSQL)
        anUpdateCMD.Parameters.AddWithValue("@CategoryID", myNewCategoryID)
        ' The manufacturer parameter is added under the same condition that makes GetUpdateSQL
        ' include the Manufacturer column.
        If ManufacturerIsValid() Then anUpdateCMD.Parameters.AddWithValue("Manufacturer", myNewCarMake)
        anUpdateCMD.Parameters.AddWithValue("@ID", myCarID)
        anUpdateCMD.Parameters.AddWithValue("@SessionID", mySessionID.ToString)
        Return anUpdateCMD
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        Dim anUpdateCMD As SqliteCommand
        anUpdateCMD = New SqliteCommand(GetUpdateSQL)
        anUpdateCMD.Parameters.AddWithValue("@CategoryID", myNewCategoryID)
        If ManufacturerIsValid() Then anUpdateCMD.Parameters.AddWithValue("Manufacturer", myNewCarMake)
        anUpdateCMD.Parameters.AddWithValue("@ID", myCarID)
        anUpdateCMD.Parameters.AddWithValue("@SessionID", mySessionID.ToString)
        Return anUpdateCMD
    End Function

    ''' <summary>
    ''' Chooses between two statements. A non-empty make other than the sentinel gives the
    ''' two-column SET. An empty make or the sentinel sets CategoryID only and leaves the stored
    ''' manufacturer as it was.
    ''' </summary>
    Private Function GetUpdateSQL() As String
        Dim anUpdateSQL As String
        If ManufacturerIsValid() Then
            anUpdateSQL = "UPDATE CompetitorTable SET CategoryID=@CategoryID, Manufacturer=@Manufacturer WHERE ID=@ID AND SessionID=@SessionID"
        Else
            anUpdateSQL = "UPDATE CompetitorTable SET CategoryID=@CategoryID WHERE ID=@ID AND SessionID=@SessionID"
        End If
        Return anUpdateSQL
    End Function

    ''' <summary>
    ''' Null, empty or exactly the sentinel literal count as no make; any other text, including
    ''' whitespace, counts as valid.
    ''' </summary>
    Private Function ManufacturerIsValid() As Boolean
        Return Not String.IsNullOrEmpty(myNewCarMake) AndAlso Not myNewCarMake = "%^&*&^%"
    End Function

End Class
