' Links one report to one user by inserting a ReportID/UserID pair into ReportUserLinkTable on SQL
' Server, with the report GUID sent as text.
Imports Microsoft.Data.Sqlite
Imports Microsoft.Data.SqlClient

Public Class DB_ReportUserMessage
    Inherits DB_AbstractInsertionMessage

    Public Property ReportID As Guid
    Public Property UserID As String

    Public Sub New(aReportID As Guid, aUserID As String)
        MyBase.New()
        Me.ReportID = aReportID
        Me.UserID = aUserID
    End Sub
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        ' Each call builds a plain INSERT. Calling it for a pair that already exists asks the
        ' database to add another row with the same values.
        Dim lInsertStatement As New SqlCommand("INSERT INTO ReportUserLinkTable (ReportID, UserID) VALUES (@ReportID, @UserID)")
        lInsertStatement.Parameters.AddWithValue("@ReportID", Me.ReportID.ToString)
        lInsertStatement.Parameters.AddWithValue("@UserID", Me.UserID)
        Return lInsertStatement
    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
    End Function
End Class
