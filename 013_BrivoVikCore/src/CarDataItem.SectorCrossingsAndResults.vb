' Updates one car's timing state from timing events: sector strip crossings, non-track sector
' crossings, speed trap passes, and result corrections for laps, sectors and speed traps. A sector
' crossing first advances the car's clocks and running lap time. It then closes the matching
' sector and derives projected lap figures from the best sector or best lap data. Result updates
' overwrite the stored lap count, elapsed time and best values, which those projections read.
' Several handlers also write into myBasicGraphCurrentData slots, enqueue UI update messages, or
' return database insertion messages for the caller to store.
Imports BrivoVik.Core.CS
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Data
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UI_DB_Communication.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports System.Collections.Concurrent
Imports BeldeVel.Core.NETStandard.Extensions.DoubleExtensions
Imports BrivoVik.Core.Definitions.UIUpdate.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports NLog

Partial Public Class CarDataItem
    Implements ISelectStatementReceiver


    ''' <summary>
    ''' Returns Nothing when there is no sector list. When a negative sector time has marked the
    ''' running lap, the three projections come back as Double.MinValue. Otherwise the result holds
    ''' the top speed computed here (-1 if no top-speed sector closed), the projected lap, its
    ''' difference to the best lap, and the start/finish elapsed time plus the projected lap.
    ''' Unavailable projections are Double.MaxValue.
    ''' </summary>
    Public Function HandleSectorLineCrossing(
        prevSectorName As String,
        sectorTime As Double,
        bestSectorType As eBestType,
        trackStatus As Integer,
        nextSectorIndex As Integer,
        previousSectorIndex As Integer,
        aTimeOfDayOfSectorCrossing As Double,
        aSessionTimeOfSectorCrossing As Double,
        shouldBlockUpdateOfBestAndAvg As Boolean,
        timelineName As String,
        anAllowUIMessages As Boolean,
        anIsRecoveryMode As Boolean,
        aSessionType As eSessionType,
        anOptionsSettingsContainer As OptionsSettingsContainer,
        sfHasOccuredBeforeLastSector As Boolean
        ) As SectorLineCrossingResults

        ' Leaving any sector but the last one clears the start/finish flag. With 3 sectors,
        ' previous indices 0 and 1 clear it and index 2 leaves it as it was.
        If previousSectorIndex <= mySectorInfoList.Count - 2 Then myIsStartFinishReceived = False
        If (previousSectorIndex = 0) AndAlso (aSessionTimeOfSectorCrossing > 0) Then myHasReceivedASectorAfterRaceStart = True


        Dim newAddedGapToLeader As Double = -1

        ' Stored before the sector-list check, so this index and the clocks below are updated even
        ' when the method returns Nothing.
        myPreviousSectorIndex = previousSectorIndex

        myCurrentTimeOfDay = aTimeOfDayOfSectorCrossing
        ' A positive, finite session time is taken as the new elapsed time. Without one, the
        ' sector time is added on, unless start/finish was already seen before the last sector.
        If (aSessionTimeOfSectorCrossing > 0) AndAlso (aSessionTimeOfSectorCrossing <> Double.MaxValue) Then
            myCurrentElapsedTime = aSessionTimeOfSectorCrossing
        ElseIf (sectorTime > 0) AndAlso (Not sfHasOccuredBeforeLastSector) Then
            myCurrentElapsedTime += sectorTime
        End If

        ' The running lap only grows while the car stays within the lap (next index not 0). A
        ' negative time mid-lap sets it to Double.MinValue, which triggers the early return
        ' further down. A crossing into index 0 leaves it unchanged, so the completing sector is
        ' added separately in the projection step.
        If (sectorTime > 0) And (nextSectorIndex <> 0) Then
            myCurrentRunningLaptime += sectorTime
        ElseIf (sectorTime < 0) AndAlso (nextSectorIndex > 0) Then
            myCurrentRunningLaptime = Double.MinValue
        End If

        If mySectorInfoList Is Nothing Then Return Nothing

        myCurrentSectorIndex = nextSectorIndex
        myLastTimeOfDayOfSectorStripCrossing = aTimeOfDayOfSectorCrossing
        myLastSessionTimeOfSectorStripCrossing = aSessionTimeOfSectorCrossing

        ' Every sector whose name matches is processed; the loop does not stop at the first match.
        For Each sectorInfo As SectorTimeInfo In mySectorInfoList
            If sectorInfo.SectorName = prevSectorName Then
                If sectorTime > 0 Then
                    ' The lap number passed is completed laps plus one, i.e. the lap in progress.
                    sectorInfo.HandleEndOfSector(myNumberOfLapsCompleted + 1, sectorTime, trackStatus, shouldBlockUpdateOfBestAndAvg,
                        myIsInPits, myIsOutLap, myIsInLap, myCurrentElapsedTime, anAllowUIMessages)

                    If sectorInfo.TopSpeedSector Then
                        sectorInfo.SpeedUnits = anOptionsSettingsContainer.SpeedUnits
                        ' Top speed is sector length over sector time times 3.6, scaled by
                        ' 0.621371 for Mph. For example, 500 / 10 * 3.6 = 180, or about 111.85 in
                        ' Mph. It is written to the graph slot for this speed sector only when
                        ' that slot exists.
                        newAddedGapToLeader = sectorInfo.SectorLength / sectorTime * 3.6
                        If anOptionsSettingsContainer.SpeedUnits = eSpeedUnits.Mph Then newAddedGapToLeader *= 0.621371
                        Dim topSpeedIndex As Integer = SectorTimeInfo.GetTopSpeedIndex(mySectorInfoList, sectorInfo.SectorName)
                        If BasicGraphTypeModule.GetInstance.SPEED_SECTOR_ARRAY_START_INDEX + topSpeedIndex < myBasicGraphCurrentData.Count Then
                            myBasicGraphCurrentData(BasicGraphTypeModule.GetInstance.SPEED_SECTOR_ARRAY_START_INDEX + topSpeedIndex) = newAddedGapToLeader
                        End If
                    End If

                    ' Sector times go to graph slot 13 + previousSectorIndex + 1, so closing
                    ' sector index 2 writes slot 16. Indices past the array end are skipped.
                    If 13 + myPreviousSectorIndex + 1 < myBasicGraphCurrentData.Count Then
                        myBasicGraphCurrentData(13 + myPreviousSectorIndex + 1) = sectorTime
                    End If
                Else
                    'If sectorTime = 0 we had an autofinish -> e.g. clearing the graph
                    'If sectorTime = -1 we had a showsplit -> lapentry by the tv
                    sectorInfo.UpdateLastSectorTime(Double.MaxValue)
                End If
            End If
        Next

        ' Double.MinValue is the sentinel set above for a negative sector time. All three
        ' projections are returned as that sentinel.
        If myCurrentRunningLaptime = Double.MinValue Then
            Return New SectorLineCrossingResults(newAddedGapToLeader, Double.MinValue, Double.MinValue, Double.MinValue)
        End If

        Dim currentProjectedLap As Double = Double.MaxValue
        ' Mid-lap, the projection comes from CalculateProjectedLaptime and is cached in
        ' myProjectedLap. On crossing into sector 0 after more than one completed lap, it is the
        ' running lap plus this last sector time. If the running lap is 0, the last lap time is
        ' used instead.
        If (myCurrentSectorIndex <> 0) Then
            currentProjectedLap = CalculateProjectedLaptime(myCurrentSectorIndex, myCurrentRunningLaptime, aSessionType, anOptionsSettingsContainer)
            myProjectedLap = currentProjectedLap
        ElseIf (myNumberOfLapsCompleted > 1) Then
            If myCurrentRunningLaptime = 0 Then
                currentProjectedLap = myLastLap
            Else
                currentProjectedLap = myCurrentRunningLaptime + sectorTime
            End If
        End If

        Dim currentProjectedWECQualiLap As Double = Double.MaxValue
        Dim aNewProjectedWECQualiTime As Double

        ' Adding the projected lap to the start/finish elapsed time gives the elapsed time at
        ' which the lap would finish. For example, 3600 + 95 gives 3695.
        If currentProjectedLap <> Double.MaxValue Then
            currentProjectedWECQualiLap = myStartFinishElapsedTime + currentProjectedLap
        End If

        Dim currProjectedBestLap As Double = Double.MaxValue
        Dim currAverageBestLap As Double = Double.MaxValue

        If currentProjectedLap <> Double.MaxValue Then
            currProjectedBestLap = currentProjectedLap - myBestLap.BestTime
            currAverageBestLap = CalculateProjectedWECQualiTime(myCurrentDriverIndex, currentProjectedLap)

        End If
        ' Any positive value with a known WecQualiTime yields a difference clamped to at most 0.
        ' For example, 120.5 - 120.0 = 0.5 becomes 0, while 119.8 - 120.0 keeps -0.2. Otherwise
        ' the stored value resets to 0. In both cases the same UI message is queued when UI
        ' messages are allowed.
        If currAverageBestLap > 0 And WecQualiTime < Double.MaxValue Then
            aNewProjectedWECQualiTime = currAverageBestLap - WecQualiTime
            If (aNewProjectedWECQualiTime > 0) Then aNewProjectedWECQualiTime = 0

            'new projected wec quali time has value, set it.
            myProjectedWECQualiTime = aNewProjectedWECQualiTime

            If anAllowUIMessages Then myUIUpdateMessageManager.EnqueueMessageToBothQueues(GetWECQualiResultUIUpdateMessage(Guid.Empty))
        Else
            ' no new projected wec quali time -> reset value if needed
            myProjectedWECQualiTime = 0.0

            If anAllowUIMessages Then myUIUpdateMessageManager.EnqueueMessageToBothQueues(GetWECQualiResultUIUpdateMessage(Guid.Empty))
        End If

        Return New SectorLineCrossingResults(newAddedGapToLeader, currentProjectedLap, currProjectedBestLap, currentProjectedWECQualiLap)
    End Function

    ''' <summary>
    ''' Out-of-range indices return False; the three index getters below likewise return "" or
    ''' Double.MaxValue.
    ''' </summary>
    Public Function IsSpeedSector(aSectorIndex As Integer) As Boolean
        If aSectorIndex >= 0 And aSectorIndex < mySectorInfoList.Count Then
            Return mySectorInfoList(aSectorIndex).TopSpeedSector
        End If
        Return False
    End Function

    Public Function GetSpeedSectorName(aSectorIndex As Integer) As String
        If aSectorIndex >= 0 And aSectorIndex < mySectorInfoList.Count Then
            Return mySectorInfoList(aSectorIndex).TopSpeedSectorName
        End If
        Return ""
    End Function

    Public Function GetBestSpeedTrapSpeed(aSpeedTrapIndex As Integer) As Double
        If aSpeedTrapIndex >= 0 And aSpeedTrapIndex < mySpeedTrapList.Count Then
            Return mySpeedTrapList(aSpeedTrapIndex).BestSpeed.BestTime
        End If
        Return Double.MaxValue
    End Function

    Public Function GetBestOnTrackSectorTime(aSectorIndex As Integer) As Double
        If aSectorIndex >= 0 And aSectorIndex < mySectorInfoList.Count Then
            Return mySectorInfoList(aSectorIndex).BestTime.BestTime
        End If
        Return Double.MaxValue
    End Function

    ''' <summary>
    ''' Searches by name and returns the first match's best time, setting sectorIndex to its
    ''' position. When no name matches, it returns -1 and leaves sectorIndex untouched. The
    ''' non-track and pit variants below follow the same rules.
    ''' </summary>
    Public Function GetBestOnTrackSectorTime(aSectorName As String, ByRef sectorIndex As Integer) As Double
        For i As Integer = 0 To mySectorInfoList.Count - 1
            If mySectorInfoList(i).SectorName = aSectorName Then
                sectorIndex = i
                Return mySectorInfoList(i).BestTime.BestTime
            End If
        Next
        Return -1
    End Function

    Public Function GetBestNonTrackSectorTime(aSectorName As String, ByRef sectorIndex As Integer) As Double
        For i As Integer = 0 To myNonTrackSectorInfoList.Count - 1
            If myNonTrackSectorInfoList(i).SectorName = aSectorName Then
                sectorIndex = i
                Return myNonTrackSectorInfoList(i).BestTime.BestTime
            End If
        Next
        Return -1
    End Function

    Public Function GetBestPitSectorTime(aSectorName As String, ByRef sectorIndex As Integer) As Double
        For i As Integer = 0 To myPitSectorInfoList.Count - 1
            If myPitSectorInfoList(i).SectorName = aSectorName Then
                sectorIndex = i
                Return myPitSectorInfoList(i).BestTime.BestTime
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Projects the full lap from the running lap time plus estimates for sectors
    ''' currentSectorIndex to the last. Index 0, or one at or past the list end, gives
    ''' Double.MaxValue. In every mode, any missing best (Double.MaxValue) makes the whole
    ''' projection Double.MaxValue, as does an unknown mode.
    ''' </summary>
    Private Function CalculateProjectedLaptime(currentSectorIndex As Integer,
                                               currentRunningLaptime As Double,
                                               aSessionType As eSessionType,
                                               anOptionsSettingsContainer As OptionsSettingsContainer) _
                                                As Double
        If currentSectorIndex <= 0 OrElse currentSectorIndex >= mySectorInfoList.Count Then
            Return Double.MaxValue
        End If
        'Calculate using static estimates
        If anOptionsSettingsContainer.ProjectedLapTimeCalculationMode = eProjectedLapCalculationMode.StaticEstimate Then
            ' Static estimate: running lap plus each remaining sector's best time. For example, a
            ' running lap of 60 plus remaining bests of 30 and 25 gives 115.
            Dim theProjectedLap As Double = currentRunningLaptime
            For i As Integer = currentSectorIndex To mySectorInfoList.Count - 1
                Dim theCurrentEstimatedSectorTime As Double = mySectorInfoList(i).BestTime.BestTime
                'Return Double.MaxValue if the current estimated sector is not initialized properly
                If theCurrentEstimatedSectorTime = Double.MaxValue Then Return Double.MaxValue
                theProjectedLap += theCurrentEstimatedSectorTime
            Next
            Return theProjectedLap

            'Calculate using driver average percentage
        ElseIf anOptionsSettingsContainer.ProjectedLapTimeCalculationMode = eProjectedLapCalculationMode.DriverAveragePercentage Then
            ' Scales the remaining best times by how the driver ran the completed sectors against
            ' their bests. Bests 30 and 40 sum to 70; a running 77 gives 7 / 70 + 1 = 1.1. A
            ' remaining best of 50 then adds 55, projecting 132.
            Dim totalEstimatedTime As Double = 0
            For i As Integer = 0 To currentSectorIndex - 1
                If mySectorInfoList(i).BestTime.BestTime = Double.MaxValue Then Return Double.MaxValue
                totalEstimatedTime += mySectorInfoList(i).BestTime.BestTime
            Next
            If totalEstimatedTime = 0 Then
                Return Double.MaxValue
            End If
            Dim driverPercent As Double = (currentRunningLaptime - totalEstimatedTime) / totalEstimatedTime + 1
            Dim theProjectedLap As Double = currentRunningLaptime
            For i As Integer = currentSectorIndex To mySectorInfoList.Count - 1
                If mySectorInfoList(i).BestTime.BestTime = Double.MaxValue Then
                    Return Double.MaxValue
                End If
                Dim estimatedSectorTime As Double = mySectorInfoList(i).BestTime.BestTime * driverPercent
                theProjectedLap += estimatedSectorTime
            Next
            Return theProjectedLap

            'Calculate using best lap sector splits
        ElseIf anOptionsSettingsContainer.ProjectedLapTimeCalculationMode = eProjectedLapCalculationMode.BestLapSplits Then

            ' Needs a known best lap and one split per track sector; a split count that differs
            ' from the sector list gives Double.MaxValue. Remaining splits are then added to the
            ' running lap.
            If myBestLap.BestTime = Double.MaxValue Then
                Return Double.MaxValue
            End If

            Dim bestLapBestSectorInfo As BestLapBestSectorsInformation = myBestLap.GetBestLapBestSectorsInformation()
            If bestLapBestSectorInfo Is Nothing Then
                Return Double.MaxValue
            End If
            If bestLapBestSectorInfo.SectorTimesFromBestLap.Count <> mySectorInfoList.Count Then Return Double.MaxValue

            Dim theProjectedLap As Double = currentRunningLaptime
            For i As Integer = currentSectorIndex To mySectorInfoList.Count - 1
                Dim bestSectorTimeInfo As BestSectorTimeInfo = bestLapBestSectorInfo.SectorTimesFromBestLap(i)
                If bestSectorTimeInfo.SectorTime = Double.MaxValue Then
                    Return Double.MaxValue
                End If
                theProjectedLap += bestSectorTimeInfo.SectorTime
            Next
            Return theProjectedLap
        Else
            Return Double.MaxValue
        End If
    End Function

    ''' <summary>
    ''' Every matching non-track sector is updated. Its time also goes to the driver's non-track
    ''' bests unless the car is on an in-lap or out-lap and that sector blocks bests for that lap
    ''' type. Graph slots past the array end are skipped.
    ''' </summary>
    Public Sub HandleNonTrackSectorLineCrossing(prevSectorName As String, sectorTime As Double, trackStatus As Integer, aTimeOfSectorCrossing As Double, shouldBlockUpdateOfBestAndAvg As Boolean, anAllowFirstLapAsBest As Boolean, anAllowUIMessages As Boolean)
        If myNonTrackSectorInfoList Is Nothing Then Return

        For i As Integer = 0 To myNonTrackSectorInfoList.Count - 1
            If myNonTrackSectorInfoList(i).SectorName = prevSectorName Then
                myNonTrackSectorInfoList(i).HandleEndOfSector(myNumberOfLapsCompleted + 1, sectorTime, trackStatus, shouldBlockUpdateOfBestAndAvg,
                                                              myIsInPits, myIsOutLap, myIsInLap, myCurrentElapsedTime, anAllowUIMessages)

                Dim theDriverDataItem As DriverDataItem = GetCurrentDriver()
                If theDriverDataItem IsNot Nothing Then
                    If myIsInLap AndAlso myNonTrackSectorInfoList(i).BlockBestOnInLap Then
                        'Don't count this as a best sector
                    ElseIf myIsOutLap AndAlso myNonTrackSectorInfoList(i).BlockBestOnOutLap Then
                        'Don't count this as a best sector
                    Else
                        theDriverDataItem.HandleEndOfNonTrackSector(i, sectorTime, CurrentLapID, GetCurrentStintID(), anAllowFirstLapAsBest)
                    End If
                End If

                If BasicGraphTypeModule.GetInstance.NON_TRACK_SECTOR_ARRAY_START_INDEX + i < myBasicGraphCurrentData.Count Then
                    myBasicGraphCurrentData(BasicGraphTypeModule.GetInstance.NON_TRACK_SECTOR_ARRAY_START_INDEX + i) = sectorTime
                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' Speed is converted to Mph when that unit is set, and a positive lap number in the message
    ''' overrides the lap in progress. The best is only updated for a positive speed, but the UI
    ''' message and both database messages are built for the first matching trap regardless. When no
    ''' trap name matches, the method returns Nothing.
    ''' </summary>
    Public Function HandleSpeedTrapCrossing(message As SpeedTrapCrossingMessage, aTrackStatus As Integer,
                                            anUIUpdateManager As UIUpdateMessageManager, anOptionsSettingsContainer As OptionsSettingsContainer) As DB_AbstractInsertionMessage()
        If mySpeedTrapList Is Nothing Then Return Nothing
        Dim topSpeed As Double = message.LastSpeed
        If anOptionsSettingsContainer.SpeedUnits = eSpeedUnits.Mph Then topSpeed *= 0.621371
        Dim lapNumber As Integer = myNumberOfLapsCompleted + 1
        Dim lapID As Guid = CurrentLapID
        If message.LapNumber > 0 Then lapNumber = message.LapNumber
        For i As Integer = 0 To mySpeedTrapList.Count - 1
            If mySpeedTrapList(i).SpeedTrapName = message.SpeedTrapName Then
                If topSpeed > 0 Then
                    mySpeedTrapList(i).HandleEndOfSpeedTrap(lapNumber, topSpeed, myCarID, anUIUpdateManager)
                End If
                Dim topSpeedMessage As New SpeedTrapUIUpdateMessage(message.CarID, Guid.Empty, lapNumber, lapID, topSpeed,
                                                                    i, message.SpeedTrapName, GetCurrentDriverID(),
                                                                    CType(aTrackStatus, eTrackStatus), message.TimeOfCrossing,
                                                                    eSectorTypes.SpeedTrap, eBestType.None, myCurrentStint.StintIndex,
                                                                    GetNumberOfLapsInCurrentStint(), myCurrentStint.StintID)

                anUIUpdateManager.EnqueueMessageToBothQueues(topSpeedMessage)

                AddSpeedTrapUIUpdateMessageToList(topSpeedMessage)

                Return {New DB_LapSectorMessage(message.SpeedTrapName, CurrentLapID, -1, IsInPits, topSpeed, aTrackStatus,
                        message.TimeOfCrossing, 4, -1),
                        New DB_SpeedTrapMessage(message.SpeedTrapName, CurrentLapID,
                        topSpeed, aTrackStatus, message.TimeOfCrossing, 4)}
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True only when stored values change, in one of three ways. A totalTime of
    ''' Double.MaxValue updates only the lap count. A negative lap count updates only the
    ''' start/finish elapsed time, using a 0.000001 tolerance. Any other input sets both, compared
    ''' exactly.
    ''' </summary>
    Public Function UpdateRaceResult(numberOfLaps As Integer, totalTime As Double) As Boolean
        If totalTime = Double.MaxValue Then
            If myNumberOfLapsCompleted = numberOfLaps Then Return False
            myNumberOfLapsCompleted = numberOfLaps
        ElseIf numberOfLaps < 0 Then
            If Math.Abs(myStartFinishElapsedTime - totalTime) < 0.000001 Then Return False
            myStartFinishElapsedTime = totalTime
        Else
            If (myNumberOfLapsCompleted = numberOfLaps) And (myStartFinishElapsedTime = totalTime) Then Return False
            myNumberOfLapsCompleted = numberOfLaps
            myStartFinishElapsedTime = totalTime
        End If
        Return True
    End Function

    ''' <summary>
    ''' Nothing happens when the best time matches within 0.0001 on the same lap. Outside recovery
    ''' or track-limit handling, a delete is queued for this car's LapTable rows in the session with
    ''' a positive lap time below the new best. The best-lap averaging managers then drop laps
    ''' faster than the new best.
    ''' </summary>
    Public Function UpdateBestLap(bestLapIn As Integer, bestLapTime As Double, bestLapElapsedTime As Double, isRecoveryOrTrackLimit As Boolean, aSessionID As String, isRaceMode As Boolean) As Boolean
        If (Math.Abs(myBestLap.BestTime - bestLapTime) < 0.0001) And (myBestLap.BestLapIn = bestLapIn) Then Return False

        If Not isRecoveryOrTrackLimit Then
            myDatabaseSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage("LapTable", "CarID = @CarID AND Laptime < @BestLapTime AND Laptime > 0 AND SessionID=@SessionID", New GenericParameter("@CarID", myCarID), New GenericParameter("@BestLapTime", bestLapTime), New GenericParameter("@SessionID", aSessionID)))
        End If

        myBestLap.ForceUpdate(bestLapTime, bestLapIn, bestLapElapsedTime, True)
        myXBestLapsAverageManager.RemoveLapsFasterThanBest(bestLapTime)
        myXPercentBestLapsAverageManager.RemoveLapsFasterThanBest(bestLapTime)
        For Each anXBestAverage In myListOfXBestLaptimesForDrivers
            anXBestAverage.RemoveLapsFasterThanBest(bestLapTime)
        Next

        ' The stint's best lap is only refreshed when its stored best is lower than the new best.
        If myCurrentStint.BestLap < bestLapTime Then
            myCurrentStint.ForceUpdateBestLap()
        End If

        Dim driverDataItemOfBestLap As DriverDataItem = Nothing
        ' A positive lap number selects the driver who was in the car on that lap; otherwise the
        ' current driver is used. The driver ID is sent only when that driver's best was lower
        ' than the new one and was refreshed; otherwise an empty string is sent.
        If (bestLapIn > 0) Then
            driverDataItemOfBestLap = GetDriverInCarAtLap(bestLapIn)
        Else
            driverDataItemOfBestLap = GetCurrentDriver()
        End If

        Dim bestLapDriverID As String = ""
        If (driverDataItemOfBestLap IsNot Nothing) AndAlso (driverDataItemOfBestLap.BestLap < bestLapTime) Then
            driverDataItemOfBestLap.ForceUpdateBestLap()
            bestLapDriverID = driverDataItemOfBestLap.DriverID
        End If


        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New BestLapUIUpdateMessage(Guid.Empty, myCarID, "", bestLapTime, eBestType.FastestLap, bestLapDriverID, bestLapIn, bestLapElapsedTime, Guid.Empty, Guid.Empty, Nothing))
        Return True
    End Function

    ''' <summary>
    ''' Returns True when race-mode data changed or UpdateBestLap reported a change. A jump of more
    ''' than one lap marks every lap from the old count to the new count, inclusive, as invalid;
    ''' going from 5 to 8 adds 5, 6, 7 and 8 unless they are already listed.
    ''' </summary>
    Public Function UpdateLapResults(message As LaptimeResultsUpdateMessage, isRaceMode As Boolean, isRecoveryOrTrackLimit As Boolean, aUIUpdateMessageManager As UIUpdateMessageManager, aSessionID As String) As Boolean
        Dim needsInvalidation As Boolean = False

        If (message.NumberOfLaps >= 0) And (message.NumberOfLaps <> myNumberOfLapsCompleted) Then
            If message.NumberOfLaps > myNumberOfLapsCompleted + 1 Then
                'Lap was skipped, add this lap to the list of invalid laps
                For i As Integer = myNumberOfLapsCompleted To message.NumberOfLaps
                    If Not myListOfInvalidLaps.Contains(i) Then myListOfInvalidLaps.Add(i)
                Next
            End If
            myNumberOfLapsCompleted = message.NumberOfLaps
            If isRaceMode Then needsInvalidation = True
            If LastLapUIUpdateMessage IsNot Nothing Then LastLapUIUpdateMessage.LapNumber = myNumberOfLapsCompleted
        End If


        ' CompareDoublesWithTolerance is True when the values differ, so the last lap is replaced
        ' only by a positive, valid time more than 0.001 away from the stored one.
        If (message.LastLaptime > 0 And CompareDoublesWithTolerance(message.LastLaptime, myLastLap)) AndAlso message.LastLaptime.IsValid() Then
            myLastLap = message.LastLaptime
        End If

        If ((message.BestLaptime > 0) And CompareDoublesWithTolerance(message.BestLaptime, myBestLap.BestTime)) AndAlso message.BestLaptime.IsValid() Then
            ' needsInvalidation takes the result of UpdateBestLap at this step.
            needsInvalidation = UpdateBestLap(message.BestLapIn, message.BestLaptime, message.LastElapsedTime, isRecoveryOrTrackLimit, aSessionID, isRaceMode)
        End If

        ' A changed positive elapsed time also updates the cached last-lap UI message, so a later
        ' send carries the corrected value.
        If (message.LastElapsedTime > 0) And (message.LastElapsedTime <> myStartFinishElapsedTime) AndAlso message.LastElapsedTime.IsValid() Then
            myStartFinishElapsedTime = message.LastElapsedTime
            If isRaceMode Then needsInvalidation = True
            If LastLapUIUpdateMessage IsNot Nothing Then
                LastLapUIUpdateMessage.ElapsedTime = myStartFinishElapsedTime
            End If
        End If

        Return needsInvalidation
    End Function

    ''' <summary>
    ''' Returns True when the values are more than 0.001 apart. For example, 90.0 against 90.0005
    ''' gives False, and 90.0 against 90.002 gives True.
    ''' </summary>
    Public Function CompareDoublesWithTolerance(value1 As Double, value2 As Double)
        Return Math.Abs(value1 - value2) > 0.001
    End Function


    ''' <summary>
    ''' Only the first sector with the message's name is considered. Its best is force-set only to a
    ''' positive time that differs from the stored one.
    ''' </summary>
    Public Sub UpdateSectorResults(message As SectorTimeResultsUpdateMessage)
        If mySectorInfoList Is Nothing Then Exit Sub
        For i As Integer = 0 To mySectorInfoList.Count - 1
            If mySectorInfoList(i).SectorName = message.SectorName Then
                If (message.BestSectorTime > 0) And (message.BestSectorTime <> mySectorInfoList(i).BestTime.BestTime) Then
                    mySectorInfoList(i).BestTime.ForceUpdate(message.BestSectorTime)
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same rule for speed traps: the first name match is force-set only to a positive best speed
    ''' that differs from the stored one.
    ''' </summary>
    Public Sub UpdateSpeedTrapResults(message As TopSpeedResultsUpdateMessage)
        If mySpeedTrapList Is Nothing Then Exit Sub
        For i As Integer = 0 To mySpeedTrapList.Count - 1
            If mySpeedTrapList(i).SpeedTrapName = message.SpeedTrapName Then
                If (message.BestSpeed > 0) And (message.BestSpeed <> mySpeedTrapList(i).BestSpeed.BestTime) Then
                    mySpeedTrapList(i).BestSpeed.ForceUpdate(message.BestSpeed)
                End If
                Exit For
            End If
        Next
    End Sub

    Public ReadOnly Property LastPitInSessionTime As Double
        Get
            Return myLastPitInSessionTime
        End Get
    End Property

End Class
