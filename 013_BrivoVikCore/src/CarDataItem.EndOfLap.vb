' Processes a car's crossing of the start/finish line and publishes the results to the UI queues.
' HandleEndOfLap validates and counts the lap, updates status and elapsed times, and feeds
' driving-time, lap-average and stint bookkeeping. FinaliseEndOfLap then records lead laps, sends
' the stint message, resets the in/out-lap flags and the lap ID, and returns a stint record for
' the caller to store. It falls back to the lap time that HandleEndOfLap wrote into
' myBasicGraphCurrentData when the stint has no results yet. The remaining members build snapshot
' message lists of recent and best values for one UI control, plus graph points and a few small
' accessors.
Imports BeldeVel.Core.NETStandard.Extensions
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces

Partial Public Class CarDataItem
    Implements ISelectStatementReceiver

    ''' <summary>
    ''' Returns False only when the lap number was already counted and no override is set. In that
    ''' case nothing after the counting step runs. Otherwise it returns the value of
    ''' myCurrentStint.AddNewLap. The caller is expected to follow with FinaliseEndOfLap, which
    ''' clears the in/out-lap flags read here.
    ''' </summary>
    Public Function HandleEndOfLap(elapsedTime As Double, lapTime As Double, trackStatus As Enums.eTrackStatus, aTimeOfDay As Double, anIsTrackLimits As Boolean, aDrivingTimeCalculationSettingsContainer As DrivingTimeCalculationSettingsContainer, anAllowFirstLapAsBest As Boolean, anOverridLap As Boolean, aLapNumber As Integer) As Boolean
        ' The time of day and track status are stored before the duplicate check, so a rejected
        ' lap still updates these two fields.
        myTimeOfLastStartFinishCrossing = aTimeOfDay

        myTrackStatus = trackStatus

        ' A positive lap number ahead of the count, with no override, makes the count jump to that
        ' number. For example, a count of 5 and aLapNumber 7 give a count of 7 rather than 6.
        If aLapNumber > 0 AndAlso myNumberOfLapsCompleted < aLapNumber AndAlso anOverridLap = False Then
            'This code here is needed. 
            'For example, if an will have multiple car items (car-clsss) when a cars changes class, the same lap will be marked on multiple cars. Up tp 2.
            myNumberOfLapsCompleted = aLapNumber
        Else
            ' A positive lap number at or behind the count with no override is a repeat of a lap
            ' already handled. Example: a count of 7 and aLapNumber 7 return False.
            If aLapNumber > 0 AndAlso myNumberOfLapsCompleted >= aLapNumber AndAlso anOverridLap = False Then
                Return False
            Else
                ' Reached when aLapNumber is zero or negative, which always increments the count,
                ' or when an override comes with a positive lap number, which leaves the count
                ' unchanged.
                If aLapNumber <= 0 OrElse anOverridLap = False Then
                    myNumberOfLapsCompleted += 1
                End If
            End If
        End If

        myIsStartFinishReceived = True

        ' A red flag that has not stopped the session finishes the car. Otherwise only a Racing
        ' car is moved to Stopped, and any other status is kept.
        If trackStatus = Enums.eTrackStatus.RedNotStopped Then
            myCurrentStatus = Enums.eCarStatus.FinishRed
        Else
            If myCurrentStatus = Enums.eCarStatus.Racing Then
                myCurrentStatus = Enums.eCarStatus.Stopped
            End If
        End If

        ' The status message is queued on every accepted lap, even when the status did not change.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New CarStatusUIUpdateMessage(myCarID, Guid.Empty, myCurrentStatus, elapsedTime, aTimeOfDay))

        ' Shifts the crossing history one step (double-previous ← previous ← current) before the
        ' current crossing time is replaced.
        myDoublePreviousStartFinishElapsedTime = myPreviousStartFinishElapsedTime
        myPreviousStartFinishElapsedTime = myStartFinishElapsedTime

        ' An elapsed time of -1 means none was supplied. The crossing time is then derived from
        ' the last one: 600.0 plus a lap of 95.2 gives 695.2, and no validity check is made.
        If elapsedTime = -1 Then
            'If there is no elapsed time available, we have to Add the laptime to the previous start finish elapsed time
            'this can happen in iRacing for example because the best lap message is being sent nearly 1 second after the lap has ended.
            myStartFinishElapsedTime += lapTime
        Else
            ' Marks the lap invalid when the reported crossing disagrees with previous crossing
            ' plus lap time by more than one second. For example, previous 600.0, lap 95.2 and
            ' elapsed 697.0 differ by 1.8, so the lap is invalid. Each lap number is added at most
            ' once.
            If Math.Abs(elapsedTime - myPreviousStartFinishElapsedTime - lapTime) > 1 AndAlso (myListOfInvalidLaps.Contains(myNumberOfLapsCompleted) = False) Then
                myListOfInvalidLaps.Add(myNumberOfLapsCompleted)
            End If
            myStartFinishElapsedTime = elapsedTime
        End If

        myCurrentElapsedTime = myStartFinishElapsedTime

        myCurrentTimeOfDay = aTimeOfDay

        ' The finishing time is captured on the first FinishRed crossing only, and later crossings
        ' do not overwrite it.
        If myCurrentStatus = Enums.eCarStatus.FinishRed Then
            If myFinishedElapsedTime.HasValue = False Then
                'Record the time the car finished.
                myFinishedElapsedTime = myStartFinishElapsedTime
            End If
        End If

        ' Pads the list so that index count-1 exists. If the count jumped from 5 to 7, indices 5
        ' and 6 are added as zero, and only index 6 then receives this crossing time.
        While myListOfStartFinishElapsedTimes.Count < myNumberOfLapsCompleted
            myListOfStartFinishElapsedTimes.Add(0)
        End While

        'This can happen if the loaded .BrivoVik file has a lap added.
        'laps.count can never be greater than myNumberOfLapsCompleted because the laps get added to "myNumberOfLapsCompleted" with EVERY laptime added
        myListOfStartFinishElapsedTimes(myNumberOfLapsCompleted - 1) = myStartFinishElapsedTime

        'remove all the sector values so they dont get added to the 2nd/3rd driver after a driver change
        ResetSectorVariables()

        'lets keep this up top
        myLastLap = lapTime

        'this is supposed to put the correct in/out lap times in. It is doing it out of order causes some problems in the averages calculations.
        If (myIsOutLap = True AndAlso myIsInLap = False AndAlso myLastPitOutSessionTime.IsValid) OrElse
           IsPitInLineAtStartFinishLine(myStartFinishElapsedTime - LastLap, myLastPitInSessionTime) Then

            ' Reached for a flagged out-lap with a valid pit-out time, or when this lap's start
            ' (crossing minus LastLap) lies within 0.1 s of the last pit-in time. The time runs
            ' from pit exit to this crossing: pit-out at 1200.0 and a crossing at 1290.5 give
            ' 90.5.
            Dim theOutLapTime = myStartFinishElapsedTime - myLastPitOutSessionTime

            ' The message carries the current pit stop count and the lap number that GetLapNumber
            ' derives from the raw elapsedTime argument.
            Dim theNewInOutLapMessage = New InOutLapUIUpdateMessage(myCarID, Guid.Empty, eInOutLapType.OutLap, myNumberOfPitstops, theOutLapTime, 1, GetLapNumber(elapsedTime))
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(theNewInOutLapMessage)
        End If

        'Moving Lap-time Averages, ignore all track limits Really Big laptimes.
        If TrackStatusHelpers.IsTrackStatusGreen(trackStatus) AndAlso
           Me.myIsInLap = False AndAlso
           Me.myIsOutLap = False AndAlso
           Me.myIsInPits = False Then
            ' This calculation average takes only green-flag laps that are not in-laps, out-laps
            ' or laps spent in the pits.
            myMovingLapTimeAverageForCalculation.UpdateMovingLaptimeAverage(myNumberOfLapsCompleted, lapTime)
        End If

        'DRIVING TIMES --------------------------------------------
        Dim theCurrentDriver As DriverDataItem = GetCurrentDriver()

        ' With no current driver, no driver lap or driving time is recorded for this lap.
        If theCurrentDriver IsNot Nothing Then
            ' VB's And binds looser than =, so this reads as out-lap and not in the pits. The
            ' branch works out how much of the out-lap counts as driving time.
            If myIsOutLap And myIsInPits = False Then
                'there can be negative lap times at GTWCE, in which case we want to reset the outlap time to 0 (the alternative would be too complicated)
                Dim theTheoreticalOutLapTime As Double
                ' With a known pit-out time, driving time runs from pit exit to the line. Under
                ' GTWCE rules, when the current driver's ID equals the stored in-driver name, the
                ' stop is added back. Example: pit-out 1200, crossing 1290.5 and stop 65 give
                ' 155.5.
                If myLastPitOutSessionTime > 0 Then
                    If aDrivingTimeCalculationSettingsContainer.GTWCEPitStopRules Then
                        theTheoreticalOutLapTime = myStartFinishElapsedTime - myLastPitOutSessionTime
                        Dim theCurrentCar As DriverDataItem = GetCurrentDriver()

                        If theCurrentCar IsNot Nothing Then
                            Dim theInDriver As String = myInDriverName

                            If theCurrentCar.DriverID = theInDriver Then
                                theTheoreticalOutLapTime += myLastPitStopTime
                            End If
                        End If
                    Else
                        theTheoreticalOutLapTime = myStartFinishElapsedTime - myLastPitOutSessionTime
                    End If
                Else
                    ' Without a pit-out time, the stop time is taken off the lap only when the lap
                    ' is longer than the stop. For example, a lap of 160 and a stop of 65 give 95.
                    ' Under GTWCE with the same driver the stop is added back, giving 160.
                    ' Otherwise the whole lap counts.
                    If myLastPitStopTime > 0 AndAlso lapTime > myLastPitStopTime Then 'The lapTime > myLatsPitStopTime is so if the driver driving on the out-lap, then he gets the LESS time.
                        If aDrivingTimeCalculationSettingsContainer.GTWCEPitStopRules Then
                            theTheoreticalOutLapTime = lapTime - myLastPitStopTime
                            Dim theCurrentCar As DriverDataItem = GetCurrentDriver()

                            If theCurrentCar IsNot Nothing Then
                                Dim theInDriver As String = myInDriverName

                                If theCurrentCar.DriverID = theInDriver Then
                                    theTheoreticalOutLapTime += myLastPitStopTime
                                End If
                            End If
                        Else
                            theTheoreticalOutLapTime = lapTime - myLastPitStopTime
                        End If

                    Else
                        theTheoreticalOutLapTime = lapTime
                    End If
                End If

                'If we are entering the pits, then "Our" driving time will be taken into account when the driver in
                'occures.
                If Me.myIsInPits = False Then
                    theCurrentDriver.UpdateCorrectedDrivingTime(theTheoreticalOutLapTime)
                End If

                ' The out-lap branch always passes True as the third argument. The branches below
                ' pass myPitInDrivingTimeHandled when in the pits and False otherwise.
                theCurrentDriver.HandleEndOfLap(myNumberOfLapsCompleted, lapTime, True, anAllowFirstLapAsBest)
            Else
                If myIsInPits Then
                    theCurrentDriver.HandleEndOfLap(myNumberOfLapsCompleted, lapTime, myPitInDrivingTimeHandled, anAllowFirstLapAsBest)
                Else
                    theCurrentDriver.HandleEndOfLap(myNumberOfLapsCompleted, lapTime, False, anAllowFirstLapAsBest)
                End If
            End If
        End If
        '--------------------------------------------------------------

        myGapDataItem.AddNewLap(myNumberOfLapsCompleted, myStartFinishElapsedTime)

        ' The X-best gates also exclude track-limit laps and, unless first laps are allowed, lap
        ' 1. The moving-average gate only excludes in-laps, out-laps and pit laps.
        Dim isXBestLapsAverageAllowed = Me.IsInLap = False AndAlso Me.IsOutLap = False AndAlso Me.IsInPits = False AndAlso anIsTrackLimits = False AndAlso (anAllowFirstLapAsBest OrElse myNumberOfLapsCompleted > 1)
        Dim isMovingAverageAllowed = Me.IsInLap = False AndAlso Me.IsOutLap = False AndAlso Me.IsInPits = False
        '--------------------------------------------------------------
        If (isXBestLapsAverageAllowed) Then
            Dim bestAverage As Double = 0.0
            ' A result of 0 or Double.MaxValue is treated as having no average to publish.
            bestAverage = myXBestLapsAverageManager.UpdateXBestAverage(myNumberOfLapsCompleted, myLastLap)

            If bestAverage < Double.MaxValue And bestAverage > 0 Then 'using bitwise And to avoid a branch in code.
                ' Inside this branch bestAverage is below Double.MaxValue, so the validity flag
                ' passed here reduces to "not waiting for the database".
                Dim theMessage = New XBestAverageUIUpdateMessage(myCarID, Guid.Empty,
                                                                 bestAverage,
                                                                 myXBestLapsAverageManager.NumberOfItemsInCalculation,
                                                                 XBestAverageUIUpdateMessage.MessageTypeEnum.Update,
                                                                 XBestAverageUIUpdateMessage.ValueTypeEnum.Lap,
                                                                 -1, "",
                                                                 Not myXBestLapsAverageManager.WaitingForDatabase And Not bestAverage = Double.MaxValue,
                                                                 XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, Enums.eCompetitorLevel.Car, "",
                                                                 myXBestLapsAverageManager.WorstValue)
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(theMessage)
            ElseIf myXBestLapsAverageManager.WaitingForDatabase Then
                ' While the manager waits for the database and has no usable value, a message
                ' without a value is queued instead.
                Dim theMessage = New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, Enums.eCompetitorLevel.Car, "")
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(theMessage)
            End If
        End If

        If (isXBestLapsAverageAllowed) Then
            Dim bestPercentAverage As Double = 0.0
            ' The lap count is passed twice, as the lap number and as the total laps used by the
            ' percentage calculation.
            bestPercentAverage = myXPercentBestLapsAverageManager.UpdateXPercentBestLapsAverage(myNumberOfLapsCompleted, myLastLap, myNumberOfLapsCompleted)

            If bestPercentAverage < Double.MaxValue And bestPercentAverage > 0 Then
                Dim theMessage = New XBestAverageUIUpdateMessage(myCarID, Guid.Empty,
                                                                 bestPercentAverage,
                                                                  myXPercentBestLapsAverageManager.NumberOfItemsInCalculation,
                                                                 XBestAverageUIUpdateMessage.MessageTypeEnum.Update,
                                                                 XBestAverageUIUpdateMessage.ValueTypeEnum.Lap,
                                                                 -1, "",
                                                                 Not myXPercentBestLapsAverageManager.WaitingForDatabase And Not bestPercentAverage = Double.MaxValue,
                                                                 XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, Enums.eCompetitorLevel.Car, "",
                                                                 myXPercentBestLapsAverageManager.WorstValue)
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(theMessage)
            ElseIf myXPercentBestLapsAverageManager.WaitingForDatabase Then
                Dim theMessage = New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, Enums.eCompetitorLevel.Car, "")
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(theMessage)
            End If
        Else
            ' An excluded lap still reports the new lap count to the percent manager, once past
            ' lap 1, so its total stays in step.
            If myNumberOfLapsCompleted > 1 Then
                myXPercentBestLapsAverageManager.UpdateTotalLapCountIfNeeded(myNumberOfLapsCompleted)
            End If
        End If

        If (isMovingAverageAllowed) Then
            ' The moving average uses the looser gate, so track-limit laps and lap 1 can enter it.
            ' Its message always reports 1 as the item count.
            Dim bestMovingAverage = myMovingLaptimeAverageManager.UpdateMovingLaptimeAverage(myNumberOfLapsCompleted, myLastLap)

            If bestMovingAverage < Double.MaxValue And
               bestMovingAverage > 0 Then
                Dim theMessage = New XBestAverageUIUpdateMessage(myCarID, Guid.Empty,
                                                                 bestMovingAverage,
                                                                 1,
                                                                 XBestAverageUIUpdateMessage.MessageTypeEnum.Update,
                                                                 XBestAverageUIUpdateMessage.ValueTypeEnum.Lap,
                                                                 -1, "",
                                                                 Not myMovingLaptimeAverageManager.WaitingForDatabase And Not bestMovingAverage = Double.MaxValue,
                                                                 XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, Enums.eCompetitorLevel.Car, "",
                                                                 myMovingLaptimeAverageManager.WorstValue)
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(theMessage)
            ElseIf myMovingLaptimeAverageManager.WaitingForDatabase Then
                Dim theMessage = New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, Enums.eCompetitorLevel.Car, "")
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(theMessage)
            End If
        End If

        ' The driver index is bounds-checked against the per-driver list. Because And does not
        ' short-circuit, every condition is evaluated, but the list is indexed only inside the
        ' block.
        If myCurrentDriverIndex >= 0 And
           myCurrentDriverIndex < myListOfXBestLaptimesForDrivers.Count And
           myIsInLap = False And
           myIsOutLap = False And
           myIsInPits = False Then

            myListOfXBestLaptimesForDrivers(myCurrentDriverIndex).UpdateXBestAverage(myNumberOfLapsCompleted, myLastLap)

            Dim theWECLapCount As Integer
            ' Recomputes the WEC qualifying values into myWECQualiTime and myIsWECResultValid,
            ' which WecQualiTime exposes. The lap count it returns is not used here.
            CalculateWECQualiValues(myWECQualiTime, myIsWECResultValid, New String() {}, theWECLapCount)
        End If

        'Update the average manager that we have finshed a lap
        Dim theResult = myCurrentStint.AddNewLap(myNumberOfLapsCompleted,
                                                 lapTime,
                                                 trackStatus,
                                                 myStartFinishElapsedTime,
                                                 (anIsTrackLimits = False),
                                                 myIsInLap Or myIsOutLap Or myIsInPits,
                                                 anAllowFirstLapAsBest,
                                                 GetCurrentEnergyRemaining())

        ' The stint end is only moved forward on a lap that does not end in the pits, so a stint
        ' closed by pit entry keeps its earlier end time.
        If myIsInPits = False Then
            myCurrentStint.UpdateStintEndTime(myStartFinishElapsedTime)
        End If

        'Update basic graphing data for next lap
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.LapTime) = myLastLap

        ' These slots are read back by FinaliseEndOfLap. There, LapTime stands in for both
        ' averages when the stint has no results.
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.LapNumber) = myNumberOfLapsCompleted

        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.ElapsedTime) = myStartFinishElapsedTime

        ' The per-lap overtaking counters are copied as they are, and this method does not reset
        ' them.
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassed) = myNumberOfCarsPassedOnLap
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.NumberOfCarsPassedBy) = myNumberOfCarsPassedByOnLap

        Return theResult
    End Function

    ''' <summary>
    ''' True when the two times are within 0.1 s of each other in either direction. For example,
    ''' 1500.05 and 1500.0 match, but 1500.2 does not.
    ''' </summary>
    Private Function IsPitInLineAtStartFinishLine(elapsedTime As Double, pitInTime As Double) As Boolean
        Return Math.Abs(elapsedTime - pitInTime) < 0.1
    End Function


    ''' <summary>
    ''' Returns the stint record built from the final state of the lap without queuing it. The UI
    ''' stint message is queued here.
    ''' </summary>
    Public Function FinaliseEndOfLap(aSessionID As Guid, aDrivingTimeOptions As DrivingTimeCalculationSettingsContainer, drivingTimesessionLength As Double) As DB_StintMessage
        ' An overall lead lap is counted only when the car also leads its class, so the overall
        ' count never exceeds the class count.
        If myClassPosition = 1 Then
            myNumberOfLapsLeadClass += 1
            If myOverallPosition = 1 Then myNumberOfLapsLeadOverall += 1
        End If
        'remember the actual run that that lap was in
        myCurrentStint.DriverID = GetCurrentDriverID()

        ' Both stint results must exist. Otherwise degradation is 0 and both averages fall back to
        ' the last lap time, so a fresh stint shows its single lap as its average.
        If myCurrentStint.FullStintResult IsNot Nothing AndAlso myCurrentStint.SanitizedStintResult IsNot Nothing Then
            myStintGraphCurrentData(StintGraphTypes.ActualAverage) = myCurrentStint.FullStintResult.AverageLaptime
            myStintGraphCurrentData(StintGraphTypes.Degradation) = myCurrentStint.SanitizedStintResult.Degredation
            myStintGraphCurrentData(StintGraphTypes.NumberOfLaps) = GetNumberOfLapsInCurrentStint()
            myStintGraphCurrentData(StintGraphTypes.SanitizedAverage) = myCurrentStint.SanitizedStintResult.AverageLaptime
            myStintGraphCurrentData(StintGraphTypes.StintNumber) = myCurrentStint.StintIndex + 1

            myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.Degradation) = myCurrentStint.SanitizedStintResult.Degredation
            myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage) = myCurrentStint.SanitizedStintResult.AverageLaptime
            myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.ActualAverage) = myCurrentStint.FullStintResult.AverageLaptime
        Else
            myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.Degradation) = 0
            myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage) = myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.LapTime)
            myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.ActualAverage) = myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.LapTime)
        End If

        Dim theStintMessageType As StintUIUpdateMessage.StintMessageTypeEnum
        ' Ending the lap in the pits closes the stint and clears the driver override. On the track
        ' the message describes the stint still running.
        If myIsInPits Then
            theStintMessageType = StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint
            myDriverOverridden = False
        Else
            theStintMessageType = StintUIUpdateMessage.StintMessageTypeEnum.CurrentStint
        End If

        Dim driverDisplayID As Integer = -1
        Dim endTime As Double

        ' The stint end is the pit-in time when in the pits, otherwise this crossing. The same end
        ' time goes into both driving-time calls and the stored record.
        If myIsInPits Then
            endTime = myLastPitInSessionTime
        Else
            endTime = myStartFinishElapsedTime
        End If
        ' Driving time is computed twice, differing only in the last flag. The False variant is
        ' sent as the with-neutralize value.
        Dim theDrivingTime = GetStintDrivingTime(endTime, myCurrentStint, aDrivingTimeOptions, drivingTimesessionLength, True)

        Dim theDrivingTimeWithNeutralize = GetStintDrivingTime(endTime, myCurrentStint, aDrivingTimeOptions, drivingTimesessionLength, False)

        ' In the pits the display ID becomes the completed lap count, and both driving times are
        ' replaced with Double.MaxValue.
        If Me.myIsInPits Then
            driverDisplayID = myNumberOfLapsCompleted
            theDrivingTime = Double.MaxValue
            theDrivingTimeWithNeutralize = Double.MaxValue
        End If

        ' At the end of a stint the stint's own recorded energy figure is preferred when present.
        ' Otherwise the live figure is used.
        Dim theEnergyConsumed As Double? = GetCurrentStintEnergyConsumed()

        If theStintMessageType = StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint Then
            If myCurrentStint.EnergyConsumedInStint.HasValue Then
                theEnergyConsumed = myCurrentStint.EnergyConsumedInStint
            End If
        End If

        Dim theMessage As New StintUIUpdateMessage(Me.myCarID, Guid.Empty,
                                                   myCurrentStint.StintID,
                                                   myCurrentStint.StintIndex,
                                                   myCurrentStint.StartingLap,
                                                   GetNumberOfLapsInCurrentStint(),
                                                   GetNumberOfGreenLapsInCurrentStint(),
                                                   myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.ActualAverage),
                                                   myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage),
                                                   myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.Degradation),
                                                   GetCurrentDriverID(),
                                                   theStintMessageType,
                                                   myCurrentStint.StartTime,
                                                   driverDisplayID,
                                                   Double.MaxValue,
                                                   theDrivingTime,
                                                   theDrivingTimeWithNeutralize,
                                                   myCurrentStint.TheoreticalBestLap,
                                                   myCurrentStint.BestLap,
                                                   theEnergyConsumed,
                                                   myCurrentStint.EnergyAtStintStart,
                                                   myCurrentStint.EnergyAveragePerLap,
                                                   myCurrentStint.EnergyAveragePerGreenLap,
                                                   myCurrentStint.EnergyAveragePerYellowLap)

        myUIUpdateMessageManager.EnqueueMessageToBothQueues(theMessage)

        ' Carries the same stint figures as the UI message plus the session ID and end time. It is
        ' returned for the caller to store.
        Dim theDBMessage As DB_StintMessage = New DB_StintMessage(myCurrentStint.StintID,
                                                                  myCurrentStint.StartingLap,
                                                                  GetNumberOfLapsInCurrentStint(),
                                                                  GetNumberOfGreenLapsInCurrentStint(),
                                                                  myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.ActualAverage),
                                                                  myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.SanitizedAverage),
                                                                  myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.Degradation),
                                                                  GetCurrentDriverID(),
                                                                  aSessionID,
                                                                  myCurrentStint.StintIndex,
                                                                  myCarID,
                                                                  myCurrentStint.StartTime,
                                                                  endTime)


        ' These graph slots are written after the messages are built, so the messages do not
        ' depend on them.
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.ClassPosition) = myClassPosition
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.Position) = myOverallPosition
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.StintNumber) = myCurrentStint.StintIndex + 1
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.NumberOfLaps) = GetNumberOfLapsInCurrentStint()
        myBasicGraphCurrentData(BasicGraphTypeModule.BasicGraphTypes.LapNumber) = myNumberOfLapsCompleted


        ' Integer.MinValue disables longest-stint tracking, and any other value keeps it updated
        ' every lap.
        If myNumberOfGreenLapsInLongestStint <> Integer.MinValue Then
            UpdateStintLength(myCurrentStint)
        End If

        '
        'make sure all the driver time accounting is setup for the next lap.
        '
        RefreshAllDriveTimeCalculations(myStartFinishElapsedTime, aDrivingTimeOptions, drivingTimesessionLength)

        '
        'Record the last laps ID so that the position graphs can access it.
        '
        myPreviousLapID = Me.CurrentLapID

        '
        'Make sure we have a new current lap every time a driver/Car completes a lap.
        '
        Me.CurrentLapID = Guid.NewGuid

        ' The flags are cleared only after every read above, so the next lap starts as a normal
        ' lap unless they are set again.
        myIsInLap = False
        myIsOutLap = False

        ' Restarts the running lap time for the lap now under way.
        myCurrentRunningLaptime = 0
        Return theDBMessage
    End Function

    ''' <summary>
    ''' Only the latched power mode is reset, to 0.
    ''' </summary>
    Public Sub ResetLatchedLapParameters()
        myLatchedLapPowerMode = 0
    End Sub

    ''' <summary>
    ''' Uses the graph-type values as indices into the data array, so the array must cover every
    ''' type used.
    ''' </summary>
    Private Function GetDataPoint(currentGraphData() As Double, xAxisType As BasicGraphTypeModule.BasicGraphTypes, yAxisType As BasicGraphTypeModule.BasicGraphTypes) As XYPoint
        Dim xValue As Double = currentGraphData(xAxisType)
        Dim yValue As Double = currentGraphData(yAxisType)

        Return GetDataPoint(xValue, yValue, xAxisType, yAxisType)
    End Function

    Private Function GetDataPoint(xValue As Double, yValue As Double, xAxisType As BasicGraphTypeModule.BasicGraphTypes, yAxisType As BasicGraphTypeModule.BasicGraphTypes) As XYPoint
        ' Without a track definition the values are returned raw, because the speed conversion
        ' needs the track length.
        If myTrackDefinition Is Nothing Then
            Return New XYPoint(xValue, yValue)
        End If

        ' Only an axis showing LapTime is converted to speed, and the other axis keeps its raw
        ' value.
        If BrivoVikCoreGlobals.ShowLapTimesAsSpeed Then
            If xAxisType = BasicGraphTypeModule.BasicGraphTypes.LapTime Then
                xValue = Helpers.CalculationHelpers.ConvertTimeToSpeed(xValue, myTrackDefinition.TrackLength, BrivoVikCoreGlobals.UnitScheme)
            End If
            If yAxisType = BasicGraphTypeModule.BasicGraphTypes.LapTime Then
                yValue = Helpers.CalculationHelpers.ConvertTimeToSpeed(yValue, myTrackDefinition.TrackLength, BrivoVikCoreGlobals.UnitScheme)
            End If
            Return New XYPoint(xValue, yValue)
        End If

        Return New XYPoint(xValue, yValue)
    End Function


    ''' <summary>
    ''' Copies the stored sector, speed-trap and last-lap messages and targets each copy at the
    ''' given control. The stored originals are left untouched. The manager argument is not used.
    ''' </summary>
    Public Function GetLapUIUpdateMessage(aUIUpdateManager As UIUpdateMessageManager, aControlID As Guid) As List(Of BaseUIUpdateMessage)
        Dim theDriverName As String

        Dim theDriver As DriverDataItem = GetCurrentDriver()

        If theDriver IsNot Nothing Then
            theDriverName = theDriver.LastName
        End If

        Dim theReturnMessages As New List(Of BaseUIUpdateMessage)

        Dim theSectorUIUpdateMessage As SectorUIUpdateMessage
        For Each aTopSpeedSector As SectorUIUpdateMessage In myListOfSectorUIUpdateMessages
            theSectorUIUpdateMessage = aTopSpeedSector.Clone()
            theSectorUIUpdateMessage.TargetControlID = aControlID
            theReturnMessages.Add(theSectorUIUpdateMessage)
        Next

        For Each aSpeedTrapUIUpdateMessage As SpeedTrapUIUpdateMessage In myListOfSpeedTrapUIUpdateMessages

            Dim theNewTopSpeedTrap As SpeedTrapUIUpdateMessage = aSpeedTrapUIUpdateMessage.Clone()
            theNewTopSpeedTrap.TargetControlID = aControlID
            theReturnMessages.Add(theNewTopSpeedTrap)

        Next

        If LastLapUIUpdateMessage IsNot Nothing Then
            Dim theLastLapUpdateMessage As LapUIUpdateMessage = LastLapUIUpdateMessage.Clone
            theLastLapUpdateMessage.TargetControlID = aControlID
            theReturnMessages.Add(theLastLapUpdateMessage)
        End If

        Return theReturnMessages
    End Function

    ''' <summary>
    ''' Queues every best-value message for the control on both queues.
    ''' </summary>
    Public Sub CreateLapBestUIUpdateMessage(aUIUpdateManager As UIUpdateMessageManager, aControl As IUIUpdateControl)
        Dim theReturnMessages = GetLapBestUIUpdateMessage(aControl.ControlID)


        For Each aMessage In theReturnMessages
            aUIUpdateManager.EnqueueMessageToBothQueues(aMessage)
        Next
    End Sub


    ''' <summary>
    ''' Builds best-value messages for one control. The best lap, second best, rolling best and
    ''' track sectors are included only when their value is not Double.MaxValue.
    ''' </summary>
    Public Function GetLapBestUIUpdateMessage(aControlID As Guid) As List(Of BaseUIUpdateMessage)

        Dim theDriverName As String

        Dim theDriver As DriverDataItem = GetCurrentDriver()

        If theDriver IsNot Nothing Then
            theDriverName = theDriver.LastName
        End If

        Dim theReturnMessages As New List(Of BaseUIUpdateMessage)

        ' Double.MaxValue marks a best lap that has not been set yet, so no message is sent for
        ' it.
        If myBestLap.BestTime <> Double.MaxValue Then
            theReturnMessages.Add(New BestLapUIUpdateMessage(aControlID, myCarID, "",
                                                             myBestLap.BestTime,
                                                             Enums.eBestType.NewSessionBest,
                                                             Me.myBestLap.BestLapBy,
                                                             Me.myBestLap.BestLapIn,
                                                             Me.myBestLap.BestLapElapsedTime,
                                                             Me.myBestLap.BestLapID,
                                                             Me.myBestLap.BestLapStintID,
                                                             myBestLap.GetBestLapBestSectorsInformation()))
        End If

        If Me.SecondBestLap <> Double.MaxValue Then
            theReturnMessages.Add(New SecondBestLapUIUpdateMessage(aControlID, myCarID, "", SecondBestLap))
        End If

        If Me.BestRollingLap <> Double.MaxValue Then
            theReturnMessages.Add(New BestRollingLapUIUpdateMessage(myCarID,
                                                                    aControlID,
                                                                    BestRollingLap,
                                                                    Enums.eBestType.NewSessionBest,
                                                                    myBestRollingLap.DriverID,
                                                                    myBestRollingLap.CurrentBestRollingLapSectors))
        End If


        If ((Me.mySectorInfoList IsNot Nothing)) Then
            For i As Integer = 0 To Me.mySectorInfoList.Count - 1
                ' Each track sector message carries a six-slot array with the theoretical best lap
                ' at index 3 and Double.MaxValue in the other slots.
                If (Me.mySectorInfoList(i).BestTime.BestTime <> Double.MaxValue) Then
                    theReturnMessages.Add(New BestSectorUIUpdateMessage(aControlID, myCarID, myCurrentCategoryID,
                                                                        Me.mySectorInfoList(i).SectorName,
                                                                        i,
                                                                        Me.mySectorInfoList(i).BestTime.BestTime,
                                                                        Enums.eBestType.NewSessionBest,
                                                                        Me.mySectorInfoList(i).BestTime.BestLapBy,
                                                                        Me.mySectorInfoList(i).BestTime.BestLapIn,
                                                                        Enums.eSectorTypes.Track,
                                                                        New Double() {Double.MaxValue, Double.MaxValue, Double.MaxValue,
                                                                           myBestTheoreticalLap, Double.MaxValue, Double.MaxValue},
                                                                        Me.mySectorInfoList(i).BestTime.BestLapStintID))
                    ' A top-speed sector also gets a speed-trap message, indexed by its position
                    ' among top-speed sectors rather than by i.
                    If (Me.mySectorInfoList(i).TopSpeedSector) Then
                        theReturnMessages.Add(New BestSpeedTrapUIUpdateMessage(aControlID, myCarID,
                                                                               myCurrentCategoryID,
                                                                               Me.mySectorInfoList(i).BestTime.BestLapIn,
                                                                               Me.mySectorInfoList(i).BestSpeed,
                                                                               SectorTimeInfo.GetTopSpeedIndex(mySectorInfoList, Me.mySectorInfoList(i).SectorName),
                                                                               Me.mySectorInfoList(i).TopSpeedSectorName,
                                                                               Me.mySectorInfoList(i).BestTime.BestLapBy,
                                                                               Enums.eBestType.NewSessionBest,
                                                                               Me.mySectorInfoList(i).BestTime.BestLapStintID))

                    End If
                End If
            Next
        End If

        ' Speed traps are added without a check for a set best value, unlike the track sectors.
        If ((Me.mySpeedTrapList IsNot Nothing)) Then
            For i As Integer = 0 To Me.mySpeedTrapList.Count - 1
                theReturnMessages.Add(New BestSpeedTrapUIUpdateMessage(aControlID, myCarID,
                                                                       myCurrentCategoryID,
                                                                       Me.mySpeedTrapList(i).BestSpeed.BestLapIn,
                                                                       Me.mySpeedTrapList(i).BestSpeed.BestTime,
                                                                       i, Me.mySpeedTrapList(i).SpeedTrapName,
                                                                       Me.mySpeedTrapList(i).BestSpeed.BestLapBy,
                                                                       Enums.eBestType.NewSessionBest,
                                                                       Me.mySpeedTrapList(i).BestSpeed.BestLapStintID))
            Next
        End If


        If ((Me.myNonTrackSectorInfoList IsNot Nothing)) Then
            For i As Integer = 0 To Me.myNonTrackSectorInfoList.Count - 1
                ' Non-track sectors are likewise sent unconditionally, with an empty array in
                ' place of the six-slot one.
                theReturnMessages.Add(New BestSectorUIUpdateMessage(aControlID, myCarID, myCurrentCategoryID,
                                                                    Me.myNonTrackSectorInfoList(i).SectorName, i,
                                                                    Me.myNonTrackSectorInfoList(i).BestTime.BestTime,
                                                                    Enums.eBestType.NewSessionBest,
                                                                    Me.myNonTrackSectorInfoList(i).BestTime.BestLapBy,
                                                                    Me.myNonTrackSectorInfoList(i).BestTime.BestLapIn,
                                                                    Enums.eSectorTypes.NonTrack, New Double() {},
                                                                    Me.myNonTrackSectorInfoList(i).BestTime.BestLapStintID))
            Next
        End If
        Return theReturnMessages
    End Function

    ''' <summary>
    ''' Stores the car's position in the order of start/finish line crossings.
    ''' </summary>
    Public Sub UpdateSFLineCrossingOrder(aPosition As Integer)
        Me.CrossingOrder = aPosition
    End Sub

    ''' <summary>
    ''' Exposes the value last computed by CalculateWECQualiValues in HandleEndOfLap.
    ''' </summary>
    Public ReadOnly Property WecQualiTime As Double
        Get
            Return myWECQualiTime
        End Get
    End Property

End Class
