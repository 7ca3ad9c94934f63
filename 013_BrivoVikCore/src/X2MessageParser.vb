' Replays an X2 timing export into timing messages. The constructor takes a JSON configuration and
' a session start time from the connection options, and ParseFile turns each line of a
' comma-separated file into messages. Every line with a readable time yields a heartbeat plus
' competitor and driver messages, followed by a sector crossing, a pit entry or exit, or a lap
' crossing depending on the gate. GetInitializationMessages and ParseFile both read the
' configuration loaded by the constructor. FastForwardToBeginningOfSession finds the first
' crossing in a parsed list.
Imports NLog
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
<TSMessageParserAttribute("{39E2AAA6-0969-456C-AFF7-C80BDFF676DC}", "X2 Server", "1.0.0")>
Public Class X2MessageParser
    Implements IMessageParser, ITextReplayTSMessageParser
    Private Shared logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Starts as an empty definition, which stays in place when no config path is given or reading
    ''' the file throws.
    ''' </summary>
    Private myX2Config As New X2ConfigDefinition2
    ''' <summary>
    ''' Stays at DateTime's default when the option is missing or does not match the format, because
    ''' TryParseExact writes the default value on failure.
    ''' </summary>
    Private mySessionStartTime As DateTime
    Private myConfigFilePath As String
    Public Sub New(anOptions As CommunicationInterfaceOptions)
        Try
            If Not anOptions Is Nothing Then
                If anOptions.AdditionalConnectionInformation.ContainsKey("X2 Config File Path") Then
                    myConfigFilePath = anOptions.AdditionalConnectionInformation("X2 Config File Path")
                    Dim FileContents As String = System.IO.File.ReadAllText(myConfigFilePath)
                    myX2Config = Newtonsoft.Json.JsonConvert.DeserializeObject(Of X2ConfigDefinition2)(FileContents)

                End If
                ' The value must follow yyyy-MM-dd HH:mm:ss exactly and is read as local time.
                If anOptions.AdditionalConnectionInformation.ContainsKey("Session Start Time") Then DateTime.TryParseExact(anOptions.AdditionalConnectionInformation("Session Start Time"), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, mySessionStartTime)
            End If
        Catch ex As Exception
            ' A failure here is logged and construction still completes, keeping whatever config
            ' and start time were set up to that point.
            logger.Error(ex, "{0BE050C5-6B38-44C5-89AA-0FC029BCB77F}", "Error processing the CommunicationInterfaceOptions")
        End Try
    End Sub
    Public Function ParseFile(aFilePath As String) As Messages.BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        Dim AllLines() As String = System.IO.File.ReadAllLines(aFilePath)
        Dim aMessages As New List(Of Messages.BaseTimingMessage)
        ' We send a session information message
        aMessages.Add(New Messages.SessionInfoMessage("X2 Replay", "X2 Replay", eSessionType.Unknown, Me, Date.Now))
        For Each aLine As String In AllLines
            ' BackTime and Gate are important
            Dim aLineFields() As String = aLine.Split(",")
            Dim aBackTime As String = aLineFields(0).Trim.Trim(Chr(34))
            Dim aCarID As String = aLineFields(1).Trim.Trim(Chr(34))
            Dim aGate As String = aLineFields(5).Trim.Trim(Chr(34))
            Dim anOriginalGate As String = aGate
            ' In-pit start/finish gates are treated as the main start/finish line, while the
            ' original gate is kept so the lap can be flagged as a pit-out lap further down.
            If myX2Config.InPitStartFinishLines.Contains(aGate) Then aGate = myX2Config.StartFinishLines(0)
            Dim aTimeOfTheDay As DateTime
            ' The back time is joined to the session start's date and must match H:mm:ss.fff; a
            ' line that fails to parse produces no messages at all.
            If DateTime.TryParseExact(mySessionStartTime.ToString("yyyy-MM-dd") & " " & aBackTime, "yyyy-MM-dd H:mm:ss.fff", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, aTimeOfTheDay) Then
                ' A time of day more than two hours before the start belongs to the next day (past
                ' midnight); a crossing shortly before the start keeps a negative session time.
                If (mySessionStartTime - aTimeOfTheDay).TotalHours > 2 Then aTimeOfTheDay = aTimeOfTheDay.AddDays(1)
                ' With a start at 14:00:00, a back time of 0:30:00.000 falls 13.5 h before the
                ' start, moves to the next day and gives 37800 s. A back time of 13:59:00.000
                ' stays on the same day and gives -60 s.
                Dim SessionTime As Double = (aTimeOfTheDay - mySessionStartTime).TotalSeconds
                ' Relative time is the number of seconds since midnight of the adjusted time, for
                ' example 1800 for 0:30:00.000.
                Dim RelativTime As Double = aTimeOfTheDay.TimeOfDay.TotalSeconds
                ' We send  a HeartbeatMessage
                aMessages.Add(New HeartbeatMessage(eTrackStatus.None, -1, -1, SessionTime, -1))
                ' In case we have an LC class generated transponder ID, we need to deal with that
                Dim aDefinedCarDefinition As CarDefinition = myX2Config.ManualCarDefinitions.FirstOrDefault(Function(x) x.TransponderIDs.Contains(aCarID))
                If Not aDefinedCarDefinition Is Nothing Then aCarID = aDefinedCarDefinition.HHCarID
                ' First we create and send a dummy Competitor and DriverMessage to register the car
                Dim aCompetitorMessage As New Messages.CompetitorMessage(aCarID, aCarID, 1, 0, "Unknown", "", "")
                Dim aDriverMessage As New Messages.DriverMessage("", "Unknown", aCarID, True)
                aMessages.Add(aCompetitorMessage)
                aMessages.Add(aDriverMessage)
                ' We configure a SectorCrossingMessage for the relevant sector
                If Not myX2Config.Sectors.FirstOrDefault(Function(x) x.EndTimeLine = aGate) Is Nothing Then
                    Dim aSectorCrossingMessage As New Messages.AdvSectorTimeLineCrossing(aCarID, aGate, RelativTime, -1, myX2Config.StartFinishLines.Contains(aGate), SessionTime, False)
                    aMessages.Add(aSectorCrossingMessage)
                End If
                ' Now we are configuring the PitIn/PitOutMessages
                If myX2Config.PitInTimeLines.Contains(aGate) Then
                    Dim aPitInMessage As New PitInMessage(aCarID, SessionTime, RelativTime)
                    aMessages.Add(aPitInMessage)
                ElseIf myX2Config.PitOutTimeLines.Contains(aGate) Then
                    Dim aPitOutMessage As New PitOutMessage(aCarID, SessionTime, -1, RelativTime)
                    aMessages.Add(aPitOutMessage)
                End If
                ' Finally we emit a BasicTimeCrossingMessage in case we crossed the Finish line (including open lap)
                If aGate = myX2Config.StartFinishLines(0) Then
                    ' Only a crossing that arrived through the first in-pit start/finish line
                    ' counts as a pit-out lap.
                    Dim aIsPitOutLap As Boolean = If(myX2Config.InPitStartFinishLines.Any() AndAlso anOriginalGate = myX2Config.InPitStartFinishLines(0), True, False)
                    Dim aLapCrossingMessage As New BasicTimeCrossingMessage(aCarID, Double.MaxValue, SessionTime, aIsPitOutLap, False)
                    aMessages.Add(aLapCrossingMessage)
                End If
            End If
        Next
        Return aMessages.ToArray
    End Function

    Public Function GetInitializationMessages() As Messages.BaseTimingMessage() Implements ITextReplayTSMessageParser.GetInitializationMessages
        ' The heartbeat carries -1 in every numeric slot and is followed by the track built from
        ' the same configuration.
        Return {New HeartbeatMessage(eTrackStatus.None, -1, -1, -1, -1), GetTrackMessage(myX2Config)}
    End Function

    ''' <summary>
    ''' Returns the index of the first lap, sector or speed trap crossing, or the list's count when
    ''' there is none. A null list throws inside the Try and yields 0.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements ITextReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim i As Integer = 0
        Try
            While i < aRawMessageList.Count AndAlso Not (TypeOf aRawMessageList(i) Is BasicTimeCrossingMessage Or TypeOf aRawMessageList(i) Is AdvSectorTimeLineCrossing Or TypeOf aRawMessageList(i) Is SpeedTrapCrossingMessage)
                i += 1
            End While
        Catch ex As Exception
        End Try
        Return i
    End Function
End Class
