' Keeps the live state of one timing session and turns incoming feed data into queued database
' writes and UI messages. Time of day, session time and time remaining are stored with a local
' timestamp and extrapolated on read. A 2-second filter drops a single jump once, and some
' protocol IDs get their own freezing or offset rules. Flag state has two layers, open per-zone
' segments in a dictionary and one whole-track record; a whole-track yellow, green, chequered or
' red status closes every zone segment. Each change is queued for the database, mostly skipped in
' recovery mode, and for the UI. The session moves from NoSession to uninitialized to initialized
' through the start methods and HandleSessionInfoMessage, and shared functions read stored
' sessions, cars, drivers, track layouts and flag segments back from the database.
Imports System.Data.Common
Imports System.Windows.Forms

Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BrivoVik.Core.Definitions.Enums
Imports BeldeVel.Core.WinForms.Helpers
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Imports Microsoft.Data.Sqlite
Imports BrivoVik.Core.Definitions

''' <summary>
''' One instance tracks the current session, and every start method replaces ID, name and mode on
''' the same object rather than creating a new one; the Shared functions further down work on any
''' stored session by ID and need no instance.
''' </summary>
Public Class SessionInformation

    ''' <summary>
    ''' Shared NLog logger cast to the extended logger type, so the InfoExt and WarnExt calls below
    ''' can tag each entry with a fixed GUID string.
    ''' </summary>
    Private Shared ReadOnly logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)

    ''' <summary>
    ''' Destination for all database writes; methods here only enqueue insert, update and delete
    ''' messages on it and never wait for the database.
    ''' </summary>
    Private myDatabaseSharedMem As DatabaseSharedMem

    ''' <summary>
    ''' Guid.Empty until a session is started. Change it through the CurrentSessionID property so
    ''' the cached string and the UI manager stay in step; EndSession writes it directly instead.
    ''' </summary>
    Private myCurrentSessionID As Guid = Guid.Empty
    ''' <summary>
    ''' Session ID as reported by the feed; in the initialized state a SessionInfoMessage carrying a
    ''' different SessionID starts a new session.
    ''' </summary>
    Private myCurrentSessionIdFromNetwork As String = ""
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Display name; when a session is built from feed data the event name is prefixed, so event
    ''' "Event A" and description "Race 1" give "Event A - Race 1".
    ''' </summary>
    Public Property UserAppliedSessionName As String = ""
    ''' <summary>
    ''' Assigned only from HandleRaceMode, so after the first session info message it holds Race or
    ''' Practice; it stays Unknown before that.
    ''' </summary>
    Private myCurrentSessionType As eSessionType = eSessionType.Unknown

    Public Property CurrentSessionDescription As String = ""

    ''' <summary>
    ''' When True, HandleRaceMode copies its automatic race/practice decision into
    ''' IsRaceModeSelected; when False, IsRaceModeSelected keeps whatever was set from outside and
    ''' only AutoIsRaceMode changes.
    ''' </summary>
    Public Property RaceModeAuto As Boolean = True
    Public Property IsRaceModeSelected As Boolean = False
    Public Property AutoIsRaceMode As Boolean = False 'was the race mode automatically selected from the metadata? Used for recovery purposes.
    Public Property IsWecQualiMode As Boolean = False

    ''' <summary>
    ''' Receives a UI message for every flag segment change via EnqueueMessageToBothQueues, and is
    ''' told each ID set through the CurrentSessionID property.
    ''' </summary>
    Private myUIUpdateManager As UIUpdateMessageManager

    ''' <summary>
    ''' Local wall-clock stamps of the last accepted value for each clock; Date.MinValue means no
    ''' value yet, and the corrected getters then return 0 instead of extrapolating.
    ''' </summary>
    Private myLastTimeSinceTimeOfDayUpdate As Date = Date.MinValue
    Private myLastTimeSinceSessionTimeUpdate As Date = Date.MinValue
    Private myLastTimeSinceTimeRemainingUpdate As Date = Date.MinValue

    ''' <summary>
    ''' Written by CarOnTrackMessageReceived and read by SecondsSinceLastCarOnTrackMessage;
    ''' Date.MinValue means no such message yet.
    ''' </summary>
    Private myLastCarOnTrackMessageTime As Date = Date.MinValue

    Private myTimeOfDay As Double
    ''' <summary>
    ''' -1 marks an unknown session time; GetSessionLength and GetCorrectedTimeRemaining test for
    ''' this exact value, so store -1 only to mean unknown.
    ''' </summary>
    Private mySessionTime As Double = -1
    ''' <summary>
    ''' Whole-track status set by SetTrackStatus; while it is Init, GetTrackStatus derives the
    ''' reported status from the zone table instead.
    ''' </summary>
    Private myTrackStatus As eTrackStatus = eTrackStatus.Init
    ''' <summary>
    ''' -1 means unknown and is handed straight back by GetCorrectedTimeRemaining without
    ''' extrapolation.
    ''' </summary>
    Private myTimeRemaining As Double = -1
    Private myGreenTime As Double = -1
    Private myYellowTime As Double = -1
    Private myRedTime As Double = -1
    ''' <summary>
    ''' Local time when the status reported by GetTrackStatus last changed; feeds ShouldFlash and
    ''' SecondsSinceLastTrackStatusChange.
    ''' </summary>
    Private myLastSessionChangedTime As DateTime = Date.MinValue
    ''' <summary>
    ''' One minute: ShouldFlash stays True for this long after a status change.
    ''' </summary>
    Private myLengthToFlash As New TimeSpan(0, 1, 0)
    ''' <summary>
    ''' A matched pair of time of day and session time taken at the same moment; both must differ
    ''' from -1 before the two conversion functions return anything but -1.
    ''' </summary>
    Private myCorrelationSessionTime As Double = -1
    Private myCorrelationTimeOfDay As Double = -1
    ''' <summary>
    ''' Supplies the scoreboard used to find the current lap and the fallback session length in
    ''' GetSessionLength.
    ''' </summary>
    Private myDataDistribution As DataDistribution
    Private myUTCOffset As Double = 0
    ''' <summary>
    ''' Nothing until a session info message supplies it; it is copied from each such message that
    ''' is applied, including a Nothing value.
    ''' </summary>
    Private myRedMaxSeconds As Double? = Nothing
    ''' <summary>
    ''' How the feed expresses time of day; ActivateSession restores SessionStartTime from the
    ''' database only when this is SessionStartTime.
    ''' </summary>
    Private mySessionTimeOfDayMode As eSessionTimeOfDayMode = eSessionTimeOfDayMode.SecondsSinceMidnight
    Private myPitEntryLightStatus As ePitLightStatus = ePitLightStatus.Undefined
    Private myPitExitLightStatus As ePitLightStatus = ePitLightStatus.Undefined
    Public Property NumberOfLapsCompleted As Integer = -1

    ''' <summary>
    ''' Cached text of the current ID, kept in step by the CurrentSessionID setter and by
    ''' EndSession.
    ''' </summary>
    Public ReadOnly Property CurrentSessionIdString As String
        Get
            Return myCurrentSessionIdString
        End Get
    End Property

    ''' <summary>
    ''' The private setter pushes each new ID to the UI update manager as well, so it relies on the
    ''' constructor having stored the manager before any session is started.
    ''' </summary>
    Public Property CurrentSessionID As Guid
        Get
            Return myCurrentSessionID
        End Get
        Private Set(ByVal value As Guid)
            myCurrentSessionID = value
            myCurrentSessionIdString = myCurrentSessionID.ToString
            myUIUpdateManager.CurrentSessionID = value
        End Set
    End Property

    Public ReadOnly Property SessionName As String
        Get
            Return myCurrentSessionName
        End Get
    End Property

    Public ReadOnly Property CurrentSessionType As eSessionType
        Get
            Return myCurrentSessionType
        End Get
    End Property

    ''' <summary>
    ''' Stores the three collaborators only; IDs and names mean nothing until StartNewSession,
    ''' StartNewSession_Server, InitializeSession, ActivateSession or a session info message sets
    ''' them.
    ''' </summary>
    Sub New(aDatabaseSharedMem As DatabaseSharedMem, aUIUpdateManager As UIUpdateMessageManager, aDataDistribution As DataDistribution)
        myDatabaseSharedMem = aDatabaseSharedMem
        myUIUpdateManager = aUIUpdateManager
        myDataDistribution = aDataDistribution
    End Sub

    ''' <summary>
    ''' Field initializers run in declaration order before the constructor body, and
    ''' myCurrentSessionID is already Guid.Empty here, so this starts as the text of the empty Guid.
    ''' </summary>
    Private myCurrentSessionIdString As String = myCurrentSessionID.ToString
    ''' <summary>
    ''' Unix time in milliseconds; defaults to the moment of construction and is overwritten on
    ''' every session start, from the feed's start time where one is given.
    ''' </summary>
    Public Property SessionStartTime As Double = Date.UtcNow.GetUnixTimestampMillisecond
    Private counter As Integer = 0

    ''' <summary>
    ''' One-shot flag for SetTimeOfDay: set when a value differs by 2 s or more from the
    ''' extrapolated clock, so that jump is ignored once and the next value is accepted.
    ''' </summary>
    Private myBigTimeOfDayDiffFlag As Boolean = False
    Private mySessionTimeScalingFactor As Integer = 1

    ''' <summary>
    ''' Same one-shot flag for SetSessionTime.
    ''' </summary>
    Private myBigSessionTimeDiffFlag As Boolean = False

    ''' <summary>
    ''' -1 until set from outside; HandleReset puts it back to -1.
    ''' </summary>
    Public Property NumberOfLapsRemaining As Integer = -1

    ''' <summary>
    ''' Writing through this property stamps the local time, which is what lets
    ''' GetCorrectedSessionTime extrapolate; HandleReset writes the field directly and leaves the
    ''' old stamp in place.
    ''' </summary>
    Public Property SessionTime As Double
        Get
            Return mySessionTime
        End Get
        Set(value As Double)
            mySessionTime = value
            myLastTimeSinceSessionTimeUpdate = Date.Now
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as SessionTime: the setter stamps the local time that GetCorrectedTimeOfDay
    ''' extrapolates from.
    ''' </summary>
    Public Property TimeOfDay As Double
        Get
            Return myTimeOfDay
        End Get
        Set(value As Double)
            myTimeOfDay = value
            myLastTimeSinceTimeOfDayUpdate = Date.Now
        End Set
    End Property

    ''' <summary>
    ''' Taken from session info messages or restored by ActivateSession, written into each session
    ''' row, and reset to 0 by HandleReset.
    ''' </summary>
    Public Property UTCOffset As Double
        Get
            Return myUTCOffset
        End Get
        Set(value As Double)
            myUTCOffset = value
        End Set
    End Property

    Public ReadOnly Property SessionTimeOfDayMode As eSessionTimeOfDayMode
        Get
            Return mySessionTimeOfDayMode
        End Get
    End Property

    Public Property RedMaxSeconds As Double?
        Get
            Return myRedMaxSeconds
        End Get
        Set(value As Double?)
            myRedMaxSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 before any time of day was accepted, otherwise adds the local seconds elapsed
    ''' since the last accepted value. Example: 36000 accepted and read 2.5 s later gives 36002.5.
    ''' There is no wrap at midnight, so the result can pass 86400 until the next value arrives.
    ''' </summary>
    Public Function GetCorrectedTimeOfDay() As Double
        If myLastTimeSinceTimeOfDayUpdate = Date.MinValue Then
            Return 0
        End If
        Dim sinceLastUpdate As TimeSpan = Date.Now - myLastTimeSinceTimeOfDayUpdate
        Return myTimeOfDay + sinceLastUpdate.TotalSeconds
    End Function

    ''' <summary>
    ''' Extrapolates the last accepted session time by local elapsed seconds, or returns 0 if none
    ''' was accepted since construction or Clear. Example: 1200 accepted 3 s ago gives 1203.
    ''' </summary>
    Public Function GetCorrectedSessionTime() As Double
        If myLastTimeSinceSessionTimeUpdate = Date.MinValue Then
            Return 0
        End If

        ' For these three protocol IDs the clock stands still under a whole-track red and the last
        ' received value comes back as it is. Only myTrackStatus is checked, so a red reported
        ' only by a zone (SectorRed) does not freeze it.
        If myCurrentSessionProtocolID = Guid.Parse("17BD7417-CB27-4B2F-BE73-9ADFCF6EBBFB") OrElse
           myCurrentSessionProtocolID = Guid.Parse("55259FE3-6817-4592-AC04-06FCD32182E2") OrElse
           myCurrentSessionProtocolID = Guid.Parse("03F3AA98-40A4-4902-B849-F6B0D728EA42") Then

            If myTrackStatus = eTrackStatus.Red Then
                Return mySessionTime
            End If
        End If

        Dim sinceLastUpdate As TimeSpan = Date.Now - myLastTimeSinceSessionTimeUpdate
        Return mySessionTime + sinceLastUpdate.TotalSeconds
    End Function

    ''' <summary>
    ''' Returns the last received value with no extrapolation and no protocol rule; it gives 0 only
    ''' when no value was ever stamped, so after HandleReset without Clear it returns -1.
    ''' </summary>
    Public Function GetSessionTimeForRaceCalculation() As Double
        If myLastTimeSinceSessionTimeUpdate = Date.MinValue Then
            Return 0
        End If
        Return mySessionTime
    End Function

    ''' <summary>
    ''' The -1 unknown value is handed back before anything else. Otherwise the value counts down
    ''' with local elapsed time and is not clamped, so a stale value can go below zero.
    ''' </summary>
    Public Function GetCorrectedTimeRemaining() As Double
        If myTimeRemaining = -1 Then
            Return myTimeRemaining
        End If
        If myLastTimeSinceTimeRemainingUpdate = Date.MinValue Then
            Return 0
        End If
        Dim sinceLastUpdate As TimeSpan = Date.Now - myLastTimeSinceTimeRemainingUpdate
        ' For these two protocol IDs one second is added back: 600 received 10 s ago gives 600 -
        ' 10 + 1 = 591, against 590 in the general case.
        If myCurrentSessionProtocolID = Guid.Parse("6ADEAFEF-D2AC-4D6C-8DFC-C1B6BC5D3648") OrElse
            myCurrentSessionProtocolID = Guid.Parse("6A6FE3D0-99D4-4D62-B15A-EB8A2FE4C614") Then
            Return myTimeRemaining - sinceLastUpdate.TotalSeconds + 1
        Else
            If myCurrentSessionProtocolID = Guid.Parse("17BD7417-CB27-4B2F-BE73-9ADFCF6EBBFB") OrElse
          myCurrentSessionProtocolID = Guid.Parse("55259FE3-6817-4592-AC04-06FCD32182E2") OrElse
          myCurrentSessionProtocolID = Guid.Parse("03F3AA98-40A4-4902-B849-F6B0D728EA42") Then
                's.second msg type will not count down when under red flag or code 60
                If mySessionTime <= 0 OrElse myTrackStatus = eTrackStatus.Red Then
                    Return myTimeRemaining
                End If

            End If

            Return myTimeRemaining - sinceLastUpdate.TotalSeconds
        End If
    End Function


    ''' <summary>
    ''' Stamps local time so GetCorrectedTimeRemaining counts down from this value.
    ''' </summary>
    Public Sub SetTimeRemaining(time As Double)
        myTimeRemaining = time
        myLastTimeSinceTimeRemainingUpdate = Date.Now
    End Sub
    ''' <summary>
    ''' The colour times are stored as given, with no timestamp and no extrapolation, and the
    ''' read-only properties below return them unchanged.
    ''' </summary>
    Public Sub SetGreenTime(time As Double)
        myGreenTime = time
    End Sub
    Public Sub SetYellowTime(time As Double)
        myYellowTime = time
    End Sub

    Public Sub SetRedTime(time As Double)
        myRedTime = time
    End Sub

    ''' <summary>
    ''' Explicit length in seconds, set through the SessionLength property from session info
    ''' messages; -1 means none was given.
    ''' </summary>
    Private mySessionLength As Double = -1

    ''' <summary>
    ''' Takes the first available source: an explicit length; else last received session time plus
    ''' time remaining, e.g. 1800 + 1800 = 3600, using the raw stored values so the sum stays
    ''' constant between updates; else the race projection settings.
    ''' </summary>
    Public Function GetSessionLength() As Double


        If mySessionLength <> -1 Then
            Return mySessionLength
        Else
            If mySessionTime <> -1 AndAlso myTimeRemaining <> -1 Then
                Return mySessionTime + myTimeRemaining
            Else
                Return myDataDistribution.RaceProjSettingsContainer.SessionLength
            End If
        End If
    End Function

    ''' <summary>
    ''' Filters single glitches. A value within 2 s of the extrapolated clock is accepted; the first
    ''' value further away is dropped and the flag is set, and the next call is accepted whatever
    ''' its value. Example: clock at 1000, 1500 arrives and is dropped, then 1501 arrives and is
    ''' stored. An unset clock reads 0, so the first value after construction or Clear is usually
    ''' dropped once as well.
    ''' </summary>
    Public Sub SetSessionTime(time As Double)
        If Math.Abs(GetCorrectedSessionTime() - time) < 2 OrElse myBigSessionTimeDiffFlag Then
            SessionTime = time
            myBigSessionTimeDiffFlag = False
        Else
            If myBigSessionTimeDiffFlag = False Then
                myBigSessionTimeDiffFlag = True
            Else
                myBigSessionTimeDiffFlag = False
                SessionTime = time
            End If

        End If
    End Sub

    ''' <summary>
    ''' Same one-shot filter for time of day. An unset clock reads 0, so the first value is dropped
    ''' unless it lies within 2 s of midnight: 36000 is ignored and a following 36001 is stored.
    ''' </summary>
    Public Sub SetTimeOfDay(time As Double)
        If Math.Abs(GetCorrectedTimeOfDay() - time) < 2 OrElse myBigTimeOfDayDiffFlag Then
            TimeOfDay = time
            myBigTimeOfDayDiffFlag = False
        Else
            If myBigTimeOfDayDiffFlag = False Then
                myBigTimeOfDayDiffFlag = True
            Else
                myBigTimeOfDayDiffFlag = False
                TimeOfDay = time
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pit light statuses are plain stored values with no timestamp, and HandleReset does not touch
    ''' them.
    ''' </summary>
    Public Sub SetPitEntryLightStatus(status As ePitLightStatus)
        myPitEntryLightStatus = status
    End Sub
    Public Sub SetPitExitLightStatus(status As ePitLightStatus)
        myPitExitLightStatus = status
    End Sub
    Public ReadOnly Property PitEntryLightStatus As ePitLightStatus
        Get
            Return myPitEntryLightStatus
        End Get
    End Property
    Public ReadOnly Property PitExitLightStatus As ePitLightStatus
        Get
            Return myPitExitLightStatus
        End Get
    End Property

    Public ReadOnly Property TimeRemaining As Double
        Get
            Return myTimeRemaining
        End Get
    End Property
    Public ReadOnly Property GreenTime As Double
        Get
            Return myGreenTime
        End Get
    End Property
    Public ReadOnly Property YellowTime As Double
        Get
            Return myYellowTime
        End Get
    End Property
    Public ReadOnly Property RedTime As Double
        Get
            Return myRedTime
        End Get
    End Property

    ''' <summary>
    ''' Replaces the anchor pair each time; both conversions below assume session time and time of
    ''' day advance at the same rate from this single anchor.
    ''' </summary>
    Public Sub UpdateTimeCorrelationValues(aTimeOfDay As Double, aSessionTime As Double)
        'only stores the latest time of day/ timing show sessiontime correlation value at the moment. 
        myCorrelationSessionTime = aSessionTime
        myCorrelationTimeOfDay = aTimeOfDay
    End Sub

    ''' <summary>
    ''' Maps a time of day to session time by the anchor offset. Example: anchor 36000 with 600, so
    ''' time of day 36120 gives 720. Returns -1 while either anchor value is -1.
    ''' </summary>
    Public Function GetAccurateSessionTimeFromTimeOfDay(aTimeOfDay As Double) As Double
        If myCorrelationSessionTime = -1 Or myCorrelationTimeOfDay = -1 Then
            Return -1
        End If

        Return aTimeOfDay - myCorrelationTimeOfDay + myCorrelationSessionTime
    End Function

    ''' <summary>
    ''' Inverse mapping: with the same anchor, session time 720 gives 36120. Without an anchor it
    ''' returns -1, which then goes out as the time of day in the UI segment messages.
    ''' </summary>
    Public Function GetTimeOfDayFromSessionTime(aSessionTime As Double) As Double
        If myCorrelationSessionTime = -1 Or myCorrelationTimeOfDay = -1 Then
            Return -1
        End If

        Return aSessionTime - myCorrelationSessionTime + myCorrelationTimeOfDay
    End Function

    ''' <summary>
    ''' One zone's open flag segment. Its ID is created once and reused in every database and UI
    ''' message about the segment, so interim refreshes and the closing message all carry the same
    ''' ID.
    ''' </summary>
    Private Class LocalTrackStatusItem
        Public Property ID As Guid
        Public Property ZoneName As String
        Public Property ZoneStatus As eTrackStatus
        Public Property StartTime As Double
        Public Property StartLap As Integer

        Public Sub New(aZoneName As String, aZoneStatus As eTrackStatus, aStartTime As Double, aStartLap As Integer)
            ID = Guid.NewGuid
            ZoneName = aZoneName
            ZoneStatus = aZoneStatus
            StartTime = aStartTime
            StartLap = aStartLap
        End Sub
    End Class

    ''' <summary>
    ''' Open whole-track yellow or red segment, or Nothing; updates push its EndTime forward, and it
    ''' is dispatched and dropped when the status ends.
    ''' </summary>
    Private myCurrentTrackStatusRecord As CurrentTrackStatusRecord
    ''' <summary>
    ''' Last value seen from GetTrackStatus; comparing against it after each change is how
    ''' myLastSessionChangedTime is maintained.
    ''' </summary>
    Private myLastTrackStatus As eTrackStatus = eTrackStatus.Init
    ''' <summary>
    ''' Open segments keyed by zone name, at most one per zone; every whole-track yellow, green,
    ''' chequered or red status closes and clears all of them.
    ''' </summary>
    Private myZoneStatuses As New Dictionary(Of String, LocalTrackStatusItem)

    ''' <summary>
    ''' Applies one zone's status. The lap is the first scoreboard car's completed laps plus one, or
    ''' -1 with no cars, and a message session time of -1 falls back to the extrapolated clock. Init
    ''' closes the zone's segment; a different status closes it and opens a new one starting now;
    ''' the same status leaves the running segment alone; an unknown zone gets a new segment. In
    ''' recovery mode the table is still kept up to date but nothing is written out.
    ''' </summary>
    Public Sub HandleTrackSectorStatusMessage(aMessage As TrackSectorStatusMessage, anIsRecoveryMode As Boolean)
        Dim aCurrentSessionTime As Double = aMessage.SessionTime

        Dim aCurrentLap As Integer = -1
        If myDataDistribution.DataScoreboard.ListOfCars.Count > 0 Then
            aCurrentLap = myDataDistribution.DataScoreboard.ListOfCars.First.NumberOfLapsCompleted + 1
        End If
        If aCurrentSessionTime = -1 Then
            aCurrentSessionTime = GetCorrectedSessionTime()
        End If
        Dim aLocalItem As LocalTrackStatusItem = Nothing
        ' An Init status for a zone that has no entry in the table does nothing.
        If aMessage.ZoneStatus = eTrackStatus.Init Then
            If myZoneStatuses.TryGetValue(aMessage.ZoneName, aLocalItem) = True Then
                'flush db entry
                myZoneStatuses.Remove(aMessage.ZoneName)

                If Not anIsRecoveryMode Then
                    Dim theDbMessage As New DB_YellowFlagSegmentMessage(aLocalItem.ID, myCurrentSessionID,
                                                                    aLocalItem.StartTime, aCurrentSessionTime,
                                                                    aMessage.ZoneName, aLocalItem.ZoneStatus, aLocalItem.StartLap, aCurrentLap)
                    myDatabaseSharedMem.AddInsertMessageToQueue(theDbMessage)

                    ' Closing messages pass True at this position, whereas the periodic refresh in
                    ' UpdateTrackStatusSegments passes False for segments that stay open.
                    myUIUpdateManager.EnqueueMessageToBothQueues(New YellowFlagSegmentUIUpdateMessage(Guid.Empty,
                                                                                                      aLocalItem.ID,
                                                                                                      aLocalItem.ZoneStatus,
                                                                                                      aLocalItem.StartTime,
                                                                                                      aCurrentSessionTime,
                                                                                                      aLocalItem.ZoneName,
                                                                                                      aLocalItem.StartLap,
                                                                                                      aCurrentLap,
                                                                                                      True,
                                                                                                      GetTimeOfDayFromSessionTime(aLocalItem.StartTime),
                                                                                                      GetTimeOfDayFromSessionTime(aCurrentSessionTime)))
                End If
            End If
        Else
            If myZoneStatuses.TryGetValue(aMessage.ZoneName, aLocalItem) Then
                ' A repeated identical status keeps the existing item, so the segment's start time
                ' and lap remain those of its first message.
                If aLocalItem.ZoneStatus <> aMessage.ZoneStatus Then
                    'flush db entry and add a new one
                    myZoneStatuses.Remove(aMessage.ZoneName)

                    If Not anIsRecoveryMode Then

                        Dim theDbMessage As New DB_YellowFlagSegmentMessage(aLocalItem.ID, myCurrentSessionID,
                                                                            aLocalItem.StartTime, aCurrentSessionTime,
                                                                            aMessage.ZoneName, aLocalItem.ZoneStatus, aLocalItem.StartLap, aCurrentLap)
                        myDatabaseSharedMem.AddInsertMessageToQueue(theDbMessage)

                        myUIUpdateManager.EnqueueMessageToBothQueues(New YellowFlagSegmentUIUpdateMessage(Guid.Empty,
                                                                                                          aLocalItem.ID,
                                                                                                          aLocalItem.ZoneStatus,
                                                                                                          aLocalItem.StartTime,
                                                                                                          aCurrentSessionTime,
                                                                                                          aLocalItem.ZoneName,
                                                                                                          aLocalItem.StartLap,
                                                                                                          aCurrentLap,
                                                                                                          True,
                                                                                                          GetTimeOfDayFromSessionTime(aLocalItem.StartTime),
                                                                                                          GetTimeOfDayFromSessionTime(aCurrentSessionTime)))
                    End If

                    myZoneStatuses.Add(aMessage.ZoneName, New LocalTrackStatusItem(aMessage.ZoneName, aMessage.ZoneStatus, aCurrentSessionTime, aCurrentLap))
                End If
            Else
                myZoneStatuses.Add(aMessage.ZoneName, New LocalTrackStatusItem(aMessage.ZoneName, aMessage.ZoneStatus, aCurrentSessionTime, aCurrentLap))
            End If
        End If

        ' The derived status may have changed through the zone table; the flash window restarts
        ' only when it did.
        If myLastTrackStatus <> GetTrackStatus() Then
            myLastSessionChangedTime = Date.Now
            myLastTrackStatus = GetTrackStatus()
        End If
    End Sub

    Public ReadOnly Property CurrentTrackStatusRecord As CurrentTrackStatusRecord
        Get
            Return myCurrentTrackStatusRecord
        End Get

    End Property

    ''' <summary>
    ''' Periodic refresh: each open zone segment and the whole-track record are re-sent with the
    ''' current session time and lap as their end while staying open. This path has no recovery flag
    ''' and always writes to the database.
    ''' </summary>
    Public Sub UpdateTrackStatusSegments()
        Dim theSessionTime As Double = GetCorrectedSessionTime()
        Dim aCurrentLap As Integer = -1
        If myDataDistribution.DataScoreboard.ListOfCars.Count > 0 Then
            aCurrentLap = myDataDistribution.DataScoreboard.ListOfCars.First.NumberOfLapsCompleted + 1
        End If

        For Each localItem As LocalTrackStatusItem In myZoneStatuses.Values
            Dim theDbMessage As New DB_YellowFlagSegmentMessage(localItem.ID, myCurrentSessionID,
                                                               localItem.StartTime, theSessionTime,
                                                               localItem.ZoneName, localItem.ZoneStatus, localItem.StartLap, aCurrentLap)
            myDatabaseSharedMem.AddInsertMessageToQueue(theDbMessage)
            myUIUpdateManager.EnqueueMessageToBothQueues(New YellowFlagSegmentUIUpdateMessage(Guid.Empty,
                                            localItem.ID,
                                            localItem.ZoneStatus,
                                            localItem.StartTime,
                                            theSessionTime,
                                            localItem.ZoneName,
                                            localItem.StartLap,
                                            aCurrentLap,
                                            False,
                                            GetTimeOfDayFromSessionTime(localItem.StartTime),
                                            GetTimeOfDayFromSessionTime(theSessionTime)))
        Next
        If myCurrentTrackStatusRecord IsNot Nothing Then
            myCurrentTrackStatusRecord.EndTime = theSessionTime
            myCurrentTrackStatusRecord.EndLap = aCurrentLap
        End If
        DispatchTrackStatusUpdateMessages(False)
    End Sub

    ''' <summary>
    ''' While True, SetTrackStatus rejects every status except Init; Init and EndSession clear it.
    ''' </summary>
    Private myBlockUpdate As Boolean = False

    ''' <summary>
    ''' Applies a whole-track status and returns True only when myTrackStatus changed. Session time
    ''' falls back to the extrapolated clock when the given value fails IsValid, and the lap comes
    ''' from the first scoreboard car. Each matched branch first closes all zone segments at that
    ''' time, so a whole-track status never coexists with open zone segments.
    ''' </summary>
    Public Function SetTrackStatus(aStatus As eTrackStatus, anIsRecoveryMode As Boolean, aSessionTime As Double) As Boolean
        ' Init lifts the block and is then processed like any other status.
        If myBlockUpdate = True AndAlso aStatus = eTrackStatus.Init Then
            myBlockUpdate = False
        End If


        If myBlockUpdate = True Then
            Return False
        End If

        Dim theSessionTime As Double = aSessionTime
        If theSessionTime.IsValid = False Then theSessionTime = GetCorrectedSessionTime()

        Dim aCurrentLap As Integer = -1
        If myDataDistribution.DataScoreboard.ListOfCars.Count > 0 Then
            aCurrentLap = myDataDistribution.DataScoreboard.ListOfCars.First.NumberOfLapsCompleted + 1
        End If

        ' Yellow-type status. Repeating the current status extends the open record to now, or
        ' creates one if none is open, and returns False without touching the flash timing.
        If TrackStatusHelpers.IsTrackStatusYellow(aStatus) Then
            For Each localItem As LocalTrackStatusItem In myZoneStatuses.Values
                If Not anIsRecoveryMode Then
                    Dim theDbMessage As New DB_YellowFlagSegmentMessage(localItem.ID, myCurrentSessionID,
                                                               localItem.StartTime, theSessionTime,
                                                               localItem.ZoneName, localItem.ZoneStatus, localItem.StartLap, aCurrentLap)
                    myDatabaseSharedMem.AddInsertMessageToQueue(theDbMessage)
                    myUIUpdateManager.EnqueueMessageToBothQueues(New YellowFlagSegmentUIUpdateMessage(Guid.Empty,
                                                                                                      localItem.ID,
                                                                                                      localItem.ZoneStatus,
                                                                                                      localItem.StartTime,
                                                                                                      theSessionTime,
                                                                                                      localItem.ZoneName,
                                                                                                      localItem.StartLap,
                                                                                                      aCurrentLap,
                                                                                                      True,
                                                                                                      GetTimeOfDayFromSessionTime(localItem.StartTime),
                                                                                                      GetTimeOfDayFromSessionTime(theSessionTime)))
                End If
            Next
            myZoneStatuses.Clear()
            If myTrackStatus = aStatus Then
                If myCurrentTrackStatusRecord IsNot Nothing Then
                    myCurrentTrackStatusRecord.EndTime = theSessionTime
                    myCurrentTrackStatusRecord.EndLap = aCurrentLap
                    DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                Else
                    ' New records end one second after they start (start 1200 gives end 1201), so
                    ' they have a length before later updates stretch EndTime.
                    Dim theStartTime As Double = theSessionTime
                    'a track status message of Yellow/red/etc is received again. so we should update the db stuff.
                    myCurrentTrackStatusRecord = New CurrentTrackStatusRecord(myTrackStatus,
                                                                              theStartTime,
                                                                              theStartTime + 1,
                                                                              aCurrentLap,
                                                                              aCurrentLap)
                    DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                End If
                Return False
            Else
                ' A change to a yellow-type status stores it and opens a fresh record starting at
                ' the current time and lap.
                myTrackStatus = aStatus
                Dim theStartTime As Double = theSessionTime
                myCurrentTrackStatusRecord = New CurrentTrackStatusRecord(myTrackStatus, theStartTime, theStartTime + 1, aCurrentLap, aCurrentLap)
                DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                If myLastTrackStatus <> GetTrackStatus() Then
                    myLastSessionChangedTime = Date.Now
                    myLastTrackStatus = GetTrackStatus()
                End If
                Return True
            End If
        ElseIf TrackStatusHelpers.IsTrackStatusGreen(aStatus) OrElse aStatus = eTrackStatus.Chequered Then
            For Each localItem As LocalTrackStatusItem In myZoneStatuses.Values
                If Not anIsRecoveryMode Then
                    Dim theDbMessage As New DB_YellowFlagSegmentMessage(localItem.ID, myCurrentSessionID,
                                                               localItem.StartTime, theSessionTime,
                                                               localItem.ZoneName, localItem.ZoneStatus, localItem.StartLap, aCurrentLap)
                    myDatabaseSharedMem.AddInsertMessageToQueue(theDbMessage)
                    myUIUpdateManager.EnqueueMessageToBothQueues(New YellowFlagSegmentUIUpdateMessage(Guid.Empty,
                                                                                                      localItem.ID,
                                                                                                      localItem.ZoneStatus,
                                                                                                      localItem.StartTime,
                                                                                                      theSessionTime,
                                                                                                      localItem.ZoneName,
                                                                                                      localItem.StartLap,
                                                                                                      aCurrentLap,
                                                                                                      True,
                                                                                                      GetTimeOfDayFromSessionTime(localItem.StartTime),
                                                                                                      GetTimeOfDayFromSessionTime(theSessionTime)))
                End If
            Next
            myZoneStatuses.Clear()
            If myTrackStatus = aStatus Then
                Return False
            Else
                myTrackStatus = aStatus

                If aStatus = eTrackStatus.Init Then
                    If myCurrentTrackStatusRecord IsNot Nothing Then
                        myCurrentTrackStatusRecord.EndTime = theSessionTime
                        myCurrentTrackStatusRecord.EndLap = aCurrentLap
                        DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                        myCurrentTrackStatusRecord = Nothing
                    End If
                ElseIf aStatus = eTrackStatus.Inactive Then
                    If myCurrentTrackStatusRecord IsNot Nothing Then
                        myCurrentTrackStatusRecord.EndTime = theSessionTime
                        myCurrentTrackStatusRecord.EndLap = aCurrentLap
                        DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                        myCurrentTrackStatusRecord = Nothing
                    End If
                ElseIf aStatus = eTrackStatus.Green Then
                    If myCurrentTrackStatusRecord IsNot Nothing Then
                        myCurrentTrackStatusRecord.EndTime = theSessionTime
                        myCurrentTrackStatusRecord.EndLap = aCurrentLap
                        DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                        myCurrentTrackStatusRecord = Nothing
                    End If
                ElseIf aStatus = eTrackStatus.Chequered Then
                    If myCurrentTrackStatusRecord IsNot Nothing Then
                        myCurrentTrackStatusRecord.EndTime = theSessionTime
                        myCurrentTrackStatusRecord.EndLap = aCurrentLap
                        DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                        myCurrentTrackStatusRecord = Nothing
                    End If
                End If
            End If
            If myLastTrackStatus <> GetTrackStatus() Then
                myLastSessionChangedTime = Date.Now
                myLastTrackStatus = GetTrackStatus()
            End If
            Return True
        ElseIf aStatus = eTrackStatus.Red Then
            For Each localItem As LocalTrackStatusItem In myZoneStatuses.Values
                If Not anIsRecoveryMode Then
                    Dim theDbMessage As New DB_YellowFlagSegmentMessage(localItem.ID, myCurrentSessionID,
                                                               localItem.StartTime, theSessionTime,
                                                               localItem.ZoneName, localItem.ZoneStatus, localItem.StartLap, aCurrentLap)
                    myDatabaseSharedMem.AddInsertMessageToQueue(theDbMessage)
                    myUIUpdateManager.EnqueueMessageToBothQueues(New YellowFlagSegmentUIUpdateMessage(Guid.Empty,
                                                                                                      localItem.ID,
                                                                                                      localItem.ZoneStatus,
                                                                                                      localItem.StartTime,
                                                                                                      theSessionTime,
                                                                                                      localItem.ZoneName,
                                                                                                      localItem.StartLap,
                                                                                                      aCurrentLap,
                                                                                                      True,
                                                                                                      GetTimeOfDayFromSessionTime(localItem.StartTime),
                                                                                                      GetTimeOfDayFromSessionTime(theSessionTime)))
                End If

            Next
            myZoneStatuses.Clear()
            If myTrackStatus = aStatus Then
                If myCurrentTrackStatusRecord IsNot Nothing Then
                    myCurrentTrackStatusRecord.EndTime = theSessionTime
                    myCurrentTrackStatusRecord.EndLap = aCurrentLap
                    DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                Else
                    'a track status message of RED is received again but the code didnt see a "recovery time, so is not aware of the change from green to red". 
                    myCurrentTrackStatusRecord = New CurrentTrackStatusRecord(myTrackStatus, theSessionTime, theSessionTime + 1, aCurrentLap, aCurrentLap)
                    DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                End If
                Return False
            Else

                myTrackStatus = aStatus
                If myCurrentTrackStatusRecord IsNot Nothing Then
                    myCurrentTrackStatusRecord.EndTime = theSessionTime
                    myCurrentTrackStatusRecord.EndLap = aCurrentLap
                    DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                    myCurrentTrackStatusRecord = Nothing
                End If
                myCurrentTrackStatusRecord = New CurrentTrackStatusRecord(myTrackStatus, theSessionTime, theSessionTime + 1, aCurrentLap, aCurrentLap)
                DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
                If myLastTrackStatus <> GetTrackStatus() Then
                    myLastSessionChangedTime = Date.Now
                    myLastTrackStatus = GetTrackStatus()
                End If
                Return True
            End If

        End If
        ' Statuses matched by none of the checks change nothing and return False.
        Return False
    End Function

    ''' <summary>
    ''' Reports the whole-track status unless it is Init, and then derives one from the zones. A
    ''' SectorRed zone wins at once. Otherwise the first SafetyCar, Code60 or Inactive zone met in
    ''' enumeration order sets the result, and a later Code60 also replaces Inactive. Examples:
    ''' Inactive then Code60 gives Code60, Inactive then SafetyCar gives Inactive, SafetyCar then
    ''' Code60 gives SafetyCar. Other zone statuses leave the result Init.
    ''' </summary>
    Public Function GetTrackStatus() As eTrackStatus
        If myTrackStatus = eTrackStatus.Init Then
            If myZoneStatuses.Count > 0 Then
                Dim trackStatus As eTrackStatus = eTrackStatus.Init
                For Each localItem As LocalTrackStatusItem In myZoneStatuses.Values
                    If localItem.ZoneStatus = eTrackStatus.SectorRed Then
                        Return eTrackStatus.SectorRed
                    ElseIf localItem.ZoneStatus = eTrackStatus.SafetyCar Then
                        If trackStatus = eTrackStatus.Init Then
                            trackStatus = eTrackStatus.SafetyCar
                        End If
                    ElseIf localItem.ZoneStatus = eTrackStatus.Code60 Then
                        If trackStatus = eTrackStatus.Init OrElse trackStatus = eTrackStatus.Inactive Then
                            trackStatus = eTrackStatus.Code60
                        End If
                    ElseIf localItem.ZoneStatus = eTrackStatus.Inactive Then
                        If trackStatus = eTrackStatus.Init Then
                            trackStatus = eTrackStatus.Inactive
                        End If
                    End If
                Next

                Return trackStatus
            End If
            Return eTrackStatus.Init
        Else
            Return myTrackStatus
        End If
    End Function

    ''' <summary>
    ''' Leaves the status unchanged; if the whole-track status is yellow-type or Red and a record is
    ''' open, its end moves to the given or extrapolated session time and the record is
    ''' re-dispatched, so the segment keeps growing.
    ''' </summary>
    Public Sub HandleIgnoredTrackStatus(anIsRecoveryMode As Boolean, aSessionTime As Double)
        Dim theSessionTime As Double = aSessionTime
        If theSessionTime.IsValid = False Then theSessionTime = GetCorrectedSessionTime()
        Dim aCurrentLap As Integer = -1
        If myDataDistribution.DataScoreboard.ListOfCars.Count > 0 Then
            aCurrentLap = myDataDistribution.DataScoreboard.ListOfCars.First.NumberOfLapsCompleted + 1
        End If

        If TrackStatusHelpers.IsTrackStatusYellow(myTrackStatus) OrElse myTrackStatus = eTrackStatus.Red Then
            If myCurrentTrackStatusRecord IsNot Nothing Then
                myCurrentTrackStatusRecord.EndTime = theSessionTime
                myCurrentTrackStatusRecord.EndLap = aCurrentLap
                DispatchTrackStatusUpdateMessages(anIsRecoveryMode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the open record to the database unless in recovery, and to the UI in either mode,
    ''' unlike zone segments, whose UI messages are skipped in recovery. Times of day come from the
    ''' correlation anchor, or are -1 without one.
    ''' </summary>
    Private Sub DispatchTrackStatusUpdateMessages(anIsRecoveryMode As Boolean)
        If myCurrentTrackStatusRecord IsNot Nothing Then
            If Not anIsRecoveryMode Then
                myDatabaseSharedMem.AddInsertMessageToQueue(New DB_YellowFlagSegmentMessage(myCurrentTrackStatusRecord.ID,
                                                                                    myCurrentSessionID,
                                                                                    myCurrentTrackStatusRecord.StartTime,
                                                                                    myCurrentTrackStatusRecord.EndTime,
                                                                                    "",
                                                                                    myCurrentTrackStatusRecord.TrackStatus,
                                                                                    myCurrentTrackStatusRecord.StartLap,
                                                                                    myCurrentTrackStatusRecord.EndLap))
            End If

            ' The database row gets an empty location while the UI message gets a fixed literal in
            ' that place; zone segments use their zone name in both.
            myUIUpdateManager.EnqueueMessageToBothQueues(New YellowFlagSegmentUIUpdateMessage(Guid.Empty,
                                                                                              myCurrentTrackStatusRecord.ID,
                                                                                              myCurrentTrackStatusRecord.TrackStatus,
                                                                                              myCurrentTrackStatusRecord.StartTime,
                                                                                              myCurrentTrackStatusRecord.EndTime,
                                                                                              "%^&*&^%",
                                                                                              myCurrentTrackStatusRecord.StartLap,
                                                                                              myCurrentTrackStatusRecord.EndLap,
                                                                                              GetTimeOfDayFromSessionTime(myCurrentTrackStatusRecord.StartTime),
                                                                                              GetTimeOfDayFromSessionTime(myCurrentTrackStatusRecord.EndTime)))

            ' These maxima only ever grow, and red records count too. Example: records 1200 to
            ' 1260 and then 900 to 950 leave start 1200 and end 1260.
            If myCurrentTrackStatusRecord.StartTime > LastYellowFlagStartTime Then
                LastYellowFlagStartTime = myCurrentTrackStatusRecord.StartTime
            End If
            If myCurrentTrackStatusRecord.EndTime > LastYellowFlagEndTime Then
                LastYellowFlagEndTime = myCurrentTrackStatusRecord.EndTime
            End If
        End If
    End Sub

    ''' <summary>
    ''' 0 until the first dispatch; HandleReset sets both back to 0.
    ''' </summary>
    Public Property LastYellowFlagStartTime As Double = 0
    Public Property LastYellowFlagEndTime As Double = 0

    ''' <summary>
    ''' NoSession until a session starts; decides how HandleSessionInfoMessage treats the next
    ''' message, and EndSession returns it to NoSession.
    ''' </summary>
    Private mySessionMode As SessionModeEnum = SessionModeEnum.NoSession
    ''' <summary>
    ''' Adopts a given ID through the setter, so the UI manager follows. An empty name leaves the
    ''' session uninitialized, and the next session info message with a description completes it; a
    ''' name makes it initialized at once. Protocol ID, clocks and zones are not reset here.
    ''' </summary>
    Public Sub InitializeSession(aSessionID As Guid, aSessionName As String, aSessionIdFromNetwork As String)
        CurrentSessionID = aSessionID
        myTrackStatus = eTrackStatus.Init
        If aSessionName = "" Then
            myCurrentSessionName = ""
            myCurrentSessionIdFromNetwork = ""

            mySessionMode = SessionModeEnum.UninitializedSession
        Else
            myCurrentSessionName = aSessionName
            myCurrentSessionIdFromNetwork = aSessionIdFromNetwork
            mySessionMode = SessionModeEnum.InitializedSession

        End If
        SessionStartTime = Date.UtcNow.GetUnixTimestampMillisecond

    End Sub
    ''' <summary>
    ''' Raised by StartNewSession and RaiseNewSessionProjectItemEvent; the date argument is
    ''' SessionStartTime converted from Unix milliseconds.
    ''' </summary>
    Public Event AddNewSessionProjectItem(aSessionID As Guid, aSessionName As String, aSessionNameFromNetwork As String, aSessionProtocolID As Guid, aDateTime As DateTime, aSessionIdFromNetwork As String)
    Public Event UpdateCurrentSessionProjectItem(aSessionName As String, aSessionNameFromNetwork As String, aSessionIdFromNetwork As String)

    ''' <summary>
    ''' Selects the protocol-specific clock rules in the corrected getters; Guid.Empty until a
    ''' session is started with a protocol.
    ''' </summary>
    Private myCurrentSessionProtocolID As Guid = Guid.Empty

    ''' <summary>
    ''' Starts a placeholder session with a fresh ID and a generated name of the form "New Session -
    ''' &lt;protocol&gt;_&lt;Month&gt;&lt;dd&gt;_&lt;HH&gt;&lt;mm&gt;&lt;ss&gt;", with the full
    ''' month name following the current culture. The mode stays uninitialized until a session info
    ''' message supplies the real name.
    ''' </summary>
    Public Sub StartNewSession(aCommunicationProtocolID As Guid, anEventID As Guid, anIsRecoveryMode As Boolean)
        CurrentSessionID = Guid.NewGuid
        myCurrentSessionName = ""
        myCurrentSessionIdFromNetwork = ""
        mySessionMode = SessionModeEnum.UninitializedSession
        myTrackStatus = eTrackStatus.Init
        myCurrentSessionProtocolID = aCommunicationProtocolID
        SessionStartTime = Date.UtcNow.GetUnixTimestampMillisecond
        Dim aSessionName As String = "New Session - " + myCurrentSessionProtocolID.ToString + "_" + DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, SessionStartTime).ToString("MMMM") + DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, SessionStartTime).ToString("dd") + "_" + DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, SessionStartTime).ToString("HH") + DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, SessionStartTime).ToString("mm") + DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, SessionStartTime).ToString("ss")
        UserAppliedSessionName = aSessionName
        Dim theCurrentSessionUpdateDBMessage As New DB_SessionMessage(anEventID, myCurrentSessionID, "", eSessionType.Unknown, myCurrentSessionProtocolID, "", aSessionName, "", SessionStartTime, myUTCOffset, mySessionTimeOfDayMode)
        ' A newly constructed object is never Nothing, so only the recovery flag decides; the
        ' project item event below is raised in recovery mode as well.
        If theCurrentSessionUpdateDBMessage IsNot Nothing And Not anIsRecoveryMode Then
            myDatabaseSharedMem.AddInsertMessageToQueue(theCurrentSessionUpdateDBMessage)
        End If

        RaiseEvent AddNewSessionProjectItem(myCurrentSessionID, aSessionName, "", myCurrentSessionProtocolID, DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, SessionStartTime), aSessionName)


    End Sub


    ''' <summary>
    ''' Server variant: the given name serves as both session name and network session ID, so the
    ''' session is initialized at once and later session info messages are compared against that
    ''' name. Besides the session row it queues the user link and a processing-started status, all
    ''' skipped in recovery, and raises no project item event.
    ''' </summary>
    Public Sub StartNewSession_Server(aCommunicationProtocolID As Guid, anEventID As Guid, anIsRecoveryMode As Boolean, aUserID As String, aSessionName As String, aSessionDescription As String)
        CurrentSessionID = Guid.NewGuid
        myCurrentSessionName = aSessionName
        myCurrentSessionIdFromNetwork = aSessionName
        CurrentSessionDescription = aSessionDescription
        mySessionMode = SessionModeEnum.InitializedSession
        myTrackStatus = eTrackStatus.Init
        myCurrentSessionProtocolID = aCommunicationProtocolID
        UserAppliedSessionName = aSessionName
        SessionStartTime = Date.UtcNow.GetUnixTimestampMillisecond
        Dim theCurrentSessionUpdateDBMessage As New DB_SessionMessage(anEventID, myCurrentSessionID, myCurrentSessionName, eSessionType.Unknown, myCurrentSessionProtocolID, "", myCurrentSessionName, CurrentSessionDescription, SessionStartTime, myUTCOffset, mySessionTimeOfDayMode)
        If theCurrentSessionUpdateDBMessage IsNot Nothing And Not anIsRecoveryMode Then
            myDatabaseSharedMem.AddInsertMessageToQueue(theCurrentSessionUpdateDBMessage)
        End If
        Dim theSessionUserUpdateDBMessage As New DB_SessionUserMessage(myCurrentSessionID, aUserID)
        If (Not anIsRecoveryMode) Then
            myDatabaseSharedMem.AddInsertMessageToQueue(theSessionUserUpdateDBMessage)
            'Also record event as added to server
            myDatabaseSharedMem.AddInsertMessageToQueue(New DB_SessionStatusMessage(myCurrentSessionID, Globals.SessionProcessingStatus.ProcessingStarted))
        End If

    End Sub


    ''' <summary>
    ''' Session lifecycle: NoSession after construction or EndSession, UninitializedSession while
    ''' the feed's name is still unknown, InitializedSession once name and network ID are set.
    ''' </summary>
    Public Enum SessionModeEnum
        NoSession
        UninitializedSession
        InitializedSession
    End Enum

    ''' <summary>
    ''' Members take the implicit values 0 to 3, and HandleSessionInfoMessage returns exactly one of
    ''' them per call.
    ''' </summary>
    <Flags>
    Public Enum SessionMessageReturnEnum
        NoAction
        SessionTypeUpdateRequired
        NewSession
        ProjectUpdateRequired
    End Enum

    ''' <summary>
    ''' Advances the session state machine with one session info message and tells the caller what
    ''' follows: a new session, a project item or session type refresh, or nothing.
    ''' </summary>
    Public Function HandleSessionInfoMessage(message As SessionInfoMessage, aTrackName As String, anEventID As Guid, anEventName As String, anIsRecoveryMode As Boolean) As SessionMessageReturnEnum
        Select Case mySessionMode

            Case SessionModeEnum.NoSession
                CreateNewSession(message, aTrackName, anEventID, anEventName, anIsRecoveryMode)
                Return SessionMessageReturnEnum.NewSession

            ' Only a message with a non-empty description completes the session; an empty one
            ' falls through to NoAction and changes nothing. SessionLength is not taken from the
            ' message in this branch.
            Case SessionModeEnum.UninitializedSession
                If message.SessionDescription <> "" Then
                    mySessionMode = SessionModeEnum.InitializedSession
                    myCurrentSessionName = message.SessionDescription
                    myCurrentSessionIdFromNetwork = message.SessionID
                    myUTCOffset = message.UTCOffset
                    mySessionTimeOfDayMode = message.SessionTimeOfDayMode

                    myRedMaxSeconds = message.RedMaxSeconds

                    If message.SessionStartTime.HasValue Then
                        SessionStartTime = message.SessionStartTime.Value
                    End If

                    myCurrentSessionType = HandleRaceMode(message.SessionType, myCurrentSessionName)
                    logger.InfoExt("{759E9F96-8803-4C27-89C9-F461BBB0581F}", "Session Type: " + myCurrentSessionType.ToString)
                    'Update db table with correct type

                    Dim aUserAppliedEventName As String = myCurrentSessionName
                    'Try and add event name to session name
                    If anEventName <> "" AndAlso anEventName <> aUserAppliedEventName Then
                        ' Event and session names are joined and then stripped of characters not
                        ' allowed in file names; a name without the prefix is used as it is.
                        aUserAppliedEventName = anEventName + " - " + aUserAppliedEventName
                        aUserAppliedEventName = FileHelperFunctionsWinForms.RemoveInvalidFileNameChars(aUserAppliedEventName)
                    End If
                    Me.UserAppliedSessionName = aUserAppliedEventName

                    If Not anIsRecoveryMode Then
                        Dim theCurrentSessionUpdateDBMessage As New DB_SessionMessage(anEventID, myCurrentSessionID, myCurrentSessionName, myCurrentSessionType, message.ProtocolID, aTrackName, aUserAppliedEventName, "", SessionStartTime, myUTCOffset, mySessionTimeOfDayMode)
                        myDatabaseSharedMem.AddInsertMessageToQueue(theCurrentSessionUpdateDBMessage)
                    End If
                    ' The protocol ID is stored after the database message, which already carries
                    ' the message's protocol directly.
                    myCurrentSessionProtocolID = message.ProtocolID
                    Return SessionMessageReturnEnum.ProjectUpdateRequired
                End If

            Case SessionModeEnum.InitializedSession
                ' A different network session ID is handled as a new session: state is reset and a
                ' fresh ID created.
                If message.SessionID <> myCurrentSessionIdFromNetwork Then
                    'Security added 8 Jan 2012 -  DO NOT REMOVE
                    CreateNewSession(message, aTrackName, anEventID, anEventName, anIsRecoveryMode)
                    Return SessionMessageReturnEnum.NewSession
                End If

                'Maybe route race update message through types or something
                If myCurrentSessionType <> message.SessionType Then
                    Dim theOldSessionType = myCurrentSessionType
                    myCurrentSessionType = HandleRaceMode(message.SessionType, myCurrentSessionName)
                    'Update db table with correct type
                    Dim rtn As SessionMessageReturnEnum
                    If myCurrentSessionType <> theOldSessionType Then
                        rtn = SessionMessageReturnEnum.SessionTypeUpdateRequired
                        Return rtn
                    End If
                End If

                ' Assigning through the property turns a Nothing length into -1, so
                ' GetSessionLength falls back to its derived sources.
                SessionLength = message.SessionLength
                myUTCOffset = message.UTCOffset
                mySessionTimeOfDayMode = message.SessionTimeOfDayMode

                myRedMaxSeconds = message.RedMaxSeconds

                Dim result As Boolean = False
                'Session info can come before the session start (which starts logging). Therefore aways use this info to update the projectitem.
                'but dont update the db.
                If message.SessionStartTime.HasValue Then
                    result = True
                    SessionStartTime = message.SessionStartTime.Value
                End If
                ' Only a message that carries a start time rewrites the session row, and nothing
                ' is written in recovery.
                If result AndAlso Not anIsRecoveryMode Then
                    Dim theCurrentSessionUpdateDBMessage As New DB_SessionMessage(anEventID, myCurrentSessionID, myCurrentSessionName, myCurrentSessionType, message.ProtocolID, aTrackName, UserAppliedSessionName, "", SessionStartTime, myUTCOffset, mySessionTimeOfDayMode)
                    myDatabaseSharedMem.AddInsertMessageToQueue(theCurrentSessionUpdateDBMessage)
                End If


        End Select
        Return SessionMessageReturnEnum.NoAction
    End Function

    ''' <summary>
    ''' Raises the update event with the user-facing name, the feed's session name and its network
    ''' session ID.
    ''' </summary>
    Public Sub RaiseUpdateCurrentSessionProjectItemEvent()
        RaiseEvent UpdateCurrentSessionProjectItem(UserAppliedSessionName, myCurrentSessionName, myCurrentSessionIdFromNetwork)
    End Sub

    Public ReadOnly Property CurrentSessionProtocol As Object
        Get
            Return myCurrentSessionProtocolID
        End Get
    End Property

    ''' <summary>
    ''' The getter never returns Nothing: an unset length reads back as -1.
    ''' </summary>
    Public Property SessionLength As Double?
        Get
            Return mySessionLength
        End Get
        Set(value As Double?)
            If value Is Nothing Then
                mySessionLength = -1
            Else
                mySessionLength = value.Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Passes the feed's session name as the second argument, where StartNewSession passes an empty
    ''' string.
    ''' </summary>
    Public Sub RaiseNewSessionProjectItemEvent()
        RaiseEvent AddNewSessionProjectItem(myCurrentSessionID, UserAppliedSessionName, myCurrentSessionName, myCurrentSessionProtocolID, DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, SessionStartTime), myCurrentSessionIdFromNetwork)

    End Sub

    ''' <summary>
    ''' Clears clocks, correlation and flag state. The colour times go to 0 rather than the -1 a new
    ''' instance starts with. Only the time-of-day stamp is cleared; the session-time and
    ''' time-remaining stamps stay, so GetCorrectedSessionTime extrapolates from -1 until a new
    ''' value arrives unless Clear is also called. Track status, session mode, IDs and the block
    ''' flag are left to the caller.
    ''' </summary>
    Public Sub HandleReset()
        mySessionLength = -1
        mySessionTime = -1
        myTimeRemaining = -1
        myCorrelationSessionTime = -1
        myCorrelationTimeOfDay = -1
        myCurrentTrackStatusRecord = Nothing
        myZoneStatuses.Clear()
        LastYellowFlagStartTime = 0
        LastYellowFlagEndTime = 0
        NumberOfLapsRemaining = -1
        myGreenTime = 0
        myYellowTime = 0
        myRedTime = 0
        myTimeOfDay = 0
        myUTCOffset = 0
        myLastTimeSinceTimeOfDayUpdate = Date.MinValue
        mySessionTimeOfDayMode = eSessionTimeOfDayMode.SecondsSinceMidnight
    End Sub


    ''' <summary>
    ''' Rebuilds the session from a message. The old ID is kept so raw-message rows stored under it
    ''' with this message's receive time can be re-tagged with the new ID, using named parameters.
    ''' The reset runs before the new ID is set.
    ''' </summary>
    Private Sub CreateNewSession(message As SessionInfoMessage, aTrackName As String, anEventID As Guid, anEventName As String, anIsRecoveryMode As Boolean)
        Dim aCurrentSessionID As Guid
        aCurrentSessionID = myCurrentSessionID
        HandleReset()
        CurrentSessionID = Guid.NewGuid
        'Update observation table records with new session Id
        Dim changeOldSessionIDToNewOneInObservationTableMessage As New DB_GeneralUpdateMessage("RawMessagesTable",
                                                                                               "SessionID=@CurrentSessionID",
                                                                                               "SessionID=@OldSessionID AND ReceiveTime=@ReceiveTime",
                                                                                           {New GenericParameter("@CurrentSessionID", myCurrentSessionID.ToString),
                                                                                            New GenericParameter("@OldSessionID", aCurrentSessionID.ToString),
                                                                                            New GenericParameter("@ReceiveTime", message.MessageTime)})
        If Not anIsRecoveryMode Then
            myDatabaseSharedMem.AddUpdateMessageToQueue(changeOldSessionIDToNewOneInObservationTableMessage)
        End If

        ' myTrackStatus is set here because HandleReset does not touch it.
        mySessionMode = SessionModeEnum.InitializedSession
        myTrackStatus = eTrackStatus.Init
        myCurrentSessionIdFromNetwork = message.SessionID
        myCurrentSessionName = message.SessionDescription
        myUTCOffset = message.UTCOffset
        myRedMaxSeconds = message.RedMaxSeconds
        mySessionTimeOfDayMode = message.SessionTimeOfDayMode
        myCurrentSessionType = HandleRaceMode(message.SessionType, myCurrentSessionName)
        ' Without a start time in the message, the start time falls back to the current UTC time.
        If message.SessionStartTime.HasValue Then
            SessionStartTime = message.SessionStartTime.Value
        Else
            SessionStartTime = Date.UtcNow.GetUnixTimestampMillisecond
        End If

        logger.InfoExt("{B4F27B88-98FD-49D5-A822-05A23A13894F}", "Session Type: " + myCurrentSessionType.ToString)
        'Try and add event name to session name

        Dim aUserAppliedEventName As String = myCurrentSessionName
        If anEventName <> "" AndAlso anEventName <> myCurrentSessionName Then

            aUserAppliedEventName = anEventName + " - " + myCurrentSessionName
            aUserAppliedEventName = FileHelperFunctionsWinForms.RemoveInvalidFileNameChars(aUserAppliedEventName)
        End If
        Me.UserAppliedSessionName = aUserAppliedEventName

        Dim theCurrentSessionUpdateDBMessage As New DB_SessionMessage(anEventID, myCurrentSessionID, myCurrentSessionName, myCurrentSessionType, message.ProtocolID, "", aUserAppliedEventName, "", SessionStartTime, myUTCOffset, mySessionTimeOfDayMode)
        If Not anIsRecoveryMode Then
            myDatabaseSharedMem.AddInsertMessageToQueue(theCurrentSessionUpdateDBMessage)
        End If
        myCurrentSessionProtocolID = message.ProtocolID
    End Sub

    ''' <summary>
    ''' Maps any feed type onto Race or Practice only. Other types are decided by the name:
    ''' containing "race" or "rennen" in any letter case means Race, so "Qualifying Race" gives Race
    ''' and so does any name that merely contains those letters, such as "Grace". AutoIsRaceMode
    ''' always follows the decision, IsRaceModeSelected only when RaceModeAuto is True.
    ''' </summary>
    Private Function HandleRaceMode(aSessionTypeFromMessage As eSessionType, aSessionNameFromMessage As String) As eSessionType
        If aSessionTypeFromMessage = eSessionType.Race Then
            AutoIsRaceMode = True
            If RaceModeAuto Then
                IsRaceModeSelected = True
            End If
            Return eSessionType.Race
        ElseIf aSessionTypeFromMessage = eSessionType.Practice Then
            AutoIsRaceMode = False
            If RaceModeAuto Then
                IsRaceModeSelected = False
            End If
            Return eSessionType.Practice
        Else
            If aSessionNameFromMessage.ToLower.Contains("race") OrElse aSessionNameFromMessage.ToLower.Contains("rennen") Then
                AutoIsRaceMode = True
                If RaceModeAuto Then
                    IsRaceModeSelected = True
                End If
                Return eSessionType.Race
            Else
                AutoIsRaceMode = False
                If RaceModeAuto Then
                    IsRaceModeSelected = False
                End If
                Return eSessionType.Practice
            End If


        End If
    End Function


    ''' <summary>
    ''' Double.MaxValue before any change was seen, so a caller comparing against a threshold sees
    ''' it as long ago.
    ''' </summary>
    Public Function SecondsSinceLastTrackStatusChange() As Double
        If myLastSessionChangedTime = Date.MinValue Then
            Return Double.MaxValue
        End If
        Return (Date.Now - myLastSessionChangedTime).TotalSeconds
    End Function

    Public Function SecondsSinceLastCarOnTrackMessage() As Double
        If myLastCarOnTrackMessageTime = Date.MinValue Then
            Return Double.MaxValue
        End If
        Return (Date.Now - myLastCarOnTrackMessageTime).TotalSeconds
    End Function

    Public Sub CarOnTrackMessageReceived()
        myLastCarOnTrackMessageTime = Date.Now
    End Sub

    ''' <summary>
    ''' Difference between the extrapolated feed time of day and the machine's UTC seconds since
    ''' midnight; Double.MaxValue before any time of day. The UTC offset is not applied, so a feed
    ''' on local time shows that offset: 36000 against 28800 UTC gives 7200. Around midnight the
    ''' value jumps by about 86400.
    ''' </summary>
    Public Function GetTimeOfDaySkewSeconds() As Double
        If myLastTimeSinceTimeOfDayUpdate = Date.MinValue Then
            Return Double.MaxValue
        End If
        Dim utcNow As Double = Date.UtcNow.TimeOfDay.TotalSeconds
        Return GetCorrectedTimeOfDay() - utcNow
    End Function

    ''' <summary>
    ''' True for one minute after the reported track status last changed, and False if it never
    ''' changed.
    ''' </summary>
    Public Function ShouldFlash() As Boolean
        If myLastSessionChangedTime = Date.MinValue Then
            Return False
        End If
        Return (Date.Now - myLastSessionChangedTime) < myLengthToFlash
    End Function

    ''' <summary>
    ''' Writes the ID fields directly, not through CurrentSessionID, so the UI manager is not sent
    ''' the empty ID. The status becomes SessionFinished, which GetTrackStatus reports as it is not
    ''' Init; clocks and zones stay as they are.
    ''' </summary>
    Public Sub EndSession()
        myCurrentSessionID = Guid.Empty
        myCurrentSessionIdString = myCurrentSessionID.ToString
        mySessionMode = SessionModeEnum.NoSession
        myTrackStatus = eTrackStatus.SessionFinished
        myBlockUpdate = False
    End Sub

    ''' <summary>
    ''' Both uninitialized and initialized sessions count as active.
    ''' </summary>
    Public Function IsSessionActive() As Boolean
        Return mySessionMode = SessionModeEnum.InitializedSession Or mySessionMode = SessionModeEnum.UninitializedSession
    End Function

    Public ReadOnly Property SessionMode As SessionModeEnum
        Get
            Return mySessionMode
        End Get

    End Property


    ''' <summary>
    ''' Queues one delete per table for the session. LapSectorTable rows are linked to the session
    ''' only through LapTable, so that entry is a complete DELETE statement, queued before the
    ''' LapTable delete; processed in order, its subquery still finds the laps.
    ''' </summary>
    Public Shared Sub DeleteAllSessionEntriesFromDatabase(aSessionID As Guid, aDatabaseSharedMem As DatabaseSharedMem)
        aDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("SessionTable", "ID = '" + aSessionID.ToString + "'"))
        aDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("CategoryTable", "SessionID = '" + aSessionID.ToString + "'"))
        aDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("CompetitorTable", "SessionID = '" + aSessionID.ToString + "'"))
        aDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("DriverTable", "SessionID = '" + aSessionID.ToString + "'"))
        aDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("DELETE FROM LapSectorTable WHERE LapID IN (SELECT LapID FROM LapTable WHERE SessionID = '" + aSessionID.ToString + "')"))
        aDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("LapTable", "SessionID = '" + aSessionID.ToString + "'"))
        aDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("PitStopTable", "SessionID = '" + aSessionID.ToString + "'"))
        aDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("RawMessagesTable", "SessionID = '" + aSessionID.ToString + "'"))
        aDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("Stint", "SessionID = '" + aSessionID.ToString + "'"))
        aDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("RaceControlMessagesTable", "SessionID = '" + aSessionID.ToString + "'"))
    End Sub

    ''' <summary>
    ''' Forgets the session-time stamp, so GetCorrectedSessionTime returns 0 and the next
    ''' SetSessionTime is compared against 0.
    ''' </summary>
    Public Sub Clear()
        myLastTimeSinceSessionTimeUpdate = Date.MinValue
    End Sub

    ''' <summary>
    ''' Restores a stored session as current: IDs, names and mode come from the arguments, then
    ''' offset, time-of-day mode and, in SessionStartTime mode only, the start time from its
    ''' SessionTable row. Column indexes follow the SELECT order. With no row these fields keep
    ''' their values; with several, the last one wins. Protocol ID, clocks and track status are not
    ''' touched.
    ''' </summary>
    Public Sub ActivateSession(aSessionID As Guid, aSessionNameFromNetwork As String, aUserAppliedSessionName As String, aSessionMode As SessionModeEnum, aSessiondIdFromNetwork As String, aConnectionString As String)
        CurrentSessionID = aSessionID
        myCurrentSessionName = aSessionNameFromNetwork
        myCurrentSessionIdFromNetwork = aSessiondIdFromNetwork
        Me.UserAppliedSessionName = aUserAppliedSessionName
        Me.mySessionMode = aSessionMode

        Using sqlConn As New IxbeRenConnection(aConnectionString)
            sqlConn.Open()
            Dim aSQLString As String = "SELECT SessionStartTime, UTCOffset, SessionTimeOfDayMode FROM SessionTable WHERE ID='" + aSessionID.ToString + "'"
            Using mySQLCommand As New IxbeRenCommand(aSQLString, sqlConn)
                Using myDataReader As System.Data.Common.DbDataReader = mySQLCommand.ExecuteReader()
                    While myDataReader.Read
                        myUTCOffset = myDataReader.GetDouble(1)
                        mySessionTimeOfDayMode = CType(myDataReader.GetInt32(2), eSessionTimeOfDayMode)
                        If mySessionTimeOfDayMode = eSessionTimeOfDayMode.SessionStartTime Then
                            ' RoundtripKind keeps the kind stored in the text, such as a trailing
                            ' Z, when the start time is parsed.
                            SessionStartTime = Date.Parse(myDataReader.GetString(0), Nothing, System.Globalization.DateTimeStyles.RoundtripKind).GetUnixTimestampMillisecond
                        End If
                    End While
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Row summary for session selection; SessionName holds the user-applied name, and the SQLite
    ''' reader leaves SessionProtocolID empty.
    ''' </summary>
    Public Class SessionSelectionInformationClass

        Public Property SessionID As Guid
        Public Property SessionName As String
        Public Property SessionProtocolID As Guid
        Public Property SessionType As eSessionType
    End Class

    ''' <summary>
    ''' Lists all sessions in an SQLite file. The first connection only probes the file: on failure
    ''' it logs, shows a message box and carries on. Read errors are logged, other failures are
    ''' swallowed, and the method returns whatever rows it collected, possibly none.
    ''' </summary>
    Public Shared Function GetAllSessionsFromDatabase_SQLite(ByVal aFilePath As String) As List(Of SessionSelectionInformationClass)
        Dim theConnectionString As String = "DataSource='" + aFilePath + "';"
        Dim aSQLSelectString As String = "SELECT ID, SessionName, UserAppliedSessionName, SessionType FROM SessionTable"
        Dim theListToReturn As New List(Of SessionSelectionInformationClass)

        Try
            Using theTestConnection = New SqliteConnection(theConnectionString)
                theTestConnection.Open()
            End Using
        Catch ex As Exception
            logger.WarnExt("{AFA3A1A2-C6EC-4108-B454-5B95A8DBB69A}", "Unable to load SQLite database for replay: " + ex.Message)
            MessageBox.Show("Unable to load database for replay")
        End Try

        Try
            Using theSqlConnection As New SqliteConnection(theConnectionString)
                Try
                    theSqlConnection.Open()
                    Using theSQLCommand As New SqliteCommand(aSQLSelectString, theSqlConnection)
                        Using theSQLDataReader = theSQLCommand.ExecuteReader
                            ' Reading once before the Do and again at Loop While visits each row
                            ' once and skips the loop for an empty result.
                            If theSQLDataReader.Read Then
                                Do
                                    ' ID is parsed from its stored text, and SessionType relies on
                                    ' late-bound conversion from the stored value.
                                    theListToReturn.Add(New SessionSelectionInformationClass With {.SessionID = Guid.Parse(theSQLDataReader.GetValue(theSQLDataReader.GetOrdinal("ID"))),
                                                                                                   .SessionName = theSQLDataReader.GetValue(theSQLDataReader.GetOrdinal("UserAppliedSessionName")),
                                                                                                   .SessionProtocolID = Nothing,
                                                                                                   .SessionType = theSQLDataReader.GetValue(theSQLDataReader.GetOrdinal("SessionType"))})


                                Loop While theSQLDataReader.Read
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    logger.Error(ex, "{CD1FA164-A23E-4DF7-9BA6-C443E94C832A}", "Error reading sessions from database")
                End Try
            End Using

        Catch ex As Exception
        End Try
        Return theListToReturn
    End Function

    ''' <summary>
    ''' Returns the cars entered in the session with their drivers, ordered by car ID. The left join
    ''' keeps cars without a driver, whose null driver ID becomes an empty string, and yields one
    ''' row per car and driver, each passed to CarDriverActivateItem.AddDriverToCar together with
    ''' the list being built.
    ''' </summary>
    Public Shared Function GetListOfCarsActiveInSession(aConnectionString As String, aSessionID As Guid) As List(Of CarDriverActivateItem)
        Dim theListToReturn As New List(Of CarDriverActivateItem)
        Using sqlConn As New IxbeRenConnection(aConnectionString)
            sqlConn.Open()


            Dim aSQLString As String = "SELECT CompetitorTable.ID AS CID, CompetitorTable.CategoryID AS CCategoryID, DriverTable.DriverID AS DDriverID, CompetitorTable.Manufacturer as CManufacturer FROM CompetitorTable " +
                                            "LEFT JOIN DriverTable ON (CompetitorTable.ID = DriverTable.CarID AND CompetitorTable.SessionID = DriverTable.SessionID) WHERE CompetitorTable.SessionID='" + aSessionID.ToString + "' ORDER BY ID"
            Using theSqlCommand As New IxbeRenCommand(aSQLString, sqlConn)
            Using myDataReader As System.Data.Common.DbDataReader = theSqlCommand.ExecuteReader()
                If myDataReader.Read Then
                    Do
                        Dim aCarID As String = myDataReader.GetValue(myDataReader.GetOrdinal("CID"))
                        Dim aCategoryID As String = myDataReader.GetValue(myDataReader.GetOrdinal("CCategoryID"))
                        Dim aManufacturer As String = myDataReader.GetValue(myDataReader.GetOrdinal("CManufacturer"))
                        Dim aDriverID = myDataReader.GetValue(myDataReader.GetOrdinal("DDriverID"))
                        Dim aDriverIdGuid As String = ""
                        If Not IsDBNull(aDriverID) Then
                            aDriverIdGuid = CType(aDriverID, String)
                        End If

                        CarDriverActivateItem.AddDriverToCar(aCarID, aCategoryID, aDriverIdGuid, aManufacturer, theListToReturn)
                    Loop While myDataReader.Read
                End If
            End Using
            End Using
        End Using


        Return theListToReturn
    End Function

    ''' <summary>
    ''' Driver IDs for one car in one session; single quotes in the car ID are doubled for the SQL
    ''' literal. A car with no drivers yields one joined row with a null driver, which is skipped,
    ''' so the result is empty.
    ''' </summary>
    Public Shared Function GetListOfDriversActiveInCarInSession(aConnectionString As String, aSessionID As Guid, aCarID As String) As List(Of String)
        Dim theListToReturn As New List(Of String)
        Using sqlConn As New IxbeRenConnection(aConnectionString)
            sqlConn.Open()


            Dim aSQLString As String = "SELECT CompetitorTable.ID AS CID, CompetitorTable.CategoryID AS CCategoryID, DriverTable.DriverID AS DDriverID FROM CompetitorTable " +
                                            "LEFT JOIN DriverTable ON (CompetitorTable.ID = DriverTable.CarID AND CompetitorTable.SessionID = DriverTable.SessionID) WHERE CompetitorTable.SessionID='" + aSessionID.ToString + "' AND CompetitorTable.ID='" + Replace(aCarID, "'", "''") + "' ORDER BY ID"
            Using theSqlCommand As New IxbeRenCommand(aSQLString, sqlConn)
            Using myDataReader As System.Data.Common.DbDataReader = theSqlCommand.ExecuteReader()
                If myDataReader.Read Then
                    Do
                        Dim aDriverID = myDataReader.GetValue(myDataReader.GetOrdinal("DDriverID"))
                        Dim aDriverIdGuid As String = ""
                        If Not IsDBNull(aDriverID) Then
                            aDriverIdGuid = CType(aDriverID, String)
                            theListToReturn.Add(aDriverIdGuid)
                        End If

                    Loop While myDataReader.Read
                End If
            End Using
            End Using
        End Using


        Return theListToReturn
    End Function

    ''' <summary>
    ''' Stored session type as the enum; with no matching row ExecuteScalar gives Nothing, and CInt
    ''' turns that into 0, the enum's zero value.
    ''' </summary>
    Public Shared Function GetSessionTypeFromDatabase(aConnectionString As String, aSessionID As Guid) As eSessionType
        Using sqlConn As New IxbeRenConnection(aConnectionString)
            sqlConn.Open()
            Dim aSQLString As String = "SELECT SessionType FROM SessionTable WHERE ID='" + aSessionID.ToString + "'"
            Using theSQLCommand As New IxbeRenCommand(aSQLString, sqlConn)
                Return CType(CInt(theSQLCommand.ExecuteScalar), eSessionType)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds a track layout for a session: finds the session's TrackID, reads the track row, then
    ''' the sector, point, speed trap, apex, LPRA speed trap and loop lists on the same open
    ''' connection. Without a track row the defaults stand (empty name, one corner, length 1, empty
    ''' pit field); with several rows the last one wins.
    ''' </summary>
    Public Shared Function BuildTrackInfoFromDatabse(aConnectionString As String, aSessionID As Guid) As TrackDefinition
        Dim theTrackDefinition As TrackDefinition
        Using anSQLConnection As New IxbeRenConnection(aConnectionString)
            anSQLConnection.Open()
            Dim theTrackID As String = ""
            Dim aSQLString As String = "SELECT TrackID FROM SessionTable WHERE ID='" + aSessionID.ToString + "'"
            Using theSQLCommand As New IxbeRenCommand(aSQLString, anSQLConnection)
                theTrackID = theSQLCommand.ExecuteScalar()
            End Using
            ' The ID is escaped once here and reused in every later query, including those inside
            ' the helper functions.
            If theTrackID.Contains("'") Then
                theTrackID = theTrackID.Replace("'", "''")
            End If

            aSQLString = "SELECT TrackName, NumberOfCorners, TrackLength, PitStartFinish FROM TrackTable WHERE TrackID='" + theTrackID + "'"
            Using theSQLCommand As New IxbeRenCommand(aSQLString, anSQLConnection)
                Dim theTrackName As String = ""
                Dim theNumberOfCorners As Integer = 1
                Dim theTrackLength As Double = 1
                Dim thePitStartFinish As String = ""
                Using reader As DbDataReader = theSQLCommand.ExecuteReader
                    If reader.Read Then
                        Do
                            theTrackName = reader.GetValue(reader.GetOrdinal("TrackName"))
                            theNumberOfCorners = reader.GetValue(reader.GetOrdinal("NumberOfCorners"))
                            theTrackLength = reader.GetValue(reader.GetOrdinal("TrackLength"))
                            thePitStartFinish = reader.GetValue(reader.GetOrdinal("PitStartFinish"))
                        Loop While reader.Read
                    End If
                End Using
                Dim theSectorList = GetSectorInfoList(TrackDefinition.SectorType.Sector, anSQLConnection, theTrackID)
                Dim thePointList = GetSectorInfoList(TrackDefinition.SectorType.Point, anSQLConnection, theTrackID)
                Dim theSpeedTrapList = GetSectorInfoList(TrackDefinition.SectorType.SpeedTrap, anSQLConnection, theTrackID)
                Dim theApexList = GetSectorInfoList(TrackDefinition.SectorType.Apex, anSQLConnection, theTrackID)

                Dim theLPRasedSpeedTrapList = GetSpeedTrapInfoList(TrackDefinition.SectorType.LPRASpeedTrap, anSQLConnection, theTrackID)
                Dim theLoopList = GetLoopInfoList(TrackDefinition.eLoopType.ALL_LOOPS, anSQLConnection, theTrackID)

                theTrackDefinition = New TrackDefinition(theSectorList, thePointList, theSpeedTrapList, theLPRasedSpeedTrapList, theApexList, theLoopList, theTrackName, theTrackLength, theNumberOfCorners, thePitStartFinish, False)
            End Using
            anSQLConnection.Close()
        End Using
        Return theTrackDefinition
    End Function

    Private Shared Function GetSectorInfoList(aSectorType As TrackDefinition.SectorType, anSQLConnection As IxbeRenConnection, aTrackID As String) As List(Of SectorInfo)
        Dim returnList As New List(Of SectorInfo)
        ' CStr on an enum yields its numeric value, which is compared with the stored SectorType;
        ' rows come back in SectorIndex order.
        Dim aSQLString As String = "SELECT SectorName, SectorLength, SectorStartTimeline, SectorEndTimeline, BlockBestOnInLap, BlockBestOnOutLap FROM TrackSectorTable WHERE TrackID='" + aTrackID + "' AND SectorType = " + CStr(aSectorType) + " ORDER BY SectorIndex ASC"
        Using theSQLCommand As New IxbeRenCommand(aSQLString, anSQLConnection)
            Using dataReader = theSQLCommand.ExecuteReader
                If dataReader.Read Then
                    Do
                        returnList.Add(New SectorInfo(dataReader.GetValue(dataReader.GetOrdinal("SectorName")), dataReader.GetValue(dataReader.GetOrdinal("SectorStartTimeline")), dataReader.GetValue(dataReader.GetOrdinal("SectorEndTimeline")), dataReader.GetValue(dataReader.GetOrdinal("SectorLength")), dataReader.GetValue(dataReader.GetOrdinal("BlockBestOnInLap")), dataReader.GetValue(dataReader.GetOrdinal("BlockBestOnOutLap"))))
                    Loop While dataReader.Read
                End If
            End Using
        End Using
        Return returnList
    End Function

    ''' <summary>
    ''' Rebuilds all stored flag segments of a session, earliest first; the stored ID is assigned
    ''' after construction so each record keeps its row's identity.
    ''' </summary>
    Public Shared Function BuildTrackStatusRecordsFromDb(aConnectionString As String, sessionId As Guid) As List(Of CurrentTrackStatusRecord)
        Dim returnList As New List(Of CurrentTrackStatusRecord)
        Dim aSQLString As String = "SELECT ID, StartTime, EndTime, Location, TrackStatus, StartLap, EndLap FROM YellowFlagSegmentsTable WHERE YellowFlagSegmentsTable.SessionID='" + sessionId.ToString + "' ORDER BY StartTime ASC"
        Using anSQLConnection As New IxbeRenConnection(aConnectionString)
            anSQLConnection.Open()
            Using theSQLCommand As New IxbeRenCommand(aSQLString, anSQLConnection)
                Using dataReader = theSQLCommand.ExecuteReader
                    If dataReader.Read Then
                        Do
                            Dim newRecord As New CurrentTrackStatusRecord(dataReader.GetValue(dataReader.GetOrdinal("TrackStatus")), dataReader.GetValue(dataReader.GetOrdinal("StartTime")), dataReader.GetValue(dataReader.GetOrdinal("EndTime")), dataReader.GetValue(dataReader.GetOrdinal("StartLap")), dataReader.GetValue(dataReader.GetOrdinal("EndLap")))
                            newRecord.ID = Guid.Parse(dataReader.GetValue(dataReader.GetOrdinal("ID")))
                            returnList.Add(newRecord)
                        Loop While dataReader.Read
                    End If
                End Using
            End Using
        End Using
        Return returnList
    End Function

    Private Shared Function GetLoopInfoList(aLoopType As TrackDefinition.eLoopType, anSQLConnection As IxbeRenConnection, aTrackID As String) As List(Of LoopInfo)
        Dim returnList As New List(Of LoopInfo)
        ' ALL_LOOPS adds no type filter, so every loop of the track is returned, ordered by
        ' LoopIndex.
        Dim theLoopTypeString As String = "WHERE TrackID='" + aTrackID + "'"
        If aLoopType <> TrackDefinition.eLoopType.ALL_LOOPS Then
            theLoopTypeString += " AND LoopType = " + CStr(aLoopType)
        End If
        Dim aSQLString As String = "SELECT LoopName, LoopIndex, LoopType FROM TrackLoopTable " + theLoopTypeString + "ORDER BY LoopIndex ASC"
        Using theSQLCommand As New IxbeRenCommand(aSQLString, anSQLConnection)
            Using dataReader = theSQLCommand.ExecuteReader
                If dataReader.Read Then
                    Do
                        returnList.Add(New LoopInfo(dataReader.GetValue(dataReader.GetOrdinal("LoopName")), -1.0R, dataReader.GetValue(dataReader.GetOrdinal("LoopIndex")), dataReader.GetValue(dataReader.GetOrdinal("LoopType"))))
                    Loop While dataReader.Read
                End If
            End Using
        End Using
        Return returnList
    End Function

    Private Shared Function GetSpeedTrapInfoList(aSectorType As TrackDefinition.SectorType, anSQLConnection As IxbeRenConnection, aTrackID As String) As List(Of SpeedTrapInfo)
        Dim returnList As New List(Of SpeedTrapInfo)
        ' No ORDER BY, so speed traps come back in whatever order the database returns them.
        Dim aSQLString As String = "SELECT SectorName, SectorIndex FROM TrackSectorTable WHERE TrackID='" + aTrackID + "' AND SectorType = " + CStr(aSectorType) + " "
        Using theSQLCommand As New IxbeRenCommand(aSQLString, anSQLConnection)
            Using dataReader = theSQLCommand.ExecuteReader
                If dataReader.Read Then
                    Do
                        returnList.Add(New SpeedTrapInfo(dataReader.GetValue(dataReader.GetOrdinal("SectorName")), dataReader.GetValue(dataReader.GetOrdinal("SectorIndex"))))
                    Loop While dataReader.Read
                End If
            End Using
        End Using
        Return returnList
    End Function


End Class
