Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions
Imports UIUpdateMessages = BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Partial Public Class CarDataItem
    Implements ISelectStatementReceiver

    ''' <summary>
    ''' This sets and registers the driver going into the pit, for that cars Pit Message (DB_StintMessage) to the database.
    ''' </summary>
    ''' <param name="aSessionTimeIn"></param>
    ''' <param name="aTimeOfDayIn"></param>
    ''' <param name="aTrackStatus"></param>
    ''' <param name="aSessionID"></param>
    ''' <param name="aDrivingTimeCalculationSettingsContainer"></param>
    ''' <param name="drivingTimeSessionLength">This is given in minutes. If the entry is empty in the form, it sends MaxValue back instead.</param>
    ''' <returns>It will send back a DB_StintMessage if a message is required, otherwise it will send back an empty value</returns>
    ''' <remarks>The sent back DB_StintMessage will reflect the actual stint ending time, which may be significantly less than when the message is actually sent to the database. This was done to connect the last lap of the previous stint the laps that happened after the crossing.</remarks>
    Public Function SetPitIn(aSessionTimeIn As Double, aTimeOfDayIn As Double, aTrackStatus As Enums.eTrackStatus, aSessionID As Guid, aDrivingTimeCalculationSettingsContainer As DrivingTimeCalculationSettingsContainer, drivingTimeSessionLength As Double) As DB_StintMessage

        'This code handles the actions after a red flag session interupution, where at the moment the track was put under red flag everyone was in the pits.
        If aSessionTimeIn = -1 AndAlso myCurrentStint.StartTime = 0 Then
            ' This returns before anything changes, so no stint is closed, the pit stop count is
            ' not raised and no messages are queued.
            Return Nothing
        End If

        myIsInLap = True
        myIsInPits = True

        'This handles when three is an in driver on the message.
        Dim currentDriver As DriverDataItem = GetCurrentDriver()
        If currentDriver IsNot Nothing Then
            myInDriverName = currentDriver.DriverID
        End If

        'This resets the sector times, which is needed for the gate timing to function.
        myBestRollingLap.ResetSectorTimes()

        For Each currentDriver In myListOfDrivers
            currentDriver.ResetBestRollingLapSectors()
        Next

        'This handles the final processing to the database for the current stint.
        myListOfCompletedStints.Add(myCurrentStint)

        ' The stint goes into the completed list and has its length updated here, but EndStint
        ' only runs further down, once the pit-in time is known.
        UpdateStintLength(myCurrentStint)

        myNumberOfPitstops += 1

        ' This keeps the ID of the lap the car pitted on, so SetPitOut can send it next to the ID
        ' of the out lap.
        myInLapID = CurrentLapID

        'This captures which driver went into the car, which is used to display the out-driver in the Pit Message.
        myPitInDriverName = GetCurrentDriverLastName()

        If aSessionTimeIn > 0 Then
            myLastPitInSessionTime = aSessionTimeIn
            myLastPitInTimeOfDay = aTimeOfDayIn

            If myIsOutLap AndAlso myLastPitOutSessionTime > 0 Then
                'Last driver time = Entry The current driver driving time = (Current time - amount of time the driver of the car has spent in the pit [this keeps being updated])  - Time of last pit out entry (which is the start of the last time the driver actually was in the car)
                Dim newCarDrivingTime As Double = myLastPitInSessionTime - Math.Max(myLastPitOutSessionTime, StartFinishElapsedTime)

                'This handles updating the time for the last driver.
                Dim currentDriver1 As DriverDataItem = GetCurrentDriver()
                If currentDriver1 IsNot Nothing Then
                    If aDrivingTimeCalculationSettingsContainer.GTWCEPitStopRules AndAlso currentDriver1.DriverID = myPitInDriverName Then
                        newCarDrivingTime += myLastPitStopTime            'Add back the last pit stop time, which comes from when the driver went into the pits and the driver who got in the car.
                    End If
                    currentDriver1.UpdateCorrectedDrivingTime(newCarDrivingTime)

                    myPitInDrivingTimeHandled = True

                    myUIUpdateMessageManager.EnqueueMessageToBothQueues(currentDriver1.GetDriverUIUpdateMessage(myCarID, Guid.Empty))
                End If
            Else
                'handles race start, where an entry onto the pit exit is 
                Dim newCarDrivingTime As Double = myLastPitInSessionTime - StartFinishElapsedTime

                Dim currentDriver1 As DriverDataItem = GetCurrentDriver()
                If currentDriver1 IsNot Nothing Then
                    currentDriver1.UpdateCorrectedDrivingTime(newCarDrivingTime)

                    myPitInDrivingTimeHandled = True

                    myUIUpdateMessageManager.EnqueueMessageToBothQueues(currentDriver1.GetDriverUIUpdateMessage(myCarID, Guid.Empty))
                End If
            End If
        Else
            ' When no valid entry time is given, the current elapsed time is used instead. Driver
            ' driving time is not updated and myPitInDrivingTimeHandled keeps its old value.
            myLastPitInSessionTime = myCurrentElapsedTime
        End If

        ' This is the lap in progress, which is the in-lap. With 12 laps completed it is lap 13.
        myLastPitLap = myNumberOfLapsCompleted + 1

        If myCurrentStatus <> Enums.eCarStatus.FinishedSession Then        'This is used to handle the first pit stop of the session, the first pit stop happens fast after the green flag waves.
            myCurrentStatus = Enums.eCarStatus.InPits
        End If

        ' The stint is ended at the pit entry time rather than the time this runs, so the database
        ' and UI messages below carry that end time.
        myCurrentStint.EndStint(True, myLastPitInSessionTime)

        RefreshAllDriveTimeCalculations(myLastPitInSessionTime, aDrivingTimeCalculationSettingsContainer, drivingTimeSessionLength)

        ' Indices 13, 12 and 11 of myBasicGraphCurrentData are also passed in the same order to
        ' the stint UI message below, so keep the two lists matching.
        Dim newPitInMessage = New DB_StintMessage(myCurrentStint.StintID, myCurrentStint.StartingLap, GetNumberOfLapsInCurrentStint(), GetNumberOfGreenLapsInCurrentStint(), myBasicGraphCurrentData(13), myBasicGraphCurrentData(12), myBasicGraphCurrentData(11), GetCurrentDriverID(), aSessionID, myCurrentStint.StintIndex, myCarID, myCurrentStint.StartTime, myLastPitInSessionTime)

        'These return the stint before the in-lap is committed, so these methods do not need to be ran for the in-lap.
        Dim stintDrivingTime1 As Double = GetStintDrivingTime(myLastPitInSessionTime, myCurrentStint, aDrivingTimeCalculationSettingsContainer, drivingTimeSessionLength, True)
        Dim stintDrivingTime2 As Double = GetStintDrivingTime(myLastPitInSessionTime, myCurrentStint, aDrivingTimeCalculationSettingsContainer, drivingTimeSessionLength, False)

        ' ⚡ Capture energy consumed in stint before pit stop
        If myCurrentStint.EnergyAtStintStart.HasValue AndAlso TelemetryRegister.ContainsKey("EnergyRemaining") Then
            ' Energy used is the value at stint start minus the energy remaining now. For example,
            ' 80 at the start and 35 remaining gives 45. If either value is missing, the stint
            ' keeps its previous value. This must run before the stint message below so that the
            ' message carries the result.
            myCurrentStint.EnergyConsumedInStint = myCurrentStint.EnergyAtStintStart.Value - TelemetryRegister("EnergyRemaining")
        End If

        Dim stintMessage = New UIUpdateMessages.StintUIUpdateMessage(myCarID, Guid.Empty, myCurrentStint.StintID, myCurrentStint.StintIndex, myCurrentStint.StartingLap, GetNumberOfLapsInCurrentStint, GetNumberOfGreenLapsInCurrentStint, myBasicGraphCurrentData(13), myBasicGraphCurrentData(12), myBasicGraphCurrentData(11), GetCurrentDriverID(), UIUpdateMessages.StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint, myCurrentStint.StartTime, myNumberOfLapsCompleted, myLastPitInSessionTime, stintDrivingTime1, stintDrivingTime2, myCurrentStint.TheoreticalBestLap, myCurrentStint.BestLap, myCurrentStint.EnergyConsumedInStint, myCurrentStint.EnergyAtStintStart, myCurrentStint.EnergyAveragePerLap, myCurrentStint.EnergyAveragePerGreenLap, myCurrentStint.EnergyAveragePerYellowLap)

        myUIUpdateMessageManager.EnqueueMessageToBothQueues(stintMessage)
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New UIUpdateMessages.CarStatusUIUpdateMessage(myCarID, Guid.Empty, myCurrentStatus, aSessionTimeIn, aTimeOfDayIn))

        ' The extra lap counts the in-lap, which GetNumberOfLapsInCurrentStint does not yet
        ' include.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New UIUpdateMessages.PitstopUIUpdateMessage(myCarID, Guid.Empty, myNumberOfPitstops, myNumberOfLapsCompleted + 1, myLastPitInSessionTime, aTimeOfDayIn, UIUpdateMessages.PitstopUIUpdateMessage.PitStopMessageType.PitIn, GetNumberOfLapsInCurrentStint() + 1, myInDriverName, aTrackStatus))

        ' MaxValue is what remains when the entry time is not valid; in that case no in-lap
        ' message is sent.
        Dim inLapTime As Double = Double.MaxValue
        If myLastPitInSessionTime.IsValid Then            'This code is to handle normal pit stops.
            If myIsOutLap Then            'The expected time for this car to complete the in lap.
                ' On an out lap the in-lap is measured from the pit exit. For example, an exit at
                ' 1380 and an entry at 1500 give 120.
                inLapTime = myLastPitInSessionTime - myLastPitOutSessionTime
            Else
                If IsPitInLineAtStartFinishLine(myLastPitInSessionTime, myStartFinishElapsedTime) AndAlso myLastPitInSessionTime <> 0 Then 'This check is performed to see if the last pit entry time is the first race time. This catches the presses case.
                    inLapTime = LastLap
                Else
                    'The expected time for this car to complete the in lap.
                    inLapTime = myLastPitInSessionTime - myStartFinishElapsedTime
                End If
            End If

            'This code is an estimation of the in lap time.
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New UIUpdateMessages.InOutLapUIUpdateMessage(myCarID, Guid.Empty, UIUpdateMessages.eInOutLapType.InLap, myNumberOfPitstops, inLapTime, GetNumberOfLapsInCurrentStint(), myCurrentStint.StartingLap + GetNumberOfLapsInCurrentStint()))            'The true time is added onto the pit out message.
        End If

        Return newPitInMessage            'This assumes that the cars pit in message is being sent to the database upon the cars pit out message being sent.
    End Function

    ''' <summary>
    ''' This is triggered when the sector band is crossed after the pit out.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetSectorCrossedAfterPitOut()
        ' This flag decides which branch SetPitOut takes.
        myCurrentStint.HasCrossedSectorAfterPitOut = True
    End Sub

    ''' <summary>
    ''' This processes the car coming out of the pit, and returns the pit out message for the database message.
    ''' </summary>
    ''' <param name="aSessionTimeOut"></param>
    ''' <param name="aTimeOfDayOut"></param>
    ''' <param name="aPitStopTime"></param>
    ''' <param name="aSessionID"></param>
    ''' <param name="aFuelOnlyStopCutoffTime"></param>
    ''' <param name="aStatsSettingsContainer"></param>
    ''' <returns>Returns Nothing if no message is required, otherwise returns a pit stop message.</returns>
    ''' <remarks></remarks>
    Public Function SetPitOut(aSessionTimeOut As Double, aTimeOfDayOut As Double, aPitStopTime As Double, aSessionID As Guid, aFuelOnlyStopCutoffTime As Double, aTrackStatus As Enums.eTrackStatus, aStatsSettingsContainer As StatisticsSettingsContainer) As DB_PitStopMessage

        ' The driver is set first so that GetCurrentDriverLastName further down gives the driver
        ' leaving the pits.
        SetDriverAfterPitOut()

        ' In this branch no new stint is opened. The current stint start moves to the exit time,
        ' no pit stop time is recorded and no database message is returned.
        If myCurrentStint.HasCrossedSectorAfterPitOut = False Then ' This is in case a car goes into the pits directly after crossing the start finish line. The car runs the stint timer to the past and triggers the house sector time.
            myLastPitOutSessionTime = aSessionTimeOut
            myLastPitOutTimeOfDay = aTimeOfDayOut

            myCurrentStint.UpdateStintStartTime(aSessionTimeOut)

            myIsOutLap = True

            ' A car not marked as in the pits goes straight to Racing; otherwise it goes to
            ' OutOfPits and the in-pits flag is cleared.
            If myIsInPits = False Then
                myCurrentStatus = Enums.eCarStatus.Racing
            Else
                myCurrentStatus = Enums.eCarStatus.OutOfPits
                myIsInPits = False
            End If

            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New UIUpdateMessages.CarStatusUIUpdateMessage(myCarID, Guid.Empty, myCurrentStatus, aSessionTimeOut, aTimeOfDayOut))

            Return Nothing
        Else
            'This code handles the pit out sector taking car data variables (specifically stint.hascrossed...) out of sync with reality, on the off chance the pit-sector gets triggered.
            myBestRollingLap.ResetSectorTimes()
            For Each drivingData As DriverDataItem In myListOfDrivers
                drivingData.ResetBestRollingLapSectors()
            Next

            'Update bools
            myIsOutLap = True
            myPitInDrivingTimeHandled = False

            If myCurrentStatus <> Enums.eCarStatus.FinishedSession Then        'This is used to handle the first pit stop of the session, the first pit stop happens fast after the green flag waves.
                myCurrentStatus = Enums.eCarStatus.OutOfPits
            End If
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New UIUpdateMessages.CarStatusUIUpdateMessage(myCarID, Guid.Empty, myCurrentStatus, aSessionTimeOut, aTimeOfDayOut))

            ' The old stint ID is read before the stint is replaced below, so the pit stop message
            ' links the stint that ended with the stint that starts.
            Dim stintID = If(myCurrentStint IsNot Nothing, myCurrentStint.StintID, Guid.Empty)                'This guard is to make sure a reference is throw, if this is in there. I do not believe the guard is needed.

            ' This is the out-lap number. With 12 laps completed it is lap 13.
            myLastPitOutLap = myNumberOfLapsCompleted + 1

            ' Under a red flag no stint is opened, the exit times and pit stop time are left
            ' unchanged, the in-pits flag stays set and nothing is returned. The OutOfPits status
            ' has already been sent above.
            If Not aTrackStatus = Enums.eTrackStatus.Red Then
                ' The new stint takes the next index and starts at the pit exit time.
                myCurrentStint = New Stint(myLastPitOutLap, myCurrentStint.StintIndex + 1, aSessionTimeOut, myDbInbox, myUIUpdateMessageManager, myCarID, Guid.NewGuid, mySectorInfoList, myNonTrackSectorInfoList, aStatsSettingsContainer)

                myLastPitOutSessionTime = aSessionTimeOut
                myLastPitOutTimeOfDay = aTimeOfDayOut

                myIsInPits = False
                myPitOutDriverName = GetCurrentDriverLastName()

                ' A supplied pit stop time is preferred unless it is zero or less, or MaxValue.
                ' Otherwise the time is exit minus entry, for example 3665 - 3600 = 65, with
                ' negative results set to 0. If neither source is usable, myLastPitStopTime keeps
                ' the previous stop's value and the total is not increased.
                If aPitStopTime > 0 AndAlso aPitStopTime <> Double.MaxValue Then
                    myLastPitStopTime = aPitStopTime
                    myTotalPitStopTime += myLastPitStopTime
                ElseIf myLastPitInSessionTime > 0 AndAlso aSessionTimeOut > 0 Then
                    myLastPitStopTime = aSessionTimeOut - myLastPitInSessionTime
                    If myLastPitStopTime < 0 Then
                        myLastPitStopTime = 0
                    End If 'Added this check in to block bad results during when I am watching timing and someone does not pit in twice in a row.
                    myTotalPitStopTime += myLastPitStopTime
                End If

                ' A MaxValue cutoff means no stop counts as fuel-only. The test is strictly less
                ' than, so with a cutoff of 30 a stop of 29.9 is fuel-only and a stop of 30 is
                ' not.
                If aFuelOnlyStopCutoffTime <> Double.MaxValue Then
                    If myLastPitStopTime < aFuelOnlyStopCutoffTime Then
                        myLastStopIsFuelOnly = True
                    Else
                        myLastStopIsFuelOnly = False
                    End If
                Else
                    myLastStopIsFuelOnly = False
                End If

                UpdatePitStopLength(myLastPitStopTime, aTrackStatus = Enums.eTrackStatus.Green)

                ' CurrentLapID here is the lap the car is on at pit exit, paired with the in-lap
                ' ID saved in SetPitIn.
                Dim newPitMessage = New DB_PitStopMessage(myCarID, myNumberOfPitstops, myLastPitStopTime, myLastPitInSessionTime, myLastPitInTimeOfDay, myInLapID.ToString(), CurrentLapID.ToString(), aSessionID.ToString(), myLastStopIsFuelOnly, stintID.ToString(), myCurrentStint.StintID.ToString())

                Return newPitMessage
            Else
                Return Nothing
            End If
        End If

    End Function

    Public Function GetPitstopUIUpdateMessage(aTrackStatus As Enums.eTrackStatus, aControlID As Guid) As UIUpdateMessages.PitstopUIUpdateMessage

        ' The track status is stored so that GetLastPitstopUIUpdateMessage can rebuild the same
        ' message later for a new control.
        myTrackStatusAtLastPitstop = aTrackStatus

        ' While the car is in the pits only the pit-in fields are known, so a PitIn message is
        ' built; otherwise the full PitOut message is sent.
        If myCurrentStatus = Enums.eCarStatus.InPits Then
            Return New UIUpdateMessages.PitstopUIUpdateMessage(myCarID, aControlID, myNumberOfPitstops, myNumberOfLapsCompleted + 1, myLastPitInSessionTime, myLastPitInTimeOfDay, UIUpdateMessages.PitstopUIUpdateMessage.PitStopMessageType.PitIn, GetNumberOfLapsInCurrentStint() + 1, myInDriverName, aTrackStatus)
        Else
            Return New UIUpdateMessages.PitstopUIUpdateMessage(myCarID, aControlID, myNumberOfPitstops, myLastPitLap, myLastPitStopTime, myLastPitInSessionTime, myLastPitInTimeOfDay, myLastPitOutSessionTime, myLastPitOutTimeOfDay, myPitInDriverName, myPitOutDriverName, aTrackStatus, UIUpdateMessages.PitstopUIUpdateMessage.PitStopMessageType.NewStop, myLastStopIsFuelOnly, myTotalPitStopTime, myLastPitOutLap, -1)

        End If
    End Function

    Public Sub GetLastPitstopUIUpdateMessage(aControl As UIUpdate.Interfaces.IUIUpdateControl)
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(GetPitstopUIUpdateMessage(myTrackStatusAtLastPitstop, aControl.ControlID))
    End Sub
    Public Function GetLastPitstopUIUpdateMessage2(aControlID As Guid) As UIUpdateMessages.PitstopUIUpdateMessage
        Return GetPitstopUIUpdateMessage(myTrackStatusAtLastPitstop, aControlID)
    End Function


    Public Sub UpdateFuelOnlyCutoffTime(aFuelOnlyCutoffTime As Double, aCurrentSessionID As String)
        ' MaxValue clears the FuelOnly flag on every stop of this car in the session.
        If aFuelOnlyCutoffTime = Double.MaxValue Then        'This sets no pitstop to be a fuel only pitstop.
            Dim myUpdateMessage = New DB_GeneralUpdateMessage("PitStopTable", "FuelOnly=@FuelOnly", "CarID=@CarID AND SessionID=@SessionID", {New GenericParameter("@FuelOnly", False), New GenericParameter("@CarID", myCarID), New GenericParameter("@SessionID", aCurrentSessionID)})
            myDatabaseSharedMem.AddUpdateMessageToQueue(myUpdateMessage)
        Else
            'This sets fuel only stops to be fuel only pitstops.
            Dim myUpdateMessage1 = New DB_GeneralUpdateMessage("PitStopTable", "FuelOnly=@FuelOnly", "CarID=@CarID AND SessionID=@SessionID AND StopTime<@FuelOnlyCutoffTime", {New GenericParameter("@FuelOnly", True), New GenericParameter("@CarID", myCarID), New GenericParameter("@SessionID", aCurrentSessionID), New GenericParameter("@FuelOnlyCutoffTime", aFuelOnlyCutoffTime)})
            myDatabaseSharedMem.AddUpdateMessageToQueue(myUpdateMessage1)

            'This sets other stops to be work stops, ie. not fuel only stops. In the code this does not appear to be needed, as the update message before this already fills out this information.
            Dim myUpdateMessage2 = New DB_GeneralUpdateMessage("PitStopTable", "FuelOnly=@FuelOnly", "CarID=@CarID AND SessionID=@SessionID AND StopTime>=@FuelOnlyCutoffTime", {New GenericParameter("@FuelOnly", False), New GenericParameter("@CarID", myCarID), New GenericParameter("@SessionID", aCurrentSessionID), New GenericParameter("@FuelOnlyCutoffTime", aFuelOnlyCutoffTime)})
            myDatabaseSharedMem.AddUpdateMessageToQueue(myUpdateMessage2)
        End If

        'Start added section to reload the fuel only flags of the pit stops. The select call is saved to the database transaction ID list.
        Dim myParamList = New List(Of GenericParameter)

        ' Parameter names are generated on each call rather than fixed.
        Dim nameString = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
        Dim newparam1 = New GenericParameter(nameString, myCarID)
        myParamList.Add(newparam1)
        Dim whereString As String = "CarID=" & nameString

        nameString = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
        newparam1 = New GenericParameter(nameString, aCurrentSessionID.ToString)
        myParamList.Add(newparam1)
        whereString &= " AND SessionID=" & nameString

        Dim newtransactionID = Guid.NewGuid()

        ' The routing tag is what ReceiveData checks to handle this reply. The column order,
        ' PitStopIndex then FuelOnly, matches DataStruct(0) and DataStruct(1) as read there.
        Dim selectMessage = New DB_SubmitSelectMessage(myClientID, newtransactionID, "PitStopTable", {"PitStopIndex", "FuelOnly"}, {GetType(Integer), GetType(Boolean)}, whereString, Me, {"PitStopIndex", "FuelOnly"}, New RoutingTagObject_CarDataItem(RoutingTagObject_CarDataItem.CarDataItemRouting.UpdatePitStopFuelOnly), myParamList)
        ' The ID is added to TransactionIDList, which the ISelectStatementReceiver interface
        ' exposes, before the select is queued.
        myTransactionIDList.Add(newtransactionID)

        myDbInbox.RegisterSelectStatement(Me)
        myDatabaseSharedMem.AddSQLStatementSubmissionMessageToQueue(selectMessage)

        'End of added section.
    End Sub

    ''' <summary>
    ''' Resets to state where inlap and outlap is not true.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearOutLapFlag()

        myIsOutLap = False        'This code fragment onward is still in production, and was added as debugging
        myIsInLap = False
        myIsOutLap = False

    End Sub

    ''' <summary>
    ''' This sets the number of cars that were overtaken by in a lap, and the number of cars that overtook the car in a lap.
    ''' </summary>
    ''' <param name="numberOfCarsPassed"></param>
    ''' <param name="numberOfCarsPassedBy"></param>
    ''' <remarks></remarks>
    Public Sub UpdateNumberOfCarsPassesInLap(numberOfCarsPassed As Integer, numberOfCarsPassedBy As Integer)
        myNumberOfCarsPassedOnLap = numberOfCarsPassed
        myNumberOfCarsPassedByOnLap = numberOfCarsPassedBy
    End Sub


    Public Sub UpdateSessionID(aNewSessionID As String)
        'Moving average
        myXBestLapsAverageManager.UpdateSubjectIDAndColumn({myCarID.ToString(), aNewSessionID}, {"CarID", "SessionID"})
        myXPercentBestLapsAverageManager.UpdateSubjectIDAndColumn({myCarID.ToString(), aNewSessionID}, {"CarID", "SessionID"})
        myMovingLaptimeAverageManager.UpdateSubjectIDAndColumn({myCarID.ToString(), aNewSessionID}, {"CarID", "SessionID"})

        'BestLap
        myBestLap.UpdateSubjectIDAndColumn({"CarID", "LapTable.SessionID"}, {myCarID, aNewSessionID})


        ' The sector and speed trap lists are checked for Nothing, but the driver list below is
        ' not.
        If mySectorInfoList IsNot Nothing Then
            For currentindex As Integer = 0 To mySectorInfoList.Count - 1
                mySectorInfoList(currentindex).UpdateSessionIDForBestX(aNewSessionID)
            Next
        End If

        If myNonTrackSectorInfoList IsNot Nothing Then
            For currentindex As Integer = 0 To myNonTrackSectorInfoList.Count - 1
                myNonTrackSectorInfoList(currentindex).UpdateSessionIDForBestX(aNewSessionID)
            Next
        End If

        If mySpeedTrapList IsNot Nothing Then
            For Each currentspeedtrap In mySpeedTrapList
                currentspeedtrap.UpdateSessionIDForBestX(aNewSessionID)
            Next
        End If

        'The drivers need to be updated so the driving times are redone.
        For Each currentDriver As DriverDataItem In myListOfDrivers
            currentDriver.UpdateSessionID(aNewSessionID)
        Next
    End Sub

    Public Sub ClearAllDBInsertMessages()
        myListOfDBInsertMessages.Clear()
    End Sub


    Public Function GetAllDBInsertMessages() As List(Of DB_AbstractInsertionMessage)
        ' The list is copied before it is cleared, so each queued insert message is handed out
        ' only once and the caller's list is not affected.
        Dim newlist = myListOfDBInsertMessages.ToList()
        myListOfDBInsertMessages.Clear()
        Return newlist
    End Function

    Public ReadOnly Property ClientID() As Guid Implements ISelectStatementReceiver.ClientID
        Get
            Return myClientID
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property TransactionIDList() As List(Of Guid) Implements ISelectStatementReceiver.TransactionIDList
        Get
            Return myTransactionIDList
        End Get
    End Property

    Public Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean Implements ISelectStatementReceiver.ReceiveData
        ' The loop runs backwards so that RemoveAt does not shift entries that have not been
        ' visited yet. Entries are removed only when the result failed.
        For i = myRoutingList.Count - 1 To 0 Step -1        'Routes the data and removes the transaction ID.
            If myRoutingList(i).TransactionID = message.TransactionID Then
                Select Case myRoutingList(i).RoutingInformation
                    Case Globals.SelectStatementResultRouting.BasicGraphingControl2
                        If message.IsSuccessful = False Then
                            myRoutingList.RemoveAt(i)
                            Return True
                        End If
                    Case Globals.SelectStatementResultRouting.GapGraphCalculation
                        If message.IsSuccessful = False Then            'If the message was not completed, it sends back the message and deletes the ID in the list.
                            myRoutingList.RemoveAt(i)
                            Return True
                        End If

                        'This code reads in the data from the database and updates the structure.
                        For Each currentgapgraphstructure In myListOfGapGraphDataStructures
                            If Object.ReferenceEquals(currentgapgraphstructure, myRoutingList(i).Destination) Then
                                ' DataStruct(0) holds the lap numbers and DataStruct(1) holds the
                                ' matching times.
                                For j = 0 To CInt(message.DataStruct(0).Count - 1)            'For Loop goes through each lap, setting up the information to assign to the time.
                                    currentgapgraphstructure.AddNewLap(CInt(message.DataStruct(0)(j)), CDbl(message.DataStruct(1)(j)))
                                Next
                            End If

                            ' The event is raised for every reference-car structure in the list,
                            ' whether or not that structure received the data.
                            If currentgapgraphstructure.IsReferenceCar = True Then                'This code is used to cascade the signalling that the calculation is done.
                                RaiseEvent GapGraphDatabaseRecoveryCompleted()                 'This acts to signal the calling structure that the gap graph has been completely recovered.
                            End If
                        Next
                End Select
            End If
        Next

        ' This runs after the routing list loop, so one message can be handled by both paths.
        If message.RoutingTagObject IsNot Nothing AndAlso TypeOf message.RoutingTagObject Is RoutingTagObject_CarDataItem Then
            Dim currentrouting = DirectCast(message.RoutingTagObject, RoutingTagObject_CarDataItem).MyRouting
            Select Case currentrouting
                Case RoutingTagObject_CarDataItem.CarDataItemRouting.UpdatePitStopFuelOnly
                    For i = 0 To CInt(message.DataStruct(0).Count - 1)
                        ' Only the pit stop index and the FuelOnly flag carry data in a
                        ' FuelOnlyUpdate; every other field is set to MaxValue, -1 or an empty
                        ' string.
                        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New UIUpdateMessages.PitstopUIUpdateMessage(myCarID, Guid.Empty, CInt(message.DataStruct(0)(i)), -1, Double.MaxValue, Double.MaxValue, Double.MaxValue, Double.MaxValue, Double.MaxValue, "", "", Enums.eTrackStatus.Unknown, UIUpdateMessages.PitstopUIUpdateMessage.PitStopMessageType.UpdateFuelOnly, CBool(message.DataStruct(1)(i)), Double.MaxValue, -1, -1))
                    Next
            End Select
        End If

        Return True        'This was done so that the hanle recipient deregistration works properly.
    End Function


    Public Sub HandleRecipientDeregistration() Implements ISelectStatementReceiver.HandleRecipientDeregistration

    End Sub

    Public Function GetCurrentStintID() As Guid
        Return myCurrentStint.StintID
    End Function

    Public Function GetNumberOfLapsInCurrentStint() As Integer
        Return myCurrentStint.GetTotalNumberOfLaps(myNumberOfLapsCompleted)
    End Function

    Public Function GetNumberOfGreenLapsInCurrentStint() As Integer
        Return myCurrentStint.GetTotalNumberOfGreenLaps(myNumberOfLapsCompleted)
    End Function

    Public Sub TryCaptureEnergyAtStintStart(value As Double)
        ' Later calls in the same stint are ignored, so the first reading taken after the stint
        ' opens is the baseline.
        If Not myCurrentStint.EnergyAtStintStart.HasValue Then
            myCurrentStint.EnergyAtStintStart = value
        End If
    End Sub

    Private Function GetCurrentStintEnergyConsumed() As Double?
        ' This uses the same formula as SetPitIn but does not store the result on the stint.
        If myCurrentStint.EnergyAtStintStart.HasValue AndAlso TelemetryRegister.ContainsKey("EnergyRemaining") Then
            Return myCurrentStint.EnergyAtStintStart.Value - TelemetryRegister("EnergyRemaining")
        Else
            Return Nothing
        End If
    End Function

    Private Function GetCurrentEnergyRemaining() As Double?
        If TelemetryRegister.ContainsKey("EnergyRemaining") Then
            Return TelemetryRegister("EnergyRemaining")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' These messages are used to set up the display/refresh the display in a new control.
    ''' </summary>
    ''' <param name="aControl"></param>
    ''' <remarks></remarks>
    Public Sub GetStintUIUpdateMessages(aControl As UIUpdate.Interfaces.IUIUpdateControl)
        Dim messageList = GetStintUIUpdateMessages2(aControl.ControlID)

        For Each currentMessage In messageList
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(currentMessage)
        Next
    End Sub

End Class
