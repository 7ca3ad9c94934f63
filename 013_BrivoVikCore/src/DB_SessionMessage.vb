' Carries the descriptive data of one session and turns it into SQLite INSERT or UPDATE commands
' for SessionTable, keyed by the session GUID. The constructor trims the session name before any
' command is built. Both SQLite commands send the same ten values, converting the GUIDs to text
' and the numeric start time to a date string through GetSessionStartTimeString.
Imports Microsoft.Data.Sqlite
Imports Microsoft.Data.SqlClient
Imports BeldeVel.Core.NETStandard.Extensions

Public Class DB_SessionMessage
    Inherits DB_AbstractInsertUpdateCheckMessage

    Private myEventID As Guid
    Private mySessionID As Guid
    Private mySessionName As String
    Private mySessionDescription As String
    Private mySessionType As Integer
    Private mySessionProtocol As Guid
    Private myTrackID As String
    Private myUserAppliedSessionName As String
    Private mySessionStartTime As Double
    Private mySessionUTCOffset As Double
    Private mySessionTimeOfDayMode As Integer

    Public Sub New(anEventID As Guid, aSessionID As Guid, aSessionName As String, aSessionType As Integer, aSessionProtocol As Guid, aTrackID As String, aUserAppliedSessionName As String, aSessionDescription As String, aSessionStartTime As Double, aSessionUTCOffset As Double, aSessionTimeOfDayMode As Integer)
        ' The session GUID text is the key handed to the base class, and the same text is the ID
        ' matched by the UPDATE.
        MyBase.New(aSessionID.ToString)
        myEventID = anEventID
        mySessionID = aSessionID
        mySessionName = aSessionName
        mySessionDescription = aSessionDescription
        mySessionType = aSessionType
        mySessionProtocol = aSessionProtocol
        myTrackID = aTrackID
        myUserAppliedSessionName = aUserAppliedSessionName
        mySessionStartTime = aSessionStartTime
        mySessionUTCOffset = aSessionUTCOffset
        mySessionTimeOfDayMode = aSessionTimeOfDayMode
        ' Names longer than 100 characters keep their first 100; for example, a 130-character name
        ' is cut to 100. The trim runs in the constructor, so both commands see the shortened
        ' value. A Nothing name throws here because Length is read.
        If mySessionName.Length > 100 Then mySessionName = mySessionName.Substring(0, 100)
    End Sub
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Throw New NotImplementedException("Session start time")
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Throw New NotImplementedException("Session start time")
    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim lInsertStatement As New SqliteCommand("INSERT INTO SessionTable (ID, SessionName, EventID, SessionType, SessionProtocolID, TrackID, UserAppliedSessionName, SessionStartTime, UTCOffset, SessionTimeOfDayMode) VALUES (@ID, @SessionName, @EventID, @SessionType, @SessionProtocol, @TrackID, @UserAppliedSessionName, @SessionStartTime, @UTCOffset, @SessionTimeOfDayMode)")
        ' The session, event and protocol GUIDs are all sent as their string form.
        lInsertStatement.Parameters.AddWithValue("@ID", mySessionID.ToString)
        lInsertStatement.Parameters.AddWithValue("@SessionName", mySessionName)
        lInsertStatement.Parameters.AddWithValue("@EventID", myEventID.ToString)
        lInsertStatement.Parameters.AddWithValue("@SessionType", mySessionType)
        lInsertStatement.Parameters.AddWithValue("@SessionProtocol", mySessionProtocol.ToString)
        lInsertStatement.Parameters.AddWithValue("@TrackID", myTrackID)
        lInsertStatement.Parameters.AddWithValue("@UserAppliedSessionName", myUserAppliedSessionName)
        ' The start time is sent as a formatted date string rather than as the stored Double.
        lInsertStatement.Parameters.AddWithValue("@SessionStartTime", GetSessionStartTimeString)
        lInsertStatement.Parameters.AddWithValue("@UTCOffset", mySessionUTCOffset)
        lInsertStatement.Parameters.AddWithValue("@SessionTimeOfDayMode", mySessionTimeOfDayMode)
        Return lInsertStatement
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        ' Rewrites every column except ID for the matching session row. A missing row means zero
        ' rows are changed; no row is inserted.
        Dim lUpdateStatement As New SqliteCommand("UPDATE SessionTable SET SessionName=@SessionName, EventID=@EventID, SessionType=@SessionType, SessionProtocolID=@SessionProtocol, TrackID=@TrackID, UserAppliedSessionName=@UserAppliedSessionName, SessionStartTime=@SessionStartTime, UTCOffset=@UTCOffset, SessionTimeOfDayMode=@SessionTimeOfDayMode WHERE (ID=@ID) ")
        lUpdateStatement.Parameters.AddWithValue("@ID", mySessionID.ToString)
        lUpdateStatement.Parameters.AddWithValue("@SessionName", mySessionName)
        lUpdateStatement.Parameters.AddWithValue("@EventID", myEventID.ToString)
        lUpdateStatement.Parameters.AddWithValue("@SessionType", mySessionType)
        lUpdateStatement.Parameters.AddWithValue("@SessionProtocol", mySessionProtocol.ToString)
        lUpdateStatement.Parameters.AddWithValue("@TrackID", myTrackID)
        lUpdateStatement.Parameters.AddWithValue("@UserAppliedSessionName", myUserAppliedSessionName)
        lUpdateStatement.Parameters.AddWithValue("@SessionStartTime", GetSessionStartTimeString)
        lUpdateStatement.Parameters.AddWithValue("@UTCOffset", mySessionUTCOffset)
        lUpdateStatement.Parameters.AddWithValue("@SessionTimeOfDayMode", mySessionTimeOfDayMode)
        Return lUpdateStatement
    End Function

    ''' <summary>
    ''' Passes 1970 and the stored start time to the extension method, then formats the resulting
    ''' DateTime with the "o" round-trip specifier. This gives ISO 8601 text of the form
    ''' yyyy-MM-ddTHH:mm:ss.fffffff, followed by an offset when the DateTime kind carries one. Both
    ''' SQLite commands call this, so the stored text is identical across insert and update.
    ''' </summary>
    Private Function GetSessionStartTimeString() As String
        Return DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, mySessionStartTime).ToString("o")
    End Function
End Class
