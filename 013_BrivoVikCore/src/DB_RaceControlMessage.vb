' Captures one race-control message for a session and produces an INSERT into
' RaceControlMessagesTable for SQL Server or SQLite. Each instance draws its own row ID at
' construction, so building both commands from one object gives them the same ID.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_RaceControlMessage
    Inherits DB_AbstractInsertionMessage

    Private myID As Guid
    Private mySessionID As String
    Private mySessionTime As Double
    Private myDayTime As Double
    Private myMessageString As String

    Public Sub New(aSessionID As String, aSessionTime As Double, aDayTime As Double, aMessageString As String)
        MyBase.New()
        myID = Guid.NewGuid
        mySessionID = aSessionID
        mySessionTime = aSessionTime
        myDayTime = aDayTime
        ' Texts over 1000 characters keep only their first 1000; for example, a 1200-character
        ' message is stored as its first 1000. A Nothing message throws here because Length is
        ' read.
        If aMessageString.Length > 1000 Then myMessageString = aMessageString.Substring(0, 1000) Else myMessageString = aMessageString
    End Sub

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim lSqlCommand As New SqlCommand("INSERT INTO RaceControlMessagesTable (ID, SessionID, SessionTime, DayTime, ActualReceiveTime, MessageString) VALUES (@ID, @SessionID, @SessionTime, @DayTime, @ActualReceiveTime, @MessageString)")
        lSqlCommand.Parameters.AddWithValue("@ID", myID)
        lSqlCommand.Parameters.AddWithValue("@SessionID", mySessionID)
        lSqlCommand.Parameters.AddWithValue("@SessionTime", mySessionTime)
        lSqlCommand.Parameters.AddWithValue("@DayTime", myDayTime)
        ' ActualReceiveTime is the UTC time at which this command is built, not when the object
        ' was created. The SQLite statement has no such column.
        lSqlCommand.Parameters.AddWithValue("@ActualReceiveTime", DateTime.UtcNow)
        lSqlCommand.Parameters.AddWithValue("@MessageString", myMessageString)
        Return lSqlCommand
    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim lSqliteCommand As New SqliteCommand("INSERT INTO RaceControlMessagesTable (ID, SessionID, SessionTime, DayTime, MessageString) VALUES (@ID, @SessionID, @SessionTime, @DayTime, @MessageString)")
        ' SQLite receives the GUID as its string form, while SQL Server is handed the Guid value
        ' itself.
        lSqliteCommand.Parameters.AddWithValue("@ID", myID.ToString)
        lSqliteCommand.Parameters.AddWithValue("@SessionID", mySessionID)
        lSqliteCommand.Parameters.AddWithValue("@SessionTime", mySessionTime)
        lSqliteCommand.Parameters.AddWithValue("@DayTime", myDayTime)
        lSqliteCommand.Parameters.AddWithValue("@MessageString", myMessageString)
        Return lSqliteCommand
    End Function
End Class
