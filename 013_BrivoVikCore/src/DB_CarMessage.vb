' Insert-only message that writes one competitor row into CompetitorTable. Both providers use the
' same SQL text and parameter bindings.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_CarMessage
    Inherits DB_AbstractInsertionMessage

    Private myCarID As String
    Private myCategoryID As String
    Private myNumber As String
    ''' <summary>
    ''' Bound as an integer, while the competitor number stays a string.
    ''' </summary>
    Private myTransponderNumber As Int32
    Private mySessionID As String
    Private myTeamName As String
    Private myManufacturerName As String

    ''' <summary>
    ''' The argument order differs from the column order: the number comes before the transponder
    ''' here, but CompetitorNumber follows TransponderNumber in the SQL.
    ''' </summary>
    Public Sub New(aCarID As String, aCategoryID As String, aNumber As String, aTransponderNumber As Integer, aSessionID As String, aTeamName As String, aManufacturer As String)
        myCarID = aCarID
        myCategoryID = aCategoryID
        myNumber = aNumber
        myTransponderNumber = aTransponderNumber
        mySessionID = aSessionID
        myTeamName = aTeamName
        myManufacturerName = aManufacturer
    End Sub

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand

        ' The car ID fills the ID column and the number fills CompetitorNumber. Values are bound
        ' exactly as given, with no Nothing-to-DBNull mapping, unlike DB_CarGpsPointMessage.
        Dim lsRetVal As New SqlCommand("INSERT INTO CompetitorTable (ID, CategoryID, TransponderNumber, CompetitorNumber, Team, Manufacturer, SessionID) VALUES (@ID, @CategoryID, @TransponderNumber, @CompetitorNumber, @Team, @Manufacturer, @SessionID)")
        lsRetVal.Parameters.AddWithValue("@ID", myCarID)
        lsRetVal.Parameters.AddWithValue("@CategoryID", myCategoryID)
        lsRetVal.Parameters.AddWithValue("@TransponderNumber", myTransponderNumber)
        lsRetVal.Parameters.AddWithValue("@CompetitorNumber", myNumber)
        lsRetVal.Parameters.AddWithValue("@Team", myTeamName)
        lsRetVal.Parameters.AddWithValue("@Manufacturer", myManufacturerName)
        lsRetVal.Parameters.AddWithValue("@SessionID", mySessionID)
        Return lsRetVal

    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand

        ' Mirrors the SQL Server statement, so any column change must be made in both methods.
        Dim lsRetVal As New SqliteCommand("INSERT INTO CompetitorTable (ID, CategoryID, TransponderNumber, CompetitorNumber, Team, Manufacturer, SessionID) VALUES (@ID, @CategoryID, @TransponderNumber, @CompetitorNumber, @Team, @Manufacturer, @SessionID)")
        lsRetVal.Parameters.AddWithValue("@ID", myCarID)
        lsRetVal.Parameters.AddWithValue("@CategoryID", myCategoryID)
        lsRetVal.Parameters.AddWithValue("@TransponderNumber", myTransponderNumber)
        lsRetVal.Parameters.AddWithValue("@CompetitorNumber", myNumber)
        lsRetVal.Parameters.AddWithValue("@Team", myTeamName)
        lsRetVal.Parameters.AddWithValue("@Manufacturer", myManufacturerName)
        lsRetVal.Parameters.AddWithValue("@SessionID", mySessionID)
        Return lsRetVal

    End Function
End Class
