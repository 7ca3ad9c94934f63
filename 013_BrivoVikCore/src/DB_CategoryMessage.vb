' Insert-only message that writes one category row (ID, name, session) into CategoryTable, using
' identical SQL for SQL Server and SQLite.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_CategoryMessage
    Inherits DB_AbstractInsertionMessage

    Private myCategoryID As String
    Private myCategoryName As String
    Private mySessionID As String

    Public Sub New(aCategoryID As String, aCategoryName As String, aSessionID As String)
        myCategoryID = aCategoryID
        myCategoryName = aCategoryName
        mySessionID = aSessionID
    End Sub

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand

        ' The statement text is repeated in the SQLite method, so schema changes must be made in
        ' both places.
        Dim lsRetVal As New SqlCommand("INSERT INTO CategoryTable (ID, CategoryName, SessionID) VALUES (@ID, @CategoryName, @SessionID)")
        lsRetVal.Parameters.AddWithValue("@ID", myCategoryID)
        lsRetVal.Parameters.AddWithValue("@CategoryName", myCategoryName)
        lsRetVal.Parameters.AddWithValue("@SessionID", mySessionID)
        Return lsRetVal

    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand

        Dim lsRetVal As New SqliteCommand("INSERT INTO CategoryTable (ID, CategoryName, SessionID) VALUES (@ID, @CategoryName, @SessionID)")
        lsRetVal.Parameters.AddWithValue("@ID", myCategoryID)
        lsRetVal.Parameters.AddWithValue("@CategoryName", myCategoryName)
        lsRetVal.Parameters.AddWithValue("@SessionID", mySessionID)
        Return lsRetVal

    End Function
End Class
