' Records a report's ID, name and processing status as a new ReportInfoTable row on SQL Server,
' stamped with the time of that status.
Imports Microsoft.Data.Sqlite
Imports Microsoft.Data.SqlClient

Public Class DB_ReportInfoMessage
    Inherits DB_AbstractInsertionMessage

    Public Property ReportID As Guid
    Public Property ReportName As String
    Public Property ReportProcessingStatus As Globals.SessionProcessingStatus

    Public Sub New(aReportID As Guid, aReportName As String, aReportProcessingStatus As Globals.SessionProcessingStatus)
        MyBase.New()
        Me.ReportID = aReportID
        Me.ReportName = aReportName
        Me.ReportProcessingStatus = aReportProcessingStatus
    End Sub
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim lInsertStatement As New SqlCommand("INSERT INTO ReportInfoTable (ReportID, ReportName, ReportStatus, TimeOfLastStatusUpdate) VALUES (@ReportID, @ReportName, @ReportStatus, @TimeOfLastStatusUpdate)")
        ' ReportID is sent as its string form.
        lInsertStatement.Parameters.AddWithValue("@ReportID", Me.ReportID.ToString)
        lInsertStatement.Parameters.AddWithValue("@ReportName", Me.ReportName)
        ' The enum is passed as-is, so AddWithValue stores its underlying integer value.
        lInsertStatement.Parameters.AddWithValue("@ReportStatus", Me.ReportProcessingStatus)
        ' The status timestamp is the UTC time at the moment this command is built.
        lInsertStatement.Parameters.AddWithValue("@TimeOfLastStatusUpdate", DateTime.UtcNow)
        Return lInsertStatement
    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
    End Function
End Class
