Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataContainers
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard.Extensions

''' <summary>
''' Parser for the Al Kamel feed, where fields are separated by ';' and messages end with '#'. Each
''' tag maps to zero or more timing messages, and almost every path returns the raw text first.
''' </summary>
<TSMessageParserAttribute("{FD0A53E3-4200-475C-AE60-879CA4B9FCF8}", "Old Al Kamel", "1.0.0")>
Public Class AlKamelStandardProtocol
    Implements ISocketTSMessageParser, IDatabaseReplayTSMessageParser, ISetSessionStartTimeMessageParser

    Protected myCategoryAlias As New CategoryAlias
    ''' <summary>
    ''' Starts empty, so the first $ST with any non-empty session name clears both pit lists.
    ''' </summary>
    Private myLastSessionName As String = "" 'Need to establish if the session is the same as the previous

    ''' <summary>
    ''' Same GUID as the class attribute; keep the two in step.
    ''' </summary>
    Protected Overridable Property PROTOCOL_ID As Guid = Guid.Parse("{FD0A53E3-4200-475C-AE60-879CA4B9FCF8}")

    Protected Sub ResetCategoryAlias()
        myCategoryAlias.ResetDictionary()
    End Sub

    'Variables to hold Pit In information
    Protected myListOfPitCrossingCars As New List(Of String)
    ''' <summary>
    ''' Last accepted pit-in session time per car, in seconds. It is used to drop $IN messages that
    ''' arrive out of order.
    ''' </summary>
    Private myListOfPitInTimes As New List(Of PitInTime)
    Private Class PitInTime
        Public Property CarID As String
        Public Property InTime As Double
        Public Sub New(aCarID As String, anInTime As Double)
            Me.CarID = aCarID
            Me.InTime = anInTime
        End Sub
    End Class
    ''' <summary>
    ''' Maps a car ID to its driver last names. Position i holds driver number i + 1 as sent in $CH
    ''' and $OUT. Filled by $PI; the lists only grow.
    ''' </summary>
    Protected myDriverIndexNameCorrelation As New Dictionary(Of String, List(Of String))
    Private mySessionStartTime As Date
    ''' <summary>
    ''' Double.MaxValue until a start time is parsed from $ST or set through UpdateSessionStartTime.
    ''' </summary>
    Private mySessionStartTimestamp As Double = Double.MaxValue

    Protected ReadOnly Property SessionStartTimeStamp As Double
        Get
            Return mySessionStartTimestamp
        End Get
    End Property

    Public Function GetSessionStartTime() As Date Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        mySessionStartTime = aNewTime
        ' Keeps the timestamp in step with the date, because SessionStartTimeStamp reads only the
        ' timestamp.
        mySessionStartTimestamp = mySessionStartTime.GetUnixTimestampMillisecond
    End Sub
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        ' Same layout as the millisecond form accepted from $ST.
        Return "dd/MM/yyyy HH:mm:ss.fff"
    End Function

    ''' <summary>
    ''' Puts mixed-case words first and all-uppercase words after, keeping the order within each
    ''' group. "SMITH John" becomes "John SMITH", and "John SMITH" comes back unchanged. Words with
    ''' no letters, such as digits, count as uppercase. An empty or blank name returns an empty
    ''' string, which $PI relies on to skip unused driver slots.
    ''' </summary>
    Private Function GetFlippedDriverName(aName As String) As String
        ''Need to check the format of the driver name to see whether it is Al Kamel format and flip it back around
        ''names appear to come through as FIRSTNAME LASTNAME
        Dim aNameArray() = aName.Trim.Split(" ")
        Dim aFirstNameList As New List(Of String)
        Dim aLastNameList As New List(Of String)
        For Each aSubComponent In aNameArray
            If aSubComponent.ToUpper.Trim = aSubComponent.Trim Then
                aFirstNameList.Add(aSubComponent)
            Else
                aLastNameList.Add(aSubComponent)
            End If
        Next
        'Now we have the names separated we can reassignthem in the correct order, first all the lastnames and then the firstnames
        Dim aReturnName As String = ""
        For Each lst In aLastNameList
            aReturnName += lst & " "
        Next
        For Each lst In aFirstNameList
            aReturnName += lst & " "
        Next
        Return aReturnName.Trim
    End Function

    ''' <summary>
    ''' Three 1000-unit sectors, 3000 in total. The line IDs "1", "2" and "3" are the ones the $I1,
    ''' $I2 and $CH crossings report, and "Speed1" is the trap name used by $CL and $VI, so both
    ''' sides must change together.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        'Lets add a track
        Dim aS1 As New SectorInfo("S1", "3", "1", 1000.0, False, True)
        Dim aS2 As New SectorInfo("S2", "1", "2", 1000.0, False, False)
        Dim aS3 As New SectorInfo("S3", "2", "3", 1000, True, False)
        Dim aSectorList As New List(Of SectorInfo)
        aSectorList.Add(aS1)
        aSectorList.Add(aS2)
        aSectorList.Add(aS3)
        'Speed Traps
        Dim aSpeedTrapList As New List(Of SectorInfo)
        Dim aSpeedTrapList2 As New List(Of SectorInfo)
        Dim AdvSpeedTraplist As New List(Of SpeedTrapInfo)
        Dim aST1 As New SpeedTrapInfo("Speed1", 0)
        AdvSpeedTraplist.Add(aST1)

        Return New AdvTrackInformationMessage(aSectorList, aSpeedTrapList, aSpeedTrapList2, AdvSpeedTraplist, New List(Of SectorInfo), "Default LMS Track",
                                           3000, 3, "3", False)
    End Function

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer
    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer

    ''' <summary>
    ''' Call this only with positive session times in seconds. It shifts the last sample into the
    ''' penultimate slot and stamps the new one with the local clock, counted in seconds from the
    ''' start of the month (day of month times 86400, plus the time of day).
    ''' </summary>
    Protected Sub UpdateSessionTimeCorrelation(aSessionTime As Double)
        'Here we update out lists for corelating to time of day.
        myPenultimateSessionTime = myLastSessionTime
        myLastSessionTime = aSessionTime
        myPenultimateTimeOfDay = myLastTimeOfDay
        Dim aDateTimeNow As DateTime = Date.Now
        myLastTimeOfDay = aDateTimeNow.Day * 86400 + aDateTimeNow.Hour * 3600 + aDateTimeNow.Minute * 60 + aDateTimeNow.Second +
            aDateTimeNow.Millisecond / 1000.0
    End Sub

    ''' <summary>
    ''' A value of -1 means no sample yet; GetSessionTime tests for it.
    ''' </summary>
    Private myPenultimateSessionTime As Double = -1
    Private myPenultimateTimeOfDay As Double = -1
    Private myLastSessionTime As Double = -1
    Private myLastTimeOfDay As Double = -1
    ''' <summary>
    ''' Filled only while myRaceIsFinished is set. A car listed here produces no output at all for
    ''' later $IN messages.
    ''' </summary>
    Private myCarsThatCrossedChequeredFlag As New List(Of String)
    ''' <summary>
    ''' Set by the "chequered flag" race control text. A $ST with a new session name clears it.
    ''' </summary>
    Private myRaceIsFinished As Boolean = False

    Protected Function GetSessionTime() As Double
        'Here we basically estimate a session time by using the last two recorded entries
        'for the session time and the time of day on the Windows document.
        'There is an assumption here that there is a linear relationship between the
        'Session time and the time of day as is the case for most sessions.

        If myPenultimateTimeOfDay = -1 AndAlso myLastTimeOfDay = -1 Then
            'This is quite an ASSUMPTION but effectively we assum that the session starts at T=0
            Return 0
        End If

        If myPenultimateTimeOfDay = -1 Then
            'Then we assume that the last time is time 0. If we have not yet had 2 recorded time crossings
            Return myLastSessionTime
        End If

        If myLastTimeOfDay = myPenultimateTimeOfDay Then Return myLastSessionTime 'This avoids a divide by zero in if for some reason the two times are iudentical.

        'Create an interpolated estimate if the sesion time based upon the current time of day
        Dim aDateTimeNow As DateTime = Date.Now
        Dim aCurrentTimeOfDay As Double = aDateTimeNow.Day * 86400 + aDateTimeNow.Hour * 3600 + aDateTimeNow.Minute * 60 + aDateTimeNow.Second +
            aDateTimeNow.Millisecond / 1000.0
        ' Linear interpolation from the last two samples, which carries on past the newer one.
        ' Example: session 100 s at clock 1000 s and 110 s at clock 1010 s; at clock 1015 s this
        ' returns 100 + 10 * (15 / 10) = 115 s.
        Return myPenultimateSessionTime + (myLastSessionTime - myPenultimateSessionTime) * ((aCurrentTimeOfDay - myPenultimateTimeOfDay) / (myLastTimeOfDay - myPenultimateTimeOfDay))
    End Function

    ''' <summary>
    ''' The check is strictly greater, so a repeated time is rejected too. A car seen for the first
    ''' time starts at 0, so any positive time passes.
    ''' </summary>
    Private Function IsPitInTimeValid(aCarID As String, anInTime As Double) As Boolean
        'Here we check whether the new pitin time is greater than the existing, if it is not then it is a message out of sequence and hence we discard it.
        Dim aPitInTime As PitInTime = GetCarForPitInTime(aCarID)
        If anInTime > aPitInTime.InTime Then Return True
        Return False
    End Function

    Private Sub UpdatePitInTime(aCarID As String, anInTime As Double)
        Dim aPitInTime As PitInTime = GetCarForPitInTime(aCarID)
        aPitInTime.InTime = anInTime
    End Sub

    ''' <summary>
    ''' Looking up an unknown car registers it with a time of 0.
    ''' </summary>
    Private Function GetCarForPitInTime(aCarID As String) As PitInTime
        For Each aCar In myListOfPitInTimes
            If aCar.CarID = aCarID Then Return aCar
        Next
        'If we get to here then we must not have found the cariD so create a new one.
        Dim aReturnCar As New PitInTime(aCarID, 0)
        myListOfPitInTimes.Add(aReturnCar)
        Return aReturnCar
    End Function


    ''' <summary>
    ''' Splits on '#' and parses each piece on its own. A piece that throws, for example because it
    ''' has fewer fields than its tag reads, is dropped and the rest still go through. The empty
    ''' piece after the last '#' yields Nothing.
    ''' </summary>
    Public Function ProcessStream(aStreamData As String, aSocketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream, IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Dim aMessageArray() = aStreamData.Split("#".ToString, StringSplitOptions.None)
        Dim aProcessedMessageList As New List(Of BaseTimingMessage)
        For aMessageLoop = 0 To aMessageArray.Count - 1
            'There will be an empty one at the end
            Dim aProcessArray() As BaseTimingMessage
            Try
                aProcessArray = ProcessSingleRawMessage(aMessageArray(aMessageLoop).Trim, aSocketID)
            Catch ex As Exception
                aProcessArray = Nothing
            End Try
            If aProcessArray IsNot Nothing Then
                aProcessedMessageList.AddRange(aProcessArray)
            End If
        Next
        Return aProcessedMessageList.ToArray
    End Function

    ''' <summary>
    ''' anArray is the raw string split on ';', with the tag in element 0. Field positions are fixed
    ''' per tag, and reading past the end throws, so ProcessStream drops the message.
    ''' </summary>
    Protected Overridable Function ProcessSplitMessageString(aRawString As String,
                                                             aSocketID As String,
                                                             anArray() As String) As BaseTimingMessage()
        Select Case anArray(0)
            Case "$ST"
                'Return a session message and a raw text message
                Dim aRawMessage As New RawTextMessage(DateTime.Now, aRawString, aSocketID)
                'To determine whether this is a new session as a new session we take a look at what the session was before and compare it to this
                Dim aNewEvent As New EventMessage(anArray(2).Trim, aRawMessage.MessageTime)
                Dim aDescription As String = anArray(3).Trim
                Dim aSessionName As String = anArray(4).Trim

                'Check for the session name
                If aSessionName <> myLastSessionName Then
                    'Then we reset the PitInList as we are assumign that no car can be in pits before a race or qualifying session. This is quite an assumption.
                    myListOfPitInTimes.Clear()
                    myListOfPitCrossingCars.Clear()
                    myCarsThatCrossedChequeredFlag.Clear()
                    myRaceIsFinished = False
                End If
                myLastSessionName = aSessionName

                Dim aSessionMessage As SessionInfoMessage
                Dim aSessionTypeString As String = anArray(7)
                Dim aSessionType As Integer
                If Integer.TryParse(aSessionTypeString, aSessionType) Then
                    'if the session type is 1 then the session type is PRACTICE
                    If aSessionType = 1 Then
                        'Then we assume that this is the first session 
                        aSessionMessage = New SessionInfoMessage(aDescription, aSessionName, eSessionType.Practice, Me, aRawMessage.MessageTime)
                    ElseIf aSessionType = 2 Then
                        'Then this is a qualifying session
                        aSessionMessage = New SessionInfoMessage(aDescription, aSessionName, eSessionType.Qualify, Me, aRawMessage.MessageTime)
                    Else
                        'Then we can determine that this is therefore a race
                        aSessionMessage = New SessionInfoMessage(aDescription, aSessionName, eSessionType.Race, Me, aRawMessage.MessageTime)
                    End If
                Else
                    'We cannot parse the session type so we assume that this must be a race
                    aSessionMessage = New SessionInfoMessage(aDescription, aSessionName, eSessionType.Race, Me, aRawMessage.MessageTime)
                End If
                'Now assign the classification start time
                Dim aDateString As String = anArray(5).Trim
                Dim aTimeString As String = anArray(6).Trim
                Dim aDateTime As String = aDateString & " " & aTimeString

                Dim aDateTimeValue As Date
                ' The date and time are read as UTC, first in whole seconds and then with
                ' milliseconds. If neither form parses, the previous start time is kept.
                If Date.TryParseExact(aDateTime, "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, aDateTimeValue) = True Then
                    mySessionStartTime = aDateTimeValue
                    mySessionStartTimestamp = mySessionStartTime.GetUnixTimestampMillisecond
                ElseIf Date.TryParseExact(aDateTime, "dd/MM/yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, aDateTimeValue) = True Then
                    mySessionStartTime = aDateTimeValue
                    mySessionStartTimestamp = mySessionStartTime.GetUnixTimestampMillisecond
                End If

                Return {aRawMessage,
                        aNewEvent,
                        aSessionMessage}
            ' Field layout: 2 car ID, 3 and 4 numbers, 5 first driver, 6 to 8 further drivers, 10
            ' category. At least 11 fields are needed.
            Case "$PI"
                'Now new driver information is available so now create the driver. It is possible that a clearer differentiation of classes will need to be managed at a
                'later date. For navre we work on the basis that ther eis only one class
                Dim aCarID As String = anArray(2).Trim
                Dim aradioNumber As String = anArray(3).Trim
                Dim aNumber As String = anArray(4).Trim
                Dim aCategory As String = anArray(10).Trim
                Dim aClassKey As String = myCategoryAlias.GetCategoryDescription(aCategory, aCategory)

                Dim aListOfDrivers As New List(Of DriverMessage)
                'The driver names come through in a 2 byte format so we must unscramble the name to make it useful
                'On the sevrer if the name comes in FIRSTNAME then LASTNAME, we asume that the first name is any word with mixed upper and lower case, and
                'all remaining words are only uppercase. If they are in the order identified then it is possible that multiple names could be ENTIRELY uppercase
                'hence a significant issue. For this reason there isa  necessity to flip the name over
                'The names are combined into a single string

                Dim aDriverNameInCorrectFormat As String = GetFlippedDriverName(anArray(5).Trim)
                Dim aDriverName As String = aDriverNameInCorrectFormat

                'Check the names that have arrived on the server side against the names that have arrived through in the driver update message
                Dim aCorellatedNames As List(Of String) = Nothing
                If myDriverIndexNameCorrelation.TryGetValue(aCarID, aCorellatedNames) = False Then
                    aCorellatedNames = New List(Of String)
                    myDriverIndexNameCorrelation.Add(aCarID, aCorellatedNames)
                End If
                'We add an empty value as the existence of the first value shows that a driver is at this location on the grid
                'This makes sure at least one exists even if this is an accidental first.
                aListOfDrivers.Add(New DriverMessage("", aDriverName, aCarID, False))
                ' A blank slot is skipped, so later names move up one position, both here and in
                ' the correlation below.
                For nameLoop = 0 To 2
                    Dim aNextDriverSingleName As String = anArray(6 + nameLoop).Trim
                    Dim aNextDriverInCorrectFormat As String = GetFlippedDriverName(aNextDriverSingleName)
                    If aNextDriverInCorrectFormat <> "" Then
                        aListOfDrivers.Add(New DriverMessage("", aNextDriverInCorrectFormat, aCarID, False))
                    End If
                Next

                'Add new drivers to the database so that we have a reference of the last name for each driver.
                While aCorellatedNames.Count < aListOfDrivers.Count
                    aCorellatedNames.Add("")
                    'Then add an empty entry to this list as we dont know at wich point a new driver has crashed or changed and the index on the Timing Message might change on the LMS
                End While
                'Now that we have added the drivers in with no name since the listing is the same each driver produces the name
                For aFamilyLoop = 0 To aListOfDrivers.Count - 1
                    aCorellatedNames(aFamilyLoop) = aListOfDrivers(aFamilyLoop).LastName
                Next
                Dim aCompetitor As New CompetitorMessage(aCarID, aCarID, aCarID, 0, aClassKey, aradioNumber, aNumber) 'Will not assign an index to the 
                Dim aClassInformation As New ClassInformationMessage(aClassKey, aClassKey)
                ' Layout is raw text, class, competitor, then the drivers from index 3 on.
                Dim aMessageArray(aListOfDrivers.Count + 2) As BaseTimingMessage
                aMessageArray(0) = New RawTextMessage(DateTime.Now, aRawString, aSocketID)
                aMessageArray(1) = aClassInformation
                aMessageArray(2) = aCompetitor
                For aDriverLoop = 0 To aListOfDrivers.Count - 1
                    aMessageArray(aDriverLoop + 3) = aListOfDrivers(aDriverLoop)
                Next
                Return aMessageArray
            ' Field layout: 1 car, 2 lap, 5 session time, 8 lap time, 9 to 11 sector times, 12 lap
            ' reference, 13 to 15 sector references, 16 and 17 top speed. Times arrive in
            ' milliseconds and are divided by 1000.
            Case "$CL"
                'Classification update with the lap, sector and top speed results of a car
                Dim aMessageList As New List(Of BaseTimingMessage)
                aMessageList.Add(New RawTextMessage(DateTime.Now, aRawString, aSocketID))
                Dim aCarID As String = anArray(1).Trim
                Dim aLapNumber As Integer
                Dim aLapTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(8))
                Dim aReferenceTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(12))
                Dim aLapSessionTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(5))
                If Integer.TryParse(anArray(2), aLapNumber) And Not Double.IsNaN(aLapTime) And Not Double.IsNaN(aReferenceTime) And Not Double.IsNaN(aLapSessionTime) Then
                    aReferenceTime /= 1000
                    ' Reference times of 3400 s or more are not reported. For example, 3,500,000
                    ' ms becomes 3500 s and the lap result is skipped.
                    If aReferenceTime < 3400 Then
                        aMessageList.Add(New LaptimeResultsUpdateMessage(aCarID, aLapNumber, aLapTime / 1000, aReferenceTime, -1, aLapSessionTime / 1000))
                    End If
                End If
                For aSectorLoop = 0 To 2
                    Dim aSectorTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(9 + aSectorLoop))
                    Dim aSectorReferenceTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(13 + aSectorLoop))
                    If Not Double.IsNaN(aSectorTime) And Not Double.IsNaN(aSectorReferenceTime) Then
                        aSectorReferenceTime /= 1000
                        If aSectorReferenceTime < 3400 Then
                            aMessageList.Add(New SectorTimeResultsUpdateMessage(aCarID, "S" & (aSectorLoop + 1), aSectorTime / 1000, aSectorReferenceTime, -1, -1.0))
                        End If
                    End If
                Next
                Dim aTopSpeed As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(16))
                Dim aTopSpeedValue As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(17))
                If Not Double.IsNaN(aTopSpeed) And Not Double.IsNaN(aTopSpeedValue) Then
                    ' Top speed values are passed on without scaling.
                    aMessageList.Add(New TopSpeedResultsUpdateMessage(aCarID, "Speed1", aTopSpeed, aTopSpeedValue, -1))
                End If
                If aMessageList.Count > 0 Then Return aMessageList.ToArray Else Return Nothing
            Case "$FC"
                Return {New RawTextMessage(DateTime.Now, aRawString, aSocketID)}
            ' Intermediate 1 crossing. Field layout: 2 lap, 3 session time in ms, 5 sector time in
            ' ms. The lap message carries the lap field minus one and -1 for every time.
            Case "$I1"
                Dim aCarID As String = anArray(1).Trim
                Dim aSessionTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(3).Trim)
                Dim aMessageList As New List(Of BaseTimingMessage)
                aMessageList.Add(New RawTextMessage(DateTime.Now, aRawString, aSocketID))

                Dim aHBMessage As HeartbeatMessage = Nothing
                Dim aTSTimeLineCrossing As AdvSectorTimeLineCrossing = Nothing
                Dim aLapMessage As BaseTimingMessage = Nothing
                If Not Double.IsNaN(aSessionTime) Then
                    aHBMessage = New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, aSessionTime / 1000, -1.0)
                    Dim aSectorTimeCrossingDouble As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(5).Trim)
                    If Not Double.IsNaN(aSectorTimeCrossingDouble) Then
                        aTSTimeLineCrossing = New AdvSectorTimeLineCrossing(aCarID, "1", aSessionTime / 1000, aSectorTimeCrossingDouble / 1000, False, aSessionTime / 1000, False)
                    End If
                    ' Only positive times feed the correlation, so a zero session time never
                    ' anchors GetSessionTime.
                    If aSessionTime > 0 Then UpdateSessionTimeCorrelation(aSessionTime / 1000)
                End If
                Dim aLapNumber As Integer
                If Integer.TryParse(anArray(2), aLapNumber) Then
                    aLapMessage = New LaptimeResultsUpdateMessage(aCarID, aLapNumber - 1, -1.0, -1.0, -1, -1.0)
                End If
                If aHBMessage IsNot Nothing Then aMessageList.Add(aHBMessage)
                If aLapMessage IsNot Nothing Then aMessageList.Add(aLapMessage)
                If aTSTimeLineCrossing IsNot Nothing Then aMessageList.Add(aTSTimeLineCrossing)
                If aMessageList.Count > 0 Then Return aMessageList.ToArray Else Return Nothing
            ' Same handling as $I1, for line "2".
            Case "$I2"
                Dim aCarID As String = anArray(1).Trim
                Dim aSessionTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(3).Trim)
                Dim aMessageList As New List(Of BaseTimingMessage)
                aMessageList.Add(New RawTextMessage(DateTime.Now, aRawString, aSocketID))

                Dim aHBMessage As HeartbeatMessage = Nothing
                Dim aTSTimeLineCrossing As AdvSectorTimeLineCrossing = Nothing
                Dim aLapMessage As BaseTimingMessage = Nothing
                If Not Double.IsNaN(aSessionTime) Then
                    aHBMessage = New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, aSessionTime / 1000, -1.0)
                    Dim aSectorTimeCrossingDouble As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(5).Trim)
                    If Not Double.IsNaN(aSectorTimeCrossingDouble) Then
                        aTSTimeLineCrossing = New AdvSectorTimeLineCrossing(aCarID, "2", aSessionTime / 1000, aSectorTimeCrossingDouble / 1000, False, aSessionTime / 1000, False)
                    End If
                    If aSessionTime > 0 Then UpdateSessionTimeCorrelation(aSessionTime / 1000)
                End If
                Dim aLapNumber As Integer
                If Integer.TryParse(anArray(2), aLapNumber) Then
                    aLapMessage = New LaptimeResultsUpdateMessage(aCarID, aLapNumber - 1, -1.0, -1.0, -1, -1.0)
                End If
                If aHBMessage IsNot Nothing Then aMessageList.Add(aHBMessage)
                If aLapMessage IsNot Nothing Then aMessageList.Add(aLapMessage)
                If aTSTimeLineCrossing IsNot Nothing Then aMessageList.Add(aTSTimeLineCrossing)
                If aMessageList.Count > 0 Then Return aMessageList.ToArray Else Return Nothing
            Case "$CH"
                'Finish line crossing of a car
                Dim aCarID As String = anArray(1).Trim
                ' Field layout: 3 session time, 4 reference, 5 lap time, 6 flag, 7 driver number
                ' counted from 1, 8 sector 3 time. All times are in ms.
                Dim aFlag As String = anArray(6).Trim
                Dim aDriverNumber As Integer
                Dim aSessionTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(3).Trim)
                Dim aMessageList As New List(Of BaseTimingMessage)
                aMessageList.Add(New RawTextMessage(DateTime.Now, aRawString, aSocketID))

                Dim aHBMessage As HeartbeatMessage = Nothing
                Dim aTSTimeLineCrossing As AdvSectorTimeLineCrossing = Nothing
                Dim aDriverUpdateMessage As DriverUpdateMessage = Nothing
                Dim aTimeCrossing As BasicTimeCrossingMessage = Nothing
                If Not Double.IsNaN(aSessionTime) Then
                    aHBMessage = New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, aSessionTime / 1000, -1.0)
                    Dim aLapTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(5).Trim)
                    If Not Double.IsNaN(aLapTime) Then
                        ' The flag test ignores case, so "G" and "g" both count.
                        aTimeCrossing = New BasicTimeCrossingMessage(aCarID, aLapTime / 1000, aSessionTime / 1000, anArray(6).Trim.ToLower = "g", False)
                    End If
                    Dim aSectorTimeCrossingDouble As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(8).Trim)
                    If Not Double.IsNaN(aSectorTimeCrossingDouble) Then
                        aTSTimeLineCrossing = New AdvSectorTimeLineCrossing(aCarID, "3", aSessionTime / 1000, aSectorTimeCrossingDouble / 1000, True, aSessionTime / 1000, False)
                    End If
                    If aSessionTime > 0 Then UpdateSessionTimeCorrelation(aSessionTime / 1000)
                End If
                If Integer.TryParse(anArray(7).Trim, aDriverNumber) Then
                    Dim aDrivernames As List(Of String) = Nothing
                    If myDriverIndexNameCorrelation.TryGetValue(aCarID, aDrivernames) = False Then
                        ' The driver index is the sent number minus one. An unknown car, or an
                        ' index past the stored names, gives an empty name.
                        aDriverUpdateMessage = New DriverUpdateMessage(aCarID, aDriverNumber - 1, "")
                    ElseIf aDriverNumber - 1 < aDrivernames.Count Then
                        aDriverUpdateMessage = New DriverUpdateMessage(aCarID, aDriverNumber - 1, aDrivernames(aDriverNumber - 1))
                    Else
                        aDriverUpdateMessage = New DriverUpdateMessage(aCarID, aDriverNumber - 1, "")
                    End If
                End If
                If aHBMessage IsNot Nothing Then aMessageList.Add(aHBMessage)
                If aDriverUpdateMessage IsNot Nothing Then aMessageList.Add(aDriverUpdateMessage)
                If aTSTimeLineCrossing IsNot Nothing Then aMessageList.Add(aTSTimeLineCrossing)
                'Once the chequered flag is out every car crossing the line has finished
                If myRaceIsFinished AndAlso Not myCarsThatCrossedChequeredFlag.Contains(aCarID) Then
                    myCarsThatCrossedChequeredFlag.Add(aCarID)
                End If
                If aTimeCrossing IsNot Nothing Then
                    ' A "g" flag on a car not already in the pit list produces a PitIn just before
                    ' the crossing. Any other crossing takes the car off the list, so three "g"
                    ' crossings in a row give PitIn, no PitIn, PitIn. A car put on the list by $IN
                    ' gets no second PitIn here.
                    If Not myListOfPitCrossingCars.Contains(aCarID) And aFlag.ToLower = "g" Then
                        aMessageList.Add(New PitInMessage(aCarID, aTimeCrossing.SessionTime, -1.0))
                        aMessageList.Add(aTimeCrossing)
                        myListOfPitCrossingCars.Add(aCarID)
                    Else
                        aMessageList.Add(aTimeCrossing)
                        If myListOfPitCrossingCars.Contains(aCarID) Then myListOfPitCrossingCars.Remove(aCarID)
                    End If
                End If
                Dim aLapNumber As Integer
                Dim aResultLapTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(5))
                Dim aReferenceTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(4))
                Dim aResultSessionTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(3))
                If Integer.TryParse(anArray(2), aLapNumber) And Not Double.IsNaN(aResultLapTime) And Not Double.IsNaN(aReferenceTime) And Not Double.IsNaN(aResultSessionTime) Then
                    aReferenceTime /= 1000
                    ' Same 3400 s cut-off as $CL.
                    If aReferenceTime < 3400 Then
                        aMessageList.Add(New LaptimeResultsUpdateMessage(aCarID, aLapNumber, aResultLapTime / 1000, aReferenceTime, -1, aResultSessionTime / 1000))
                    End If
                End If
                If aMessageList.Count > 0 Then Return aMessageList.ToArray Else Return Nothing
            Case "$MS"
                'I guess that this is the main race control message that we use to check whether the track statu sbhould be updated.
                Dim aListOfMessages As New List(Of BaseTimingMessage)
                ' Field 1 holds the race control text, not a car. The message carries no time, so
                ' the session time is estimated.
                Dim aCarID As String = anArray(1).Trim
                Dim aSessionTime As Double = GetSessionTime()
                aListOfMessages.Add(New RawTextMessage(DateTime.Now, aRawString, aSocketID))
                aListOfMessages.Add(New GeneralRaceControlMessage(aCarID, aSessionTime)) ' You probbaly still want this
                'New send racecontrol again.. to see if we need to send a track flag status message...
                aListOfMessages.AddRange(GetTrackStatusMessagesFromAlKamelRaceControlMessage(aCarID, aSessionTime))
                aListOfMessages.AddRange(GetTrackSectorStatusMessagesFromAlKamelRaceControlMessage(aCarID, aSessionTime))

                Return aListOfMessages.ToArray
            Case "$IN"
                'The in message tag message has the following structure
                '$IN;6585;13:17:04.885#
                '$;?;?;
                Dim aCarID As String = anArray(1).Trim
                Dim aSesionTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(2).Trim)
                ' When no time is given, the chequered and ordering checks are skipped and a PitIn
                ' with time -1 is still sent.
                If Double.IsNaN(aSesionTime) Then
                    aSesionTime = -1
                Else 'Then we check whether the car has initiated the end of race protocol and
                    ' After the chequered flag, a car that has crossed the line yields Nothing for
                    ' pit in, not even the raw text.
                    If myCarsThatCrossedChequeredFlag.Contains(aCarID) Then Return Nothing

                    aSesionTime /= 1000

                    'If the value of the PitIn time is out of order then we simply discard the messsage.
                    If IsPitInTimeValid(aCarID, aSesionTime) = True Then
                        ' Example: with 3600.0 s stored, 3605.2 s is accepted and stored, and a
                        ' later 3600.0 s is then discarded.
                        UpdatePitInTime(aCarID, aSesionTime) 'Update the value of the message in time (it must be newer according to the check above
                    Else
                        'The new session time is in the past and hence is a message that is out of sequence with some information that has already been processed.
                        Return {New RawTextMessage(DateTime.Now, aRawString, aSocketID)}
                    End If
                End If
                If aSesionTime > 0 Then
                    UpdateSessionTimeCorrelation(aSesionTime)
                End If
                'Now we can work to send a pin in message
                If Not myListOfPitCrossingCars.Contains(aCarID) Then myListOfPitCrossingCars.Add(aCarID)
                'We move the observation to away from the pits using the transmitted fraction. The transmitted fraction is relative to observed fraction taken transmitted time meters and multiplied by distance covered to deduce the distance
                Dim aHBMessage As New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, aSesionTime, -1.0)
                Dim aPitInMessage As New PitInMessage(aCarID, aSesionTime, -1.0)
                Return {New RawTextMessage(DateTime.Now, aRawString, aSocketID), aHBMessage, aPitInMessage}


            ' Field layout: 2 session time, 3 driver number counted from 1, 4 pit marker time.
            ' Times are in ms.
            Case "$OUT", "$OU"
                Dim aCarID As String = anArray(1).Trim
                Dim aSesionTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(2).Trim)
                If Double.IsNaN(aSesionTime) Then
                    aSesionTime = -1.0
                Else
                    aSesionTime /= 1000
                End If
                If aSesionTime > 0 Then
                    UpdateSessionTimeCorrelation(aSesionTime)
                End If
                Dim aPitMarkerCrossing As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(4).Trim)
                If Double.IsNaN(aPitMarkerCrossing) Then
                    ' A missing marker becomes -1 and still produces a PitOut.
                    aPitMarkerCrossing = -1
                Else
                    aPitMarkerCrossing /= 1000
                End If

                'Now check whether the pit fraction is zero. If it is zero the we can simply create an end of session message.
                'Actually I think that it is best to send the pit out message. Having decided to send it a decision has been made to not reset the other
                'properties but merely to send them a Pitout message
                If aPitMarkerCrossing = 0 Then
                    'The last value had to be zero for them to leave the pits and therefoe the car is leaving the race by entering the pits,
                    Return {New RawTextMessage(DateTime.Now, aRawString, aSocketID)}
                End If 'Then reset the pitcrossing car and product both a pit out message.
                ' Reached only with a non-zero marker. A zero marker returns early and leaves the
                ' car in the pit list.
                If myListOfPitCrossingCars.Contains(aCarID) Then myListOfPitCrossingCars.Remove(aCarID)
                'We move the observation to away from the pits using the transmitted fraction. The transmitted fraction is relative to observed fraction taken transmitted time meters and multiplied by distance covered to deduce the distance
                Dim aHBMessage As New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, aSesionTime, -1.0)
                Dim aPitOutMessage As New PitOutMessage(aCarID, aSesionTime, aPitMarkerCrossing, -1.0) 'It is better to categorise this as an open pit message with hte provided leggth which is obtained frmo the entrypoint to the last pit
                'Added to include the pit out message.
                'I need to be able to possibly use the instruction here to send through a driver change message just before the Pit out message
                'It seems almost essential that the driver change message does not come thorugh on the pit in messsage as any correalation would already be removed
                Dim aDriverNumber As Integer
                ' The driver update goes before the PitOut and uses the same index rule as $CH.
                If Integer.TryParse(anArray(3).Trim, aDriverNumber) = False Then
                    'Here we can assume that somethign has been mis populated and hence we must assume that the car has left the pits.
                    Return {New RawTextMessage(DateTime.Now, aRawString, aSocketID), aHBMessage, aPitOutMessage}
                Else
                    'We have a valid driver number
                    Dim aDriverUpdateMessage As DriverUpdateMessage
                    Dim aDrivernames As List(Of String) = Nothing
                    If myDriverIndexNameCorrelation.TryGetValue(aCarID, aDrivernames) = False Then
                        'The car must be assumed to exist nonetheless but without a name
                        aDriverUpdateMessage = New DriverUpdateMessage(aCarID, aDriverNumber - 1, "")
                    ElseIf aDriverNumber - 1 < aDrivernames.Count Then
                        aDriverUpdateMessage = New DriverUpdateMessage(aCarID, aDriverNumber - 1, aDrivernames(aDriverNumber - 1))
                    Else
                        aDriverUpdateMessage = New DriverUpdateMessage(aCarID, aDriverNumber - 1, "")
                    End If
                    Return {New RawTextMessage(DateTime.Now, aRawString, aSocketID), aHBMessage, aDriverUpdateMessage, aPitOutMessage}
                End If
            Case "$GP" 'The documentation suggests that this should be a lap time update message but this is not the case.
                Return {New RawTextMessage(DateTime.Now, aRawString, aSocketID)}
            Case "$ME"
                ' Messages with 12 or fewer fields are kept as raw text only. Field layout: 4 wind
                ' direction, 5 timing loop time, 6 track temperature, 7 air temperature, 9 wind
                ' speed, 10 humidity.
                If anArray.Count <= 12 Then Return {New RawTextMessage(DateTime.Now, aRawString, aSocketID)}
                'otherwise process the impact in sequence.
                'Need to get the session times and the track status in addition to the Weather status.
                Dim aSessionTime As Double = GetSessionTime()
                Dim aTempAir As Nullable(Of Double) = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(7))
                Dim aTempTrack As Nullable(Of Double) = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(6))
                Dim aWindSpeed As Nullable(Of Double) = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(9))
                Dim aWindDirection As Nullable(Of Double) = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(4))
                Dim aHumidity As Nullable(Of Double) = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(10))

                ' A failed parse gives NaN, which becomes an empty value rather than a reading.
                If Double.IsNaN(aTempAir) Then aTempAir = Nothing
                If Double.IsNaN(aTempTrack) Then aTempTrack = Nothing
                If Double.IsNaN(aWindSpeed) Then aWindSpeed = Nothing
                If Double.IsNaN(aWindDirection) Then aWindDirection = Nothing
                If Double.IsNaN(aHumidity) Then aHumidity = Nothing
                'Transform the current time to a time of day.
                Dim aNow As Date = Date.Now
                ' Local time of day in whole seconds with milliseconds dropped, so 14:05:30.900
                ' gives 50730.
                Dim aDayTicks As New TimeSpan(aNow.Hour, aNow.Minute, aNow.Second)
                Dim aReturnMessages As New List(Of BaseTimingMessage)

                aReturnMessages.Add(New RawTextMessage(DateTime.Now, aRawString, aSocketID))
                aReturnMessages.Add(New WeatherTSMessage(aSessionTime, aDayTicks.TotalSeconds, aTempAir, aTempTrack, aWindSpeed, aWindDirection, aHumidity, Nothing, Nothing))
                'Now send the timing loop time
                Dim aTimingLoopTime As Integer = -1
                If Integer.TryParse(anArray(5), aTimingLoopTime) Then
                    ' Field 5 must parse as a whole number. Only the time of day of the result is
                    ' kept, in seconds, so 13:17:04 gives 47824.
                    Dim aDateTime As Date = DateTimeExtensions.GetDateTimeFromUnixTimestamp(aTimingLoopTime)
                    Dim aTimingLoopTimeSeconds As Integer = aDateTime.Hour * 3600 + aDateTime.Minute * 60 + aDateTime.Second
                    aReturnMessages.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, -1, aTimingLoopTimeSeconds))
                End If
                Return aReturnMessages.ToArray
            ' Field 2 is the session time and field 3 the speed. Unlike the other tags, the
            ' session time is passed on as received, not divided by 1000.
            Case "$VI"
                Dim aMessageList As New List(Of BaseTimingMessage)
                aMessageList.Add(New RawTextMessage(DateTime.Now, aRawString, aSocketID))
                Dim aCarId As String = anArray(1).Trim
                Dim aSpeed As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(3))
                'Return a speed trap message only?
                Dim aSessionTime As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(2))
                If Not Double.IsNaN(aSpeed) And Not Double.IsNaN(aSessionTime) Then
                    aMessageList.Add(New SpeedTrapCrossingMessage(aCarId, "Speed1", aSpeed, aSessionTime, -1, Double.MaxValue, False))
                End If
                If aMessageList.Count > 0 Then Return aMessageList.ToArray Else Return Nothing
            ' Raised only when field 1 exists; the raw text is returned either way.
            Case "$ERROR"
                If anArray.Count >= 2 Then
                    Dim anErrorString As String = anArray(1)
                    RaiseEvent ErrorReceivedFromTSServer(Me, New ErrorReceivedFromTSServerEventArgs(anErrorString, aSocketID))
                End If
                Return {New RawTextMessage(DateTime.Now, aRawString, aSocketID)}
            ' Tags not listed still return their raw text.
            Case Else
                Return {New RawTextMessage(DateTime.Now, aRawString, aSocketID)}
        End Select
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty message or one whose first field does not start with '$'.
    ''' </summary>
    Public Function ProcessSingleRawMessage(aRawString As String, aSocketID As String) As BaseTimingMessage()
        '    Process a Raw Timing Message
        '$RC;START RACE;20062719553# - example of per-race specific alert (raise alert and send original message to box for display). DB = 'Race'   @param1 = 'Start Race'
        '$RC;SLOWZONE-1;20062520132# - example of per-lap / per-car specific alert (raise alert and send original message to box for display). DB = ?   @param1 = 'Zone 1 full course yellow'
        '$SC - Car #, Driver fname lname, vehname, laptime, gap, nationality, abbreviation
        '$CG - Car number, position, driver, laptime

        aRawString = aRawString.Trim

        'Split the message into its components '$LL;16;1:58.5547;-;-;167.3;-;-;20062719263#
        Dim aMessageArray() = aRawString.Split(";".ToString, StringSplitOptions.None)

        If aMessageArray.Count = 0 Then
            Return Nothing
        End If

        If aMessageArray(0).Length < 1 Then
            Return Nothing
        End If
        If aMessageArray(0)(0) <> "$" Then
            Return Nothing
        End If
        Return ProcessSplitMessageString(aRawString, aSocketID, aMessageArray)
    End Function

    ''' <summary>
    ''' Returns the index of the first lap, sector or speed trap crossing in the list, or the list
    ''' count if there is none. If reading the list throws, the index reached so far is returned.
    ''' </summary>
    Public Overridable Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        'Now we try to locate where the start of the race is by simply counting the number of messages in each group and checking for large time differences
        Dim aMessageTypeLoadIndex = 0
        Try
            While ((aMessageTypeLoadIndex) < aRawMessageList.Count) AndAlso
                    Not (TypeOf aRawMessageList(aMessageTypeLoadIndex) Is BasicTimeCrossingMessage Or
                         TypeOf aRawMessageList(aMessageTypeLoadIndex) Is AdvSectorTimeLineCrossing Or
                         TypeOf aRawMessageList(aMessageTypeLoadIndex) Is SpeedTrapCrossingMessage)
                aMessageTypeLoadIndex = aMessageTypeLoadIndex + 1
            End While
        Catch ex As Exception

        End Try

        Return aMessageTypeLoadIndex 'Provide a suggestion of where the message would best fit.
    End Function

    ''' <summary>
    ''' Only the default three-sector track, which supplies the line and trap IDs that the crossings
    ''' refer to.
    ''' </summary>
    Protected Function GetInitializationMessages() As BaseTimingMessage() Implements ISocketTSMessageParser.GetInitializationMessages
        Dim aReturnMessages As New List(Of BaseTimingMessage)
        aReturnMessages.Add(CreateDefault3SectorTrack())
        Return aReturnMessages.ToArray
    End Function

    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade

        ''This function will be called when a Transponder server is acually connected.

    End Sub

    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded

    End Sub

    ''' <summary>
    ''' Milliseconds without any message before the connection is treated as dead.
    ''' </summary>
    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            'Default to a timeout of 20 seconds. If we have not received and messages within that time then we assume that the server is dead an reset.
            Return 20000
        End Get
    End Property


    ''' <summary>
    ''' The first matching rule wins. "green flag", "safety car", "safety car flag", "full course
    ''' yellow" and "chequered flag" must match the trimmed text exactly, ignoring case. "pit lane
    ''' open" is compared untrimmed, and "track clear" and "pits open" may appear anywhere. Text
    ''' that matches nothing gives an empty list.
    ''' </summary>
    Private Function GetTrackStatusMessagesFromAlKamelRaceControlMessage(aRaceControl As String, aSessionTime As Double) As List(Of BaseTimingMessage)
        Dim aReturnTrackStatuses As New List(Of BaseTimingMessage)
        If aRaceControl.Trim.ToLower = "green flag" OrElse
            aRaceControl.ToLower.Contains("track clear") OrElse
            aRaceControl.ToLower.Contains("pits open") OrElse
            aRaceControl.ToLower = "pit lane open" Then
            aReturnTrackStatuses.Add(New HeartbeatMessage(eTrackStatus.Green, -1, -1, aSessionTime, -1.0))
        ElseIf aRaceControl.Trim.ToLower = "safety car" OrElse
            aRaceControl.Trim.ToLower = "safety car flag" Then
            aReturnTrackStatuses.Add(New HeartbeatMessage(eTrackStatus.SafetyCar, -1, -1, aSessionTime, -1.0))
        ElseIf aRaceControl.Trim.ToLower = "full course yellow" Then
            aReturnTrackStatuses.Add(New HeartbeatMessage(eTrackStatus.FullCourseYellow, -1, -1, aSessionTime, -1.0))
        ElseIf aRaceControl.Trim.ToLower = "chequered flag" Then
            'This is the most interesting of the lot as when the chequered flag appears it is possible to set the chequered 
            myRaceIsFinished = True
            aReturnTrackStatuses.Add(New HeartbeatMessage(eTrackStatus.Finishing, -1, -1, aSessionTime, -1.0))
        End If
        Return aReturnTrackStatuses
    End Function
    ''' <summary>
    ''' Shared, and keeps no state. The patterns are case-sensitive and expect uppercase text. The
    ''' first two patterns emit bare zone numbers and the rest emit IDs prefixed "SZ". Results from
    ''' every matching pattern are appended.
    ''' </summary>
    Public Shared Function GetTrackSectorStatusMessagesFromAlKamelRaceControlMessage(aRaceControl As String, aSessionTime As Double) As List(Of BaseTimingMessage)
        'So we deal with the differing types of data coming through in the next several sections
        Dim aReturnSectorStatuses As New List(Of BaseTimingMessage)
        ' "SLOW ZONE AT ZONE 3, 5, 7" gives zones "3", "5" and "7" with no prefix. Group 1 holds
        ' the first number, and group 3 has one capture for each later number.
        Dim aMatches As MatchCollection = System.Text.RegularExpressions.Regex.Matches(aRaceControl, "SLOW\s?ZONE\s?AT\s?ZONE (\d{1,2})(,\s(\d{1,2}))*")
        For Each aMatch As Match In aMatches
            If aMatch.Groups.Count >= 1 Then
                aReturnSectorStatuses.Add(New TrackSectorStatusMessage(aMatch.Groups(1).Value.Trim, eTrackStatus.SlowZone, aSessionTime))
            End If
            If aMatch.Groups.Count >= 3 Then
                For Each aGroupCapture As Capture In aMatch.Groups(3).Captures
                    aReturnSectorStatuses.Add(New TrackSectorStatusMessage(aGroupCapture.Value.Trim, eTrackStatus.SlowZone, aSessionTime))
                Next
            End If
        Next
        ' Same shape as the pattern above, but sets the zones back to green.
        aMatches = System.Text.RegularExpressions.Regex.Matches(aRaceControl, "SLOW\s?ZONE\s?REMOVED\s?AT\s?ZONE (\d{1,2})(,\s(\d{1,2}))*")
        For Each aMatch As Match In aMatches
            If aMatch.Groups.Count >= 1 Then
                aReturnSectorStatuses.Add(New TrackSectorStatusMessage(aMatch.Groups(1).Value.Trim, eTrackStatus.Green, aSessionTime))
            End If
            If aMatch.Groups.Count >= 3 Then
                For Each aGroupCapture As Capture In aMatch.Groups(3).Captures
                    aReturnSectorStatuses.Add(New TrackSectorStatusMessage(aGroupCapture.Value.Trim, eTrackStatus.Green, aSessionTime))
                Next
            End If
        Next
        ' "NEXT SLOW AT Z 1, Z 2, SLOW AT SECTORS 12, 13 (Z 1, Z 2)" gives SZ12 and SZ13. Group 4
        ' captures every number that is followed by a comma and group 5 holds the last one. The Z
        ' numbers are not reported.
        aMatches = System.Text.RegularExpressions.Regex.Matches(aRaceControl, "^NEXT SLOW AT (Z \d{1,2}, )*Z \d{1,2}, SLOW AT SECTOR(S)? ((\d{1,2}), )*(\d{1,2}) \((Z \d{1,2}, )*Z \d{1,2}\)$")
        For Each aMatch As Match In aMatches
            If aMatch.Groups.Count >= 6 Then
                Dim aGroup4 As Group = aMatch.Groups(4)
                If aGroup4.Captures.Count > 0 Then
                    For Each aGroup4Capture As Capture In aGroup4.Captures
                        aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aGroup4Capture.Value, eTrackStatus.SlowZone, aSessionTime))
                    Next
                End If
                Dim aGroup5 As Group = aMatch.Groups(5)
                If aGroup5.Captures.Count > 0 Then
                    aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aGroup5.Captures(0).Value, eTrackStatus.SlowZone, aSessionTime))
                End If
            End If
        Next
        'Occaisionally the captures are not winning out over the formatting here.
        aMatches = System.Text.RegularExpressions.Regex.Matches(aRaceControl, "^NEXT SLOW AT Z (Z \d{1,2}, )*Z \d{1,2}, SLOW AT SECTOR(S)? Z ((\d{1,2}), )*(\d{1,2}) \((Z \d{1,2}, )*Z \d{1,2}\)$")
        For Each aMatch As Match In aMatches
            If aMatch.Groups.Count >= 6 Then
                Dim aGroup4 As Group = aMatch.Groups(4)
                If aGroup4.Captures.Count > 0 Then
                    For Each aGroup4Capture As Capture In aGroup4.Captures
                        aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aGroup4Capture.Value, eTrackStatus.SlowZone, aSessionTime))
                    Next
                End If
                Dim aGroup5 As Group = aMatch.Groups(5)
                If aGroup5.Captures.Count > 0 Then
                    aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aGroup5.Captures(0).Value, eTrackStatus.SlowZone, aSessionTime))
                End If
            End If
        Next

        ' Single-zone form, where group 1 holds the only number reported.
        aMatches = System.Text.RegularExpressions.Regex.Matches(aRaceControl, "^NEXT SLOW AT AT Z Z \d{1,2}, SLOW AT SECTOR AT Z (\d{1,2}) \((Z \d{1,2})\)$")
        For Each aMatch As Match In aMatches
            If aMatch.Groups.Count >= 2 Then
                Dim aGroup1 As Group = aMatch.Groups(1)
                If aGroup1.Captures.Count > 0 Then
                    aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aGroup1.Captures(0).Value, eTrackStatus.SlowZone, aSessionTime))
                End If
            End If
        Next

        ' "NEXT SLOW AT MP 3, MP 4, SLOW AT ZONES 5, 6 (MP 3, MP 4)" gives SZ5 and SZ6. Group 1
        ' holds the whole number list, which is then split on commas.
        aMatches = System.Text.RegularExpressions.Regex.Matches(aRaceControl, "^NEXT SLOW AT(?: AT MP)? (?:MP \d{1,2}, )+SLOW AT ZONES?(?: AT MP)? ((?:\d{1,2}(?:, )?)+) \((?:MP \d{1,2}(?:, )?)+\)$")
        For Each aMatch As Match In aMatches
            If aMatch.Groups.Count >= 2 Then
                Dim aGroup1 As Group = aMatch.Groups(1)
                If aGroup1.Captures.Count > 0 Then
                    For Each aSingleId In aGroup1.Captures(0).Value.Split(",")
                        aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aSingleId.Trim, eTrackStatus.SlowZone, aSessionTime))
                    Next
                End If
            End If
        Next
        '"NEXT SLOW REMOVED AT Z 1, Z 59, SLOW SECTOR REMOVED AT 48 (Z 19, Z 20)"
        aMatches = System.Text.RegularExpressions.Regex.Matches(aRaceControl, "^NEXT SLOW REMOVED AT (Z \d{1,2}, )*Z \d{1,2}, SLOW SECTOR(S)? REMOVED AT ((\d{1,2}), )*(\d{1,2}) \((Z \d{1,2}, )*Z \d{1,2}\)$")
        For Each aMatch As Match In aMatches
            If aMatch.Groups.Count >= 6 Then
                Dim aGroup4 As Group = aMatch.Groups(4)
                If aGroup4.Captures.Count > 0 Then
                    For Each aGroup4Capture As Capture In aGroup4.Captures
                        aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aGroup4Capture.Value, eTrackStatus.Green, aSessionTime))
                    Next
                End If
                Dim aGroup5 As Group = aMatch.Groups(5)
                If aGroup5.Captures.Count > 0 Then
                    aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aGroup5.Captures(0).Value, eTrackStatus.Green, aSessionTime))
                End If
            End If
        Next
        ' The group numbers sit one lower here because there is no leading Z list. Group 3 holds
        ' the numbers followed by a comma and group 4 the last one, so "SLOW SECTORS REMOVED AT
        ' 12, 13 (Z 1, Z 2)" gives SZ12 and SZ13.
        aMatches = System.Text.RegularExpressions.Regex.Matches(aRaceControl, "^SLOW SECTOR(S)? REMOVED AT ((\d{1,2}), )*(\d{1,2}) \((Z \d{1,2}, )*Z \d{1,2}\)$")
        For Each aMatch As Match In aMatches
            If aMatch.Groups.Count >= 6 Then
                Dim aGroup4 As Group = aMatch.Groups(3)
                If aGroup4.Captures.Count > 0 Then
                    For Each aGroup4Capture As Capture In aGroup4.Captures
                        aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aGroup4Capture.Value, eTrackStatus.Green, aSessionTime))
                    Next
                End If
                Dim aGroup5 As Group = aMatch.Groups(4)
                If aGroup5.Captures.Count > 0 Then
                    aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aGroup5.Captures(0).Value, eTrackStatus.Green, aSessionTime))
                End If
            End If
        Next

        ' Not anchored at the start. "SLOW ZONES REMOVED AT 5, 6 (MP 3)" gives SZ5 and SZ6 as
        ' green.
        aMatches = System.Text.RegularExpressions.Regex.Matches(aRaceControl, "SLOW ZONES? REMOVED AT?(?: AT MP)? ((?:\d{1,2}(?:, )?)+) \((?:MP \d{1,2}(?:, )?)+\)$")
        For Each aMatch As Match In aMatches
            If aMatch.Groups.Count >= 2 Then
                Dim aGroup1 As Group = aMatch.Groups(1)
                If aGroup1.Captures.Count > 0 Then
                    For Each aSingleId In aGroup1.Captures(0).Value.Split(",")
                        aReturnSectorStatuses.Add(New TrackSectorStatusMessage("SZ" & aSingleId.Trim, eTrackStatus.Green, aSessionTime))
                    Next
                End If
            End If
        Next

        Return aReturnSectorStatuses

    End Function


End Class
