' Builds an update that sets one report's status and stamps the time of the status change, keyed
' by the report ID stored as its Guid string.
Imports BrivoVik.Core.Definitions
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_ReportStatusUpdateMessage
    Inherits DB_AbstractUpdateMessage

    Private myReportID As String
    Private myReportStatus As Globals.SessionProcessingStatus

    Public Sub New(aReportID As Guid, aReportStatus As Globals.SessionProcessingStatus)
        Me.myReportID = aReportID.ToString
        Me.myReportStatus = aReportStatus
    End Sub

    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim anUpdateCMD As SqlCommand
        anUpdateCMD = New SqlCommand("UPDATE ReportInfoTable SET ReportStatus=@ReportStatus, TimeOfLastStatusUpdate=@TimeOfLastStatusUpdate WHERE ReportID=@ReportID")
        anUpdateCMD.Parameters.AddWithValue("@ReportID", myReportID.ToString)
        anUpdateCMD.Parameters.AddWithValue("@ReportStatus", myReportStatus)
        ' The timestamp is taken in UTC when the command is generated, not when it runs, so a
        ' command built early and executed later records the earlier time.
        anUpdateCMD.Parameters.AddWithValue("@TimeOfLastStatusUpdate", DateTime.UtcNow)
        Return anUpdateCMD
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand

    End Function
End Class
