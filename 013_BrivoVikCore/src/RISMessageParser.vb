' Turns semicolon-separated timing lines whose first field starts with "$" into timing message
' objects, choosing the handling by that first field (the tag). Lines arrive three ways: polled
' from a MySQL table by ProcessStream, one stored line at a time through ProcessDatabaseStream, or
' a whole text file through ParseFile. All three go through ProcessSingleRawMessage into
' ProcessSplitMessageString. State carries over from line to line. The session start time set by
' "$ST" turns the time-of-day values in "$I1", "$I2" and "$CH" into session times, driver names
' from "$PI" fill the driver updates of "$CH" and "$OUT", and pit, pit-count and chequered-flag
' state links "$CH", "$IN", "$OUT" and "$MS". Lines must therefore be fed in feed order, with
' "$ST" ahead of the crossings it anchors.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports GalveZa.Core.Definitions.Communication.Messages

Imports MySqlConnector
Imports System.Globalization
Imports BeldeVel.Core.Helpers
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Extensions
Imports System.Text.RegularExpressions

<TSMessageParser("{E890C5B8-6FA8-4EE6-9B3B-B51A97FC5841}", "RIS", "1.0.0")>
Public Class RISMessageParser

    Implements IMySQLTSMessageParser
    Implements IDatabaseReplayTSMessageParser, ISetSessionStartTimeMessageParser
    Implements ITextReplayTSMessageParser

    ''' <summary>
    ''' Clears the alias mappings that "$PI" uses to turn a class code into a class description.
    ''' </summary>
    Protected Sub ResetCategoryAlias()
        myCategoryAlias.ResetDictionary()
    End Sub

    ''' <summary>
    ''' "$PI" looks up each class code here, passing the raw code as both arguments.
    ''' </summary>
    Protected myCategoryAlias As New CategoryAlias

    ''' <summary>
    ''' Overridable, so a derived parser can supply its own identifier. The GUID is used as it
    ''' stands.
    ''' </summary>
    Protected Overridable Property PROTOCOL_ID As Guid = Guid.Parse("{AEE3197E-CEC8-47E4-A16D-C7C672571D65}")

    ''' <summary>
    ''' Gives derived classes read access to the start timestamp. It holds Double.MaxValue until
    ''' "$ST" or UpdateSessionStartTime sets it.
    ''' </summary>
    Protected ReadOnly Property SessionStartTimeStamp As Double
        Get
            Return mySessionStartTimestamp
        End Get
    End Property

    ''' <summary>
    ''' Kept for the life of the parser. Only the constructor reads it.
    ''' </summary>
    Private myConnectionOptions As CommunicationInterfaceOptions

    ''' <summary>
    ''' Scans the additional connection entries for the key "Session ID" and keeps its value for the
    ''' database query in ProcessStream. If the key is absent, the id stays "0". If the key appears
    ''' more than once, the last value wins.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        myConnectionOptions = aConnectionOptions

        For Each pAddParameter In myConnectionOptions.AdditionalConnectionInformation
            Select Case pAddParameter.Key
                Case "Session ID"
                    mySessionId = pAddParameter.Value
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Starts empty, so the first "$ST" with a non-empty session name counts as a change and clears
    ''' the pit and chequered state.
    ''' </summary>
    Private myLastSessionName As String = ""

    ''' <summary>
    ''' Returns the default Date, whose time of day is zero, until "$ST" or UpdateSessionStartTime
    ''' sets a value.
    ''' </summary>
    Public Function GetSessionStartTime() As Date Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    ''' <summary>
    ''' Recomputes the millisecond timestamp from the new date so the two fields agree after an
    ''' outside update.
    ''' </summary>
    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        mySessionStartTime = aNewTime
        mySessionStartTimestamp = mySessionStartTime.GetUnixTimestampMillisecond
    End Sub

    ''' <summary>
    ''' Uses the same pattern as the second date-and-time format that "$ST" tries.
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements IMySQLTSMessageParser.GetDateTimeFormatForUser, ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "dd/MM/yyyy HH:mm:ss.fff"
    End Function

    ''' <summary>
    ''' Holds the last pit-in time, in seconds, that "$IN" accepted for one car. InTime is changed
    ''' in place rather than replaced.
    ''' </summary>
    Private Class PitInTime
        Public Property CarID As String
        Public Property InTime As Double

        Public Sub New(aCarID As String, anInTime As Double)
            CarID = aCarID
            InTime = anInTime
        End Sub
    End Class

    ''' <summary>
    ''' Searched in a straight line by car ID and cleared when the session name changes.
    ''' </summary>
    Private myListOfPitInTimes As New List(Of PitInTime)

    ''' <summary>
    ''' Puts mixed-case words ahead of all-uppercase words, keeping the order inside each group. For
    ''' example, "SMITH John Paul" gives "John Paul SMITH". A word with no letters, such as "II",
    ''' counts as uppercase and moves to the end. Empty input returns "".
    ''' </summary>
    Private Function GetFlippedDriverName(aName As String) As String
        Dim parts = aName.Trim.Split(" ")
        Dim lParentLastName As New List(Of String)
        Dim lParentFirstNames As New List(Of String)

        For Each pName In parts
            If pName.ToUpper.Trim = pName.Trim() Then 'All uppercase so part of last name
                lParentLastName.Add(pName)
            Else
                lParentFirstNames.Add(pName)
            End If
        Next

        ' Both groups are joined with trailing spaces, and the final Trim removes only the space
        ' left at the end.
        Dim lFirstNamePart = ""

        For Each pName In lParentFirstNames
            lFirstNamePart &= pName & " "
        Next

        For Each pName In lParentLastName
            lFirstNamePart &= pName & " "
        Next

        Return lFirstNamePart.Trim()
    End Function

    ''' <summary>
    ''' Builds the fallback track: sectors "S1" to "S3" of 1000 each, a total length of 3000, and
    ''' one speed trap "Speed1". These names match the sector names that "$CL" produces and the trap
    ''' name that "$CL" and "$VI" use. A fresh copy is returned on every "$ST" and at
    ''' initialization.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim lS1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim lS2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim lS3 As New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim l3SectorTrack As New AdvTrackInformationMessage(
            New List(Of SectorInfo)({lS1, lS2, lS3}),
            New List(Of SectorInfo),
            New List(Of SectorInfo),
            New List(Of SpeedTrapInfo)({New SpeedTrapInfo("Speed1", 0)}),
            New List(Of SectorInfo),
            "Default LMS Track", 3000, 3, "3", False)

        Return l3SectorTrack
    End Function

    ''' <summary>
    ''' These four fields hold the two latest pairs of (session time, wall-clock seconds). A value
    ''' of -1 means no sample has been taken yet. GetSessionTime projects the session time forward
    ''' from these pairs.
    ''' </summary>
    Protected myPenultimateSessionTime As Double = -1
    Protected myPenultimateTimeOfDay As Double = -1
    Protected myLastSessionTime As Double = -1
    Protected myLastTimeOfDay As Double = -1

    ''' <summary>
    ''' Moves the last sample to the penultimate slot, then records the new session time with the
    ''' current wall clock. The clock value includes the day of the month times 86400, so a pair
    ''' taken just after midnight still sorts after one taken before it.
    ''' </summary>
    Protected Sub UpdateSessionTimeCorrelation(aSessionTime As Double)
        myPenultimateSessionTime = myLastSessionTime
        myLastSessionTime = aSessionTime
        myPenultimateTimeOfDay = myLastTimeOfDay
        Dim lDateTime = Date.Now
        myLastTimeOfDay = lDateTime.Day * 86400 + lDateTime.Hour * 3600 + lDateTime.Minute * 60 + lDateTime.Second + lDateTime.Millisecond / 1000
    End Sub

    ''' <summary>
    ''' Gives an estimated current session time for lines that carry none ("$MS" and "$ME"). With no
    ''' samples it returns 0. With one sample, or two taken at the same wall-clock second, it
    ''' returns the last session time. Otherwise it extends the line through the two samples. For
    ''' example, samples (100 s at clock 1000) and (110 s at clock 1010) with the clock now at 1015
    ''' give 100 + 10 × 5/10 = 105 + 10 = 115.
    ''' </summary>
    Protected Function GetSessionTime() As Double
        If myPenultimateTimeOfDay = -1 AndAlso myLastTimeOfDay = -1 Then Return 0
        If myPenultimateTimeOfDay = -1 OrElse myLastTimeOfDay = myPenultimateTimeOfDay Then Return myLastSessionTime
        Dim lDateTime = Date.Now
        Dim lTimeOfDay = lDateTime.Day * 86400 + lDateTime.Hour * 3600 + lDateTime.Minute * 60 + lDateTime.Second + lDateTime.Millisecond / 1000
        ' The ratio exceeds 1 when the current time is past the last sample, so the result extends
        ' beyond the last sample instead of staying between the two.
        Return myPenultimateSessionTime + (myLastSessionTime - myPenultimateSessionTime) * ((lTimeOfDay - myPenultimateTimeOfDay) / (myLastTimeOfDay - myPenultimateTimeOfDay))
    End Function

    ''' <summary>
    ''' Accepts a pit-in time only if it is strictly later than the car's stored time. A car seen
    ''' for the first time gets an entry of 0 as a side effect, so its first time must be positive
    ''' to pass.
    ''' </summary>
    Private Function IsPitInTimeValid(aCarID As String, anInTime As Double) As Boolean
        Dim lCar = GetCarForPitInTime(aCarID)
        Return anInTime > lCar.InTime
    End Function

    Private Sub UpdatePitInTime(aCarID As String, anInTime As Double)
        Dim lCar = GetCarForPitInTime(aCarID)
        lCar.InTime = anInTime
    End Sub

    ''' <summary>
    ''' Finds the car's entry, or adds one with InTime 0. Car IDs are compared as exact,
    ''' case-sensitive strings.
    ''' </summary>
    Private Function GetCarForPitInTime(aCarID As String) As PitInTime
        For Each pPitInTime In myListOfPitInTimes
            If pPitInTime.CarID = aCarID Then Return pPitInTime
        Next

        Dim lNewPitInTime = New PitInTime(aCarID, 0)
        myListOfPitInTimes.Add(lNewPitInTime)
        Return lNewPitInTime
    End Function

    ''' <summary>
    ''' Holds the cars currently treated as in the pit lane. "$IN" adds a car, and so does a "$CH"
    ''' crossing with status "g" while the car is not yet listed. "$OUT" removes a car, and so does
    ''' any other "$CH" lap crossing. Cleared on a session change.
    ''' </summary>
    Private myListOfPitCrossingCars As New List(Of String)

    ''' <summary>
    ''' Maps a car ID to its driver names, indexed by driver line number minus one. "$PI" fills it;
    ''' "$CH" and "$OUT" read it. It is not cleared on a session change.
    ''' </summary>
    Private myDriverIndexNameCorrelation As New Dictionary(Of String, List(Of String))()

    Protected mySessionStartTimestamp As Double = Double.MaxValue

    Protected mySessionId As String = "0"

    ''' <summary>
    ''' Picks the handling by the tag in field 0 and reads fixed field positions for that tag. A
    ''' line with too few fields throws IndexOutOfRangeException. ProcessStream and
    ''' ProcessDatabaseStream catch it and drop the line. Nearly every branch puts a RawTextMessage
    ''' of the input line first. A branch that returns Nothing produces no output at all, not even
    ''' the raw line.
    ''' </summary>
    Protected Overridable Function ProcessSplitMessageString(aRawString As String, aSocketID As String, anArray As String()) As BaseTimingMessage()
        Select Case anArray(0)
            Case "$ST" 'Session Info
                ' The parse-time wall clock also serves as the timestamp of the event and
                ' session-info messages that follow.
                Dim lRawString = New RawTextMessage(Date.Now(), aRawString, aSocketID)

                ' Field 2 becomes the event message text, field 3 the event name and field 4 the
                ' session name.
                Dim lEventMessage = New EventMessage(anArray(2).Trim(), lRawString.MessageTime)

                Dim lEventName = anArray(3).Trim()
                Dim lSessionName = anArray(4).Trim()

                ' A new session name resets pit, pit-count and chequered-flag state. Driver lists
                ' are kept.
                If lSessionName <> myLastSessionName Then
                    myListOfPitInTimes.Clear()
                    myListOfPitCrossingCars.Clear()
                    myDictOfNumberOfPitstops.Clear()
                    myCarsThatCrossedChequeredFlag.Clear()
                    myRaceIsFinished = False
                End If

                ' Saved only after the comparison above, so the next "$ST" compares against this
                ' session name.
                myLastSessionName = lSessionName

                Dim lSessionType As Integer
                Dim lSessionInfoMessage As SessionInfoMessage
                ' Session type comes from field 7: 1 means practice, 2 means qualifying, and any
                ' other integer, or text that does not parse, means race.
                If Integer.TryParse(anArray(7), lSessionType) Then
                    If lSessionType = 1 Then
                        lSessionInfoMessage = New SessionInfoMessage(lEventName, lSessionName, BrivoVik.Core.Definitions.Enums.eSessionType.PRACTICE, Me, lRawString.MessageTime)
                    ElseIf lSessionType = 2 Then
                        lSessionInfoMessage = New SessionInfoMessage(lEventName, lSessionName, BrivoVik.Core.Definitions.Enums.eSessionType.QUALIFYING, Me, lRawString.MessageTime)
                    Else
                        lSessionInfoMessage = New SessionInfoMessage(lEventName, lSessionName, BrivoVik.Core.Definitions.Enums.eSessionType.RACE, Me, lRawString.MessageTime)
                    End If
                Else
                    lSessionInfoMessage = New SessionInfoMessage(lEventName, lSessionName, BrivoVik.Core.Definitions.Enums.eSessionType.RACE, Me, lRawString.MessageTime)
                End If

                ' Field 5 holds the date as dd/MM/yyyy. Field 6 holds either an integer count of
                ' milliseconds or a clock time. If nothing parses, the earlier start time stays in
                ' place.
                Dim lDateOnly = anArray(5).Trim()
                Dim lTimestamp As Long
                If Long.TryParse(anArray(6).Trim(), lTimestamp) Then
                    Dim lDate As Date
                    ' The date is parsed as UTC. If it fails to parse, neither start field
                    ' changes, even when the millisecond count is valid.
                    If Date.TryParseExact(lDateOnly, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal, lDate) Then

                        ' Splits the count into clock parts, with hours taken modulo 24. For
                        ' example, 37815250 gives 10 h, 630 mod 60 = 30 min, 37815 mod 60 = 15 s
                        ' and 250 ms, so the time is 10:30:15.250 on the date from field 5.
                        Dim lHour As Integer = (lTimestamp \ (3600 * 1000)) Mod 24
                        Dim lMinute As Integer = (lTimestamp \ (60 * 1000)) Mod 60
                        Dim lSecond As Integer = (lTimestamp \ 1000) Mod 60
                        Dim lMillisecond As Integer = lTimestamp Mod 1000
                        mySessionStartTime = New Date(lDate.Year, lDate.Month, lDate.Day, lHour, lMinute, lSecond, lMillisecond, System.DateTimeKind.Utc)
                        ' Stores the received count as it is, unlike the text branch below, which
                        ' stores the Unix millisecond value of the combined date and time.
                        mySessionStartTimestamp = lTimestamp
                    End If
                Else
                    ' Field 6 is not an integer, so date and time are combined and tried first
                    ' without milliseconds, then with ".fff".
                    Dim lTimeOnly = anArray(6).Trim()

                    Dim lDateTimeString = lDateOnly & " " & lTimeOnly
                    Dim lDateTime As Date
                    If Date.TryParseExact(lDateTimeString, "dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal, lDateTime) Then
                        mySessionStartTime = lDateTime
                        mySessionStartTimestamp = mySessionStartTime.GetUnixTimestampMillisecond()
                    ElseIf Date.TryParseExact(lDateTimeString, "dd/MM/yyyy HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal, lDateTime) Then
                        mySessionStartTime = lDateTime
                        mySessionStartTimestamp = mySessionStartTime.GetUnixTimestampMillisecond()
                    End If
                End If

                ' Returns four messages in order: raw line, event, session info and a fresh
                ' default track.
                Return New BaseTimingMessage() {lRawString, lEventMessage, lSessionInfoMessage, CreateDefault3SectorTrack()}
            Case "$PI"
                ' Field 2 is the car ID with leading zeros removed, so "007" becomes "7". Fields 4
                ' and 5 go into the competitor message and field 23 is the class code.
                Dim lCarID = anArray(2).Trim()
                lCarID = lCarID.TrimStart("0")
                Dim fcNo = anArray(4).Trim()
                Dim lPilote = anArray(5).Trim()
                Dim lClass = anArray(23).Trim()

                lClass = myCategoryAlias.GetCategoryDescription(lClass, lClass)

                Dim lDrivers As New List(Of DriverMessage)

                Dim lDriverList As List(Of String) = Nothing

                ' Each car gets one name list, created on its first "$PI" and reused by later
                ' ones.
                If Not myDriverIndexNameCorrelation.TryGetValue(lCarID, lDriverList) Then
                    lDriverList = New List(Of String)
                    myDriverIndexNameCorrelation.Add(lCarID, lDriverList)
                End If

                ' The driver in field 6 is always added, named "DRIVER" when blank. Fields 8, 10,
                ' ..., 20 add up to seven more drivers, but only non-blank ones, so a blank slot
                ' shifts later names down by one index.
                Dim lDriverName = GetFlippedDriverName(anArray(6).Trim())
                If lDriverName = "" Then lDriverName = "DRIVER"
                lDrivers.Add(New DriverMessage("", lDriverName, lCarID, False))

                For i = 8 To 20 Step 2
                    Dim lDriverName2 = GetFlippedDriverName(anArray(i).Trim())
                    If lDriverName2 <> "" Then
                        lDrivers.Add(New DriverMessage("", lDriverName2, lCarID, False))
                    End If
                Next

                ' The list only grows. When a later "$PI" names fewer drivers, the extra entries
                ' from the earlier one stay. For example, 3 stored names followed by a 2-driver
                ' update keep the old name at index 2.
                While lDriverList.Count < lDrivers.Count
                    lDriverList.Add("")
                End While

                For i = 0 To lDrivers.Count - 1
                    ' Stores each driver's LastName. "$CH" and "$OUT" report this value for a
                    ' driver line.
                    lDriverList(i) = lDrivers(i).LastName
                Next

                ' CInt throws on a car ID that is not numeric, including one left empty after the
                ' zeros are removed. The whole line is then dropped by the catching caller.
                Dim lCompetitor = New CompetitorMessage(lCarID, lCarID, CInt(lCarID), 0, lClass, fcNo, lPilote)

                ' The -1 seed lets a first pit-out with a count of 0 or more pass the check in
                ' $OUT. The seed is added only when the car has no count yet, so a repeated $PI
                ' keeps the stored count; the dictionary is cleared on a session change.
                If Not myDictOfNumberOfPitstops.ContainsKey(lCarID) Then myDictOfNumberOfPitstops.Add(lCarID, -1)

                ' The class text is used as both the class key and its description.
                Dim lClassMsg = New ClassInformationMessage(lClass, lClass)

                ' VB sizes the array by its upper bound, so this holds Count + 3 slots: raw,
                ' class, competitor, then the drivers from index 3.
                Dim lNewArray(lDrivers.Count + 2) As BaseTimingMessage
                lNewArray(0) = New RawTextMessage(Date.Now(), aRawString, aSocketID)

                lNewArray(1) = lClassMsg

                lNewArray(2) = lCompetitor

                For i = 0 To lDrivers.Count - 1
                    lNewArray(i + 3) = lDrivers(i)
                Next

                Return lNewArray
            Case "$CL" 'clocks and lap crossings
                Dim lReturnList As New List(Of BaseTimingMessage)

                lReturnList.Add(New RawTextMessage(Date.Now, aRawString, aSocketID))

                ' Field 1 is the car ID and field 2 the lap number. Fields 8, 12 and 5 are
                ' millisecond values, all scaled to seconds before use.
                Dim lCarID = anArray(1).Trim
                Dim lLapNumber As Integer

                Dim lSector1Time = StringFunctions.ParseStringAsDouble(anArray(8))
                Dim lSector2Time = StringFunctions.ParseStringAsDouble(anArray(12))
                Dim lSector1Number = StringFunctions.ParseStringAsDouble(anArray(5))

                ' All four values must parse. Field 12 is checked after scaling, and a lap result
                ' is sent only when it is below 3400 seconds.
                If Integer.TryParse(anArray(2), lLapNumber) And Not Double.IsNaN(lSector1Time) And Not Double.IsNaN(lSector2Time) And Not (Double.IsNaN(lSector1Number)) Then
                    lSector2Time /= 1000.0
                    If lSector2Time < 3400 Then
                        lReturnList.Add(New LaptimeResultsUpdateMessage(lCarID, lLapNumber, lSector1Time / 1000.0, lSector2Time, -1, lSector1Number / 1000.0))
                    End If
                End If

                Dim lSectTimeSeconds As Double
                Dim lCount As Integer = 0
                ' Runs three times, for sectors "S1", "S2" and "S3". Pass n reads the value in
                ' field 9+n and the checked value in field 13+n. For example, n = 1 reads fields
                ' 10 and 14. In the sector name, + binds tighter than &, so the name is "S" &
                ' (n+1).
                Do
                    lSectTimeSeconds = StringFunctions.ParseStringAsDouble(anArray(9 + lCount))
                    Dim lSectTimeMilliseconds = StringFunctions.ParseStringAsDouble(anArray(13 + lCount))

                    If Not Double.IsNaN(lSectTimeSeconds) And Not Double.IsNaN(lSectTimeMilliseconds) Then
                        lSectTimeMilliseconds /= 1000.0
                        If lSectTimeMilliseconds < 3400 Then
                            lReturnList.Add(New SectorTimeResultsUpdateMessage(lCarID, "S" & lCount + 1, lSectTimeSeconds / 1000.0, lSectTimeMilliseconds, -1, -1))
                        End If
                    End If

                    lCount += 1
                Loop While lCount <= 2

                ' Fields 16 and 17 must both parse. They are passed to the "Speed1" top-speed
                ' result as they are, with no scaling.
                Dim lSpeedValue = StringFunctions.ParseStringAsDouble(anArray(16))
                Dim lSpeedPointNumber = StringFunctions.ParseStringAsDouble(anArray(17))

                If Not Double.IsNaN(lSpeedValue) And Not Double.IsNaN(lSpeedPointNumber) Then
                    lReturnList.Add(New TopSpeedResultsUpdateMessage(lCarID, "Speed1", lSpeedValue, lSpeedPointNumber, -1))
                End If

                If lReturnList.Count > 0 Then
                    Return lReturnList.ToArray
                Else
                    Return Nothing
                End If
            Case "$FC"
                Return {New RawTextMessage(Date.Now, aRawString, aSocketID)}
            Case "$RT" 'real time info
                Dim lReturnList As New List(Of BaseTimingMessage)

                lReturnList.Add(New RawTextMessage(Date.Now, aRawString, aSocketID))

                ' Reads a session time only from lines with exactly five fields. Field 3 must
                ' parse as a 32-bit integer of milliseconds. It goes out in a heartbeat with track
                ' status UNKNOWN.
                If anArray.Count = 5 Then
                    Dim lSessionTimeSeconds As Integer = 0
                    If Integer.TryParse(anArray(3).Trim, lSessionTimeSeconds) Then
                        Dim lHeartbeatMessage = New HeartbeatMessage(Enums.eTrackStatus.UNKNOWN, -1, -1, lSessionTimeSeconds / 1000.0, -1)
                        lReturnList.Add(lHeartbeatMessage)
                    End If
                End If

                Return lReturnList.ToArray
            Case "$I1"
                ' Field 3 is the time of day in milliseconds. Subtracting the start time of day
                ' turns it into session time. For example, a start of 10:00:00 (36000 s) and a
                ' field value of 36125500 give 125.5 s. With no "$ST", the start time of day is 0
                ' and the session time equals the time of day.
                Dim lCarID = anArray(1).Trim()
                Dim lSessionTimeMilliseconds = StringFunctions.ParseStringAsDouble(anArray(3).Trim())
                Dim lSessionTimeSeconds As Double

                Dim lReturnList As New List(Of BaseTimingMessage)
                lReturnList.Add(New RawTextMessage(Date.Now, aRawString, aSocketID))

                Dim lBasicStartMessage As AdvSectorTimeLineCrossing = Nothing
                If Not Double.IsNaN(lSessionTimeMilliseconds) Then
                    lSessionTimeSeconds = lSessionTimeMilliseconds / 1000
                    Dim lTODSessionTime = mySessionStartTime.TimeOfDay()
                    Dim lSessionTime = lSessionTimeSeconds - lTODSessionTime.TotalSeconds

                    ' Field 5 is the time, in milliseconds, carried by the line-"1" crossing. It
                    ' is skipped when it does not parse.
                    Dim lSector1Time = StringFunctions.ParseStringAsDouble(anArray(5).Trim())

                    If Not Double.IsNaN(lSector1Time) Then
                        lBasicStartMessage = New AdvSectorTimeLineCrossing(lCarID, "1", lSessionTimeMilliseconds / 1000, lSector1Time / 1000, False, lSessionTime, False)
                    End If

                    ' Only positive times feed the session-time estimate, so a zero field does not
                    ' disturb it.
                    If lSessionTimeMilliseconds > 0 Then UpdateSessionTimeCorrelation(lSessionTime)
                End If

                If lBasicStartMessage IsNot Nothing Then lReturnList.Add(lBasicStartMessage)

                If lReturnList.Count > 0 Then
                    Return lReturnList.ToArray
                Else
                    Return Nothing
                End If
            Case "$I2"
                ' Same handling as "$I1", but the crossing is reported for timing line "2".
                Dim lCarID = anArray(1).Trim()
                Dim lSessionTimeMilliseconds = StringFunctions.ParseStringAsDouble(anArray(3).Trim())
                Dim lSessionTimeSeconds As Double

                Dim lReturnList As New List(Of BaseTimingMessage)
                lReturnList.Add(New RawTextMessage(Date.Now, aRawString, aSocketID))

                Dim lBasicStartMessage As AdvSectorTimeLineCrossing = Nothing
                If Not Double.IsNaN(lSessionTimeMilliseconds) Then
                    lSessionTimeSeconds = lSessionTimeMilliseconds / 1000
                    Dim lTODSessionTime = mySessionStartTime.TimeOfDay()
                    Dim lSessionTime = lSessionTimeSeconds - lTODSessionTime.TotalSeconds

                    Dim lSector1Time = StringFunctions.ParseStringAsDouble(anArray(5).Trim())

                    If Not Double.IsNaN(lSector1Time) Then
                        lBasicStartMessage = New AdvSectorTimeLineCrossing(lCarID, "2", lSessionTimeMilliseconds / 1000, lSector1Time / 1000, False, lSessionTime, False)
                    End If

                    If lSessionTimeMilliseconds > 0 Then UpdateSessionTimeCorrelation(lSessionTime)
                End If

                If lBasicStartMessage IsNot Nothing Then lReturnList.Add(lBasicStartMessage)

                If lReturnList.Count > 0 Then
                    Return lReturnList.ToArray
                Else
                    Return Nothing
                End If
            Case "$CH" 'Crossing details - sector cross & pit in/out
                ' Field 1 is the car, field 3 the time of day in milliseconds, field 5 the last
                ' lap time in milliseconds, field 6 the pit status (with "g" in either case
                ' marking a pit crossing), field 7 the driver line and field 9 the time carried by
                ' the line-"3" crossing.
                Dim lCarID = anArray(1).Trim()
                Dim lPitStatus = anArray(6).Trim()

                Dim lSessionTime = StringFunctions.ParseStringAsDouble(anArray(3).Trim())
                Dim lReturnList As New List(Of BaseTimingMessage)
                lReturnList.Add(New RawTextMessage(Date.Now, aRawString, aSocketID))

                Dim lBasicStartMessage As BasicTimeCrossingMessage = Nothing
                Dim lBasicSectorTimeMessage As AdvSectorTimeLineCrossing = Nothing
                If Not Double.IsNaN(lSessionTime) Then
                    Dim lSessionTimeSeconds = lSessionTime / 1000
                    Dim lTODSessionTime = mySessionStartTime.TimeOfDay()
                    ' Converted to session time the same way as in "$I1". This value becomes the
                    ' session time of the lap crossing.
                    Dim lSessionTimeOfDay = lSessionTimeSeconds - lTODSessionTime.TotalSeconds

                    Dim lLastLapTime = StringFunctions.ParseStringAsDouble(anArray(5).Trim())
                    If Not Double.IsNaN(lLastLapTime) Then
                        lBasicStartMessage = New BasicTimeCrossingMessage(lCarID, lLastLapTime / 1000, lSessionTimeOfDay, lPitStatus.ToLower() = "g", False)
                    End If

                    Dim lSector1Time = StringFunctions.ParseStringAsDouble(anArray(9).Trim())
                    If Not Double.IsNaN(lSector1Time) Then
                        lBasicSectorTimeMessage = New AdvSectorTimeLineCrossing(lCarID, "3", lSessionTime / 1000, lSector1Time / 1000, True, lSessionTimeOfDay, False)
                    End If

                    If lSessionTime > 0 Then UpdateSessionTimeCorrelation(lSessionTimeOfDay)
                End If

                Dim lDriverLineNumber As Integer
                Dim lDriverMessage As DriverUpdateMessage = Nothing
                If Integer.TryParse(anArray(7).Trim(), lDriverLineNumber) Then
                    Dim lDriverList As List(Of String) = Nothing

                    If Not myDriverIndexNameCorrelation.TryGetValue(lCarID, lDriverList) Then
                        lDriverMessage = New DriverUpdateMessage(lCarID, lDriverLineNumber - 1, "")
                    Else
                        If lDriverLineNumber = 0 Then lDriverLineNumber = 1

                        If lDriverLineNumber - 1 < lDriverList.Count Then
                            lDriverMessage = New DriverUpdateMessage(lCarID, lDriverLineNumber - 1, lDriverList(lDriverLineNumber - 1))
                        Else
                            lDriverMessage = New DriverUpdateMessage(lCarID, lDriverLineNumber - 1, "")
                        End If
                    End If
                End If

                ' Output order is raw line, driver update, sector crossing, then any pit-in, lap
                ' crossing and lap result.
                If lDriverMessage IsNot Nothing Then lReturnList.Add(lDriverMessage)
                If lBasicSectorTimeMessage IsNot Nothing Then lReturnList.Add(lBasicSectorTimeMessage)

                ' After race control reports the chequered flag, each car that crosses is
                ' recorded, and later "$IN" lines for those cars are ignored.
                If myRaceIsFinished AndAlso Not myCarsThatCrossedChequeredFlag.Contains(lCarID) Then
                    myCarsThatCrossedChequeredFlag.Add(lCarID)
                End If

                If lBasicStartMessage IsNot Nothing Then
                    ' A "g" crossing for a car not yet in the pit list produces a pit-in ahead of
                    ' the crossing. Any other crossing removes the car from the list. As a result,
                    ' two "g" crossings in a row first mark the car in and then clear it.
                    If Not myListOfPitCrossingCars.Contains(lCarID) And lPitStatus.ToLower() = "g" Then
                        lReturnList.Add(New PitInMessage(lCarID, lBasicStartMessage.SessionTime, -1))
                        lReturnList.Add(lBasicStartMessage)
                        myListOfPitCrossingCars.Add(lCarID)
                    Else
                        lReturnList.Add(lBasicStartMessage)

                        If myListOfPitCrossingCars.Contains(lCarID) Then
                            myListOfPitCrossingCars.Remove(lCarID)
                        End If
                    End If
                End If

                'Below are laptime results
                Dim lLapNumber As Integer

                Dim lLapTime As Double = StringFunctions.ParseStringAsDouble(anArray(5))
                Dim lLapInProgress = StringFunctions.ParseStringAsDouble(anArray(4))
                Dim lFinalSector = StringFunctions.ParseStringAsDouble(anArray(3))

                ' Field 2 is the lap number, field 5 the lap time, field 4 the value checked
                ' against 3400 seconds, and field 3 the time of day. The time of day is turned
                ' into session time by subtracting the start time of day.
                If Int32.TryParse(anArray(2), lLapNumber) And Not Double.IsNaN(lLapTime) And Not Double.IsNaN(lLapInProgress) And Not Double.IsNaN(lFinalSector) Then
                    lLapInProgress /= 1000.0

                    If lLapInProgress < 3400 Then
                        lReturnList.Add(New LaptimeResultsUpdateMessage(lCarID, lLapNumber, lLapTime / 1000, lLapInProgress, -1, lFinalSector / 1000.0 - mySessionStartTime.TimeOfDay().TotalSeconds))
                    End If
                End If

                If lReturnList.Count > 0 Then
                    Return lReturnList.ToArray
                Else
                    Return Nothing
                End If
            Case "$MS"
                Dim lReturnList As New List(Of BaseTimingMessage)
                ' Field 1 is the race-control text. Since the line carries no time, the current
                ' session-time estimate timestamps every message built from it.
                Dim lReceivedMessage As String = anArray(1).Trim()
                Dim lSessionTime = GetSessionTime()

                lReturnList.Add(New RawTextMessage(Date.Now, aRawString, aSocketID))
                lReturnList.Add(New GeneralRaceControlMessage(lReceivedMessage, lSessionTime))

                ' Adds a track-status heartbeat when the text is a recognised flag, and slow-zone
                ' sector updates when it matches one of the sector patterns. Either list may be
                ' empty.
                lReturnList.AddRange(GetTrackStatusMessagesFromAlKamelRaceControlMessage(lReceivedMessage, lSessionTime))
                lReturnList.AddRange(GetTrackSectorStatusMessagesFromAlKamelRaceControlMessage(lReceivedMessage, lSessionTime))

                Return lReturnList.ToArray
            Case "$IN"
                Dim lCarID = anArray(1).Trim()
                ' A time that does not parse becomes -1 and skips both the chequered check and the
                ' pit-in-time check, so a pit-in with time -1 is still sent.
                Dim lSessionTime = StringFunctions.ParseStringAsDouble(anArray(2).Trim())

                If Double.IsNaN(lSessionTime) Then
                    lSessionTime = -1
                Else
                    ' Cars that crossed after the chequered flag produce nothing at all, not even
                    ' the raw line.
                    If myCarsThatCrossedChequeredFlag.Contains(lCarID) Then Return Nothing

                    lSessionTime /= 1000.0
                    ' Duplicates and out-of-order lines are dropped as raw only. For example,
                    ' after an accepted 5000000 ms (5000 s), a repeat of 5000000 is not greater
                    ' than the stored value and is not reported again.
                    If IsPitInTimeValid(lCarID, lSessionTime) Then
                        UpdatePitInTime(lCarID, lSessionTime)
                    Else
                        Return {New RawTextMessage(Date.Now, aRawString, aSocketID)}
                    End If
                End If

                If lSessionTime > 0 Then UpdateSessionTimeCorrelation(lSessionTime)

                If Not myListOfPitCrossingCars.Contains(lCarID) Then
                    myListOfPitCrossingCars.Add(lCarID)
                End If

                Dim lPitMessage As New PitInMessage(lCarID, lSessionTime, -1)

                Dim lReturnList() As BaseTimingMessage = {New RawTextMessage(Date.Now, aRawString, aSocketID), lPitMessage}
                Return lReturnList
            Case "$OUT", "$OU"
                ' Field 1 is the car, field 2 the session time in milliseconds, field 3 the driver
                ' line, field 4 the out time in milliseconds and field 6 the count compared with
                ' the stored pit count.
                Dim lCarID = anArray(1).Trim

                Dim lSessionTime As Double
                Dim lOutTime As Double
                Dim lDriverLineNumber As Integer

                Dim lLapCount = -1
                ' TryParse writes 0 on failure, so an unreadable field 6 counts as 0. The early
                ' exit happens only when the field reads -1, and it makes the function return
                ' Nothing.
                Integer.TryParse(anArray(6).Trim(), lLapCount)
                If lLapCount = -1 Then
                    Exit Select
                End If
                Dim lProcessIt = False
                ' The line is handled only when the count is higher than the stored one. With the
                ' -1 seed from "$PI", a first count of 0 passes and is stored, a repeat of 0
                ' returns Nothing, and a count of 1 passes again. A car never seen in "$PI" has
                ' its first count accepted as is.
                If myDictOfNumberOfPitstops.ContainsKey(lCarID) Then
                    If myDictOfNumberOfPitstops(lCarID) < lLapCount Then
                        myDictOfNumberOfPitstops(lCarID) = lLapCount
                        lProcessIt = True
                    End If
                Else
                    myDictOfNumberOfPitstops.Add(lCarID, lLapCount)
                    lProcessIt = True
                End If

                If lProcessIt Then
                    lSessionTime = StringFunctions.ParseStringAsDouble(anArray(2).Trim())
                    If Double.IsNaN(lSessionTime) Then
                        lSessionTime = -1
                    Else
                        lSessionTime /= 1000.0
                    End If
                    If lSessionTime > 0 Then UpdateSessionTimeCorrelation(lSessionTime)


                    lOutTime = StringFunctions.ParseStringAsDouble(anArray(4).Trim())
                    If Double.IsNaN(lOutTime) Then
                        lOutTime = -1
                    Else
                        lOutTime /= 1000.0
                    End If
                    ' An out time of exactly 0 yields the raw line only, but the pit count has
                    ' already been raised above.
                    If lOutTime = 0 Then
                        Return {New RawTextMessage(Date.Now, aRawString, aSocketID)}
                    End If

                    If myListOfPitCrossingCars.Contains(lCarID) Then myListOfPitCrossingCars.Remove(lCarID)

                    Dim lPitMessage As New PitOutMessage(lCarID, lSessionTime, lOutTime, -1)

                    ' Without a readable driver line, only the raw line and the pit-out are
                    ' returned. Otherwise a driver update is placed between them, chosen by the
                    ' same lookup rules as in "$CH".
                    If Not Integer.TryParse(anArray(3).Trim(), lDriverLineNumber) Then
                        Dim lRetValue() As BaseTimingMessage = {New RawTextMessage(Date.Now, aRawString, aSocketID), lPitMessage}
                        Return lRetValue
                    End If


                    Dim lDriverMessage As DriverUpdateMessage
                    Dim lDriverList As List(Of String) = Nothing

                    If Not myDriverIndexNameCorrelation.TryGetValue(lCarID, lDriverList) Then
                        lDriverMessage = New DriverUpdateMessage(lCarID, lDriverLineNumber - 1, "")
                    Else
                        If lDriverLineNumber = 0 Then lDriverLineNumber = 1

                        If lDriverLineNumber - 1 < lDriverList.Count Then
                            lDriverMessage = New DriverUpdateMessage(lCarID, lDriverLineNumber - 1, lDriverList(lDriverLineNumber - 1))
                        Else
                            lDriverMessage = New DriverUpdateMessage(lCarID, lDriverLineNumber - 1, "")
                        End If
                    End If

                    Dim lReturnValue() As BaseTimingMessage = {New RawTextMessage(Date.Now, aRawString, aSocketID), lDriverMessage, lPitMessage}
                    Return lReturnValue
                Else
                    Return Nothing
                End If
            Case "$GP"
                Dim lReturnValue() As BaseTimingMessage = {New RawTextMessage(Date.Now, aRawString, aSocketID)}
                Return lReturnValue
            Case "$ME"
                ' Weather is read only from lines with more than twelve fields. Fields 7, 6, 9, 4
                ' and 10 give ambient temperature, road temperature, wind direction, wind speed
                ' and humidity.
                If anArray.Count > 12 Then
                    Dim sessionTime = GetSessionTime()
                    Dim ambTemp? As Double = StringFunctions.ParseStringAsDouble(anArray(7))

                    Dim roadTemp? As Double = StringFunctions.ParseStringAsDouble(anArray(6))
                    Dim windDir? As Double = StringFunctions.ParseStringAsDouble(anArray(9))
                    Dim windSpeed? As Double = StringFunctions.ParseStringAsDouble(anArray(4))
                    Dim humidity? As Double = StringFunctions.ParseStringAsDouble(anArray(10))

                    ' Any reading that does not parse (NaN) is turned into an empty value, so it
                    ' is passed on as missing rather than NaN.
                    If Double.IsNaN(ambTemp.GetValueOrDefault) Then ambTemp = Nothing
                    If Double.IsNaN(roadTemp.GetValueOrDefault) Then roadTemp = Nothing
                    If Double.IsNaN(windDir.GetValueOrDefault) Then windDir = Nothing
                    If Double.IsNaN(windSpeed.GetValueOrDefault) Then windSpeed = Nothing
                    If Double.IsNaN(humidity.GetValueOrDefault) Then humidity = Nothing

                    Dim lTime = Date.Now
                    ' The weather time of day comes from the local wall clock, not from the line,
                    ' and is cut to whole seconds.
                    Dim sessionTODTime = New TimeSpan(lTime.Hour, lTime.Minute, lTime.Second)

                    Dim lMessageList As New List(Of BaseTimingMessage)(
                     {New RawTextMessage(Date.Now, aRawString, aSocketID)})

                    lMessageList.Add(New WeatherTSMessage(sessionTime, sessionTODTime.TotalSeconds, ambTemp, roadTemp, windDir, windSpeed, humidity, Nothing, Nothing))

                    Dim lTimeOfDay = -1
                    If Integer.TryParse(anArray(5), lTimeOfDay) Then
                        Dim sessionTOD = lTimeOfDay.GetDateTimeFromUnixTimestamp()
                        Dim sessionTODSeconds = sessionTOD.Hour * 3600 + sessionTOD.Minute * 60 + sessionTOD.Second
                    End If

                    Return lMessageList.ToArray()
                Else
                    Return {New RawTextMessage(Date.Now, aRawString, aSocketID)}
                End If
            Case "$VI" 'Speedtrap
                Dim lReturnList As New List(Of BaseTimingMessage)
                lReturnList.Add(New RawTextMessage(Date.Now, aRawString, aSocketID))

                ' Field 1 is the car, field 3 the session time and field 2 the speed. Both numbers
                ' are passed to the "Speed1" crossing without scaling.
                Dim lCarID = anArray(1).Trim
                Dim lSessionTime = StringFunctions.ParseStringAsDouble(anArray(3))
                Dim lSpeed = StringFunctions.ParseStringAsDouble(anArray(2))
                If Not Double.IsNaN(lSessionTime) And Not Double.IsNaN(lSpeed) Then
                    lReturnList.Add(New SpeedTrapCrossingMessage(lCarID, "Speed1", lSessionTime, lSpeed, -1, Double.MaxValue, False))
                End If

                If lReturnList.Count > 0 Then
                    Return lReturnList.ToArray
                Else
                    Return Nothing
                End If
            Case "$ERROR" 'Ignore.
                If anArray.Count >= 2 Then
                    Dim lError As String = anArray(1)
                End If
                Return {New RawTextMessage(Date.Now, aRawString, aSocketID)}
            Case Else 'Unknown message type
                Return {New RawTextMessage(Date.Now, aRawString, aSocketID)}
        End Select
    End Function

    ''' <summary>
    ''' Holds the default Date until set. Its time of day is then zero, so the session times derived
    ''' from time-of-day values equal those values unchanged.
    ''' </summary>
    Protected mySessionStartTime As Date

    ''' <summary>
    ''' Trims the line, splits it on ";" and rejects it with Nothing when field 0 is empty or does
    ''' not start with "$". Tags are matched exactly, so "$in" falls to the unknown-tag branch.
    ''' Exceptions are not caught here.
    ''' </summary>
    Public Function ProcessSingleRawMessage(aRawString As String, aSocketID As String) As BaseTimingMessage()
        aRawString = aRawString.Trim()
        Dim anArray = aRawString.Split(";")

        If anArray.Count = 0 Then Return Nothing

        If (anArray(0).Length < 1) Then Return Nothing

        If anArray(0)(0) <> "$" Then Return Nothing

        Return ProcessSplitMessageString(aRawString, aSocketID, anArray)
    End Function

    ''' <summary>
    ''' Cars that have crossed the line since the chequered flag. Cleared only on a session change.
    ''' </summary>
    Protected myCarsThatCrossedChequeredFlag As New List(Of String)
    Protected myRaceIsFinished As Boolean = False

    ''' <summary>
    ''' Highest pit count accepted per car. "$PI" seeds it with -1 and "$OUT" raises it. Cleared on
    ''' a session change.
    ''' </summary>
    Private myDictOfNumberOfPitstops As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Turns race-control text into track status, ignoring case. "track clear" and "pits open" may
    ''' appear anywhere in the text, while the other phrases must be the whole text. Green checks
    ''' come first, so a text containing "track clear" reports RACING. Text that matches nothing
    ''' returns an empty list.
    ''' </summary>
    Private Function GetTrackStatusMessagesFromAlKamelRaceControlMessage(aRaceControl As String, aSessionTime As Double) As List(Of BaseTimingMessage)
        Dim lMessages As New List(Of BaseTimingMessage)

        If aRaceControl.Trim.ToLower() = "green flag" OrElse aRaceControl.ToLower().Contains("track clear") OrElse aRaceControl.ToLower().Contains("pits open") OrElse aRaceControl.ToLower() = "pit lane open" Then
            lMessages.Add(New HeartbeatMessage(Enums.eTrackStatus.RACING, -1, -1, aSessionTime, -1))
        ElseIf aRaceControl.Trim.ToLower() = "safety car" OrElse aRaceControl.Trim.ToLower() = "safety car flag" Then
            lMessages.Add(New HeartbeatMessage(Enums.eTrackStatus.SEMIFCY, -1, -1, aSessionTime, -1))
        ElseIf aRaceControl.Trim.ToLower() = "full course yellow" Then
            lMessages.Add(New HeartbeatMessage(Enums.eTrackStatus.FCY, -1, -1, aSessionTime, -1))
        ElseIf aRaceControl.Trim.ToLower() = "chequered flag" Then
            ' This flag stays set until a session line with a new session name resets it.
            myRaceIsFinished = True
            lMessages.Add(New HeartbeatMessage(Enums.eTrackStatus.CHEQUERED, -1, -1, aSessionTime, -1))
        End If

        Return lMessages
    End Function

    ''' <summary>
    ''' Matches race-control text against fixed, case-sensitive uppercase patterns. Yellow patterns
    ''' mark sectors SECTOR_YELLOW, and "REMOVED" patterns mark them RACING. Groups.Count is fixed
    ''' by each pattern, so the Count checks hold for every match. The first two patterns send bare
    ''' zone numbers; the rest add the prefix "SZ".
    ''' </summary>
    Public Shared Function GetTrackSectorStatusMessagesFromAlKamelRaceControlMessage(aRaceControl As String, aSessionTime As Double) As List(Of BaseTimingMessage)
        Dim lMessages As New List(Of BaseTimingMessage)

        Dim lMatches As MatchCollection

        ' "SLOW ZONE AT ZONE 3, 4, 5" gives "3" from group 1 and "4" and "5" from the captures of
        ' group 3, so three yellow updates. A single zone leaves group 3 without captures.
        lMatches = Regex.Matches(aRaceControl, "SLOW\s?ZONE\s?AT\s?ZONE (\d{1,2})(,\s(\d{1,2}))*")
        For Each pMatch As Match In lMatches
            If pMatch.Groups.Count >= 1 Then
                lMessages.Add(New TrackSectorStatusMessage(pMatch.Groups(1).Value.Trim(), Enums.eTrackStatus.SECTOR_YELLOW, aSessionTime))
            End If
            If pMatch.Groups.Count >= 3 Then
                For Each pCapture As Capture In pMatch.Groups(3).Captures
                    lMessages.Add(New TrackSectorStatusMessage(pCapture.Value.Trim(), Enums.eTrackStatus.SECTOR_YELLOW, aSessionTime))
                Next
            End If
        Next

        lMatches = Regex.Matches(aRaceControl, "SLOW\s?ZONE\s?REMOVED\s?AT\s?ZONE (\d{1,2})(,\s(\d{1,2}))*")
        For Each pMatch As Match In lMatches
            If pMatch.Groups.Count >= 1 Then
                lMessages.Add(New TrackSectorStatusMessage(pMatch.Groups(1).Value.Trim(), Enums.eTrackStatus.RACING, aSessionTime))
            End If
            If pMatch.Groups.Count >= 3 Then
                For Each pCapture As Capture In pMatch.Groups(3).Captures
                    lMessages.Add(New TrackSectorStatusMessage(pCapture.Value.Trim(), Enums.eTrackStatus.RACING, aSessionTime))
                Next
            End If
        Next

        ' For "NEXT SLOW AT Z 1, Z 2, SLOW AT SECTORS 4, 5 (Z 3, Z 4)", group 4 captures each
        ' listed number before the last ("4") and group 5 holds the last ("5"), which gives "SZ4"
        ' and "SZ5".
        lMatches = Regex.Matches(aRaceControl, "^NEXT SLOW AT (Z \d{1,2}, )*Z \d{1,2}, SLOW AT SECTOR(S)? ((\d{1,2}), )*(\d{1,2}) \((Z \d{1,2}, )*Z \d{1,2}\)$")
        For Each pMatch As Match In lMatches
            If pMatch.Groups.Count >= 6 Then
                Dim pGroup = pMatch.Groups(4)
                If pGroup.Captures.Count > 0 Then
                    For Each pCapture As Capture In pGroup.Captures
                        lMessages.Add(New TrackSectorStatusMessage("SZ" + pCapture.Value, Enums.eTrackStatus.SECTOR_YELLOW, aSessionTime))
                    Next
                End If
                Dim pGroup2 = pMatch.Groups(5)
                If pGroup2.Captures.Count > 0 Then
                    lMessages.Add(New TrackSectorStatusMessage("SZ" + pGroup2.Captures(0).Value, Enums.eTrackStatus.SECTOR_YELLOW, aSessionTime))
                End If
            End If
        Next

        ' Same layout as the pattern above, with an extra "Z" after "AT" and after "SECTOR(S)", so
        ' the sector groups keep the same numbers.
        lMatches = Regex.Matches(aRaceControl, "^NEXT SLOW AT Z (Z \d{1,2}, )*Z \d{1,2}, SLOW AT SECTOR(S)? Z ((\d{1,2}), )*(\d{1,2}) \((Z \d{1,2}, )*Z \d{1,2}\)$")
        For Each pMatch As Match In lMatches
            If pMatch.Groups.Count >= 6 Then
                Dim pGroup = pMatch.Groups(4)
                If pGroup.Captures.Count > 0 Then
                    For Each pCapture As Capture In pGroup.Captures
                        lMessages.Add(New TrackSectorStatusMessage("SZ" + pCapture.Value, Enums.eTrackStatus.SECTOR_YELLOW, aSessionTime))
                    Next
                End If
                Dim pGroup2 = pMatch.Groups(5)
                If pGroup2.Captures.Count > 0 Then
                    lMessages.Add(New TrackSectorStatusMessage("SZ" + pGroup2.Captures(0).Value, Enums.eTrackStatus.SECTOR_YELLOW, aSessionTime))
                End If
            End If
        Next

        ' Single-sector form. "NEXT SLOW AT AT Z Z 7, SLOW AT SECTOR AT Z 7 (Z 7)" gives "SZ7"
        ' from group 1.
        lMatches = Regex.Matches(aRaceControl, "^NEXT SLOW AT AT Z Z \d{1,2}, SLOW AT SECTOR AT Z (\d{1,2}) \((Z \d{1,2})\)$")
        For Each pMatch As Match In lMatches
            If pMatch.Groups.Count >= 2 Then
                Dim pGroup2 = pMatch.Groups(1)
                If pGroup2.Captures.Count > 0 Then
                    lMessages.Add(New TrackSectorStatusMessage("SZ" + pGroup2.Captures(0).Value, Enums.eTrackStatus.SECTOR_YELLOW, aSessionTime))
                End If
            End If
        Next

        ' Group 1 takes the whole number list, which is then split on commas. "NEXT SLOW AT MP 1,
        ' MP 2, SLOW AT ZONES 3, 4 (MP 3, MP 4)" gives "3, 4", then "SZ3" and "SZ4" after Trim.
        lMatches = Regex.Matches(aRaceControl, "^NEXT SLOW AT(?: AT MP)? (?:MP \d{1,2}, )+SLOW AT ZONES?(?: AT MP)? ((?:\d{1,2}(?:, )?)+) \((?:MP \d{1,2}(?:, )?)+\)$")
        For Each pMatch As Match In lMatches
            If pMatch.Groups.Count >= 2 Then
                Dim pGroup = pMatch.Groups(1)
                If pGroup.Captures.Count > 0 Then
                    Dim lValues = pGroup.Captures(0).Value.Split(",")

                    For Each pValue In lValues
                        lMessages.Add(New TrackSectorStatusMessage("SZ" + pValue.Trim, Enums.eTrackStatus.SECTOR_YELLOW, aSessionTime))
                    Next
                End If
            End If
        Next

        ' Removal counterpart of the "NEXT SLOW AT" pattern, with the same group numbering,
        ' setting the sectors back to RACING.
        lMatches = Regex.Matches(aRaceControl, "^NEXT SLOW REMOVED AT (Z \d{1,2}, )*Z \d{1,2}, SLOW SECTOR(S)? REMOVED AT ((\d{1,2}), )*(\d{1,2}) \((Z \d{1,2}, )*Z \d{1,2}\)$")
        For Each pMatch As Match In lMatches
            If pMatch.Groups.Count >= 6 Then
                Dim pGroup = pMatch.Groups(4)
                If pGroup.Captures.Count > 0 Then
                    For Each pCapture As Capture In pGroup.Captures
                        lMessages.Add(New TrackSectorStatusMessage("SZ" + pCapture.Value, Enums.eTrackStatus.RACING, aSessionTime))
                    Next
                End If
                Dim pGroup2 = pMatch.Groups(5)
                If pGroup2.Captures.Count > 0 Then
                    lMessages.Add(New TrackSectorStatusMessage("SZ" + pGroup2.Captures(0).Value, Enums.eTrackStatus.RACING, aSessionTime))
                End If
            End If
        Next

        ' Anchored at the start, so it does not also fire on the "NEXT SLOW REMOVED" text above.
        ' Here the group numbers are one lower because there is no leading zone list.
        lMatches = Regex.Matches(aRaceControl, "^SLOW SECTOR(S)? REMOVED AT ((\d{1,2}), )*(\d{1,2}) \((Z \d{1,2}, )*Z \d{1,2}\)$")
        For Each pMatch As Match In lMatches
            If pMatch.Groups.Count >= 6 Then
                Dim pGroup = pMatch.Groups(3)
                If pGroup.Captures.Count > 0 Then
                    For Each pCapture As Capture In pGroup.Captures
                        lMessages.Add(New TrackSectorStatusMessage("SZ" + pCapture.Value, Enums.eTrackStatus.RACING, aSessionTime))
                    Next
                End If
                Dim pGroup2 = pMatch.Groups(4)
                If pGroup2.Captures.Count > 0 Then
                    lMessages.Add(New TrackSectorStatusMessage("SZ" + pGroup2.Captures(0).Value, Enums.eTrackStatus.RACING, aSessionTime))
                End If
            End If
        Next

        ' Not anchored at the start. Like the "SLOW AT ZONES" pattern, it splits group 1 on commas
        ' and sets each "SZ" sector to RACING.
        lMatches = Regex.Matches(aRaceControl, "SLOW ZONES? REMOVED AT?(?: AT MP)? ((?:\d{1,2}(?:, )?)+) \((?:MP \d{1,2}(?:, )?)+\)$")
        For Each pMatch As Match In lMatches
            If pMatch.Groups.Count >= 2 Then
                Dim pGroup = pMatch.Groups(1)
                If pGroup.Captures.Count > 0 Then
                    Dim lValues = pGroup.Captures(0).Value.Split(",")

                    For Each pValue In lValues
                        lMessages.Add(New TrackSectorStatusMessage("SZ" + pValue.Trim, Enums.eTrackStatus.RACING, aSessionTime))
                    Next
                End If

            End If
        Next

        Return lMessages
    End Function

    ''' <summary>
    ''' The id of the last row read. It starts at 0, so the first poll fetches every row of the
    ''' session with a positive id.
    ''' </summary>
    Private myLastId As Integer

    ''' <summary>
    ''' Fetches the rows of the configured session that come after myLastId. Each row's id
    ''' overwrites myLastId, so the next poll continues after the last row read. Only column 2 (the
    ''' line text) is kept. The reader is closed before parsing begins, and a line that throws
    ''' contributes nothing.
    ''' </summary>
    Public Function ProcessStream(aConn As MySqlConnection) As BaseTimingMessage() Implements IMySQLTSMessageParser.ProcessStream
        Dim lMessageList As New List(Of String)
        Dim lQuery = "SELECT * FROM trame where id_session=@sessionId and id>@lastId"
        Dim cmd = New MySqlCommand(lQuery, aConn)
        cmd.Parameters.AddWithValue("@sessionId", mySessionId)
        cmd.Parameters.AddWithValue("@lastId", myLastId)

        Dim reader = cmd.ExecuteReader()

        While reader.Read()
            Dim lID = reader.GetInt32(0)
            myLastId = lID

            Dim lCarIndex = reader.GetInt32(1)
            Dim lMessage = reader.GetString(2)

            lMessageList.Add(lMessage)
        End While

        reader.Close()
        reader.Dispose()

        Dim lMessageArray = lMessageList.ToArray
        Dim lListOfMessages As New List(Of BaseTimingMessage)

        For i = 0 To lMessageArray.Count - 1
            Dim lArrayOfNewMessages As BaseTimingMessage()
            Try
                lArrayOfNewMessages = ProcessSingleRawMessage(lMessageArray(i).Trim, 13306)
            Catch ex As Exception
                lArrayOfNewMessages = Nothing
            End Try
            If lArrayOfNewMessages IsNot Nothing Then lListOfMessages.AddRange(lArrayOfNewMessages)
        Next

        Return lListOfMessages.ToArray
    End Function

    ''' <summary>
    ''' Starts every feed with the default three-sector track, before any "$ST" sends its own copy.
    ''' </summary>
    Protected Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return {CreateDefault3SectorTrack()}
    End Function

    ''' <summary>
    ''' Returns the index of the first lap, sector or speed-trap crossing. For example, [raw,
    ''' session info, raw, sector crossing] gives 3. A list with no crossing gives its Count, and an
    ''' empty list gives 0.
    ''' </summary>
    Public Overridable Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim lIndex As Integer = 0
        Try
            While lIndex < aRawMessageList.Count AndAlso
                Not (TypeOf aRawMessageList(lIndex) Is BasicTimeCrossingMessage Or
                     TypeOf aRawMessageList(lIndex) Is AdvSectorTimeLineCrossing Or
                     TypeOf aRawMessageList(lIndex) Is SpeedTrapCrossingMessage)
                lIndex += 1
            End While

        Catch ex As Exception

        End Try

        Return lIndex
    End Function

    ''' <summary>
    ''' Parses one stored line. It returns an empty array, never Nothing, when the line is rejected
    ''' or throws.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Dim lReturnList As New List(Of BaseTimingMessage)
        Dim lArrayOfNewMessages As BaseTimingMessage()
        Try
            lArrayOfNewMessages = ProcessSingleRawMessage(streamData.Trim(), 13306)
        Catch ex As Exception
            lArrayOfNewMessages = Nothing
        End Try

        If lArrayOfNewMessages IsNot Nothing Then lReturnList.AddRange(lArrayOfNewMessages)

        Return lReturnList.ToArray
    End Function

    ''' <summary>
    ''' Reads the whole file and parses it line by line in file order, joining the results. Parser
    ''' state carries from line to line, so a "$ST" earlier in the file anchors the times of later
    ''' crossings.
    ''' </summary>
    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        Dim lReturnList As New List(Of BaseTimingMessage)

        Dim lArrayOfStrings = IO.File.ReadAllLines(aFilePath)

        For Each pString In lArrayOfStrings
            lReturnList.AddRange(ProcessDatabaseStream(pString, "3306"))
        Next

        Return lReturnList.ToArray
    End Function
End Class
