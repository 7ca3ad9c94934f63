' Builds an update that sets one session's processing status and stamps the time of the status
' change, keyed by the session ID held as its Guid string.
Imports BrivoVik.Core.Definitions
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_SessionStatusUpdateMessage
    Inherits DB_AbstractUpdateMessage

    Private mySessionID As String
    Private mySessionStatus As Globals.SessionProcessingStatus

    Public Sub New(aSessionID As Guid, aSessionStatus As Globals.SessionProcessingStatus)
        Me.mySessionID = aSessionID.ToString
        Me.mySessionStatus = aSessionStatus
    End Sub

    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim anUpdateCMD As SqlCommand
        anUpdateCMD = New SqlCommand("UPDATE SessionStatusTable SET SessionStatus=@SessionStatus, TimeOfLastStatusUpdate=@TimeOfLastStatusUpdate WHERE SessionID=@SessionID")
        anUpdateCMD.Parameters.AddWithValue("@SessionID", mySessionID.ToString)
        anUpdateCMD.Parameters.AddWithValue("@SessionStatus", mySessionStatus)
        ' The UTC time is captured at generation, so a delay between building and executing the
        ' command is not reflected in the stored value.
        anUpdateCMD.Parameters.AddWithValue("@TimeOfLastStatusUpdate", DateTime.UtcNow)
        Return anUpdateCMD
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand

    End Function
End Class
