' Wraps one raw text message with its receive time, session GUID and socket id. It can write the
' message to RawMessagesTable through SQL Server or SQLite with identical columns, or flatten it
' into one pipe-separated text line. In both providers the session GUID is sent as text.
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports Microsoft.Data.SqlClient

Public Class DB_RawTextMessage
    Inherits DB_AbstractInsertionMessage

    Protected myMessageString As String
    Protected myMessageTime As DateTime
    Protected mySessionID As Guid
    Protected mySocketId As String

    Public Sub New(aMessageString As String, aTime As DateTime, aSessionID As Guid, aSocketId As String)
        MyBase.New()
        myMessageString = aMessageString
        myMessageTime = aTime
        mySessionID = aSessionID
        mySocketId = aSocketId
    End Sub

    Public ReadOnly Property SessionID As Guid
        Get
            Return mySessionID
        End Get
    End Property

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim lSqlCommand As New SqlCommand

        lSqlCommand.CommandText = "INSERT INTO RawMessagesTable (ReceiveTime, MessageString, SessionID, SocketId) VALUES (@ReceiveTime, @MessageString, @SessionID, @SocketId)"
        lSqlCommand.Parameters.AddWithValue("@ReceiveTime", myMessageTime)
        lSqlCommand.Parameters.AddWithValue("@MessageString", myMessageString)
        lSqlCommand.Parameters.AddWithValue("@SessionID", mySessionID.ToString)
        lSqlCommand.Parameters.AddWithValue("@SocketId", mySocketId)

        Return lSqlCommand
    End Function
    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim lSqliteCommand As New SqliteCommand

        lSqliteCommand.CommandText = "INSERT INTO RawMessagesTable (ReceiveTime, MessageString, SessionID, SocketId) VALUES (@ReceiveTime, @MessageString, @SessionID, @SocketId)"
        lSqliteCommand.Parameters.AddWithValue("@ReceiveTime", myMessageTime)
        lSqliteCommand.Parameters.AddWithValue("@MessageString", myMessageString)
        lSqliteCommand.Parameters.AddWithValue("@SessionID", mySessionID.ToString)
        lSqliteCommand.Parameters.AddWithValue("@SocketId", mySocketId)

        Return lSqliteCommand
    End Function

    Public Function Serialize() As String
        ' The line layout is time|Base64 message|socket id, followed by CRLF, and the session ID
        ' is not part of it. The time uses Visual Basic's default Date-to-String conversion.
        ' Because the message is encoded, any pipes or line breaks inside it cannot split the
        ' line.
        Return myMessageTime & "|" & EncodedString(myMessageString) & "|" & mySocketId & vbCrLf
    End Function

    Private Function EncodedString(ByVal anInputString As String) As String
        ' Returns Base64 of the UTF-8 bytes; for example, "hi" becomes "aGk=". A Nothing input
        ' makes GetBytes throw ArgumentNullException.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(anInputString))
    End Function
End Class
