' Represents one yellow-flag or track-status segment of a session, spanning a time range and a lap
' range in a named zone, and builds insert and update commands for SQL Server and SQLite. The
' DataTable and DataColumn attributes name the table and six of the columns. TrackStatus and
' ZoneName carry no attribute, and every command writes ZoneName to the Location column. The ID is
' also handed to the base constructor as a string.
Imports BrivoVik.Core.Definitions
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

<DataTable("YellowFlagSegmentsTable")>
Public Class DB_YellowFlagSegmentMessage
    Inherits DB_AbstractInsertUpdateCheckMessage

    <DataColumn("ID", GetType(Guid))> Public Property ID As Guid
    <DataColumn("SessionID", GetType(Guid))> Public Property SessionID As Guid
    <DataColumn("StartTime", GetType(Double))> Public Property StartTime As Double
    <DataColumn("EndTime", GetType(Double))> Public Property EndTime As Double
    <DataColumn("StartLap", GetType(Integer))> Public Property StartLap As Integer
    <DataColumn("EndLap", GetType(Integer))> Public Property EndLap As Integer
    Public Property TrackStatus As Enums.eTrackStatus
    Public Property ZoneName As String


    Public Sub New(anID As Guid, aSessionID As Guid, aStartTime As Double, anEndTime As Double, aZoneName As String, aTrackStatus As Enums.eTrackStatus, aStartLap As Integer, anEndLap As Integer)

        ' The base class receives the ID in its default string form, 32 hex digits in hyphenated
        ' groups.
        MyBase.New(anID.ToString)
        Me.ID = New Guid
        Me.ID = anID
        Me.SessionID = aSessionID
        Me.StartTime = aStartTime
        Me.EndTime = anEndTime
        Me.StartLap = aStartLap
        Me.EndLap = anEndLap
        Me.TrackStatus = aTrackStatus
        Me.ZoneName = aZoneName

    End Sub

    ''' <summary>
    ''' Unlike the other three commands, this insert passes ID and SessionID as Guid values rather
    ''' than strings, so SQL Server receives them typed as unique identifiers.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim insertCMD As SqlCommand
        insertCMD = New SqlCommand("INSERT INTO YellowFlagSegmentsTable (ID, SessionID, StartTime, EndTime, Location, TrackStatus, StartLap, EndLap) VALUES (@ID, @SessionID, @StartTime, @EndTime, @Location, @TrackStatus, @StartLap, @EndLap)")
        insertCMD.Parameters.AddWithValue("@ID", ID)
        insertCMD.Parameters.AddWithValue("@SessionID", SessionID)
        insertCMD.Parameters.AddWithValue("@StartTime", StartTime)
        insertCMD.Parameters.AddWithValue("@EndTime", EndTime)
        insertCMD.Parameters.AddWithValue("@Location", ZoneName)
        insertCMD.Parameters.AddWithValue("@TrackStatus", TrackStatus)
        insertCMD.Parameters.AddWithValue("@StartLap", StartLap)
        insertCMD.Parameters.AddWithValue("@EndLap", EndLap)
        Return insertCMD
    End Function

    ''' <summary>
    ''' SQLite has no Guid type, so both identifiers are stored as text; later comparisons against
    ''' these columns must use the same string format.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim insertCMD As SqliteCommand
        insertCMD = New SqliteCommand("INSERT INTO YellowFlagSegmentsTable (ID, SessionID, StartTime, EndTime, Location, TrackStatus, StartLap, EndLap) VALUES (@ID, @SessionID, @StartTime, @EndTime, @Location, @TrackStatus, @StartLap, @EndLap)")
        insertCMD.Parameters.AddWithValue("@ID", ID.ToString)
        insertCMD.Parameters.AddWithValue("@SessionID", SessionID.ToString)
        insertCMD.Parameters.AddWithValue("@StartTime", StartTime)
        insertCMD.Parameters.AddWithValue("@EndTime", EndTime)
        insertCMD.Parameters.AddWithValue("@Location", ZoneName)
        insertCMD.Parameters.AddWithValue("@TrackStatus", TrackStatus)
        insertCMD.Parameters.AddWithValue("@StartLap", StartLap)
        insertCMD.Parameters.AddWithValue("@EndLap", EndLap)
        Return insertCMD
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim updateCMD As SqlCommand
        updateCMD = New SqlCommand("UPDATE YellowFlagSegmentsTable SET ID=@ID, SessionID=@SessionID, StartTime=@StartTime, EndTime=@EndTime, Location=@Location, TrackStatus=@TrackStatus, StartLap=@StartLap, EndLap=@EndLap " &
                                   "WHERE ID=@ID ")
        ' Here the identifiers are bound as strings, whereas the SQL Server insert binds them as
        ' Guids.
        updateCMD.Parameters.AddWithValue("@ID", ID.ToString)
        updateCMD.Parameters.AddWithValue("@SessionID", SessionID.ToString)
        updateCMD.Parameters.AddWithValue("@StartTime", StartTime)
        updateCMD.Parameters.AddWithValue("@EndTime", EndTime)
        updateCMD.Parameters.AddWithValue("@Location", ZoneName)
        updateCMD.Parameters.AddWithValue("@TrackStatus", TrackStatus)
        updateCMD.Parameters.AddWithValue("@StartLap", StartLap)
        updateCMD.Parameters.AddWithValue("@EndLap", EndLap)
        Return updateCMD
    End Function

    ''' <summary>
    ''' Uses the same statement and parameter values as the SQL Server update, with both identifiers
    ''' bound as text, matching how the SQLite insert stores them.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        Dim updateCMD As SqliteCommand
        updateCMD = New SqliteCommand("UPDATE YellowFlagSegmentsTable SET ID=@ID, SessionID=@SessionID, StartTime=@StartTime, EndTime=@EndTime, Location=@Location, TrackStatus=@TrackStatus, StartLap=@StartLap, EndLap=@EndLap " &
                                   "WHERE ID=@ID ")
        updateCMD.Parameters.AddWithValue("@ID", ID.ToString)
        updateCMD.Parameters.AddWithValue("@SessionID", SessionID.ToString)
        updateCMD.Parameters.AddWithValue("@StartTime", StartTime)
        updateCMD.Parameters.AddWithValue("@EndTime", EndTime)
        updateCMD.Parameters.AddWithValue("@Location", ZoneName)
        updateCMD.Parameters.AddWithValue("@TrackStatus", TrackStatus)
        updateCMD.Parameters.AddWithValue("@StartLap", StartLap)
        updateCMD.Parameters.AddWithValue("@EndLap", EndLap)
        Return updateCMD
    End Function

End Class
