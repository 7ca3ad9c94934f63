' Processes one advanced timeline-crossing message for a single car and turns it into sector,
' speed-trap and best-time updates on the scoreboard. The car is found by competitor number. A
' line that does not lie between two on-track sectors is matched against the non-track sectors.
' Otherwise the on-track sector time is taken or derived, checked against car, category and global
' bests, and passed to the car's own sector-crossing handler. That handler's result drives gaps,
' positions, crossing orders, safety-car wave-by flags, UI update messages and the database
' insertion messages returned to the caller. Shared state changed here includes global best
' sectors, theoretical best, best rolling lap, per-sector crossing counters and the order of the
' car list.
Option Strict On
Option Explicit On

Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Misc
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Interfaces
Imports BrivoVik.Core.Definitions.JobDataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.DAL.Models

''' <summary>
''' This class contains all the car infos, driver infos, laps etc.
''' Manages and maintains the scoreboard
''' </summary>
Partial Public Class DataScoreboard

    ''' <summary>
    ''' Returns Nothing when there is no track layout, the track status is Delete, the car is on an
    ''' opt-out lap, or a crossing carries no time at all. In every other case it returns the
    ''' database messages built so far, which may be an empty list when no car matches the number.
    ''' aCarUpdated is set as soon as the car is found, so the caller has it even when Nothing is
    ''' returned later.
    ''' </summary>
    Public Function HandleAdvTimeCrossingMessage(message As AdvSectorTimeLineCrossing,
                                                 trackStatus As eTrackStatus,
                                                 ByRef aCarUpdated As CarDataItem,
                                                 aGenerateUIUpdateMessages As Boolean,
                                                 anIsRecoveryMode As Boolean,
                                                 anOptionsSettingsContainer As OptionsSettingsContainer,
                                                 aStatsSetttingsContainer As StatisticsSettingsContainer) As List(Of DB_AbstractInsertionMessage)

        ' Every sector lookup below goes through myTrackInfo, so nothing can be placed on the
        ' track without it.
        If Me.myTrackInfo Is Nothing Then
            Return Nothing
        End If

        If trackStatus = eTrackStatus.Delete Then
            Return Nothing
        End If

        Dim allDBMessages = New List(Of DB_AbstractInsertionMessage)

        Dim firstLapAfterPitOut = False
        Dim bestType As eBestType = eBestType.NoBest
        Dim bestTypeRollingLap As eBestType = eBestType.NoBest
        Dim bestNonTrackSectorType As eBestType = eBestType.NoBest
        Dim carNumber = message.CompetitorNumber
        Dim lapNumber = message.LapNumber

        ' A linear search by CarID. Each path that handles the matching car leaves the loop with
        ' Exit For or Return, so one message updates one car.
        For i = 0 To Me.myListOfCars.Count - 1
            If Me.myListOfCars(i).CarID = carNumber Then
                If Me.myListOfCars(i).CurrentStatus = eCarStatus.OptOutLap Then

                    Return Nothing
                Else

                    Dim carDataItem = Me.myListOfCars(i)
                    Dim driverDataItem = carDataItem.GetCurrentDriver()

                    ' Written through the ByRef parameter before any processing, so the caller
                    ' gets the matched car even on the early returns further down.
                    aCarUpdated = Me.myListOfCars(i)

                    ' When the option is on, the car is still flagged in the pits but the message
                    ' reports it on track, and a pit-out is synthesised from the crossing's
                    ' session time and time of day. It runs before the sector handling so that
                    ' whatever HandlePitOutMessage changes on the car is already in place for the
                    ' IsInPits and out-lap checks below. Its pit-stop record goes first in the
                    ' returned list.
                    If CBool(anOptionsSettingsContainer.ForceCarsOnTrackAtSectors) AndAlso aCarUpdated.IsInPits AndAlso message.IsOnTrack.HasValue AndAlso message.IsOnTrack.Value Then
                        'need to Force on track
                        Dim pitOutMessage = New PitOutMessage(aCarUpdated.CarID, message.SessionTime, -1, message.TimelineCrossingTimeOfDay)
                        Dim pitStopMessage As DB_PitStopMessage = Nothing
                        pitStopMessage = HandlePitOutMessage(pitOutMessage, Me.mySessionInfo.CurrentSessionID, Me.mySessionInfo, Me.mySessionInfo.GetTrackStatus(), aStatsSetttingsContainer)

                        If pitStopMessage IsNot Nothing Then
                            allDBMessages.Add(pitStopMessage)
                        End If
                    End If

                    ' Only on an out lap, or before the first completed lap, is the timeline
                    ' checked against the first line after pit exit. The resulting flag later
                    ' decides whether this sector may count as a best.
                    If Me.myListOfCars(i).IsOutLap OrElse Me.myListOfCars(i).NumberOfLapsCompleted = 0 Then
                        'Mark first timeline crossing and and see if it is needs to be block as best or not
                        firstLapAfterPitOut = Me.myTrackInfo.IsFirstTimelineAfterPitOut(message.TimelineNumber)
                    End If
                    ' The lap in progress is laps completed plus one, unless the message supplies
                    ' its own positive lap number. Example: 4 laps completed and LapNumber 0 gives
                    ' lapNum 5, while LapNumber 7 gives 7.
                    Dim lapNum = Me.myListOfCars(i).NumberOfLapsCompleted + 1
                    If message.LapNumber > 0 Then
                        lapNum = message.LapNumber
                    End If

                    ' The timeline is resolved to the on-track sector that ends at it (from) and
                    ' the one that starts there (to). If either is missing, the line is not
                    ' between two on-track sectors.
                    Dim fromSectorInfo = Me.myTrackInfo.GetOnTrackSectorFromFinalTimeLineCrossing(message.TimelineNumber)
                    Dim toSectorInfo = Me.myTrackInfo.GetNextOnTrackSectorFromFinalTimeLineCrossing(message.TimelineNumber)

                    ' Any resolved on-track sector marks the car as having crossed a sector since
                    ' leaving the pits, even when the destination sector is missing.
                    If fromSectorInfo IsNot Nothing Then
                        myListOfCars(i).SetSectorCrossedAfterPitOut()
                    End If

                    ' This branch always ends the car loop, whether or not a non-track sector
                    ' matched. So after it, both fromSectorInfo and toSectorInfo are known to be
                    ' non-null for the rest of the method.
                    If fromSectorInfo Is Nothing Or toSectorInfo Is Nothing Then

                        'need to check for non track sector time line cross
                        Dim wasNonTrackSectorTimeLineHandled = False

                        ' Only the first non-track sector whose end line equals this timeline is
                        ' handled. The Exit For after its database record stops the search.
                        For Each nonTrackSectorInfo In Me.myTrackInfo.ListOfNonTrackSectors
                            If nonTrackSectorInfo.EndTimeLine = message.TimelineNumber Then
                                ' Best checks need a positive sector time. The non-track crossing,
                                ' UI message and database record below are still produced without
                                ' one.
                                If message.SectorTime > 0 Then
                                    If myListOfCars(i).IsInLap AndAlso nonTrackSectorInfo.BlockBestOnInLap Then
                                        'don't apply any best to the car
                                    ElseIf myListOfCars(i).IsOutLap AndAlso nonTrackSectorInfo.BlockBestOnOutLap Then
                                        'don't apply any best to the car
                                    Else
                                        ' The car's category is found by ID in the correlation
                                        ' list, and that category decides car-level and
                                        ' class-level bests for this non-track sector.
                                        For Each ccItem In myCategoryCorrelationList
                                            If myListOfCars(i).CurrentCategoryID = ccItem.CategoryID Then
                                                bestNonTrackSectorType = ccItem.HandleBestNonTrackSector(message.SectorTime,
                                                                                                  nonTrackSectorInfo.SectorIndex,
                                                                                                  myListOfCars(i),
                                                                                                  lapNum,
                                                                                                  myListOfCars(i).GetCurrentStintID(),
                                                                                                  message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest, New BestLapExtraInfo())
                                                ' This relies on the enum order. Any result ranked
                                                ' above CarPositionOverall is also offered to the
                                                ' global best for that non-track sector index, and
                                                ' if SetBestTime accepts it the result becomes
                                                ' BestOverall.
                                                If bestNonTrackSectorType > eBestType.CarPositionOverall Then   'set the global as well!
                                                    If (myBestNonTrackSectors(nonTrackSectorInfo.SectorIndex).BestTime.SetBestTime(message.SectorTime, lapNum,
                                                                                                          myListOfCars(i).CarID,
                                                                                                          myListOfCars(i).CurrentLapID,
                                                                                                          myListOfCars(i).GetCurrentStintID(),
                                                                                                          message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest, New BestLapExtraInfo(), Nothing)) _
                                                    Then
                                                        bestNonTrackSectorType = eBestType.BestOverall
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If

                                ' The car records the crossing with the raw message time, so its
                                ' own non-track state advances even when the time was zero or
                                ' negative.
                                Me.myListOfCars(i).HandleNonTrackSectorLineCrossing(message.TimelineNumber,
                                                                                message.SectorTime, CInt(trackStatus),
                                                                                message.TimelineCrossingTimeOfDay, False,
                                                                                message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest, aGenerateUIUpdateMessages)

                                ' Double.MaxValue marks a missing session time, which is then
                                ' rebuilt from the time of day through the session info.
                                Dim sessionTime As Double
                                If message.SessionTime = Double.MaxValue Then
                                    sessionTime = Me.mySessionInfo.GetAccurateSessionTimeFromTimeOfDay(message.TimelineCrossingTimeOfDay)
                                Else
                                    sessionTime = message.SessionTime
                                End If
                                Dim stint As Stint = Me.myListOfCars(i).GetCurrentStint

                                ' The power mode comes from the on-track best-lap extra info of
                                ' the car's previous sector index. Only when that is zero does it
                                ' fall back to the non-track extra info at the same index.
                                Dim powerMode = 0
                                If carDataItem.GetBestLapExtraInfoForSector(carDataItem.PreviousSectorIndex).PowerMode <> 0 Then
                                    powerMode = carDataItem.GetBestLapExtraInfoForSector(carDataItem.PreviousSectorIndex).PowerMode
                                Else
                                    powerMode = carDataItem.GetBestLapExtraInfoForNonTrackSector(carDataItem.PreviousSectorIndex).PowerMode
                                End If

                                ' This message is enqueued without checking
                                ' aGenerateUIUpdateMessages. Its lap number is laps completed plus
                                ' one rather than lapNum, and its stint lap is laps in the current
                                ' stint plus one.
                                myUIUpdateManager.EnqueueMessageToBothQueues(New SectorUIUpdateMessage(
                                    Me.myListOfCars(i).CarID,
                                    Guid.Empty,
                                    Me.myListOfCars(i).CurrentLapID,
                                    Me.myListOfCars(i).NumberOfLapsCompleted + 1,
                                    message.SectorTime,
                                    nonTrackSectorInfo.SectorIndex,
                                    nonTrackSectorInfo.SectorName,
                                    Me.myListOfCars(i).GetCurrentDriverID(),
                                    trackStatus,
                                    sessionTime,
                                    message.TimelineCrossingTimeOfDay,
                                    eSectorTypes.NonTrackSector,
                                    stint.StintIndex,
                                    myListOfCars(i).GetNumberOfLapsInCurrentStint + 1,
                                    stint.StintID,
                                    bestNonTrackSectorType,
                                    powerMode,
                                    Me.myListOfCars(i).BestRollingLapItem.CurrentRollingLap
                                    ))
                                ' A best-sector message is sent only when some best was reached
                                ' and a current driver exists, because the driver's last name is
                                ' part of it.
                                If bestNonTrackSectorType > eBestType.NoBest AndAlso driverDataItem IsNot Nothing Then
                                    myUIUpdateManager.EnqueueMessageToBothQueues(New BestSectorUIUpdateMessage(Guid.Empty, Me.myListOfCars(i).CarID, Me.myListOfCars(i).CategoryName, nonTrackSectorInfo.SectorName,
                                    nonTrackSectorInfo.SectorIndex, message.SectorTime, bestNonTrackSectorType,
                                    driverDataItem.LastName, lapNum, eSectorTypes.BestNonTrackSector,
                                    New Double() {}, stint.StintID))
                                End If

                                ' The database record for a non-track sector always uses the car's
                                ' current lap ID and the session-wide track status, not the
                                ' trackStatus argument.
                                allDBMessages.Add(New DB_LapSectorMessage(nonTrackSectorInfo.SectorName, myListOfCars(i).CurrentLapID, message.SectorTime, False, -1, CInt(mySessionInfo.GetTrackStatus()), sessionTime, 3, message.TimelineCrossingTimeOfDay))
                                wasNonTrackSectorTimeLineHandled = True
                                Exit For
                            End If
                        Next

                        ' Both outcomes leave the car loop, so control goes straight to the
                        ' estimated-finish step at the end of the method.
                        If Not wasNonTrackSectorTimeLineHandled Then
                            Exit For
                        Else
                            Exit For
                        End If

                    End If

                    ' Both sector infos are non-null here because of the branch above.
                    ' currentSectorID is the index of the sector just completed, and it keys the
                    ' car's extra info, gap times and rolling lap below.
                    Dim currentSectorID = fromSectorInfo.SectorIndex
                    Dim handleToSectorIsStartFinish = False
                    ' The car already sits in the destination sector. For any sector other than 0
                    ' this is a repeated crossing and the message is dropped. For sector 0 the lap
                    ' has already moved on, so the crossing is handled as the closing sector of
                    ' the previous lap. Single-sector tracks never take this path.
                    If toSectorInfo IsNot Nothing AndAlso Me.myListOfCars(i).CurrentSectorIndex = toSectorInfo.SectorIndex AndAlso Me.myTrackInfo.ListOfOnTrackSectors.Count > 1 Then
                        If Me.myListOfCars(i).CurrentSectorIndex <> 0 Then
                            Exit For
                        End If
                        handleToSectorIsStartFinish = True
                    End If

                    Dim lapID = carDataItem.CurrentLapID
                    ' The closing sector is booked to the lap just finished. Example: lapNum 5
                    ' becomes 4 with PreviousLapID. On lap 1 there is no earlier lap, so the
                    ' number and ID stay unchanged.
                    If handleToSectorIsStartFinish AndAlso lapNum > 1 Then
                        lapNum -= 1
                        lapID = carDataItem.PreviousLapID
                    End If

                    ' These feed only the UI messages. stintLapNumber counts laps in the current
                    ' stint plus one.
                    Dim stint1 As Stint = Me.myListOfCars(i).GetCurrentStint
                    Dim stintLapNumber = Me.myListOfCars(i).GetNumberOfLapsInCurrentStint + 1
                    ' AndAlso binds tighter than OrElse, so the correction applies for a
                    ' start/finish-type crossing, or when the pit lane is away from start/finish
                    ' and the shared myAvoidStartFinishCorrection flag is not yet set. Once a
                    ' first stint lap sets that flag, the pit-lane case stops correcting for every
                    ' later crossing until something else clears it.
                    If handleToSectorIsStartFinish OrElse Me.myUserDefinedTrackInformation.PitlaneNotAtStartFinish AndAlso carDataItem.NumberOfStintsCompleted >= 0 AndAlso Not myAvoidStartFinishCorrection Then
                        If stintLapNumber = 1 Then
                            myAvoidStartFinishCorrection = True
                        Else
                            stintLapNumber -= 1
                        End If
                    End If

                    ' The crossing is treated as blank only when sector time, session time and
                    ' time of day are all absent (-1 or Double.MaxValue). The car then just moves
                    ' sectors, and Nothing is returned in place of the list, including any pit-out
                    ' record added above.
                    If message.SectorTime = -1 OrElse message.SectorTime = Double.MaxValue Then
                        If message.SessionTime = -1 OrElse message.SessionTime = Double.MaxValue Then
                            If message.TimelineCrossingTimeOfDay = -1 OrElse message.TimelineCrossingTimeOfDay = Double.MaxValue Then
                                myListOfCars(i).HandleBlankSectorLineCrossing(toSectorInfo.SectorIndex, fromSectorInfo.SectorIndex)
                                Return Nothing
                            End If
                        End If
                    End If

                    Dim sectorTime As Double
                    ' A sector time can only be produced when the car has an earlier strip
                    ' crossing to measure from, or when the message carries a positive finite
                    ' time. Otherwise sectorTime ends as -1.
                    If Me.myListOfCars(i).LastTimeOfDayOfSectorStripCrossing <> 0 OrElse
                    Me.myListOfCars(i).LastSessionTimeOfSectorStripCrossing <> 0 OrElse
                    (message.SectorTime > 0 AndAlso message.SectorTime <> Double.MaxValue) Then

                        ' A missing time is derived from the previous strip crossing, using time
                        ' of day when it is known and session time otherwise. Example: previous
                        ' time of day 3600.0 and crossing at 3632.5 give 32.5. The derived value
                        ' is written back into the message so later uses read the same time.
                        If message.SectorTime < 0 OrElse message.SectorTime = Double.MaxValue Then
                            If Me.myListOfCars(i).LastTimeOfDayOfSectorStripCrossing > 0 Then
                                sectorTime = message.TimelineCrossingTimeOfDay - Me.myListOfCars(i).LastTimeOfDayOfSectorStripCrossing
                            Else
                                sectorTime = message.SessionTime - Me.myListOfCars(i).LastSessionTimeOfSectorStripCrossing
                            End If
                            'update the value used in DB for correct data
                            message.SectorTime = sectorTime
                        Else
                            sectorTime = message.SectorTime
                        End If
                        ' If the destination is more than one sector past the car's current
                        ' sector, lines were missed, and the time would span several sectors.
                        ' Example: current 1 and destination 3 gives 2, so sectorTime becomes -1.
                        ' The message keeps the unmodified value.
                        If toSectorInfo IsNot Nothing Then
                            If toSectorInfo.SectorIndex - Me.myListOfCars(i).CurrentSectorIndex > 1 Then
                                sectorTime = -1
                            End If
                        End If

                        ' For timing data without session time, the session time, and a missing
                        ' time of day, are rebuilt as elapsed time plus sector time.
                        If message.SessionTime = -1 Then
                            'backward compatibility
                            message.SessionTime = Me.myListOfCars(i).ElapsedTime + message.SectorTime
                            ' Both rebuilds read message.SectorTime, which is the raw or derived
                            ' value from above, not sectorTime after the skipped-line reset.
                            If message.TimelineCrossingTimeOfDay = -1 Then message.TimelineCrossingTimeOfDay = Me.myListOfCars(i).ElapsedTime + message.SectorTime
                        End If

                        ' Only a positive time reaches the best checks. Anything else is
                        ' normalised to -1 for the car handler and the database and UI messages.
                        If sectorTime > 0 Then
                            Dim bestWasHandled As Boolean = False
                            ' A first crossing after pit exit counts toward bests only when the
                            ' track settings allow first laps as bests. Cars in the pits and
                            ' sectors blocked for in-laps or out-laps are excluded next.
                            If Not firstLapAfterPitOut OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest Then
                                If Not Me.myListOfCars(i).IsInPits Then
                                    If Me.myListOfCars(i).IsInLap AndAlso fromSectorInfo.BlockBestOnInLap Then
                                        'don't apply any best to the car
                                    ElseIf Me.myListOfCars(i).IsOutLap AndAlso fromSectorInfo.BlockBestOnOutLap Then
                                        'don't apply any best to the car
                                    Else
                                        ' For the car's category, the sector is offered first to
                                        ' the category's sector bests, then to its rolling-lap
                                        ' tracking. Both use the best-lap extra info stored for
                                        ' the completed sector.
                                        For Each ccItem In myCategoryCorrelationList
                                            If myListOfCars(i).CurrentCategoryID = ccItem.CategoryID Then
                                                bestType = ccItem.HandleBestSector(sectorTime, fromSectorInfo.SectorIndex, myListOfCars(i),
                                                                                   lapNum, myListOfCars(i).GetCurrentStintID(),
                                                                                   message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest,
                                                                                   myListOfCars(i).GetBestLapExtraInfoForSector(currentSectorID)
                                                                                   )
                                                ' A result ranked above CarPositionOverall is
                                                ' offered to the global best for this sector. Only
                                                ' when that global best changes is the theoretical
                                                ' best lap (the sum of best sectors) recalculated
                                                ' and the result raised to BestOverall.
                                                If bestType > eBestType.CarPositionOverall Then   'set the global as well!
                                                    If bestSectors(fromSectorInfo.SectorIndex).BestTime.SetBestTime(sectorTime, lapNum,
                                                                                                                    myListOfCars(i).CarID,
                                                                                                                    myListOfCars(i).CurrentLapID,
                                                                                                                    myListOfCars(i).GetCurrentStintID(),
                                                                                                                    message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest,
                                                                                                                    myListOfCars(i).GetBestLapExtraInfoForSector(currentSectorID),
                                                                                                                    Nothing
                                                                                                                    ) Then
                                                        SectorTimeInfo.UpdateBestTheoreticalLap(Me.bestSectors, myTheoreticalBest)

                                                        bestType = eBestType.BestOverall
                                                    End If
                                                End If

                                                'Best rolling lap (last x laps)
                                                bestTypeRollingLap = ccItem.HandleBestRollingLap(sectorTime,
                                                                                          currentSectorID,
                                                                                          fromSectorInfo.SectorName,
                                                                                          myListOfCars(i),
                                                                                          lapNum,
                                                                                          myListOfCars(i).GetCurrentStintID(),
                                                                                          message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest,
                                                                                          myListOfCars(i).GetBestLapExtraInfoForSector(currentSectorID)
                                                                                          )

                                                ' Only a class-best rolling lap is compared with the
                                                ' global best rolling lap, using the category's
                                                ' rolling-lap time. If accepted, it is reported as
                                                ' BestOverall.
                                                If bestTypeRollingLap = eBestType.BestClassOverall Then
                                                    If myBestRollingLap.SetBestTime(ccItem.BestRollingLapTime, lapNum,
                                                                                    Me.myListOfCars(i).CarID, Guid.Empty,
                                                                                    myListOfCars(i).GetCurrentStintID(),
                                                                                    message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest,
                                                                                    myListOfCars(i).GetBestLapExtraInfoForSector(currentSectorID),
                                                                                    Nothing
                                                                                    ) Then
                                                        bestTypeRollingLap = eBestType.BestOverall
                                                    End If
                                                End If

                                            End If
                                        Next

                                        bestWasHandled = True
                                    End If
                                End If
                            End If
                            ' When bests were skipped (first lap after pit-out, car in pits,
                            ' blocked in/out lap), the car's rolling lap is still told this sector
                            ' was crossed, but with Double.MaxValue in place of the time.
                            If Not bestWasHandled Then
                                myListOfCars(i).UpdateBestRollingLap(Double.MaxValue, fromSectorInfo.SectorIndex,
                                                                     fromSectorInfo.SectorName, lapNum, Guid.Empty)
                            End If
                        Else
                            sectorTime = -1
                        End If
                    Else
                        sectorTime = -1
                    End If

                    ' The car's own handler gets the final sector time, which is -1 when unusable.
                    ' It also gets the best type and, as a flag, whether this is the first lap
                    ' after pit-out or the car is in the pits. A Nothing result means no further
                    ' gap, position, database or UI work happens for this crossing.
                    Dim sectorLineCrossingResults = Me.myListOfCars(i).HandleSectorLineCrossing(fromSectorInfo.SectorName, sectorTime, bestType, CInt(trackStatus), toSectorInfo.SectorIndex, fromSectorInfo.SectorIndex, message.TimelineCrossingTimeOfDay, message.SessionTime,
                                                      firstLapAfterPitOut Or Me.myListOfCars(i).IsInPits, message.TimelineNumber, aGenerateUIUpdateMessages, anIsRecoveryMode, Me.mySessionInfo.CurrentSessionType, anOptionsSettingsContainer, handleToSectorIsStartFinish)
                    If sectorLineCrossingResults IsNot Nothing Then
                        ' A sector booked late to the previous lap can change the stored sectors
                        ' of the car's best lap when that lap is the best one, so they are
                        ' refreshed.
                        If handleToSectorIsStartFinish AndAlso Me.myListOfCars(i).BestLapIn = lapNum Then
                            'this will fix the incorrect stored best sectors of a lap
                            Me.myListOfCars(i).RefreshLastSectorOnBestLap()
                        End If

                        'Projected times changes!
                        Dim pType As eBestType = eBestType.NoBest
                        ' Double.MaxValue means the handler produced no projected lap time.
                        ' In-lap, out-lap or in-pit status is passed so the projection can be
                        ' treated differently.
                        If sectorLineCrossingResults.ProjectedLapTime <> Double.MaxValue Then
                            pType = HandleBestProjectedLaps(myListOfCars(i), sectorLineCrossingResults.ProjectedLapTime, myListOfCars(i).NumberOfLapsCompleted + 1,
                                                            myListOfCars(i).IsInLap Or myListOfCars(i).IsOutLap Or myListOfCars(i).IsInPits,
                                                            myListOfCars(i).GetCurrentStintID(), message.AllowFirstLapAsBest OrElse myUserDefinedTrackInformation.AllowFirstLapAsBest)
                        End If


                        '*** UI update
                        If (aGenerateUIUpdateMessages) Then
                            'calculate intervals
                            Dim newElapsedTime = carDataItem.GetSectorLastCrossingElapsedTime(currentSectorID)

                            For Each aCar In myListOfCars
                                If ReferenceEquals(carDataItem, aCar) Then
                                    Continue For
                                End If
                                Dim newElapsedTime_OtherCar = aCar.GetSectorLastCrossingElapsedTime(currentSectorID)
                                If newElapsedTime_OtherCar > 0 AndAlso newElapsedTime_OtherCar <> Double.MaxValue Then
                                    Dim delta = Math.Abs(newElapsedTime - newElapsedTime_OtherCar)
                                    carDataItem.AddGapBehind(aCar.CarID, delta, newElapsedTime)
                                End If
                            Next
                            ' While the safety car is out, safety cars are added as gap references
                            ' too, flagged through the extra argument to AddGapBehind.
                            If Me.isSafetyCarDeployed Then
                                For Each aCar In listOfSafetyCars
                                    Dim newElapsedTime_OtherCar = aCar.GetSectorLastCrossingElapsedTime(currentSectorID)
                                    If newElapsedTime_OtherCar > 0 AndAlso newElapsedTime_OtherCar <> Double.MaxValue Then
                                        Dim delta = Math.Abs(newElapsedTime - newElapsedTime_OtherCar)
                                        carDataItem.AddGapBehind(aCar.CarID, delta, newElapsedTime, True)
                                    End If
                                Next
                            End If
                            If aGenerateUIUpdateMessages Then
                                myUIUpdateManager.EnqueueMessageToBothQueues(carDataItem.GetTrackGapUIUpdateMessage(message.IsStartFinish))
                            End If
                        End If

                        ' Sorting at sector lines happens only in race mode, away from the
                        ' start/finish line, when IsSortNeeded allows it and the session time is
                        ' positive. After a sort, index i may point to another car, which is why
                        ' everything from here uses carDataItem.
                        If mySortScoreboardAtSectors AndAlso Not message.IsStartFinish AndAlso
                            myIsRaceMode Then
                            'only ones if we exceeds the given timed message frequency
                            If IsSortNeeded(i) Then
                                If message.SessionTime > 0 Then
                                    Me.myListOfCars.Sort(Me.myScoreboardSorter)
                                End If
                            End If

                            Me.UpdateCarPositionAndInterval_Sector(carDataItem)
                            ' Class positions are recalculated only when more than one category is
                            ' present.
                            If myCategoryCorrelationList.Count > 1 Then
                                UpdateCarClassPositionAndInterval_Sector(carDataItem)
                            End If
                        End If

                        ' Each sector keeps a running crossing counter. It resets to 1 when the
                        ' overall leader crosses and increases for each following car. Example:
                        ' leader, then two cars, gives 1, 2, 3. The counter is taken at the car's
                        ' CurrentSectorIndex as left by HandleSectorLineCrossing, and start/finish
                        ' crossings keep -1.
                        Dim se1CrossingOrder = -1
                        If Not message.IsStartFinish Then
                            If carDataItem.Position = 1 Then
                                Me.myListOfSectorCrossingOrders(carDataItem.CurrentSectorIndex) = 1
                            Else
                                Me.myListOfSectorCrossingOrders(carDataItem.CurrentSectorIndex) += 1
                            End If

                            carDataItem.UpdateSFLineCrossingOrder(Me.myListOfSectorCrossingOrders(carDataItem.CurrentSectorIndex))

                            se1CrossingOrder = Me.myListOfSectorCrossingOrders(carDataItem.CurrentSectorIndex)
                        End If
                        'now track gaps
                        Dim gapInBetweenPositions = ""
                        Dim gapSC = -1
                        Dim carBehindSC = False
                        Dim gapInBetweenPositionsList As New List(Of String)
                        ' Safety-car and wave-by analysis is skipped in recovery mode, leaving
                        ' gapSC at -1, carBehindSC False and an empty gap string.
                        If Not anIsRecoveryMode Then
                            Dim carInPitsInClass = False

                            Dim fasterCarInPitsInClass = -1
                            Dim fasterCarInPitsInClassSC = -1
                            ' With the safety car out, crossings are counted per sector while the
                            ' safety car is deployed, but in Le Mans mode only once the
                            ' mySCACrossedSectorLine flag is set for that sector. The count
                            ' becomes this car's safety-car crossing order and is sent as gapSC.
                            If isSafetyCarDeployed AndAlso (Not myIsLeMans OrElse (myIsLeMans AndAlso mySCACrossedSectorLine(carDataItem.CurrentSectorIndex))) Then
                                Me.myListOfSafetyCarSectorCrossingOrder(carDataItem.CurrentSectorIndex) += 1
                                gapSC = Me.myListOfSafetyCarSectorCrossingOrder(carDataItem.CurrentSectorIndex)

                                carDataItem.SafetyCarCrossingOrder = Me.myListOfSafetyCarSectorCrossingOrder(carDataItem.CurrentSectorIndex)
                                ' Only cars behind their class leader are checked. The class
                                ' leader's order is read as the loop passes it, so when this car
                                ' comes first in list order, fasterCarInPitsInClassSC is still -1
                                ' at the self check.
                                If carDataItem.PositionInClass > 1 Then
                                    For Each aCar In myListOfCars
                                        If Not ReferenceEquals(aCar, carDataItem) Then
                                            If aCar.CurrentCategoryID = carDataItem.CurrentCategoryID AndAlso
                                               aCar.PositionInClass = 1 Then
                                                fasterCarInPitsInClassSC = aCar.SafetyCarCrossingOrder
                                                If aCar.IsInPits Then
                                                    carInPitsInClass = True
                                                End If
                                                ' If this car crossed before its class leader, and
                                                ' no class leader seen so far is in the pits, it is
                                                ' flagged to be allowed past the safety car.
                                                If aCar.SafetyCarCrossingOrder > 0 AndAlso carDataItem.SafetyCarCrossingOrder < aCar.SafetyCarCrossingOrder AndAlso
                                                   Not carInPitsInClass Then
                                                    carBehindSC = True
                                                End If
                                            End If

                                            ' For a car at least one lap down in its class, each
                                            ' same-class lead-lap car that crossed earlier and is
                                            ' not itself allowed to wave by is collected. These
                                            ' are the cars it sits between.
                                            If aCar.CurrentCategoryID = carDataItem.CurrentCategoryID AndAlso
                                                carDataItem.NumberOfLapsBehindClass >= 1 AndAlso aCar.SafetyCarCrossingOrder > 0 AndAlso aCar.SafetyCarCrossingOrder < carDataItem.SafetyCarCrossingOrder AndAlso
                                                aCar.NumberOfLapsBehindClass = 0 AndAlso Not aCar.SafetyCarWaveByAllowed Then
                                                gapInBetweenPositionsList.Add(aCar.CarID)
                                            End If

                                        Else
                                            ' At the car's own list entry, a missing (zero or
                                            ' negative) safety-car order still sets the flag when
                                            ' it is below the leader's order, or when no leader
                                            ' order has been seen yet, provided the leader is not
                                            ' in the pits.
                                            If carDataItem.SafetyCarCrossingOrder <= 0 Then
                                                If carDataItem.SafetyCarCrossingOrder < fasterCarInPitsInClassSC OrElse fasterCarInPitsInClassSC < 0 Then
                                                    If Not carInPitsInClass Then
                                                        carBehindSC = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If


                                ' The flag is stored on the car so later crossings of other cars
                                ' can exclude it from their in-between lists.
                                carDataItem.SafetyCarWaveByAllowed = carBehindSC
                            Else
                                ' Without a safety car the same analysis runs on the ordinary
                                ' sector crossing orders. Here the pit check does not block the
                                ' leader comparison, and the self check requires a positive order
                                ' below the leader's.
                                If carDataItem.PositionInClass > 1 Then
                                    For Each aCar In myListOfCars
                                        If Not ReferenceEquals(aCar, carDataItem) Then
                                            If aCar.CurrentCategoryID = carDataItem.CurrentCategoryID AndAlso
                                                   aCar.PositionInClass = 1 Then
                                                fasterCarInPitsInClass = aCar.CrossingOrder
                                                If aCar.IsInPits Then
                                                    carInPitsInClass = True
                                                End If
                                                If aCar.CrossingOrder > 0 AndAlso carDataItem.CrossingOrder < aCar.CrossingOrder Then
                                                    carBehindSC = True
                                                End If
                                            End If

                                            If aCar.CurrentCategoryID = carDataItem.CurrentCategoryID AndAlso
                                                carDataItem.NumberOfLapsBehindClass >= 1 AndAlso aCar.CrossingOrder > 0 AndAlso aCar.CrossingOrder < carDataItem.CrossingOrder AndAlso
                                                aCar.NumberOfLapsBehindClass = 0 AndAlso Not aCar.SafetyCarWaveByAllowed Then
                                                gapInBetweenPositionsList.Add(aCar.CarID)
                                            End If

                                        Else
                                            If carDataItem.CrossingOrder > 0 AndAlso carDataItem.CrossingOrder < fasterCarInPitsInClass AndAlso
                                               Not carInPitsInClass Then
                                                carBehindSC = True
                                            End If
                                        End If
                                    Next
                                End If
                                carDataItem.SafetyCarWaveByAllowed = carBehindSC
                            End If

                            ' An empty list is given one empty entry before it is turned into a
                            ' CSV string for the UI message.
                            If gapInBetweenPositionsList.Count = 0 Then
                                gapInBetweenPositionsList.Add("")
                            End If
                            gapInBetweenPositions = StringFunctions.ConvertListToCSVString(gapInBetweenPositionsList)

                        End If

                        Dim sessionTime1 As Double
                        If message.SessionTime = Double.MaxValue Then
                            sessionTime1 = Me.mySessionInfo.GetAccurateSessionTimeFromTimeOfDay(message.TimelineCrossingTimeOfDay)
                        Else
                            sessionTime1 = message.SessionTime
                        End If
                        ' A crossing into sector 0 after a start/finish crossing has been received
                        ' closes the previous lap, so its sector and speed records use
                        ' PreviousLapID. All other crossings use CurrentLapID.
                        If toSectorInfo.SectorIndex = 0 And carDataItem.IsStartFinishReceived AndAlso Me.myTrackInfo.ListOfOnTrackSectors.Count > 1 Then
                            'first gridpoint line crossing
                            If sectorTime > 0 OrElse sectorLineCrossingResults.Speed > 0 Then
                                allDBMessages.Add(New DB_LapSectorMessage(fromSectorInfo.SectorName, carDataItem.PreviousLapID, sectorTime, carDataItem.IsInPits, sectorLineCrossingResults.Speed, CInt(mySessionInfo.GetTrackStatus()), sessionTime1, 0, message.TimelineCrossingTimeOfDay))
                            End If
                            If sectorLineCrossingResults.Speed >= 0 AndAlso toSectorInfo IsNot Nothing Then
                                ' The speed trap that is stored is the speed sector ending at the
                                ' destination sector's start line, that is, at this crossing
                                ' point.
                                Dim sectorSF = myTrackInfo.GetSpeedSectorFromEndTimeLine(toSectorInfo.StartTimeLine)
                                If sectorSF IsNot Nothing Then
                                    allDBMessages.Add(New DB_SpeedTrapMessage(sectorSF.SectorName, carDataItem.PreviousLapID, sectorLineCrossingResults.Speed, CInt(mySessionInfo.GetTrackStatus()), sessionTime1, 2))
                                End If
                            End If
                        Else
                            If sectorTime > 0 OrElse sectorLineCrossingResults.Speed > 0 Then
                                allDBMessages.Add(New DB_LapSectorMessage(fromSectorInfo.SectorName, carDataItem.CurrentLapID, sectorTime, carDataItem.IsInPits, sectorLineCrossingResults.Speed, CInt(mySessionInfo.GetTrackStatus()), sessionTime1, 0, message.TimelineCrossingTimeOfDay))
                            End If
                            If sectorLineCrossingResults.Speed >= 0 AndAlso toSectorInfo IsNot Nothing Then
                                Dim sectorSF = myTrackInfo.GetSpeedSectorFromEndTimeLine(toSectorInfo.StartTimeLine)
                                If sectorSF IsNot Nothing Then
                                    allDBMessages.Add(New DB_SpeedTrapMessage(sectorSF.SectorName, carDataItem.CurrentLapID, sectorLineCrossingResults.Speed, CInt(mySessionInfo.GetTrackStatus()), sessionTime1, 2))
                                End If
                            End If
                        End If

                        ' Average times for the destination sector under green and
                        ' full-course-yellow conditions go into the UI message for predictions.
                        Dim averageSectorTime_fullyGreen = carDataItem.GetAverageSectorTimeForCalculations(toSectorInfo.SectorIndex, eTrackStatus.GreenNormal, Me.myTrackMapDefinitionContainer)
                        Dim averageSectorTime_Yellow = carDataItem.GetAverageSectorTimeForCalculations(toSectorInfo.SectorIndex, eTrackStatus.YellowFullCourse, Me.myTrackMapDefinitionContainer)

                        ' The sector reported is the car's PreviousSectorIndex with the
                        ' from-sector name, together with the corrected lapNum and lapID, the
                        ' crossing order, safety-car data and stint lap number worked out above.
                        Dim uiMessage = New SectorUIUpdateMessage(carDataItem.CarID, Guid.Empty, lapID, lapNum, sectorTime,
                                                                  carDataItem.PreviousSectorIndex, fromSectorInfo.SectorName, carDataItem.GetCurrentDriverID(),
                                                                  trackStatus, sessionTime1, message.TimelineCrossingTimeOfDay,
                                                                  eSectorTypes.OnTrackSector, sectorLineCrossingResults.ProjectedLapTime,
                                                                  sectorLineCrossingResults.ProjectedLapTimeGap, toSectorInfo.SectorName, bestType,
                                                                  se1CrossingOrder, averageSectorTime_fullyGreen, averageSectorTime_Yellow,
                                                                  toSectorInfo.SectorIndex, gapSC, carBehindSC, gapInBetweenPositions, stint1.StintIndex, stintLapNumber, stint1.StintID, carDataItem.IsInPits, sectorLineCrossingResults.ProjectedLapTimeFinishTime, pType, carDataItem.GetBestLapExtraInfoForSector(carDataItem.PreviousSectorIndex).PowerMode, carDataItem.BestRollingLapItem.CurrentRollingLap
                        )

                        ' The message is kept on the car even when UI updates are off, so it
                        ' remains available later without being enqueued now.
                        carDataItem.AddSectorUIUpdateMessageToList(uiMessage)

                        If aGenerateUIUpdateMessages Then
                            myUIUpdateManager.EnqueueMessageToBothQueues(uiMessage)
                            ' A new driver best sends the driver's rolling lap and sectors. Any
                            ' car-level or better result sends the car's rolling lap and its
                            ' sectors instead.
                            If bestTypeRollingLap > eBestType.NoBest AndAlso driverDataItem IsNot Nothing Then
                                If bestTypeRollingLap = eBestType.NewDriverBest Then
                                    myUIUpdateManager.EnqueueMessageToBothQueues(New BestRollingLapUIUpdateMessage(carDataItem.CarID, Guid.Empty, driverDataItem.BestRollingLap, bestTypeRollingLap,
                                    driverDataItem.DriverID, driverDataItem.BestRollingLapSectors))
                                ElseIf bestTypeRollingLap >= eBestType.CarPositionOverall Then
                                    myUIUpdateManager.EnqueueMessageToBothQueues(New BestRollingLapUIUpdateMessage(carDataItem.CarID, Guid.Empty, carDataItem.BestRollingLap, bestTypeRollingLap,
                                    driverDataItem.DriverID, carDataItem.GetSectorsForBestRollingLap()))
                                End If
                            End If

                            ' For a sector best, the UI gets a six-value array: 0,
                            ' Double.MaxValue, then the driver's, car's, category's and overall
                            ' theoretical best laps. A missing driver or category leaves
                            ' Double.MaxValue.
                            If bestType > eBestType.NoBest Then
                                Dim bestOverallTime = Double.MaxValue
                                If driverDataItem IsNot Nothing Then
                                    bestOverallTime = driverDataItem.TheoreticalBestLap
                                End If

                                'Find cat data item
                                Dim bestCategoryTime = Double.MaxValue
                                For Each categoryCorrelItem In CategoryList
                                    If categoryCorrelItem.CategoryID = carDataItem.CurrentCategoryID Then
                                        bestCategoryTime = categoryCorrelItem.TheoreticalBestLap
                                        Exit For
                                    End If
                                Next

                                If driverDataItem IsNot Nothing Then
                                    Dim filler = New Double() {(0), (Double.MaxValue), bestOverallTime, carDataItem.TheoreticalBestLap, bestCategoryTime, myTheoreticalBest}

                                    myUIUpdateManager.EnqueueMessageToBothQueues(New BestSectorUIUpdateMessage(Guid.Empty, carDataItem.CarID, carDataItem.CategoryName, fromSectorInfo.SectorName,
                                                                                                               fromSectorInfo.SectorIndex, sectorTime, bestType,
                                                                                                               driverDataItem.LastName, lapNum, eSectorTypes.BestOnTrackSector,
                                                                                                               filler, stint1.StintID))
                                End If
                            End If

                            ' The live speed trap is the speed sector ending at the crossed
                            ' timeline itself. A best type is passed on from the sector result,
                            ' and a best-speed message follows only when a sector best was set.
                            If sectorLineCrossingResults.Speed > 0 AndAlso fromSectorInfo IsNot Nothing Then
                                Dim sectorSpeed = myTrackInfo.GetSpeedSectorFromEndTimeLine(message.TimelineNumber)
                                If driverDataItem IsNot Nothing AndAlso sectorSpeed IsNot Nothing Then
                                    Dim speedTrapMessage = New SpeedTrapUIUpdateMessage(carDataItem.CarID, Guid.Empty, lapNum, lapID, sectorLineCrossingResults.Speed,
                                                                        sectorSpeed.SectorIndex, sectorSpeed.SectorName, driverDataItem.LastName, mySessionInfo.GetTrackStatus(),
                                                                        sessionTime1, eSectorTypes.SpeedTrap, bestType, stint1.StintIndex, stintLapNumber, stint1.StintID)

                                    myUIUpdateManager.EnqueueMessageToBothQueues(speedTrapMessage)
                                    carDataItem.AddSpeedTrapUIUpdateMessageToList(speedTrapMessage)

                                End If

                                If bestType > eBestType.NoBest AndAlso driverDataItem IsNot Nothing AndAlso sectorSpeed IsNot Nothing Then
                                    myUIUpdateManager.EnqueueMessageToBothQueues(New BestSpeedTrapUIUpdateMessage(Guid.Empty, carDataItem.CarID, carDataItem.CurrentCategoryID, lapNum, sectorLineCrossingResults.Speed, sectorSpeed.SectorIndex, sectorSpeed.SectorName, driverDataItem.LastName, bestType,
                                                                                                                      stint1.StintID))
                                End If
                            End If
                        End If

                        Exit For
                    End If
                End If
            End If
        Next

        ' Outside race mode, estimated finish messages are refreshed after every crossing that
        ' reaches this point, including non-track crossings and unmatched cars.
        If Not Me.IsRaceMode Then
            myListOfCarsForEstimatedFinishTime.Sort(New ProjectedLapSorter())
            SendEstimatedFinishMessages(False)
        End If

        Return allDBMessages
    End Function

End Class
