' Resets a car's session state and decides whether a new lap, sector, non-track sector, speed-trap
' or rolling-lap time is a personal or overall best at stint, driver and car level. Lap,
' projected-lap, sector and non-track-sector times pass through the stint, then the current
' driver, then the car's own record, and each level is consulted only when the previous one
' reported an improvement. The eBestType returned is the highest level that improved.
' ResetAllVariables calls ResetTrackVariables, which empties the sector and speed-trap lists and
' sets them to Nothing, so those lists must be rebuilt before any index-based best or getter
' method runs again. SetLapValues records each completed lap into the start/finish history, the
' driver, the gap data and the matching stint.
Imports BeldeVel.Core.NET.Standard.Extensions

Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataContainers.EventContainer
Imports BrivoVik.Core.Definitions.DataContainers.TrackDefinition
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Extensions

Partial Public Class CarDataItem
    Implements ISelectStatementReceiver

    ''' <summary>
    ''' Clears the car-level X-percent holding list, then each driver's, each track sector's, each
    ''' non-track sector's and each speed trap's. Every one of the four lists must be non-Nothing
    ''' here, because a For Each over Nothing throws.
    ''' </summary>
    Public Sub ClearXPercentBestHoldingList()
        Me.myXPercentBestLapsAverageManager.ClearHoldingList()

        For Each d As DriverDataItem In Me.myListOfDrivers
            d.ClearXPercentBestHoldingList()
        Next

        For Each s As SectorTimeInfo In Me.mySectorInfoList
            s.ClearXPercentBestHoldingList()
        Next

        For Each s As SectorTimeInfo In Me.myNonTrackSectorInfoList
            s.ClearXPercentBestHoldingList()
        Next

        For Each s As SpeedTrapResultsInfo In Me.mySpeedTrapList
            s.ClearXPercentBestHoldingList()
        Next
    End Sub

    Public Overridable Sub ResetAllVariables(aStatsSettingsContainer As StatisticsSettingsContainer)
        Me.myLastElapsedTime_BasicTimeCrossingMessage = 0
        Me.myLastLapTime_BasicTimeCrossingMessage = 0

        Me.myCurrentDriverIndex = 0
        Me.myHasFixedPosition = False

        For Each dr As DriverDataItem In Me.myListOfDrivers
            dr.ResetVariables()
        Next

        ' Each driver's X-best-laps tracker is reset in place rather than replaced, so the list
        ' keeps its count and stays aligned with driver indices.
        For i As Integer = 0 To Me.myListOfXBestLaptimesForDrivers.Count - 1
            Me.myListOfXBestLaptimesForDrivers(i).Reset()
        Next

        Me.myOverallPosition = 0
        Me.myClassPosition = 0
        Me.myNumberOfLapsLeadOverall = 0
        Me.myNumberOfLapsLeadClass = 0
        Me.myGapToOverallLeader = 0
        Me.myGapToClassLeader = 0
        Me.myIntervalOverall = 0
        Me.myIntervalClass = 0
        Me.myNumberOfLapsBehind = 0
        Me.myNumberOfLapsBehindClass = 0
        Me.myIntervalToCarBehindOverall = 0
        Me.myIntervalToCarBehindClass = 0

        Me.myIsTrackInfoInitialised = False
        Me.myLastTimeOfDayOfSectorStripCrossing = 0
        Me.myLastSessionTimeOfSectorStripCrossing = 0
        Me.myTimeSpentInCurrentSector = 0
        Me.myBestTheoreticalLap = 0
        Me.myCurrentRunningLaptime = 0
        Me.ResetTrackVariables()

        ' Fresh lap IDs are issued so that nothing recorded before the reset can match the new
        ' current or previous lap.
        Me.CurrentLapID = Guid.NewGuid
        Me.myPreviousLapID = Guid.NewGuid
        Me.myIsStartFinishReceived = True
        Me.myLastLap = 0
        Me.myBestLap.Reset()
        Me.myNumberOfLapsCompleted = 0

        Me.myXBestLapsAverageManager.Reset()
        Me.myXPercentBestLapsAverageManager.Reset()
        Me.myMovingLaptimeAverageManager.Reset()
        Me.myMovingLapTimeAverageForCalculation.Reset()

        Me.myCurrentElapsedTime = 0
        Me.myCurrentTimeOfDay = 0
        Me.myStartFinishElapsedTime = 0
        Me.myPreviousStartFinishElapsedTime = 0
        Me.myDoublePreviousStartFinishElapsedTime = 0
        Me.myTimeOfLastStartFinishCrossing = 0

        Me.myListOfStartFinishElapsedTimes.Clear()
        Me.myNumberOfCarsPassedOnLap = 0
        Me.myNumberOfCarsPassedByOnLap = 0

        Me.myNumberOfPitstops = 0
        Me.myIsInPits = False
        Me.myIsOutLap = False
        Me.myIsInLap = False

        Me.myLastPitInSessionTime = 0
        Me.myLastPitOutSessionTime = 0
        Me.myLastPitStopTime = 0
        Me.myLastPitLap = 0
        Me.myLastPitOutLap = 0
        Me.myTotalPitStopTime = 0
        Me.myPitInDriverName = ""
        Me.myPitOutDriverName = ""
        ' The in-lap ID is pointed at the freshly generated current lap ID instead of keeping a
        ' stale one.
        Me.myInLapID = Me.CurrentLapID

        ' Double.MaxValue acts as "no time yet" for the WEC qualifying values, so any real time
        ' compares lower.
        Me.myWECQualiTime = Double.MaxValue
        Me.myIsWECResultValid = False
        Me.myProjectedWECQualiTime = Double.MaxValue
        Me.myWECQualiTimeRequiredForPoleOverall = Double.MaxValue
        Me.myWECQualiTimeRequiredForPoleClass = Double.MaxValue

        Me.myListOfDBInsertMessages.Clear()

        Me.myCurrentStatus = Core.Definitions.Enums.eCarStatus.NoTime
        Me.myTrackStatus = Core.Definitions.Enums.eTrackStatus.Unknown_FCY
        Me.myFinishedElapsedTime = Nothing

        ' ReDim with upper bounds 13 and 5 allocates new arrays of 14 and 6 elements, discarding
        ' all previous graph values.
        ReDim Me.myBasicGraphCurrentData(13)
        ReDim Me.myStintGraphCurrentData(5)

        Me.myGapDataItem.Reset()

        ' The placeholder stint has start and end time 0. AddStint archives the current stint only
        ' when one of these is non-zero, so this placeholder is dropped rather than archived when
        ' the first real stint arrives.
        Me.myCurrentStint = New Stint(1, 0, 0, Me.myDbInbox, Me.myUIUpdateMessageManager, Me.myCarID, Guid.NewGuid, Me.mySectorInfoList, Me.myNonTrackSectorInfoList, aStatsSettingsContainer)
        Me.myListOfCompletedStints.Clear()

        Me.myListOfGapsBehind.Clear()

        ' The longest-stint lap counts start at opposite Integer extremes: green at MinValue and
        ' yellow at MaxValue.
        Me.myNumberOfGreenLapsInLongestStint = Integer.MinValue
        Me.myNumberOfYellowLapsInLongestStint = Integer.MaxValue
        Me.myNumberOfStintsInCalculation = 0
        Me.myAveragePitStopLength = 0
        Me.myNumberOfPitStopsInCalculation = 0

        Me.myEstimatedFinishingPosition = Integer.MaxValue

        Me.myEstimatedRaceResult = Nothing
        Me.myEstimatedRaceResultAlternate = Nothing

        Me.LastLapUIUpdateMessage = Nothing

        Me.myTrackLimitsCounter.Clear()
        ' The reset track-limits state is pushed to both UI queues after the car counter is
        ' cleared but before the session-time and index lists are cleared.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New TrackLimitsWarningUIUpdateMessage(Me.myCarID, True, Guid.Empty))
        Me.myTrackLimitsSessionTime.Clear()
        Me.myTrackLimitsIndices.Clear()

        Me.EnergyRemainingEndOfLap = Double.MaxValue

    End Sub

    ''' <summary>
    ''' The car best is cleared and second best goes back to MaxValue. The cleared best is then
    ''' published to the UI, and the current driver's best is reset. When there is no current
    ''' driver, only the car level is cleared.
    ''' </summary>
    Public Sub ResetBestLapTime()
        Me.myBestLap.Reset()
        Me.SecondBestLap = Double.MaxValue
        Me.HandleBestLapUpdateRequired()

        Dim drive As DriverDataItem = Me.GetCurrentDriver
        If drive IsNot Nothing Then
            drive.ResetBestLapTime()
        End If
    End Sub

    ''' <summary>
    ''' Builds the UI message from the car's own best lap and the current driver name, with -1 in
    ''' the lap-in position and the current stint ID. A missing message manager means nothing is
    ''' sent.
    ''' </summary>
    Private Sub HandleBestLapUpdateRequired()
        If Me.myUIUpdateMessageManager IsNot Nothing Then
            Me.myUIUpdateMessageManager.EnqueueMessageToBothQueues(New BestLapUIUpdateMessage(Guid.Empty, Me.CarID, Me.CategoryName, Me.myBestLap.BestTime,
                                                                                              Core.Definitions.Enums.eBestType.OverallFastest, Me.currentDriverNameString,
                                                                                              -1, Me.myBestLap.BestLapElapsedTime, Me.myBestLap.BestLapID, Me.GetCurrentStintID(),
                                                                                              Me.myBestLap.GetBestLapBestSectorsInformation()))
        End If
    End Sub

    ''' <summary>
    ''' Same message as the overload above, but every field, including driver, lap-in and stint ID,
    ''' comes from the supplied BestLapItem instead of the car's current state.
    ''' </summary>
    Private Sub HandleBestLapUpdateRequired(aBestLap As BestLapItem)
        If Me.myUIUpdateMessageManager IsNot Nothing Then
            Me.myUIUpdateMessageManager.EnqueueMessageToBothQueues(New BestLapUIUpdateMessage(Guid.Empty, Me.CarID, Me.CategoryName, aBestLap.BestTime,
                                                                                              Core.Definitions.Enums.eBestType.OverallFastest, aBestLap.DriverFromDatabase, aBestLap.BestLapIn,
                                                                                              aBestLap.BestLapElapsedTime, aBestLap.BestLapID, aBestLap.BestLapStintID,
                                                                                              aBestLap.GetBestLapBestSectorsInformation()))
        End If
    End Sub

    ''' <summary>
    ''' Re-adds the most recent time of the final track sector to the car's best lap as an on-track
    ''' sector, then republishes the best lap. An empty sector list does nothing.
    ''' </summary>
    Public Sub RefreshLastSectorOnBestLap()
        If Me.mySectorInfoList.Any Then
            Dim s As SectorTimeInfo = Me.mySectorInfoList.Last
            Me.myBestLap.AddSectorForBestLap(s.LastSectorTime, s.SectorName, True, New BestLapExtraInfo)

            Me.HandleBestLapUpdateRequired()
        End If
    End Sub
    Public Sub ResetSectorCrossingAfterStart()
        Me.myHasReceivedASectorAfterRaceStart = False
    End Sub

    ''' <summary>
    ''' Cascades the track reset to every driver, then empties and releases the car's sector,
    ''' pit-sector, non-track-sector and speed-trap lists.
    ''' </summary>
    Public Sub ResetTrackVariables()
        For Each d As DriverDataItem In Me.myListOfDrivers
            d.ResetTrackVariables()
        Next

        If Me.mySectorInfoList IsNot Nothing Then
            ' Clear runs before the field is set to Nothing, so any other object still holding a
            ' reference to the same list instance also sees it emptied.
            Me.mySectorInfoList.Clear()
            Me.mySectorInfoList = Nothing
        End If

        If Me.myPitSectorInfoList IsNot Nothing Then
            Me.myPitSectorInfoList.Clear()
            Me.myPitSectorInfoList = Nothing
        End If

        If Me.myNonTrackSectorInfoList IsNot Nothing Then
            Me.myNonTrackSectorInfoList.Clear()
            Me.myNonTrackSectorInfoList = Nothing
        End If

        If Me.mySpeedTrapList IsNot Nothing Then
            Me.mySpeedTrapList.Clear()
            Me.mySpeedTrapList = Nothing
        End If

        ' Both sector indices return to 0, matching the now-empty sector lists.
        Me.myCurrentSectorIndex = 0
        Me.myPreviousSectorIndex = 0

        Me.myBestRollingLap.Reset(True)

        Me.myListOfSectorUIUpdateMessages.Clear()
        Me.myListOfSpeedTrapUIUpdateMessages.Clear()
    End Sub

    ''' <summary>
    ''' Convenience overload that records the gap as not belonging to a safety car.
    ''' </summary>
    Public Sub AddGapBehind(aCarID As String, aGap As Double, aSessionTimeOfUpdate As Double)
        AddGapBehind(aCarID, aGap, aSessionTimeOfUpdate, False)
    End Sub
    ''' <summary>
    ''' Upserts by car ID. An existing entry has only its gap and update time changed, so its
    ''' safety-car flag stays as set when it was first added.
    ''' </summary>
    Public Sub AddGapBehind(aCarID As String, aGap As Double, aSessionTimeOfUpdate As Double, anIsSafetyCar As Boolean)
        Dim gii As GapInformationItem

        If Me.myListOfGapsBehind.TryGetValue(aCarID, gii) Then
            gii.Gap = aGap
            gii.SessionTimeOfUpdate = aSessionTimeOfUpdate
        Else
            Me.myListOfGapsBehind.Add(aCarID, New GapInformationItem(aCarID, aGap, aSessionTimeOfUpdate, anIsSafetyCar))
        End If
    End Sub

    Public Function GetTrackGapUIUpdateMessage(isStartFinish As Boolean) As TrackGapUIUpdateMessage
        Return GetTrackGapUIUpdateMessage(Guid.Empty, isStartFinish)
    End Function

    ''' <summary>
    ''' The message receives a new list built from Clone of each dictionary value rather than the
    ''' dictionary's own items, which AddGapBehind mutates in place. aControlID is passed through
    ''' unchanged, and the overload above uses Guid.Empty.
    ''' </summary>
    Public Function GetTrackGapUIUpdateMessage(aControlID As Guid, isStartFinish As Boolean) As TrackGapUIUpdateMessage
        Dim listOfGapsBehindCopy As New List(Of GapInformationItem)

        For Each g As GapInformationItem In Me.myListOfGapsBehind.Values
            listOfGapsBehindCopy.Add(g.Clone)
        Next

        Return New TrackGapUIUpdateMessage(Me.myCarID, aControlID, listOfGapsBehindCopy, isStartFinish)
    End Function

    ''' <summary>
    ''' The candidate lap goes to the stint, then the driver, then the car best, each only if the
    ''' previous level improved. The second-best lap is tracked alongside. For example, with BestLap
    ''' 90.0 and SecondBestLap 92.0, a 91.0 lap that is not a car best makes SecondBestLap 91.0. An
    ''' 89.5 car best makes SecondBestLap 90.0, the old best.
    ''' </summary>
    Public Function HandleBestLap(aLapTime As Double, aCar As CarDataItem, aLapIn As Integer, aLapElapsedTime As Double, aLapID As Guid,
                                  aStintID As Guid, anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As Enums.eBestType
        Dim st As Stint = Me.GetStintByID(aStintID)
        Dim drive As DriverDataItem = Me.GetCurrentDriver
        Dim in2ndBest As Boolean

        ' A lap numbered 1 never counts toward second best unless first laps are explicitly
        ' allowed.
        If (aLapIn = 1) AndAlso (anAllowFirstLapAsBest = False) Then
            in2ndBest = False
        Else
            ' The comparisons are strict, so a lap equal to the current best or second best does
            ' not move the second best.
            in2ndBest = aLapTime > Me.BestLap AndAlso aLapTime < Me.SecondBestLap
        End If

        If st IsNot Nothing AndAlso drive IsNot Nothing Then
            ' Stint and driver receive extra info built from the latched power mode, while the
            ' car-level SetBestTime below receives the caller's aBestLapExtraInfo.
            Dim updateType As Core.Definitions.Enums.eBestType = st.HandleBestLap(aLapTime, aLapIn, aLapElapsedTime, drive.DriverID, aLapID, aStintID, anAllowFirstLapAsBest, New BestLapExtraInfo(Me.myLatchedLapPowerMode))

            ' Any value above None counts as an improvement at the stint level and lets the check
            ' continue to the driver.
            If updateType > Core.Definitions.Enums.eBestType.None Then
                Dim driverUpdateType As Core.Definitions.Enums.eBestType = drive.HandleBestLap(aLapTime, aLapIn, aLapElapsedTime, drive.DriverID, aLapID, aStintID, anAllowFirstLapAsBest, New BestLapExtraInfo(Me.myLatchedLapPowerMode))

                If driverUpdateType > Core.Definitions.Enums.eBestType.None Then
                    ' The old best is captured before SetBestTime can overwrite it, so it can
                    ' become the new second best.
                    Dim cur2ndBest As Double = Me.BestLap
                    ' Snapshot of the last sector, non-track-sector and speed-trap times, stored
                    ' together with a new car best lap.
                    Dim listOfLastSectorTimes As BestLapBestSectorsInformation = BaseCompetitorItem.GetListOfLastSectorTimes(Me.mySectorInfoList, Me.myNonTrackSectorInfoList, Me.mySpeedTrapList)

                    ' A True result means the car-level best was replaced. The returned type is
                    ' then raised to OverallFastest whatever the driver result was.
                    If Me.myBestLap.SetBestTime(aLapTime, aLapIn, aLapElapsedTime, drive.DriverID, aLapID, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, listOfLastSectorTimes) Then
                        Me.SecondBestLap = cur2ndBest
                        Return Enums.eBestType.OverallFastest
                    Else
                        If in2ndBest Then
                            Me.SecondBestLap = aLapTime
                        End If

                        Return driverUpdateType
                    End If
                Else
                    If in2ndBest Then
                        Me.SecondBestLap = aLapTime
                    End If

                    Return updateType
                End If
            Else
                If in2ndBest Then
                    Me.SecondBestLap = aLapTime
                End If

                Return updateType
            End If
        Else
            If in2ndBest Then
                Me.SecondBestLap = aLapTime
            End If

            Return Enums.eBestType.None
        End If
    End Function

    ''' <summary>
    ''' Mirrors HandleBestLap for a projected time, but the car level is only queried with
    ''' IsBestTime and never updated here, and the second best is not touched.
    ''' </summary>
    Public Function HandleBestProjectedLap(aProjectedLapTime As Double, aLapIn As Integer, aStintID As Guid, anAllowFirstLapAsBest As Boolean) As Enums.eBestType
        Dim st As Stint = Me.GetStintByID(aStintID)
        Dim drive As DriverDataItem = Me.GetCurrentDriver

        If st IsNot Nothing AndAlso drive IsNot Nothing Then
            Dim updateType As Enums.eBestType = st.HandleBestProjectedLap(aProjectedLapTime, aLapIn, anAllowFirstLapAsBest)


            If updateType > Enums.eBestType.None Then
                Dim driverUpdateType As Enums.eBestType = drive.HandleBestProjectedLap(aProjectedLapTime, aLapIn, anAllowFirstLapAsBest)

                If driverUpdateType > Enums.eBestType.None Then
                    If Me.myBestLap.IsBestTime(aProjectedLapTime, aLapIn, anAllowFirstLapAsBest) Then
                        Return Enums.eBestType.OverallFastest
                    Else
                        Return driverUpdateType
                    End If
                Else

                    Return updateType
                End If
            Else

                Return updateType
            End If
        Else
            Return Enums.eBestType.None
        End If
    End Function

    ''' <summary>
    ''' Completed stints are searched first, and the first ID match wins. Only then is the current
    ''' stint checked. Returns Nothing when neither matches.
    ''' </summary>
    Public Function GetStintByID(aStintID As Guid) As Stint
        For Each st As Stint In Me.myListOfCompletedStints
            If st.StintID = aStintID Then
                Return st
            End If
        Next

        If Me.myCurrentStint IsNot Nothing AndAlso Me.myCurrentStint.StintID = aStintID Then
            Return Me.myCurrentStint
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' An out-of-range sector index returns None before any stint or driver is consulted. The stint
    ''' receives aStintID while the driver receives the current stint ID, and the two can differ.
    ''' </summary>
    Public Function HandleBestSector(aSectorTime As Double, aSectorIndex As Integer, aCar As CarDataItem, aLapIn As Integer, aStintID As Guid,
                                     anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As Enums.eBestType

        If (aSectorIndex >= Me.mySectorInfoList.Count) OrElse (aSectorIndex < 0) Then
            Return Enums.eBestType.None
        Else
            Dim st As Stint = Me.GetStintByID(aStintID)
            Dim drive As DriverDataItem = Me.GetCurrentDriver

            If (st IsNot Nothing) AndAlso (drive IsNot Nothing) Then
                Dim updateType As Enums.eBestType = st.HandleBestSector(aSectorTime, aSectorIndex, aLapIn, Me.CurrentLapID, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo)
                If updateType > Enums.eBestType.None Then
                    Dim driverUpdateType As Enums.eBestType = drive.HandleBestSector(aSectorTime, aSectorIndex, aLapIn, Me.CurrentLapID, Me.GetCurrentStintID, anAllowFirstLapAsBest, aBestLapExtraInfo)
                    If driverUpdateType > Enums.eBestType.None Then
                        ' When the car's sector best is replaced, the theoretical best lap is
                        ' recalculated from the sector list before OverallFastest is returned.
                        If Me.mySectorInfoList(aSectorIndex).BestTime.SetBestTime(aSectorTime, aLapIn, drive.DriverID, Me.CurrentLapID,
                                                                                  aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then
                            SectorTimeInfo.UpdateBestTheoreticalLap(Me.mySectorInfoList, Me.myBestTheoreticalLap)
                            Return Enums.eBestType.OverallFastest
                        Else
                            Return driverUpdateType
                        End If
                    Else
                        Return updateType
                    End If
                Else
                    Return updateType
                End If
            Else
                Return Enums.eBestType.None
            End If
        End If
    End Function

    ''' <summary>
    ''' Same cascade as HandleBestSector, applied to non-track sectors. Each level gets a new, empty
    ''' BestLapExtraInfo, and no theoretical lap is recalculated.
    ''' </summary>
    Public Function HandleBestNonTrackSector(aSectorTime As Double, aSectorIndex As Integer, aCar As CarDataItem, aLapIn As Integer, aStintID As Guid,
                                             anAllowFirstLapAsBest As Boolean) As Enums.eBestType
        If (aSectorIndex >= Me.myNonTrackSectorInfoList.Count) OrElse (aSectorIndex < 0) Then
            Return Enums.eBestType.None
        Else
            Dim st As Stint = Me.GetStintByID(aStintID)
            Dim drive As DriverDataItem = Me.GetCurrentDriver

            If (st IsNot Nothing) AndAlso (drive IsNot Nothing) Then
                Dim updateType As Enums.eBestType = st.HandleBestNonTrackSector(aSectorTime, aSectorIndex, aLapIn, Me.CurrentLapID, aStintID, anAllowFirstLapAsBest, New BestLapExtraInfo)
                If updateType > Enums.eBestType.None Then
                    Dim driverUpdateType As Enums.eBestType = drive.HandleBestNonTrackSector(aSectorTime, aSectorIndex, aLapIn, Me.CurrentLapID, Me.GetCurrentStintID, anAllowFirstLapAsBest, New BestLapExtraInfo)
                    If driverUpdateType > Enums.eBestType.None Then
                        If Me.myNonTrackSectorInfoList(aSectorIndex).BestTime.SetBestTime(aSectorTime, aLapIn, drive.DriverID, Me.CurrentLapID,
                                                                                        aStintID, anAllowFirstLapAsBest, New BestLapExtraInfo, Nothing) Then
                            Return Enums.eBestType.OverallFastest
                        Else
                            Return driverUpdateType
                        End If
                    Else
                        Return updateType
                    End If
                Else
                    Return updateType
                End If
            Else
                Return Enums.eBestType.None
            End If
        End If
    End Function

    ''' <summary>
    ''' Unlike the other handlers, the stint update's result is ignored, and driver and car are
    ''' checked independently rather than as a cascade. For example, if the driver improves but the
    ''' car does not, the result is PersonalFastest. If the car improves, the result is
    ''' OverallFastest and the car's rolling lap records that driver, whatever the driver check
    ''' returned.
    ''' </summary>
    Public Function UpdateBestRollingLap(aSectorTime As Double, aSectorIndex As Integer, aSectorName As String, aLapIn As Integer, aStintID As Guid) As Enums.eBestType
        If (aSectorIndex >= Me.mySectorInfoList.Count) OrElse (aSectorIndex < 0) Then
            Return Enums.eBestType.None
        Else
            ' Guid.Empty selects the current stint directly, which must exist. Any other ID that
            ' matches no stint is skipped silently.
            If aStintID = Guid.Empty Then
                Me.myCurrentStint.UpdateBestRollingLap(aSectorIndex, aSectorName, aSectorTime)
            Else
                Dim st As Stint = Me.GetStintByID(aStintID)
                If st IsNot Nothing Then
                    st.UpdateBestRollingLap(aSectorIndex, aSectorName, aSectorTime)
                End If
            End If

            Dim drive As DriverDataItem = Me.GetCurrentDriver

            ' Without a current driver the stint has already been updated, but the car rolling lap
            ' is left untouched and None is returned.
            If drive IsNot Nothing Then
                Dim updateType As Enums.eBestType = Enums.eBestType.None

                If drive.UpdateBestRollingLap(aSectorIndex, aSectorName, aSectorTime) Then
                    updateType = Enums.eBestType.PersonalFastest
                End If

                If Me.myBestRollingLap.UpdateBestRollingLap(aSectorIndex, aSectorName, aSectorTime) Then
                    updateType = Enums.eBestType.OverallFastest
                    Me.myBestRollingLap.DriverID = drive.DriverID
                End If

                Return updateType
            Else
                Return Enums.eBestType.None
            End If
        End If
    End Function

    Public Function GetDriverForBestRollingLap() As String
        Return Me.myBestRollingLap.DriverID
    End Function

    Public Function GetSectorsForBestRollingLap() As Dictionary(Of String, Double)
        Return Me.myBestRollingLap.CurrentBestRollingLapSectors
    End Function

    ''' <summary>
    ''' Speed traps skip the stint level: only the current driver and then the car record are
    ''' checked, both tagged with the current stint ID.
    ''' </summary>
    Public Function HandleBestSpeedTrap(aSpeed As Double, aSpeedTrapIndex As Integer, aCar As CarDataItem, aLapIn As Integer, anAllowFirstLapAsBest As Boolean,
                                        aBestLapExtraInfo As BestLapExtraInfo) As Enums.eBestType

        If (aSpeedTrapIndex >= Me.mySpeedTrapList.Count) OrElse (aSpeedTrapIndex < 0) Then
            Return Enums.eBestType.None
        Else
            Dim drive As DriverDataItem = Me.GetCurrentDriver

            If drive IsNot Nothing Then
                Dim updateType As Enums.eBestType = drive.HandleBestSpeedTrap(aSpeed, aSpeedTrapIndex, aLapIn, CurrentLapID, Me.GetCurrentStintID, anAllowFirstLapAsBest)
                If updateType > Enums.eBestType.None Then
                    If Me.mySpeedTrapList(aSpeedTrapIndex).BestSpeed.SetBestTime(aSpeed, aLapIn, drive.DriverID, CurrentLapID,
                                                                                 Me.GetCurrentStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then
                        Return Enums.eBestType.OverallFastest
                    Else
                        Return updateType
                    End If
                Else
                    Return updateType
                End If
            Else
                Return Enums.eBestType.None
            End If
        End If
    End Function

    Public Function GetFastestDriver() As String
        Return Me.myBestLap.BestLapBy
    End Function

    ''' <summary>
    ''' An index outside the sector list returns an empty string instead of throwing. The non-track
    ''' and speed-trap getters below follow the same pattern.
    ''' </summary>
    Public Function GetFastestDriver_Sector(aSectorIndex As Integer) As String
        If aSectorIndex >= 0 AndAlso aSectorIndex < Me.mySectorInfoList.Count Then
            Return Me.mySectorInfoList(aSectorIndex).BestTime.BestLapBy
        Else
            Return ""
        End If
    End Function

    Public Function GetFastestDriver_NonTrackSector(aSectorIndex As Integer) As String
        If aSectorIndex >= 0 AndAlso aSectorIndex < Me.myNonTrackSectorInfoList.Count Then
            Return Me.myNonTrackSectorInfoList(aSectorIndex).BestTime.BestLapBy
        Else
            Return ""
        End If
    End Function

    Public Function GetFastestDriver_SpeedTrap(aSectorIndex As Integer) As String
        If aSectorIndex >= 0 AndAlso aSectorIndex < Me.mySpeedTrapList.Count Then
            Return Me.mySpeedTrapList(aSectorIndex).BestSpeed.BestLapBy
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Only sectors whose LapID matches the car's best lap are re-attached to it, flagged on-track
    ''' according to the DTO's SectorType.
    ''' </summary>
    Public Sub CheckSectorDuringActivate(dbm As LapSectorDTO)
        If Me.myBestLap.BestLapID = dbm.LapID Then
            Me.myBestLap.AddSectorForBestLap(dbm.SectorTime, dbm.SectorName, dbm.SectorType = SectorType.OnTrack, New BestLapExtraInfo)
        End If
    End Sub

    ''' <summary>
    ''' Speed traps are re-attached under the same LapID match as sectors.
    ''' </summary>
    Public Sub CheckSpeedTrapDuringActivate(dbm As LapSpeedTrapDTO)
        If Me.myBestLap.BestLapID = dbm.LapID Then
            Me.myBestLap.AddSpeedTrapForBestLap(dbm.TrapSpeed, dbm.TrapName)
        End If
    End Sub

    ''' <summary>
    ''' The new stint is given the car's current sector lists first. The outgoing stint is kept in
    ''' the completed list only if it has a non-zero start or end time; otherwise it is no longer
    ''' reachable through GetStintByID.
    ''' </summary>
    Public Sub AddStint(aStint As Stint)
        aStint.UpdateTrackInfo(Me.mySectorInfoList, Me.myNonTrackSectorInfoList)
        If Me.myCurrentStint IsNot Nothing Then
            If Me.myCurrentStint.StartTime <> 0 OrElse Me.myCurrentStint.EndTime <> 0 Then
                Me.myListOfCompletedStints.Add(Me.myCurrentStint)
            End If
        End If
        Me.myCurrentStint = aStint
    End Sub

    ''' <summary>
    ''' The warning-type count is incremented at car level and for the named driver. An unknown
    ''' driver ID updates only the car counter.
    ''' </summary>
    Public Sub AddTrackLimit(warningType As String, driverID As String)
        If Me.myTrackLimitsCounter.ContainsKey(warningType) Then
            Me.myTrackLimitsCounter(warningType) += 1
        Else
            Me.myTrackLimitsCounter.Add(warningType, 1)
        End If

        Dim drive As DriverDataItem = Me.GetDriverByID(driverID)
        If drive IsNot Nothing Then
            If drive.TrackLimitsCounter.ContainsKey(warningType) Then
                drive.TrackLimitsCounter(warningType) += 1
            Else
                drive.TrackLimitsCounter.Add(warningType, 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Total pit time accumulates on every call, but the stop count is set from aPitStopIndex
    ''' rather than incremented. For example, two calls with index 1 and 30 s leave the count at 1
    ''' and the total at 60.
    ''' </summary>
    Public Sub SetPitStopValues(anInDriver As String, anOutDriver As String, anInLapNumber As Integer, aStopTime As Double, aPitStopIndex As Integer)
        Me.myLastPitLap = anInLapNumber
        Me.myTotalPitStopTime += aStopTime
        Me.myLastPitStopTime = aStopTime
        Me.myPitInDriverName = anInDriver
        Me.myPitOutDriverName = anOutDriver
        Me.myNumberOfPitstops = aPitStopIndex
    End Sub

    ''' <summary>
    ''' Every driver whose ID matches receives the negated amount.
    ''' </summary>
    Public Sub UpdateCorrectedDrivingTime(aDriverID As String, aTimeToRemove As Double)
        For Each d As DriverDataItem In Me.myListOfDrivers
            If d.DriverID = aDriverID Then
                d.UpdateCorrectedDrivingTime(-aTimeToRemove)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Records a completed lap. The lap count, times and last lap are set first, then the
    ''' start/finish history, the driver, the X-best average, the gap data and the owning stint are
    ''' updated in that order.
    ''' </summary>
    Public Sub SetLapValues(aLapNumber As Integer, aLapTime As Double, anElapsedTime As Double, aTimeOfDay As Double, aTrackStatus As Integer,
                            anIsInLap As Boolean, anIsOutLap As Boolean, anIsTrackLimits As Boolean, aLapID As Guid, aStintID As Guid,
                            aStintNumber As Integer, aStintLapNumber As Integer, anIsEnabledForCalculations As Boolean, aPowerMode As Integer,
                            anIsJokerLap As Boolean, anAllowFirstLapAsBest As Boolean)
        Dim drive As DriverDataItem
        Dim st As Stint
        Dim wecPoleIndex As Integer

        Me.myNumberOfLapsCompleted = aLapNumber

        Me.myStartFinishElapsedTime = anElapsedTime

        Me.myCurrentElapsedTime = anElapsedTime
        Me.myCurrentTimeOfDay = aTimeOfDay
        Me.myLastLap = aLapTime
        If anIsJokerLap Then
            Me.myDidJokerLap = True
            Me.myJokerLapNumber = aLapNumber
        End If

        ' Pads the history with zeros so that index lapNumber-1 exists. For example, lap 5 with 2
        ' entries adds 3 zeros, then writes index 4. aLapNumber must be at least 1, or the index
        ' becomes -1.
        While Me.myListOfStartFinishElapsedTimes.Count < Me.myNumberOfLapsCompleted
            Me.myListOfStartFinishElapsedTimes.Add(0)
        End While
        Me.myListOfStartFinishElapsedTimes(Me.myNumberOfLapsCompleted - 1) = Me.myStartFinishElapsedTime

        drive = Me.GetCurrentDriver
        If drive IsNot Nothing Then
            ' The message is stored in LastLapUIUpdateMessage, not enqueued. Its driver name is
            ' the current driver's last name, or empty when there is no current driver.
            Me.LastLapUIUpdateMessage = New LapUIUpdateMessage(Me.myCarID, Guid.Empty, aLapID, aStintID, Me.myNumberOfLapsCompleted,
                                                               Me.myLastLap, drive.LastName, CType(aTrackStatus, Enums.eTrackStatus),
                                                               anElapsedTime, anIsInLap, anIsOutLap, aStintNumber, aStintLapNumber,
                                                               anIsEnabledForCalculations, aPowerMode, anIsJokerLap, anIsTrackLimits,
                                                               Double.MaxValue, -1, -1)
            drive.HandleEndOfLap(aLapNumber, aLapTime, False, anAllowFirstLapAsBest)
        Else
            Me.LastLapUIUpdateMessage = New LapUIUpdateMessage(Me.myCarID, Guid.Empty, aLapID, aStintID, Me.myNumberOfLapsCompleted,
                                                               Me.myLastLap, "", CType(aTrackStatus, Enums.eTrackStatus),
                                                               anElapsedTime, anIsInLap, anIsOutLap, aStintNumber, aStintLapNumber,
                                                               anIsEnabledForCalculations, aPowerMode, anIsJokerLap, anIsTrackLimits,
                                                               Double.MaxValue, -1, -1)
        End If

        ' The X-best update and WEC qualifying calculation run only when the current driver index
        ' points inside the per-driver list.
        If (Me.myCurrentDriverIndex >= 0) And (Me.myCurrentDriverIndex < Me.myListOfXBestLaptimesForDrivers.Count) Then
            Me.myListOfXBestLaptimesForDrivers(Me.myCurrentDriverIndex).UpdateXBestAverage(Me.myNumberOfLapsCompleted, Me.myLastLap)
            CalculateWECQualiValues(Me.myWECQualiTime, Me.myIsWECResultValid, New String() {}, wecPoleIndex)
        End If

        Me.myGapDataItem.AddNewLap(aLapNumber, anElapsedTime)

        ' Completed stints are searched first, and the current stint is used only when no
        ' completed stint has this ID.
        st = Me.myListOfCompletedStints.FirstOrDefault(Function(aStint) aStint.StintID = aStintID)
        If (st Is Nothing) And (Me.myCurrentStint.StintID = aStintID) Then
            st = Me.myCurrentStint
        End If

        If st IsNot Nothing Then
            ' The end time is captured before AddNewLap, so EndStint receives the value the stint
            ' had before this lap was added.
            Dim originalStintEndTime As Double = st.EndTime
            ' The track-limits flag is passed inverted, and in-laps and out-laps are combined into
            ' a single flag.
            st.AddNewLap(aLapNumber, aLapTime, CType(aTrackStatus, Enums.eTrackStatus), anElapsedTime, anIsTrackLimits = False, anIsInLap OrElse anIsOutLap,
                         anAllowFirstLapAsBest, Nothing)
            st.EndStint(True, originalStintEndTime)
        End If
    End Sub
End Class
