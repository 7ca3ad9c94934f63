' Derives sector times and speed-trap speeds from raw loop crossings, using sector and trap
' definitions supplied by the caller rather than by the timing feed. Initialize or AddSector
' builds the definitions. Each ProcessExternalLoopCrossing call then looks up the car's earlier
' crossings, emits messages for any sector or trap ending at the crossed loop, stores the new
' crossing, and drops stored times that have been read often enough. myLoopUsageCount is rebuilt
' whenever the definitions change and sets how many reads a loop's stored time survives, so one
' crossing can feed several sectors and traps before it is discarded.
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.DataContainers
Imports NLog

Public Class BaseDoubleFeedManager

    ''' <summary>
    ''' For one car, maps each loop name to that car's most recent crossing of the loop.
    ''' </summary>
    Private Class CarCrossingHistories : Inherits Dictionary(Of String, CrossingInfo)
    End Class

    Private Class CrossingInfo
        Public Property CrossingTime As Double
        ''' <summary>
        ''' Counts how many times the stored time has been read since it was last set; ClearTimes
        ''' compares this against the loop's entry in myLoopUsageCount.
        ''' </summary>
        Public Property UsageCount As Integer = 0

        Public Sub New(crossingTime As Double)
            MyBase.New()
            Me.CrossingTime = crossingTime
        End Sub
    End Class

    Private Class ManualSpeedTrapDefinition
        Public Property StartTimeLine As String
        Public Property EndTimeLine As String
        Public Property SpeedTrapName As String
        Public Property SectorLength As Double
        Public Property SpeedTrapIndex As Integer

        Public Sub New(aSectorName As String,
                       aStartTimeLine As String,
                       anEndTimeLine As String,
                       aSectorLength As Double,
                       aSpeedTrapIndex As Integer)

            Me.SpeedTrapName = aSectorName
            Me.StartTimeLine = aStartTimeLine
            Me.EndTimeLine = anEndTimeLine
            Me.SectorLength = aSectorLength
            Me.SpeedTrapIndex = aSpeedTrapIndex
        End Sub
    End Class

    ''' <summary>
    ''' Start and end lists pair by index, start i with end i, and the last end line is the loop
    ''' whose crossing completes the sector.
    ''' </summary>
    Private Class ManualSectorDefinition
        Public Property StartTimeLine As List(Of String)
        Public Property EndTimeLine As List(Of String)
        Public Property SectorName As String

        Public Sub New(aSectorName As String,
                       aStartTimeLine As List(Of String),
                       anEndTimeLine As List(Of String))

            Me.SectorName = aSectorName
            Me.StartTimeLine = aStartTimeLine
            Me.EndTimeLine = anEndTimeLine
        End Sub
    End Class

    Private Shared logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))
    Private mySectors As New List(Of ManualSectorDefinition)
    Private mySpeedTraps As New List(Of ManualSpeedTrapDefinition)
    ''' <summary>
    ''' Maps a car ID to that car's crossing history; cars are only removed by Reset, and cleared
    ''' times are kept as Double.MaxValue.
    ''' </summary>
    Private myTimelineCrossingDictionary As New Dictionary(Of String, CarCrossingHistories)
    ''' <summary>
    ''' Maps a loop name to the number of reads a stored crossing of that loop survives; loops
    ''' missing from this map are cleared after every processed crossing.
    ''' </summary>
    Private myLoopUsageCount As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Each key names a sector or speed trap, and the kind is chosen by how many
    ''' semicolon-separated loops its value holds. Entries with null values are skipped, and a
    ''' single loop or an odd count above 3 adds nothing. Speed-trap indices are handed out one
    ''' after another from aStartingIndexForSpeedTraps: starting at 5 with two valid traps gives 5
    ''' and 6.
    ''' </summary>
    Public Sub Initialize(aConnectionOptions As CommunicationInterfaceOptions, aStartingIndexForSpeedTraps As Integer)
        For Each kvPair In aConnectionOptions.AdditionalConnectionInformation
            If kvPair.Value Is Nothing Then
                Continue For
            End If

            Dim loops As String() = kvPair.Value.Split(";")

            'kvPair.Key = sector name
            'kvpair.value = a semi-colon separated list of loop names for start and end
            Dim startTimeLines As New List(Of String)
            Dim endTimeLines As New List(Of String)

            Select Case loops.Count
                Case = 2
                    startTimeLines.Add(loops(0).Trim)
                    endTimeLines.Add(loops(1).Trim)
                    mySectors.Add(New ManualSectorDefinition(kvPair.Key, startTimeLines, endTimeLines))
                ' Three items are a start loop, an end loop and a length, and they make a speed
                ' trap instead of a sector; a length that parses as NaN drops the entry without
                ' using up an index.
                Case = 3
                    startTimeLines.Add(loops(0).Trim)
                    endTimeLines.Add(loops(1).Trim)
                    Dim newSectorLength As Double = StringFunctions.ParseStringAsDouble(loops(2))
                    If Not Double.IsNaN(newSectorLength) Then
                        mySpeedTraps.Add(New ManualSpeedTrapDefinition(kvPair.Key, startTimeLines(0), endTimeLines(0), newSectorLength, aStartingIndexForSpeedTraps))
                        aStartingIndexForSpeedTraps += 1
                    End If

                Case > 3
                    ' Items alternate start and end, so "A;B;C;D" gives starts A and C and ends B
                    ' and D, and the sector is timed as (B-A)+(D-C).
                    If loops.Count Mod 2 = 0 Then   'Only accept this if there are an even number of loops! We have a start and an end for all sections!
                        For idx As Integer = 0 To loops.Count - 1
                            If idx Mod 2 <> 0 Then
                                endTimeLines.Add(loops(idx))
                            Else
                                startTimeLines.Add(loops(idx))
                            End If
                        Next

                        mySectors.Add(New ManualSectorDefinition(kvPair.Key, startTimeLines, endTimeLines))
                    End If
            End Select

            ' Recomputed after every key so the thresholds always match all the definitions added
            ' so far.
            ResetLoopUsageCount()
        Next
    End Sub

    ''' <summary>
    ''' Counts how often each loop's stored time will be read by the handlers: once per sector that
    ''' uses it as a start line, once per sector that uses it as a non-final end line, and once per
    ''' speed trap that starts there. A sector's final end line is the live crossing and is never
    ''' looked up, so it adds nothing. For example, a loop that starts one sector and one trap gets
    ''' 2, so its time survives until both have used it.
    ''' </summary>
    Private Sub ResetLoopUsageCount()
        myLoopUsageCount.Clear()

        For Each s In mySectors
            For Each loop_ In s.StartTimeLine
                If myLoopUsageCount.ContainsKey(loop_) Then
                    myLoopUsageCount(loop_) += 1
                Else
                    myLoopUsageCount(loop_) = 1
                End If
            Next

            For Each loop_ In s.EndTimeLine.Take(s.EndTimeLine.Count - 1)
                If myLoopUsageCount.ContainsKey(loop_) Then
                    myLoopUsageCount(loop_) += 1
                Else
                    myLoopUsageCount(loop_) = 1
                End If
            Next
        Next

        For Each st In mySpeedTraps
            If myLoopUsageCount.ContainsKey(st.StartTimeLine) Then
                myLoopUsageCount(st.StartTimeLine) += 1
            Else
                myLoopUsageCount(st.StartTimeLine) = 1
            End If

            ' A trap's end line gets a zero threshold only when nothing else uses it, which clears
            ' its time right after it is stored; a count already set by a sector is kept.
            If Not myLoopUsageCount.ContainsKey(st.EndTimeLine) Then
                myLoopUsageCount(st.EndTimeLine) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Blank names, null or empty loop lists, and names already used by a sector (compared ignoring
    ''' case) are ignored without error.
    ''' </summary>
    Public Sub AddSector(sectorName As String, startTimelines As List(Of String), endTimelines As List(Of String))
        If Not String.IsNullOrWhiteSpace(sectorName) _
            AndAlso startTimelines IsNot Nothing AndAlso startTimelines.Count > 0 _
            AndAlso endTimelines IsNot Nothing AndAlso endTimelines.Count > 0 _
            AndAlso Not mySectors.Any(Function(s) String.Equals(s.SectorName, sectorName, StringComparison.OrdinalIgnoreCase)) Then

            mySectors.Add(New ManualSectorDefinition(sectorName, startTimelines, endTimelines))
            ResetLoopUsageCount()
        End If
    End Sub

    Public Function GetSectors() As List(Of SectorInfo)
        Dim toReturn As New List(Of SectorInfo)
        For Each s In mySectors
            ' The sector name fills all three name arguments, and the other arguments are the same
            ' for every manual sector.
            toReturn.Add(New SectorInfo(s.SectorName, s.SectorName, s.SectorName, 1, False, False))
        Next

        Return toReturn
    End Function

    Public Function GetSpeedTraps() As List(Of SpeedTrapInfo)
        Dim toReturn As New List(Of SpeedTrapInfo)
        For Each st In mySpeedTraps
            toReturn.Add(New SpeedTrapInfo(st.SpeedTrapName, st.SpeedTrapIndex))
        Next

        Return toReturn
    End Function

    ''' <summary>
    ''' One crossing can complete several sectors and traps at once, and each one whose final loop
    ''' matches adds a message; handlers that lack an earlier crossing return Nothing and are
    ''' skipped.
    ''' </summary>
    Private Function HandlePassingMessageForNonTrackSector(aCarID As String, aTimelineID As String, aTimeOfCrossing As Double, aSessionStartTimeStamp As Double) As List(Of BaseTimingMessage)
        Dim toReturn As New List(Of BaseTimingMessage)

        'Also check if we have any non-standard crossings:
        For Each s In mySectors
            If aTimelineID = s.EndTimeLine.Last Then
                Dim thisMessage As BaseTimingMessage = HandleNonSectorCrossing(aCarID, s, aTimeOfCrossing, aSessionStartTimeStamp)
                If thisMessage IsNot Nothing Then
                    toReturn.Add(thisMessage)
                End If
            End If
        Next

        'Is it a custom speed trap message
        For Each st In mySpeedTraps
            If aTimelineID = st.EndTimeLine Then
                Dim thisMessage As BaseTimingMessage = HandleCustomSpeedTrapCrossing(aCarID, st.StartTimeLine, st.SpeedTrapName, aTimeOfCrossing, aSessionStartTimeStamp, st.SectorLength)
                If thisMessage IsNot Nothing Then
                    toReturn.Add(thisMessage)
                End If
            End If
        Next

        Return toReturn
    End Function

    ''' <summary>
    ''' Messages are computed before the crossing is stored, so a loop that both starts and ends a
    ''' sector or trap is timed against its previous crossing rather than this one. ClearTimes runs
    ''' last, after the handlers' reads have raised the usage counts.
    ''' </summary>
    Public Function ProcessExternalLoopCrossing(aCarId As String, aLoopName As String, aSessionStartTimeStamp As Double, aTimeOfDayTimeStamp As Double) As BaseTimingMessage()
        Dim toReturn As New List(Of BaseTimingMessage)
        Dim newTimes = HandlePassingMessageForNonTrackSector(aCarId, aLoopName, aTimeOfDayTimeStamp, aSessionStartTimeStamp)
        AddTimelineCrossingTime(aCarId, aLoopName, aTimeOfDayTimeStamp)
        ClearTimes(aCarId)

        If newTimes IsNot Nothing Then
            toReturn.AddRange(newTimes)
        End If
        Return toReturn.ToArray
    End Function

    ''' <summary>
    ''' sectorTime is the crossing time measured from session start, or Double.MaxValue when
    ''' aSessionStartTimeStamp is Double.MaxValue.
    ''' </summary>
    Private Function HandleNonSectorCrossing(aCarID As String, aSector As ManualSectorDefinition, aTimeOfCrossing As Double, aSessionStartTimeStamp As Double) As BaseTimingMessage
        Dim newLapTime As Double
        Dim sectorTime As Double = Double.MaxValue
        If aSessionStartTimeStamp <> Double.MaxValue Then
            sectorTime = aTimeOfCrossing - aSessionStartTimeStamp
        End If

        ' With several start lines, each start i pairs with end i and the last end is this
        ' crossing; every lookup must succeed and every segment must be positive. For example,
        ' S1=10, E1=25, S2=40 and E2 now at 70 give (25-10)+(70-40)=45. The end list must be no
        ' longer than the start list.
        If aSector.StartTimeLine.Count > 1 Then   'We need to go through all the times from all the advSectorCrossings.
            Dim startTimes As New List(Of Double)
            Dim endTimes As New List(Of Double)

            For idx As Integer = 0 To aSector.StartTimeLine.Count - 1
                ' Each lookup counts as a read even if a later lookup fails and the sector is
                ' abandoned.
                Dim newTime As Double = GetLastCrossingTimeOfLine(aCarID, aSector.StartTimeLine(idx), True)
                If newTime = Double.MaxValue Then
                    Return Nothing
                Else
                    startTimes.Add(newTime)
                End If
            Next

            For idx As Integer = 0 To aSector.EndTimeLine.Count - 1
                Dim newTime As Double = If(idx = aSector.EndTimeLine.Count - 1, aTimeOfCrossing, GetLastCrossingTimeOfLine(aCarID, aSector.EndTimeLine(idx), True))
                If newTime = Double.MaxValue Then
                    Return Nothing
                Else
                    endTimes.Add(newTime)
                End If
            Next

            'Now we go through all the timelines and calculate the time. The last endtimeline should thus be the to time.
            'We start calculating the time from the first startline to the first endline
            For idx As Integer = 0 To aSector.EndTimeLine.Count - 1
                Dim thisSectionTime As Double = endTimes(idx) - startTimes(idx)
                If thisSectionTime <= 0 Then
                    Return Nothing
                Else
                    newLapTime += thisSectionTime
                End If
            Next
        Else
            'We have only 1 start-timeline. The last sector loop will always be aTimeOfCrossing, Given that we are here!
            Dim firstStartTime As Double = GetLastCrossingTimeOfLine(aCarID, aSector.StartTimeLine(0), True)

            ' Only StartTimeLine(0) is read on this path; intermediate end lines are not looked
            ' up.
            If firstStartTime = Double.MaxValue Then
                Return Nothing
            Else
                newLapTime = aTimeOfCrossing - firstStartTime
            End If
        End If

        ' A start time that is not earlier than this crossing gives zero or less and produces no
        ' message.
        If newLapTime > 0 Then
            Return New AdvSectorTimeLineCrossing(aCarID, aSector.SectorName, aTimeOfCrossing, newLapTime, False, sectorTime, False, False)
        End If

        Return Nothing
    End Function

    Private Function HandleCustomSpeedTrapCrossing(aCarID As String, aSectorStartTimeline As String, aSectorName As String, aTimeOfCrossing As Double, aSessionStartTimeStamp As Double, aSectorLength As Double) As BaseTimingMessage
        Dim previousCrossing As Double = GetLastCrossingTimeOfLine(aCarID, aSectorStartTimeline, True)

        If previousCrossing = Double.MaxValue Then
            Return Nothing
        End If

        Dim timeToCalc As Double = aTimeOfCrossing - previousCrossing
        ' The 3.6 factor and the 10 kph cutoff fit a length in metres and times in seconds: 100
        ' over 4 s gives 90. A negative interval gives a negative speed, which the cutoff drops.
        Dim newValue As Double = aSectorLength / timeToCalc * 3.6
        Dim sectorTime As Double = Double.MaxValue
        If aSessionStartTimeStamp <> Double.MaxValue Then
            sectorTime = aTimeOfCrossing - aSessionStartTimeStamp
        End If

        If newValue > 10 Then   'Ignore if it's less than 10kph
            Return New SpeedTrapCrossingMessage(aCarID, aSectorName, newValue, -1, -1, sectorTime, True)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Empty car or loop IDs are ignored. A repeated crossing overwrites the time and restarts its
    ''' read count, so only the latest crossing of each loop is kept.
    ''' </summary>
    Private Sub AddTimelineCrossingTime(aCarID As String, aTimelineID As String, aTimeOfCrossing As Double)
        If String.IsNullOrEmpty(aCarID) OrElse String.IsNullOrEmpty(aTimelineID) Then
            Exit Sub
        End If

        Dim carListDict As CarCrossingHistories = Nothing
        If myTimelineCrossingDictionary.TryGetValue(aCarID, carListDict) Then   'We have seen this car before, and put it in our dictionary
            Dim crossingInfo As CrossingInfo = Nothing
            If carListDict.TryGetValue(aTimelineID, crossingInfo) Then  'We have seen this timeline before for this car, we update the time and set the UsageCount back to 0
                crossingInfo.CrossingTime = aTimeOfCrossing
                crossingInfo.UsageCount = 0
            Else    'We have not seen this timeline yet, we create it
                carListDict.Add(aTimelineID, New CrossingInfo(aTimeOfCrossing))
            End If
        Else    'We have not seen this car yet. Create an inner dictionary
            carListDict = New CarCrossingHistories
            carListDict.Add(aTimelineID, New CrossingInfo(aTimeOfCrossing))

            myTimelineCrossingDictionary.Add(aCarID, carListDict)
        End If
    End Sub

    ''' <summary>
    ''' Returns Double.MaxValue when the car or loop has no stored crossing, and callers treat that
    ''' as missing; a time cleared by ClearTimes is also Double.MaxValue, so it reads as missing
    ''' too.
    ''' </summary>
    Private Function GetLastCrossingTimeOfLine(aCarID As String, aTimelineID As String, incrementCount As Boolean) As Double
        Dim carListDict As CarCrossingHistories = Nothing
        If myTimelineCrossingDictionary.TryGetValue(aCarID, carListDict) Then
            Dim crossingInfo As CrossingInfo = Nothing
            If carListDict.TryGetValue(aTimelineID, crossingInfo) Then
                If incrementCount Then crossingInfo.UsageCount += 1
                Return crossingInfo.CrossingTime
            Else
                Return Double.MaxValue
            End If
        Else
            Return Double.MaxValue
        End If
    End Function

    ''' <summary>
    ''' Drops the car's stored times that have been read at least as often as their loop's threshold
    ''' by setting them to Double.MaxValue instead of removing the entry; loops with no threshold
    ''' are always dropped. Only the values are changed during enumeration, not the dictionary.
    ''' </summary>
    Private Sub ClearTimes(aCarID As String)
        Dim carListDict As CarCrossingHistories = Nothing
        If myTimelineCrossingDictionary.TryGetValue(aCarID, carListDict) Then
            For Each kvPair In carListDict
                Dim timeOutForUsageCount As Integer
                If myLoopUsageCount.TryGetValue(kvPair.Key, timeOutForUsageCount) Then
                    If kvPair.Value.UsageCount >= timeOutForUsageCount Then
                        kvPair.Value.CrossingTime = Double.MaxValue
                        kvPair.Value.UsageCount = 0
                    End If
                Else
                    kvPair.Value.CrossingTime = Double.MaxValue
                    kvPair.Value.UsageCount = 0
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Forgets every car's crossings but keeps the configured sectors and speed traps.
    ''' </summary>
    Public Sub Reset()
        myTimelineCrossingDictionary.Clear()
        ResetLoopUsageCount()
    End Sub
End Class
