' Keeps per-class and session-wide best sector, non-track sector, rolling lap and speed-trap
' records, handles pit-in, pit-out, clear-pit-flag and speed-trap messages, and builds the
' per-track sector and speed-trap templates that every car receives as clones. Each incoming
' message is matched to a car by CarID, and the first match is the only car processed. Best
' results go to the matching entry in myCategoryCorrelationList first, and only a class
' improvement is offered to the session-wide lists bestSectors, myBestNonTrackSectors and
' myBestSpeedTraps. Those lists and the crossing-order lists are indexed by sector or trap index,
' so InitialiseTrackInfo must have built them before the Handle methods run. Pit-out can derive
' its time from the car's LastPitInSessionTime, so it depends on the preceding pit-in.
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports System.Threading
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.Communication.Data
Imports BrivoVik.Core.Definitions.Session
Imports BrivoVik.Core.Definitions.Static
Imports BrivoVik.Core.Definitions.CommandLine
Imports BeldeVel.Core.NETFramework.LogFiles
Imports BeldeVel.Core.NETFramework.Types

Partial Public Class DataScoreboard

#Region "Private Methods"

    ''' <summary>
    ''' Walks myListOfCarsForEstimatedFinishTime in its current order and gives each car the
    ''' finishing position Index + 1. It enqueues the first two messages that each car returns, so
    ''' every car's list must hold at least two entries. The first message of each car is also
    ''' collected into one full-field message.
    ''' </summary>
    Private Sub SendEstimatedFinishMessages(includeEstimatedStints As Boolean)
        Dim fullFieldEstimatedFinishTimeUIUpdateMessage As New List(Of EstimatedTimeRemainingUIUpdateMessage)
        'this method sends out the estimated finish time messages for the whole field
        For Index = 0 To myListOfCarsForEstimatedFinishTime.Count - 1
            If myIsRaceMode Then
                ' The leader is taken to be the first entry, so the list must already be sorted by
                ' estimated finish. In race mode every car is positioned relative to the leader's
                ' estimated finish time and lap count, for example the third entry gets position
                ' 3.
                Dim theLeader As CarDataItem = myListOfCarsForEstimatedFinishTime(0)
                myListOfCarsForEstimatedFinishTime(Index).UpdateEstimatedFinishingPosition(Index + 1, theLeader.EstimatedFinishTime, theLeader.EstimatedNumberOfLapsCompleted)
            Else
                myListOfCarsForEstimatedFinishTime(Index).UpdateEstimatedFinishingPosition(Index + 1)
            End If

            Dim aUIUpdateMessage As List(Of BaseUIUpdateMessage) = myListOfCarsForEstimatedFinishTime(Index).GetEstimatedTimeRemainingUIUpdateMessage(Guid.Empty, includeEstimatedStints)
            myUIUpdateManager.EnqueueMessageToBothQueues(aUIUpdateMessage(0))             'line 1
            myUIUpdateManager.EnqueueMessageToBothQueues(aUIUpdateMessage(1))             'line 2
            fullFieldEstimatedFinishTimeUIUpdateMessage.Add(aUIUpdateMessage(0))  'line 3
        Next
        ' Sent once after the loop, and still sent with an empty list when there are no cars.
        myUIUpdateManager.EnqueueMessageToBothQueues(New FullFieldEstimatedTimeRemainingUIUpdateMessage(fullFieldEstimatedFinishTimeUIUpdateMessage, Guid.Empty, Guid.Empty))
    End Sub

    ''' <summary>
    ''' In the pits, or on the first sector after pit-out, no best check is done and the result
    ''' stays 0. Otherwise only the category matching the car's CurrentCategoryID judges the time,
    ''' and the session-wide record is tried only when the class result beats Worse. Any
    ''' aSectorIndex used here must be valid in bestSectors.
    ''' </summary>
    Public Function HandleBestSector(aCar As CarDataItem, aSectorTime As Double, aLapNumber As Integer, aSectorIndex As Integer, ByVal aSectorName As String, anIsInPits As Boolean, anIsFirstSectorAfterPitout As Boolean, ByVal aStintID As Guid, anAllowFirstLapAsBest As Boolean, ByVal aBestLapExtraInfo As BestLapExtraInfo) As eBestType
        Dim aBestType As eBestType = 0
        If anIsFirstSectorAfterPitout = True Or anIsInPits = True Then
            ' Feeds Double.MaxValue into the rolling-lap tracking instead of the measured time.
            aCar.UpdateBestRollingLap(Double.MaxValue, aSectorIndex, aSectorName, aLapNumber, aStintID)
        Else
            'check all categories for best sector times as they all use the same object in the track info

            For Each aCategoryCorrelation In myCategoryCorrelationList    'go through each category in list
                ' If more than one correlation carried the same CategoryID, the later one's result
                ' would overwrite aBestType.
                If aCar.CurrentCategoryID = aCategoryCorrelation.CategoryID Then
                    aBestType = aCategoryCorrelation.HandleBestSector(aSectorTime, aSectorIndex, aCar, aLapNumber, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo)
                    If aBestType > eBestType.Worse Then
                        ' A True return from SetBestTime means the session record for this sector
                        ' improved, so the class result is promoted.
                        If bestSectors(aSectorIndex).BestTime.SetBestTime(aSectorTime, aLapNumber, aCar.CarID, aCar.CurrentLapID, aCar.GetCurrentStintID(), anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then
                            ' The theoretical best lap is rebuilt from all session best sectors,
                            ' and only when one of them has just changed.
                            SectorTimeInfo.UpdateBestTheoreticalLap(bestSectors, myTheoreticalBest)
                            aBestType = eBestType.BestInSession 'now it does not matter
                        End If
                    End If

                    ' The rolling lap is checked independently of the sector result. The session
                    ' rolling lap is offered the category's rolling time only when the category
                    ' reports a class best.
                    If aCategoryCorrelation.HandleBestRollingLap(aSectorTime, aSectorIndex, aSectorName, aCar, aLapNumber, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo) = eBestType.BestInClass Then
                        'check if best rolling lap is improved
                        myBestRollingLap.SetBestTime(aCategoryCorrelation.BestRollingLapTime, aLapNumber, aCar.CarID, aCar.CurrentLapID, aCar.GetCurrentStintID(), anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing)
                    End If
                End If
            Next
        End If

        Return aBestType
    End Function

    ''' <summary>
    ''' Same class-then-session flow as HandleBestSector, but against myBestNonTrackSectors. There
    ''' is no theoretical lap and no rolling lap here.
    ''' </summary>
    Public Function HandleBestNonTrackSector(aCar As CarDataItem, aSectorTime As Double, aLapNumber As Integer, aSectorIndex As Integer, anIsInPits As Boolean, anIsFirstSectorAfterPitout As Boolean, ByVal aStintID As Guid, anAllowFirstLapAsBest As Boolean, ByVal aBestLapExtraInfo As BestLapExtraInfo) As eBestType
        Dim aBestType As eBestType = 0

        ' Pit-lane and first-after-pitout sectors are ignored entirely and return 0.
        If anIsFirstSectorAfterPitout = True Or anIsInPits = True Then
        Else
            For Each CategoryItem1 In myCategoryCorrelationList    'go through each category in list
                If aCar.CurrentCategoryID = CategoryItem1.CategoryID Then
                    aBestType = CategoryItem1.HandleBestNonTrackSector(aSectorTime, aSectorIndex, aCar, aLapNumber, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo)
                    If aBestType > eBestType.Worse Then
                        If myBestNonTrackSectors(aSectorIndex).BestTime.SetBestTime(aSectorTime, aLapNumber, aCar.CarID, aCar.CurrentLapID, aCar.GetCurrentStintID(), anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then
                            aBestType = eBestType.BestInSession 'now it does not matter
                        End If
                    End If
                End If
            Next
        End If

        Return aBestType
    End Function

    ''' <summary>
    ''' Returns Nothing when the track is suspended, when no car has the CarID, or when the car is
    ''' retired. Otherwise it returns the stint message from the car's SetPitIn.
    ''' </summary>
    Public Function HandlePitInMessage(ByVal message As PitInMessage, aSessionInfo As SessionInformation) As DB_StintMessage
        Dim aActiveStint As DB_StintMessage = Nothing
        'ii) when we receive a (pit-in) car status message (#4) we don't necessarily "end" stint# 2. We only need to end it when the car starts its out-lap - message #5 - but that could take up to 15 minutes. 
        Dim aCarID As String = message.CarID
        If aSessionInfo.GetTrackStatus = eTrackStatus.Suspended Then Return Nothing
        For Index = 0 To myListOfCars.Count - 1
            Dim CarDataItem = myListOfCars(Index)
            If CarDataItem.CarID = aCarID Then
                If CarDataItem.CurrentStatus = eCarStatus.Retired Then Return Nothing
                ' Fills skipped laps with invalid laps. For example, with 5 laps completed and
                ' LapNumber 8, AddInvalidLap(6, 8) runs and the completed count becomes 7. A
                ' LapNumber of 0 or less skips this step.
                If message.LapNumber > 0 AndAlso CarDataItem.NumberOfLapsCompleted + 1 < message.LapNumber Then
                    'we must make some invalid laps
                    CarDataItem.AddInvalidLap(CarDataItem.NumberOfLapsCompleted + 1, message.LapNumber)
                    CarDataItem.NumberOfLapsCompleted = message.LapNumber - 1
                End If

                ' -1 marks a missing time. With both times missing the value stays -1. A session
                ' time is preferred, and otherwise the time of day is converted into session time.
                Dim aSessionTime As Double = -1
                If Not (message.TimeInDay = -1 And message.TimeInSession = -1) Then
                    If message.TimeInSession = -1 Then
                        If aSessionInfo IsNot Nothing Then
                            aSessionTime = aSessionInfo.GetAccurateSessionTimeFromTimeOfDay(message.TimeInDay)
                        End If
                    Else
                        aSessionTime = message.TimeInSession
                    End If
                End If

                ' In Le Mans mode, pit-in clears the car's safety-car crossing order if the safety
                ' car has crossed the line of the car's current sector.
                If myIsLeMans = True Then
                    If mySCACrossedSectorLine(CarDataItem.CurrentSectorIndex) = True Then
                        CarDataItem.SafetyCarCrossingOrder = -1
                    End If
                End If

                ' Exit For stops at the first car with this CarID.
                aActiveStint = CarDataItem.SetPitIn(aSessionTime, message.TimeInDay, aSessionInfo.GetTrackStatus, aSessionInfo.CurrentSessionID, myDrivingTimeCalculationSettingsContainer, GetSessionLengthForDriveTimeCalculations)
                Exit For
            End If
        Next

        Return aActiveStint
    End Function

    ''' <summary>
    ''' Returns Nothing when the track is suspended, when no car matches, or when the out time
    ''' repeats the current stint's start. The UI pitstop message is sent only when SetPitOut yields
    ''' a DB message.
    ''' </summary>
    Public Function HandlePitOutMessage(ByVal message As PitOutMessage, ByVal aCurrentSessionID As Guid, ByVal aSessionInfo As SessionInformation, aTrackStatus As eTrackStatus, ByVal aStatsSettingsContainer As StatisticsSettingsContainer) As DB_PitStopMessage
        If aTrackStatus = eTrackStatus.Suspended Then Return Nothing
        'when we receive a car status message (#5) we do end the "active stint#" but send the data for the completed stint to be stored in the DB, lets call it stint number "0", and create a new stint, i.e. #1
        Dim aPitStopMessage As DB_PitStopMessage = Nothing
        Dim aCarID As String = message.CarID
        For Index = 0 To myListOfCars.Count - 1
            If myListOfCars(Index).CarID = aCarID Then
                Dim CarDataItem = myListOfCars.Item(Index)
                Dim aSessionTime As Double = 0


                'if timeout tim is empty, use sessiontime
                If message.TimeOutDay = -1 And message.TimeOutSession = -1 Then
                    'use sessiontime
                    If message.PitTime > 0 AndAlso message.PitTime <> Double.MaxValue Then
                        ' With no out timestamps, the out time is pit-in time plus pit duration.
                        ' For example, pit-in at 3600.0 and PitTime 45.2 give 3645.2. A PitTime of
                        ' 0 or less, or Double.MaxValue, falls back to the current session time.
                        aSessionTime = CarDataItem.LastPitInSessionTime + message.PitTime
                    Else
                        aSessionTime = aSessionInfo.SessionTime
                    End If
                Else
                    ' A session out time wins over the time of day. The time of day is converted
                    ' only when aSessionInfo exists, and otherwise aSessionTime stays 0.
                    If message.TimeOutSession = -1 Then
                        If aSessionInfo IsNot Nothing Then
                            aSessionTime = aSessionInfo.GetAccurateSessionTimeFromTimeOfDay(message.TimeOutDay)
                        End If
                    Else
                        aSessionTime = message.TimeOutSession
                    End If
                End If

                ' A positive out time equal to the current stint's start ends processing with
                ' Nothing, before any pit-out state or UI message is produced.
                If CarDataItem.GetCurrentStint.StartTime = message.TimeOutSession AndAlso message.TimeOutSession > 0 Then
                    'since we cannot figure out what the time is, we can't figure out if it's the same pitstop as the one we rejected
                    Return Nothing
                End If

                ' Mirrors pit-in. If the safety car crossed the line of the car's current sector,
                ' the car takes that sector's safety-car crossing order.
                If myIsLeMans = True Then
                    If mySCACrossedSectorLine(CarDataItem.CurrentSectorIndex) = True Then
                        CarDataItem.SafetyCarCrossingOrder = myListOfSafetyCarSectorCrossingOrder(CarDataItem.CurrentSectorIndex)
                    End If
                End If

                ' Track status here is read from mySessionInfo, not from the aTrackStatus
                ' argument. The fuel-only cutoff comes from the user-defined track information.
                aPitStopMessage = CarDataItem.SetPitOut(aSessionTime, message.TimeOutDay, message.PitTime, aCurrentSessionID, myUserDefinedTrackInformation.FuelOnlyPitstopCutoffTime, mySessionInfo.GetTrackStatus(), aStatsSettingsContainer)

                ' A technical stop is credited once per car. The pit-in must fall in
                ' [myTechnicalStopStartTime, myTechnicalPitStopEndTime) and the stop must last
                ' strictly longer than myTechnicalPitStopLength. For example, with a window of
                ' 3600 to 7200 and a length of 300, pit-in at 4000 and out at 4350 gives 350, so
                ' it counts.
                If myIsTechnicalPitStopRequired = True Then
                    If CarDataItem.DidTechnicalPitStop = False Then
                        If CarDataItem.LastPitInSessionTime >= myTechnicalStopStartTime Then
                            If CarDataItem.LastPitInSessionTime < myTechnicalPitStopEndTime Then
                                If (aSessionTime - CarDataItem.LastPitInSessionTime > myTechnicalPitStopLength) Then
                                    CarDataItem.DidTechnicalPitStop = True
                                    myUIUpdateManager.EnqueueMessageToBothQueues(myListOfCars.Item(Index).GetTechnicalPitStopMessage(Guid.Empty))
                                End If
                            End If
                        End If
                    End If
                End If


                ' The pitstop UI message is only sent when SetPitOut produced a DB message.
                If aPitStopMessage Is Nothing Then
                    'do nothing
                Else
                    myUIUpdateManager.EnqueueMessageToBothQueues(myListOfCars.Item(Index).GetPitstopUIUpdateMessage(mySessionInfo.GetTrackStatus, Guid.Empty))
                End If
                Exit For
            End If
        Next

        Return aPitStopMessage
    End Function

    ''' <summary>
    ''' Clears the out-lap flag on the first car with the given CarID. An unknown CarID changes
    ''' nothing.
    ''' </summary>
    Public Sub HandleClearPitStopFlagMessage(ByVal aMessage As ClearPitStopFlagMessage)
        For Each CarDataItem In myListOfCars
            If CarDataItem.CarID = aMessage.CarID Then
                CarDataItem.ClearOutLapFlag()
                Exit For
            End If
        Next
    End Sub

    Public Function HandleSpeedTrapCrossing(message As SpeedTrapCrossingMessage, anOptionsSettingsContainer As OptionsSettingsContainer) As DB_AbstractInsertionMessage()
        For Index = 0 To myListOfCars.Count - 1
            If myListOfCars(Index).CarID = message.CarID Then

                Dim BestSpeed As Double = message.BestSpeed
                Dim LastSpeed As Double = message.LastSpeed

                ' The 0.621371 kilometre-to-mile factor means the speeds arrive in km/h. For
                ' example, 300 becomes about 186.41.
                If anOptionsSettingsContainer.SpeedUnits = eSpeedUnits.Mph Then
                    BestSpeed = BestSpeed * 0.621371
                    LastSpeed = LastSpeed * 0.621371
                End If

                ' When the last speed differs from the best, the car's top-speed results are
                ' updated with the best speed and BestLapIn, with an empty first field and -1.
                If LastSpeed <> BestSpeed Then
                    myListOfCars.Item(Index).UpdateSpeedTrapResults(New TopSpeedResultsUpdateMessage("", message.SpeedTrapName, -1, BestSpeed, message.BestLapIn))
                End If

                'could've been a best speed
                For SpeedTrapList_Index = 0 To myBestSpeedTraps.Count - 1
                    ' A trap is checked for a best only when its name matches one of the track's
                    ' traps. The check uses LastSpeed on the lap in progress (completed + 1), and
                    ' the first lap counts if either the message or the track settings allow it.
                    If myBestSpeedTraps(SpeedTrapList_Index).SpeedTrapName = message.SpeedTrapName Then
                        Dim BestType As eBestType = HandleBestSpeedTrap(myListOfCars(Index), LastSpeed, myListOfCars(Index).NumberOfLapsCompleted + 1, SpeedTrapList_Index, message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest, New BestLapExtraInfo())
                        ' A UI message is raised only for a positive best type. The default result
                        ' 0 sends nothing.
                        If BestType > 0 Then
                            Dim aCurrentStint = myListOfCars(Index).GetCurrentStint
                            myUIUpdateManager.EnqueueMessageToBothQueues(New BestSpeedTrapUIUpdateMessage(Guid.Empty, myListOfCars.Item(Index).CarID, myListOfCars.Item(Index).CurrentCategoryID, myListOfCars(Index).NumberOfLapsCompleted + 1, LastSpeed, SpeedTrapList_Index, message.SpeedTrapName, myListOfCars(Index).GetCurrentDriverLastName, BestType, aCurrentStint.StintID))
                        End If
                    End If
                Next

                ' Returns the car's own DB insertions, and the function returns Nothing if no car
                ' matches.
                Return myListOfCars(Index).HandleSpeedTrapCrossing(message, mySessionInfo.GetTrackStatus(), myUIUpdateManager, anOptionsSettingsContainer)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same class-then-session pattern as HandleBestSector, applied to myBestSpeedTraps. The extra
    ''' info is passed only to the session-wide record, not to the category.
    ''' </summary>
    Public Function HandleBestSpeedTrap(aCar As CarDataItem, aSpeed As Double, aLapNumber As Integer, aSpeedTrapIndex As Integer, ByVal anAllowFirstLapAsBest As Boolean, ByVal aBestLapExtraInfo As BestLapExtraInfo) As eBestType
        Dim aBestType As eBestType = 0
        'check all categories for best speed traps
        For Each aCategoryCorrelation In myCategoryCorrelationList    'go through each category in list
            If aCar.CurrentCategoryID = aCategoryCorrelation.CategoryID Then
                aBestType = aCategoryCorrelation.HandleBestSpeedTrap(aSpeed, aSpeedTrapIndex, aCar, aLapNumber, anAllowFirstLapAsBest)
                If aBestType > eBestType.Worse Then
                    If myBestSpeedTraps(aSpeedTrapIndex).BestSpeed.SetBestTime(aSpeed, aLapNumber, aCar.CarID, aCar.CurrentLapID, aCar.GetCurrentStintID(), anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then
                        aBestType = eBestType.BestInSession 'now it does not matter
                    End If
                End If
            End If
        Next
        Return aBestType
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' The private overload is called with overwriteExisting False, so a second call keeps the
    ''' existing templates and bests and returns False. The crossing-order lists below are still
    ''' rebuilt on every call.
    ''' </summary>
    Public Function InitialiseTrackInfo(ByVal aTrackInfo As TrackDefinition, aCurrentSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer) As Boolean
        Dim blnResult As Boolean = InitialiseTrackInfo(aTrackInfo, False, aCurrentSessionID, aStatsSettingsContainer)

        myListOfSectorCrossingOrders.Clear()
        myListOfSafetyCarSectorCrossingOrder.Clear()
        mySCACrossedSectorLine.Clear()
        ' One entry per on-track sector is needed, because the pit handlers index these lists by
        ' the car's CurrentSectorIndex.
        For sectorIndex = 0 To aTrackInfo.ListOfOnTrackSectors.Count - 1
            myListOfSectorCrossingOrders.Add(0)
        Next
        For sectorIndex = 0 To aTrackInfo.ListOfOnTrackSectors.Count - 1
            myListOfSafetyCarSectorCrossingOrder.Add(0)
            mySCACrossedSectorLine.Add(False)
        Next


        Return blnResult
    End Function

    ''' <summary>
    ''' myTrackInfo is replaced even when the method returns False because the track was already
    ''' initialised. Templates and bests are rebuilt only on first use or when overwriteExisting is
    ''' set.
    ''' </summary>
    Private Function InitialiseTrackInfo(ByVal aTrackInfo As TrackDefinition, ByVal overwriteExisting As Boolean, aCurrentSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer) As Boolean
        Dim aBlockBestLap As Boolean = False
        Dim aSpeedTrapName As String = ""
        Dim aSpeedTrapIndex = -1
        myTrackInfo = aTrackInfo

        If myIsTrackInfoInitialised = False Or overwriteExisting = True Then
            myTemplateSectorInfoList.Clear()
            bestSectors.Clear()
            myBestNonTrackSectors.Clear()

            'set for a start Indy Sector list.
            For Each aSector In aTrackInfo.ListOfOnTrackSectors
                aBlockBestLap = False
                aSpeedTrapName = ""
                aSpeedTrapIndex = -1
                For Each aSpeedSector In aTrackInfo.ListOfSpeedSectors
                    ' An on-track sector counts as a speed sector only when both its start and end
                    ' timelines equal those of a speed sector. If several match, the last one
                    ' wins.
                    If aSector.StartTimeLine = aSpeedSector.StartTimeLine And aSector.EndTimeLine = aSpeedSector.EndTimeLine Then
                        aBlockBestLap = True
                        aSpeedTrapName = aSpeedSector.SectorName
                        aSpeedTrapIndex = aSpeedSector.SectorIndex
                    End If
                Next

                ' The template and the session-best entry are separate instances, so best tracking
                ' never changes what is cloned into the cars.
                myTemplateSectorInfoList.Add(New SectorTimeInfo(aSector.SectorName, aBlockBestLap, aSector.SectorLength, aSpeedTrapName, aSpeedTrapIndex, False, aSector.BlockBestOnInLap, aSector.BlockBestOnOutLap, myUseDefaultAverageForMapExtrapolation))
                bestSectors.Add(New SectorTimeInfo(aSector.SectorName, aBlockBestLap, aSector.SectorLength, aSpeedTrapName, aSpeedTrapIndex, False, aSector.BlockBestOnInLap, aSector.BlockBestOnOutLap, myUseDefaultAverageForMapExtrapolation))

                ' Leader crossing lists only grow, up to SectorIndex + 1 entries. For example,
                ' SectorIndex 3 with a count of 2 adds two lists. The category lists grow the same
                ' way.
                While myLeaderSectorCrossingList.Count <= aSector.SectorIndex
                    myLeaderSectorCrossingList.Add(New List(Of Double))
                End While

                For Each aCategoryCorrelation In myCategoryCorrelationList
                    While aCategoryCorrelation.LeaderSectorCrossingList.Count <= aSector.SectorIndex
                        aCategoryCorrelation.LeaderSectorCrossingList.Add(New List(Of Double))
                    End While
                Next
            Next

            'set for a start Indy SpeedTrap list.
            myTemplateSpeedTrapResultList.Clear()
            myBestSpeedTraps.Clear()
            For Each aSpeedTrap In aTrackInfo.ListOfSpeedTraps
                myTemplateSpeedTrapResultList.Add(New SpeedTrapResultsInfo(aSpeedTrap.SpeedTrapName, aSpeedTrap.SpeedTrapIndex))
                myBestSpeedTraps.Add(New SpeedTrapResultsInfo(aSpeedTrap.SpeedTrapName, aSpeedTrap.SpeedTrapIndex))
            Next

            ' Non-track sectors never carry a speed trap (name "" and index -1) and pass True
            ' where on-track sectors pass False.
            myTemplateNonTrackSectorInfoList = New List(Of SectorTimeInfo)
            For Each aSector In aTrackInfo.ListOfNonTrackSectors
                myTemplateNonTrackSectorInfoList.Add(New SectorTimeInfo(aSector.SectorName, False, aSector.SectorLength, "", -1, True, aSector.BlockBestOnInLap, aSector.BlockBestOnOutLap, myUseDefaultAverageForMapExtrapolation))
                myBestNonTrackSectors.Add(New SectorTimeInfo(aSector.SectorName, False, aSector.SectorLength, "", -1, True, aSector.BlockBestOnInLap, aSector.BlockBestOnOutLap, myUseDefaultAverageForMapExtrapolation))

            Next

            ' The flag is set before the cars are updated, and the cars receive clones of the
            ' freshly built templates.
            myIsTrackInfoInitialised = True

            UpdateTrackInfoForAllCars(aCurrentSessionID, aStatsSettingsContainer)


            ' Class best lists are built after the cars are updated, from the same stored track
            ' definition.
            For Each aCategoryCorrelation In myCategoryCorrelationList
                aCategoryCorrelation.InitialiseBestClassSectorList(myTrackInfo, myUseDefaultAverageForMapExtrapolation)
            Next
            BasicGraphTypeModule.GetInstance().AddSectorsToBasicGraphOptions(myTemplateSectorInfoList, myTemplateSpeedTrapResultList, myTemplateNonTrackSectorInfoList)
            RaisingAverageGraphTypeModule.AddSectorsToRaisingAverageGraphOptions(myTemplateSectorInfoList, myTemplateSpeedTrapResultList, myTemplateNonTrackSectorInfoList)

            For Each aCar In myListOfAllCars
                ' Graph array size is 13 plus sectors, top-speed sectors, speed traps and
                ' non-track sectors. For example, 3 + 1 + 2 + 0 gives 19.
                aCar.UpdateBasicGraphArraySize(13 + myTemplateSectorInfoList.Count + SectorTimeInfo.GetNumberOfTopSpeedSectors(myTemplateSectorInfoList) + myTemplateSpeedTrapResultList.Count + myTemplateNonTrackSectorInfoList.Count)    'include speed trap 
            Next

            Return True   'successful to set track info
        Else
            Return False  'unsuccessful to set track info as its already set.
        End If
    End Function

    ''' <summary>
    ''' Does nothing when no track is set. Otherwise it clears the templates, bests and leader
    ''' crossings, and resets track state in categories, myListOfCars and safety cars. Setting
    ''' myTrackInfo to Nothing leaves initialisation open again.
    ''' </summary>
    Private Sub ClearTrackInformation()
        If myTrackInfo Is Nothing = False Then
            myIsTrackInfoInitialised = False

            myTemplateSectorInfoList.Clear()
            bestSectors.Clear()
            myLeaderSectorCrossingList.Clear()

            myTemplateSpeedTrapResultList.Clear()
            myBestSpeedTraps.Clear()

            myTemplateNonTrackSectorInfoList.Clear()
            myBestNonTrackSectors.Clear()

            For Each aCategoryCorrelation In CategoryList
                aCategoryCorrelation.ResetTrackVariables()
            Next

            For Each aCarDataItem In myListOfCars
                aCarDataItem.ResetTrackVariables()
            Next

            For Each aSafetyCar In listOfSafetyCars
                aSafetyCar.ResetTrackVariables()
            Next

            myTrackInfo = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Regular cars and safety cars both receive their own clones of the current templates.
    ''' </summary>
    Public Sub UpdateTrackInfoForAllCars(aCurrentSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer)
        UpdateTrackInfoForCarList(aCurrentSessionID, myListOfAllCars, aStatsSettingsContainer)
        UpdateTrackInfoForCarList(aCurrentSessionID, listOfSafetyCars, aStatsSettingsContainer)
    End Sub

    ''' <summary>
    ''' Adds speed traps not already present by name to both the template and best lists, so
    ''' repeated names are skipped. The outer loop only repeats that check per car, so nothing is
    ''' added when myListOfAllCars is empty.
    ''' </summary>
    Public Sub UpdateSpeedTrapsForAllCars(aListOfSpeedTraps As List(Of SpeedTrapInfo))
        For Each aCar In myListOfAllCars
            For Each aSpeedTrap In aListOfSpeedTraps
                If myTemplateSpeedTrapResultList.Any(Function(x) x.SpeedTrapName = aSpeedTrap.SpeedTrapName) = False Then
                    myTemplateSpeedTrapResultList.Add(New SpeedTrapResultsInfo(aSpeedTrap.SpeedTrapName, aSpeedTrap.SpeedTrapIndex))
                End If
                If myBestSpeedTraps.Any(Function(x) x.SpeedTrapName = aSpeedTrap.SpeedTrapName) = False Then
                    myBestSpeedTraps.Add(New SpeedTrapResultsInfo(aSpeedTrap.SpeedTrapName, aSpeedTrap.SpeedTrapIndex))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Each car gets its own Clone of every template, so per-car timing cannot alter the templates
    ''' or another car. A template list that is Nothing yields an empty list.
    ''' </summary>
    Private Sub UpdateTrackInfoForCarList(aCurrentSessionID As Guid, ByVal aListOfCars As List(Of CarDataItem), aStatsSettingsContainer As StatisticsSettingsContainer)
        For Each aCarDataItem In aListOfCars
            Dim sectorList As New List(Of SectorTimeInfo)
            If myTemplateSectorInfoList Is Nothing = False Then
                For Each aSector In myTemplateSectorInfoList
                    sectorList.Add(aSector.Clone)
                Next
            End If
            Dim nonTrackSectorList As New List(Of SectorTimeInfo)
            If myTemplateNonTrackSectorInfoList Is Nothing = False Then
                For Each aSector In myTemplateNonTrackSectorInfoList
                    nonTrackSectorList.Add(aSector.Clone)
                Next
            End If

            aCarDataItem.UpdateTrackSectorLists(sectorList, nonTrackSectorList, aCurrentSessionID, aStatsSettingsContainer, myTrackMapDefinitionContainer, myTrackInfo)

            Dim speedTrapList As New List(Of SpeedTrapResultsInfo)
            If myTemplateSpeedTrapResultList Is Nothing = False Then
                For Each SpeedTrap In myTemplateSpeedTrapResultList
                    speedTrapList.Add(SpeedTrap.Clone)
                Next
            End If

            aCarDataItem.UpdateSpeedTrapLists(speedTrapList, aStatsSettingsContainer, aCurrentSessionID)
        Next
    End Sub

    ''' <summary>
    ''' The same definition object is stored and handed to every car.
    ''' </summary>
    Public Sub UpdateNLSPitStopTimesDefinition(ByVal aMessage As NLSStopTimesUIUpdateMessage)
        myNLSPitStopTimesDefinition = aMessage.NLSPitStopTimesDefinition
        For Each aCar In myListOfAllCars
            aCar.UpdateNLSPitStopTimesDefinition(myNLSPitStopTimesDefinition)
        Next
    End Sub

    ''' <summary>
    ''' A missing definition, or one with no points, clears the container, and the cars keep
    ''' whatever container they had before. Otherwise a clone of the definition is wrapped once, and
    ''' that single container is shared by all cars.
    ''' </summary>
    Public Sub UpdateTrackMapDefinitionContainer(ByVal aMessage As TrackContourUIUpdateMessage2)
        Dim TrackContourResults As TrackContourUIUpdateMessage2 = aMessage
        If TrackContourResults.Definition Is Nothing OrElse TrackContourResults.Definition.Points.Count < 1 Then
            myTrackMapDefinitionContainer = Nothing
        Else
            myTrackMapDefinitionContainer = New TrackMapDefinitionContainer(TrackContourResults.Definition.Clone)
            For Each aCar In myListOfAllCars
                aCar.UpdateTrackMapDefinitionContainer(myTrackMapDefinitionContainer)
            Next
        End If

    End Sub


#End Region

End Class
