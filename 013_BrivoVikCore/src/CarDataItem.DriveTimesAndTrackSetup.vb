' Works out each car's per-driver best results, driving-time totals and driver reassignment, and
' keeps the track, sector, speed-trap, category, status and start/finish timing state that those
' calculations read. GetDriverBestUIUpdateMessages turns the bests stored on each DriverDataItem
' into UI messages, using the sector and speed-trap lists that UpdateTrackSectorLists and
' UpdateSpeedTrapLists install. RefreshAllDriveTimeCalculations rebuilds every driver's driving
' time from the completed stints plus the current stint, then pushes rest times and driver
' messages out. HandleDriverOverrideUIUpdateMessage changes which driver owns a stint, rebuilds
' every driver's bests from all stint laps, and reruns the driving-time refresh so totals follow
' the new owner.
Imports System.Drawing
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Helpers
Imports BrivoVik.Core.Definitions.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.DAL
Imports BeldeVel.ReportGeneration.Globals
Imports BeldeVel.Core.NETStandard.Enums
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages

Partial Public Class CarDataItem
    Implements ISelectStatementReceiver

    ''' <summary>
    ''' Builds one batch of best-result messages for activated drivers only, tagged with the given
    ''' control ID, so a UI control can be filled in one go. Double.MaxValue is the "no result yet"
    ''' marker throughout, so a driver who has not set a time yields no message for that item.
    ''' </summary>
    Public Function GetDriverBestUIUpdateMessages(aControlID As Guid) As List(Of BaseUIUpdateMessage)
        Dim aReturn As New List(Of BaseUIUpdateMessage)

        For Each aDriver As DriverDataItem In myListOfDrivers
            If aDriver.IsActivated Then
                If aDriver.BestLap <> Double.MaxValue Then
                    aReturn.Add(New BestLapUIUpdateMessage(
                        aControlID,
                        myCarID,
                        "", aDriver.BestLap,
                        eBestType.BestLap,
                        aDriver.LastName,
                        aDriver.BestLapIn, aDriver.BestLapElapsedTime, aDriver.BestLapID, aDriver.BestLapStintID, aDriver.SectorsFromBestLap))
                End If
                If aDriver.BestRollingLap <> Double.MaxValue Then
                    aReturn.Add(New BestRollingLapUIUpdateMessage(myCarID, aControlID, aDriver.BestRollingLap, eBestType.BestLap, aDriver.DriverID, aDriver.BestRollingLapSectors))
                End If
                ' The loop index i is both the driver's sector slot and the sector index sent in
                ' the message, so driver sector arrays must line up with mySectorInfoList order.
                If mySectorInfoList IsNot Nothing Then
                    For i = 0 To mySectorInfoList.Count - 1
                        If aDriver.GetBestSectorTime(i) <> Double.MaxValue Then
                            ' Only slots 2 and 3 carry values: the driver's theoretical best lap
                            ' and the car's best theoretical lap. The other four slots are filled
                            ' with Double.MaxValue to mark them as unset.
                            Dim theoreticalBestLapArray(5) As Double
                            theoreticalBestLapArray(0) = Double.MaxValue
                            theoreticalBestLapArray(1) = Double.MaxValue
                            theoreticalBestLapArray(2) = aDriver.TheoreticalBestLap
                            theoreticalBestLapArray(3) = myBestTheoreticalLap
                            theoreticalBestLapArray(4) = Double.MaxValue
                            theoreticalBestLapArray(5) = Double.MaxValue
                            aReturn.Add(New BestSectorUIUpdateMessage(aControlID, myCarID, myCurrentCategoryID, mySectorInfoList(i).SectorName, i, aDriver.GetBestSectorTime(i), eBestType.BestLap, aDriver.DriverID, aDriver.GetBestSectorLapNumber(i), eSectorTypes.Track, theoreticalBestLapArray, aDriver.GetBestSectorStintID(i)))
                            ' A sector flagged as a top-speed sector also sends a speed-trap
                            ' message, whose trap index is found by looking up the sector's name
                            ' with SectorTimeInfo.GetTopSpeedIndex.
                            If mySectorInfoList(i).TopSpeedSector Then
                                aReturn.Add(New BestSpeedTrapUIUpdateMessage(aControlID, myCarID, myCurrentCategoryID, aDriver.GetBestSectorLapNumber(i), aDriver.GetBestSpeedSectorSpeed(i), SectorTimeInfo.GetTopSpeedIndex(mySectorInfoList, mySectorInfoList(i).SectorName), mySectorInfoList(i).TopSpeedSectorName, aDriver.DriverID, eBestType.BestLap, aDriver.GetBestSpeedTrapStintID(i)))
                            End If
                        End If

                    Next
                End If
                ' Speed traps are matched to the driver's best speeds by list position, as with
                ' the track sectors above.
                If mySpeedTrapList IsNot Nothing Then
                    For i = 0 To mySpeedTrapList.Count - 1
                        If aDriver.GetBestSpeedTrapSpeed(i) <> Double.MaxValue Then
                            aReturn.Add(New BestSpeedTrapUIUpdateMessage(aControlID, myCarID, myCurrentCategoryID, aDriver.GetBestSpeedTrapLapNumber(i), aDriver.GetBestSpeedTrapSpeed(i), i, mySpeedTrapList(i).SpeedTrapName, aDriver.DriverID, eBestType.BestLap, aDriver.GetBestSpeedTrapStintID(i)))
                        End If
                    Next
                End If
                If myNonTrackSectorInfoList IsNot Nothing Then
                    For i = 0 To myNonTrackSectorInfoList.Count - 1
                        Dim bestSector As Double = aDriver.GetBestNonTrackSectorTime(i)
                        If bestSector <> Double.MaxValue Then
                            ' Non-track sectors are sent with eSectorTypes.NonTrack and an empty
                            ' theoretical-lap array, because no theoretical lap is built from
                            ' them.
                            aReturn.Add(New BestSectorUIUpdateMessage(aControlID, myCarID, myCurrentCategoryID, myNonTrackSectorInfoList(i).SectorName, i, bestSector, eBestType.BestLap, aDriver.DriverID, aDriver.GetBestNonTrackSectorLapNumber(i), eSectorTypes.NonTrack, New Double() {}, aDriver.GetBestNonTrackSectorStintID(i)))
                        End If
                    Next

                End If
            End If

        Next

        Return aReturn
    End Function

    ''' <summary>
    ''' Rebuilds driving totals from scratch on each call into two local dictionaries keyed by
    ''' driver ID, then hands them to every driver. Each add is done by reading any existing value,
    ''' removing the key and re-adding the sum, which behaves like an increment that starts from 0.
    ''' </summary>
    Public Sub RefreshAllDriveTimeCalculations(aCurrentElapsedTime As Double, aDrivingTimeOptions As DrivingTimeCalculationSettingsContainer, sessionLength As Double)
        Dim driverDrivetimes As New Dictionary(Of String, Double)
        Dim driverRedtimes As New Dictionary(Of String, Double)
        ' In this mode a run of consecutive stints by the same driver is measured as one span,
        ' from the first stint's start to the last stint's corrected end. Only the first and last
        ' stints of the run have their red time subtracted. Example: A 0–3000, A 3100–6000, then
        ' B: at B, A gets corrected(6000) − 0 − red(second A) − red(first A), so the 100 s gap is
        ' counted.
        If aDrivingTimeOptions.GTWCEPitStopRules Then
            'Special case, a stint is counted towards the driving time if on average he spends more than half his stint in the car
            'So the driving times have to be calculated per stint

            If myListOfCompletedStints.Count > 0 Then
                ' startStint marks the first stint of the open run and moves forward only when the
                ' driver changes.
                Dim startStint As Stint = myListOfCompletedStints(0)

                For i = 1 To myListOfCompletedStints.Count - 1
                    Dim aStint As Stint = myListOfCompletedStints(i)
                    ' A change of driver closes the open run, which ends at the stint just before
                    ' i.
                    If startStint.DriverID <> aStint.DriverID Then


                        'Push through the stint length of the previous drivers
                        Dim aStintLength As Double = GetCorrectedEndOfStintForDrivingTime(myListOfCompletedStints(i - 1).EndTime, aDrivingTimeOptions, sessionLength) - startStint.StartTime - GetRedTimeForStint(myListOfCompletedStints(i - 1)) - GetRedTimeForStint(startStint)
                        Dim currentTime As Double
                        If driverDrivetimes.TryGetValue(startStint.DriverID, currentTime) Then
                            driverDrivetimes.Remove(startStint.DriverID)
                        Else
                            currentTime = 0
                        End If
                        currentTime += aStintLength
                        driverDrivetimes.Add(startStint.DriverID, currentTime)
                        startStint = myListOfCompletedStints(i)
                    End If
                Next
                'Add the current stint
                If myCurrentStint IsNot Nothing AndAlso (Not myListOfCompletedStints.Contains(myCurrentStint)) Then
                    Dim aStintLength As Double
                    ' A current stint with no duration yet (EndTime not after StartTime) adds
                    ' nothing itself, but the pending run still has to be closed.
                    If myCurrentStint.EndTime > myCurrentStint.StartTime Then
                        Dim currentDriverID As String = myCurrentStint.DriverID
                        If currentDriverID = startStint.DriverID Then
                            aStintLength = GetCorrectedEndOfStintForDrivingTime(myCurrentStint.EndTime, aDrivingTimeOptions, sessionLength) - startStint.StartTime - GetRedTimeForStint(myCurrentStint) - GetRedTimeForStint(startStint)
                            Dim currentTime As Double
                            If driverDrivetimes.TryGetValue(startStint.DriverID, currentTime) Then
                                driverDrivetimes.Remove(startStint.DriverID)
                            Else
                                currentTime = 0
                            End If
                            currentTime += aStintLength
                            driverDrivetimes.Add(startStint.DriverID, currentTime)
                        Else
                            If myListOfCompletedStints.Count > 0 Then
                                'Push through the stint length of the previous drivers
                                aStintLength = GetCorrectedEndOfStintForDrivingTime(myListOfCompletedStints(myListOfCompletedStints.Count - 1).EndTime, aDrivingTimeOptions, sessionLength) - startStint.StartTime - GetRedTimeForStint(myListOfCompletedStints(myListOfCompletedStints.Count - 1)) - GetRedTimeForStint(startStint)
                                Dim currentTime As Double
                                If driverDrivetimes.TryGetValue(startStint.DriverID, currentTime) Then
                                    driverDrivetimes.Remove(startStint.DriverID)
                                Else
                                    currentTime = 0
                                End If
                                currentTime += aStintLength
                                driverDrivetimes.Add(startStint.DriverID, currentTime)

                                aStintLength = GetCorrectedEndOfStintForDrivingTime(myCurrentStint.EndTime, aDrivingTimeOptions, sessionLength) - myCurrentStint.StartTime - GetRedTimeForStint(myCurrentStint)
                                If driverDrivetimes.TryGetValue(myCurrentStint.DriverID, currentTime) Then
                                    driverDrivetimes.Remove(myCurrentStint.DriverID)
                                Else
                                    currentTime = 0
                                End If
                                currentTime += aStintLength
                                driverDrivetimes.Add(myCurrentStint.DriverID, currentTime)
                            End If
                        End If
                    Else
                        If myListOfCompletedStints.Count > 0 Then
                            'Push through the stint length of the previous drivers
                            aStintLength = GetCorrectedEndOfStintForDrivingTime(myListOfCompletedStints(myListOfCompletedStints.Count - 1).EndTime, aDrivingTimeOptions, sessionLength) - startStint.StartTime - GetRedTimeForStint(myListOfCompletedStints(myListOfCompletedStints.Count - 1)) - GetRedTimeForStint(startStint)
                            Dim currentTime As Double
                            If driverDrivetimes.TryGetValue(startStint.DriverID, currentTime) Then
                                driverDrivetimes.Remove(startStint.DriverID)
                            Else
                                currentTime = 0
                            End If
                            currentTime += aStintLength
                            driverDrivetimes.Add(startStint.DriverID, currentTime)
                        End If
                    End If

                ElseIf myListOfCompletedStints.Count > 0 Then
                    Dim aStintLength As Double = GetCorrectedEndOfStintForDrivingTime(myListOfCompletedStints(myListOfCompletedStints.Count - 1).EndTime, aDrivingTimeOptions, sessionLength) - startStint.StartTime - GetRedTimeForStint(myListOfCompletedStints(myListOfCompletedStints.Count - 1)) - GetRedTimeForStint(startStint)
                    Dim currentTime As Double
                    If driverDrivetimes.TryGetValue(startStint.DriverID, currentTime) Then
                        driverDrivetimes.Remove(startStint.DriverID)
                    Else
                        currentTime = 0
                    End If
                    currentTime += aStintLength
                    driverDrivetimes.Add(startStint.DriverID, currentTime)
                End If
            ElseIf myCurrentStint IsNot Nothing Then
                If myCurrentStint.EndTime > myCurrentStint.StartTime Then
                    Dim aStintLength As Double = GetCorrectedEndOfStintForDrivingTime(myCurrentStint.EndTime, aDrivingTimeOptions, sessionLength) - myCurrentStint.StartTime - GetRedTimeForStint(myCurrentStint)
                    Dim currentTime As Double
                    If driverDrivetimes.TryGetValue(myCurrentStint.DriverID, currentTime) Then
                        driverDrivetimes.Remove(myCurrentStint.DriverID)
                    Else
                        currentTime = 0
                    End If
                    currentTime += aStintLength
                    driverDrivetimes.Add(myCurrentStint.DriverID, currentTime)
                End If
            End If
        Else
            ' Default mode: each completed stint with a positive duration is counted on its own.
            ' driverDrivetimes gets its length minus red time. driverRedtimes gets only the part
            ' of the stint that falls within the last 21600 seconds before aCurrentElapsedTime,
            ' and no red time is taken off that part.
            For Each aStint As Stint In myListOfCompletedStints
                If aStint.EndTime > aStint.StartTime Then
                    Dim aDriverID As String = aStint.DriverID
                    Dim aStintLength As Double = GetCorrectedEndOfStintForDrivingTime(aStint.EndTime, aDrivingTimeOptions, sessionLength) - aStint.StartTime
                    Dim aStintLengthMinusRed As Double = aStintLength - GetRedTimeForStint(aStint)
                    Dim currentTime As Double
                    If driverDrivetimes.TryGetValue(aDriverID, currentTime) Then
                        driverDrivetimes.Remove(aDriverID)
                    Else
                        currentTime = 0
                    End If
                    currentTime += aStintLengthMinusRed
                    driverDrivetimes.Add(aDriverID, currentTime)
                    ' Example with elapsed time 30000: a stint from 10000 to 12000 lies wholly
                    ' inside the window and adds 2000. A stint from 5000 to 12000 started before
                    ' 8400, so only 12000 − 30000 + 21600 = 3600 is added. A stint that ended
                    ' before 8400 adds nothing.
                    If (aCurrentElapsedTime - aStint.EndTime) < 21600 Then '6 hours
                        If (aCurrentElapsedTime - aStint.StartTime) < 21600 Then 'Stint ended within the last 6 hours
                            If driverRedtimes.TryGetValue(aDriverID, currentTime) Then
                                driverRedtimes.Remove(aDriverID)
                            Else
                                currentTime = 0
                            End If
                            currentTime += aStintLength
                            driverRedtimes.Add(aDriverID, currentTime)
                        Else
                            'Stint started more than 6 hours ago
                            aStintLength = aStint.EndTime - aCurrentElapsedTime + 21600
                            ' Clamps the window share so a negative length is never added.
                            If aStintLength < 0 Then aStintLength = 0
                            If driverRedtimes.TryGetValue(aDriverID, currentTime) Then
                                driverRedtimes.Remove(aDriverID)
                            Else
                                currentTime = 0
                            End If
                            currentTime += aStintLength
                            driverRedtimes.Add(aDriverID, currentTime)
                        End If
                    End If
                End If
            Next
            'Add the current stint
            If myCurrentStint IsNot Nothing AndAlso (Not myListOfCompletedStints.Contains(myCurrentStint)) AndAlso (myCurrentStint.EndTime > myCurrentStint.StartTime) Then
                Dim aDriverID As String = myCurrentStint.DriverID
                Dim aStintLength = GetCorrectedEndOfStintForDrivingTime(myCurrentStint.EndTime, aDrivingTimeOptions, sessionLength) - myCurrentStint.StartTime
                Dim aStintLengthMinusRed = aStintLength - GetRedTimeForStint(myCurrentStint)
                Dim currentTime As Double
                If driverDrivetimes.TryGetValue(aDriverID, currentTime) Then
                    driverDrivetimes.Remove(aDriverID)
                Else
                    currentTime = 0
                End If
                currentTime += aStintLengthMinusRed

                driverDrivetimes.Add(aDriverID, currentTime)

                If (aCurrentElapsedTime - myCurrentStint.EndTime) < 21600 Then '6 hours
                    If (aCurrentElapsedTime - myCurrentStint.StartTime) < 21600 Then 'Stint ended within the last 6 hours
                        If driverRedtimes.TryGetValue(aDriverID, currentTime) Then
                            driverRedtimes.Remove(aDriverID)
                        Else
                            currentTime = 0
                        End If
                        currentTime += aStintLength
                        driverRedtimes.Add(aDriverID, currentTime)
                    Else
                        'Stint started more than 6 hours ago
                        aStintLength = GetCorrectedEndOfStintForDrivingTime(myCurrentStint.EndTime, aDrivingTimeOptions, sessionLength) - aCurrentElapsedTime + 21600
                        If aStintLength < 0 Then aStintLength = 0
                        If driverRedtimes.TryGetValue(aDriverID, currentTime) Then
                            driverRedtimes.Remove(aDriverID)
                        Else
                            currentTime = 0
                        End If
                        currentTime += aStintLength
                        driverRedtimes.Add(aDriverID, currentTime)
                    End If
                End If
            End If
        End If

        'Assign to the data item
        For Each aDriverData As DriverDataItem In myListOfDrivers
            ' A driver with no stints gets zero for both totals, because TryGetValue fails and the
            ' value is reset to 0.
            Dim currentDriverTime As Double = 0
            Dim currentRedDriverTime As Double = 0
            If Not driverDrivetimes.TryGetValue(aDriverData.DriverID, currentDriverTime) Then
                currentDriverTime = 0
            End If
            If Not driverRedtimes.TryGetValue(aDriverData.DriverID, currentRedDriverTime) Then
                currentRedDriverTime = 0
            End If
            ' This must run before the calls below, which read CorrectedDrivingTime, presumably
            ' set from these totals.
            aDriverData.RefreshDrivingTime(currentDriverTime, currentRedDriverTime)
            ' The helpers receive the completed stints plus the current stint, which is appended
            ' only when no completed stint has the same StintID.
            Dim aListOfStints As New List(Of IStint)
            aListOfStints.AddRange(myListOfCompletedStints)
            If Not aListOfStints.Any(Function(x) CType(x, Stint).StintID = myCurrentStint.StintID) Then
                aListOfStints.Add(myCurrentStint)
            End If
            ' All three limits use the car's ElapsedTime and whether the car is currently in the
            ' pits, plus the driver's corrected and maximum driving times.
            aDriverData.TimeUntilViolate4in6DrivingTime = DrivingTimeCalculations.Calculate4In6DrivingTime(aListOfStints, aDriverData.DriverID, aDriverData.CorrectedDrivingTime, aDriverData.MaxDrivingTime, Me.ElapsedTime, myCurrentStatus = eCarStatus.CAR_IN_PITS, sessionLength)
            aDriverData.TimeToGetBackInCarForFourHourStint = DrivingTimeCalculations.GetNextTimeDriverCanGetInCarFor4Hours(aListOfStints, aDriverData.DriverID, aDriverData.CorrectedDrivingTime, aDriverData.MaxDrivingTime, Me.ElapsedTime, myCurrentStatus = eCarStatus.CAR_IN_PITS, sessionLength)
            aDriverData.ElapsedTimeCanFinishRaceWithNoDriverChange = DrivingTimeCalculations.TimeDriverCanGoInCarAndFinishRace(aListOfStints, aDriverData.DriverID, aDriverData.CorrectedDrivingTime, aDriverData.MaxDrivingTime, Me.ElapsedTime, myCurrentStatus = eCarStatus.CAR_IN_PITS, sessionLength)
        Next

        ' Rest times and the driver messages follow only after every driver's totals are set;
        ' Guid.Empty means no specific target control.
        UpdateRestTimes()
        SubmitDriverUIUpdateMessages(Guid.Empty)
    End Sub

    ''' <summary>
    ''' Reassigns the stint with the given ID to aDriverID and marks it as overridden. If that stint
    ''' is the current one, the car-level override flag and current driver change as well. If no
    ''' stint matches, oldDriverID stays empty and only the rebuild below takes place.
    ''' </summary>
    Public Sub HandleDriverOverrideUIUpdateMessage(aStintID As Guid, aDriverID As String, drivingTimeSessionLength As Double, ByVal anAllowFirstLapAsBest As Boolean)
        Dim oldDriverID As String = ""
        If myCurrentStint.StintID = aStintID Then
            oldDriverID = myCurrentStint.DriverID
            myCurrentStint.DriverID = aDriverID
            myCurrentStint.DriverOverridden = True
            myDriverOverridden = True
            UpdateCurrentDriver(aDriverID)
        Else
            For Each aStint As Stint In myListOfCompletedStints
                If aStint.StintID = aStintID Then
                    oldDriverID = aStint.DriverID
                    aStint.DriverID = aDriverID
                    aStint.DriverOverridden = True
                End If
            Next
        End If

        'First clear all the drivers as we may have invalidated the best lap of a driver while another driver now has a better time
        For Each aDriver As DriverDataItem In myListOfDrivers
            Dim aActivated As Boolean = aDriver.IsActivated
            aDriver.ResetDriver()
            aDriver.IsActivated = aActivated
        Next


        ' Bests are rebuilt by replaying the laps of every completed stint and then the current
        ' stint, so each lap now counts for whichever driver owns its stint.
        For Each aStint As Stint In myListOfCompletedStints
            UpdateDriversBestFromStint(aStint, anAllowFirstLapAsBest)
        Next

        UpdateDriversBestFromStint(myCurrentStint, anAllowFirstLapAsBest)

        'RefreshData
        RefreshAllDriveTimeCalculations(myStartFinishElapsedTime, New DrivingTimeCalculationSettingsContainer, drivingTimeSessionLength)

        ' Finds the fastest driver. The strict < gives a tie to the earlier driver in the list,
        ' and if no driver has a best lap, the ID stays empty.
        Dim aCurrentBestLap As Double = Double.MaxValue
        Dim aCurrentDriverIDForBestLap As String = ""
        For Each aDriver As DriverDataItem In myListOfDrivers
            ' Only the new and the old owner of the stint get a refreshed driver message, since
            ' their totals are the ones that moved.
            If aDriver.DriverID = aDriverID OrElse aDriver.DriverID = oldDriverID Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(aDriver.GetDriverUIUpdateMessage(myCarID, Nothing))
            End If
            If aDriver.BestLap < aCurrentBestLap Then
                aCurrentBestLap = aDriver.BestLap
                aCurrentDriverIDForBestLap = aDriver.DriverID
            End If
        Next

        ' The car-level best lap is re-attributed to whichever driver now holds the fastest lap.
        If myBestLap IsNot Nothing Then
            myBestLap.SetBestByDriver(aCurrentDriverIDForBestLap)
        End If

        ' Stint messages are resent because the owner of a stint has changed.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(GetStintUIUpdateMessages2(Guid.Empty).ToArray)
    End Sub

    ''' <summary>
    ''' Finds the stint's driver by DriverID; a stint whose driver is not in the list contributes
    ''' nothing. Each entry in AllLaps is passed to HandleBestLap as elements 1, 0 (converted to
    ''' Integer) and 2, together with the stint ID and the latched lap power mode.
    ''' </summary>
    Private Sub UpdateDriversBestFromStint(stint As Stint, anAllowFirstLapAsBest As Boolean)
        Dim aDriver As DriverDataItem = myListOfDrivers.FirstOrDefault(Function(x) x.DriverID = stint.DriverID)

        If aDriver IsNot Nothing Then
            For Each aLap In stint.AllLaps
                aDriver.HandleBestLap(aLap(1), CInt(aLap(0)), aLap(2), aDriver.DriverID, Guid.Empty, stint.StintID, anAllowFirstLapAsBest, New BestLapExtraInfo(myLatchedLapPowerMode))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stores the new sector lists before anything reads them: the rolling-lap tracker, each driver
    ''' and the current stint all size themselves from these lists. Each sector then initialises its
    ''' best-X average managers with this car and session.
    ''' </summary>
    Public Sub UpdateTrackSectorLists(aSectorInfoList As List(Of SectorTimeInfo), aNonTrackSectorInfoList As List(Of SectorTimeInfo), aCurrentSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer, aTrackMapDefinitionContainer As TrackMapDefinitionContainer, aTrackDefinition As TrackDefinition)
        myTrackDefinition = aTrackDefinition
        mySectorInfoList = aSectorInfoList
        myNonTrackSectorInfoList = aNonTrackSectorInfoList
        myBestRollingLap.SetNumberOfSectors(mySectorInfoList)
        For Each aDriver As DriverDataItem In myListOfDrivers
            aDriver.UpdateTrackInfo(mySectorInfoList, myNonTrackSectorInfoList)
        Next
        myCurrentStint.UpdateTrackInfo(mySectorInfoList, myNonTrackSectorInfoList)
        For i = 0 To mySectorInfoList.Count - 1
            mySectorInfoList(i).InitializeBestXAverageManagers(aStatsSettingsContainer, myCarID, aCurrentSessionID, myDbInbox, myUIUpdateMessageManager)

        Next
        For i = 0 To myNonTrackSectorInfoList.Count - 1
            myNonTrackSectorInfoList(i).InitializeBestXAverageManagers(aStatsSettingsContainer, myCarID, aCurrentSessionID, myDbInbox, myUIUpdateMessageManager)
        Next
        ' This call must come last, because it reads mySectorInfoList, which is assigned above.
        UpdateTrackMapDefinitionContainer(aTrackMapDefinitionContainer)
    End Sub

    ''' <summary>
    ''' Installs the speed-trap list on every driver, then initialises each trap's best-X average
    ''' managers for this car and session.
    ''' </summary>
    Public Sub UpdateSpeedTrapLists(aSpeedTrapList As List(Of SpeedTrapResultsInfo), aStatsSettingsContainer As StatisticsSettingsContainer, aCurrentSessionID As Guid)
        mySpeedTrapList = aSpeedTrapList
        For Each aDriver As DriverDataItem In myListOfDrivers
            aDriver.UpdateSpeedTrapList(mySpeedTrapList)
        Next
        For Each aSpeedTrap As SpeedTrapResultsInfo In mySpeedTrapList

            aSpeedTrap.InitializeBestXAverageManagers(aStatsSettingsContainer, myCarID, aCurrentSessionID, myDbInbox, myUIUpdateMessageManager, False, False)

        Next

    End Sub

    Public Sub UpdateNLSPitStopTimesDefinition(aNLSPitStopTimesDefinition As NLSPitStopTimesDefinition)
        myNLSPitStopTimesDefinition = aNLSPitStopTimesDefinition
        ' The definition is stored here and also forwarded to the race-finish estimation, so both
        ' read the same pit-stop times.
        myRaceFinishEstimationCalculations.UpdateNLSPitStopTimesDefinition(myNLSPitStopTimesDefinition)
    End Sub

    ''' <summary>
    ''' Sets each sector's default average from the track map's expected times. The loop stops at
    ''' the shorter of the two lists, so extra sectors on either side are left alone. Nothing
    ''' happens for a Nothing container.
    ''' </summary>
    Public Sub UpdateTrackMapDefinitionContainer(aTrackMapDefinitionContainer As TrackMapDefinitionContainer)
        If aTrackMapDefinitionContainer IsNot Nothing Then
            For i = 0 To Math.Min(aTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP.Count - 1, mySectorInfoList.Count - 1)
                ' Lookup order is the current category ID, then the "All" entry, then 20.0.
                ' Example: if sector 2 has only "All" = 31.5, the default average becomes 31.5.
                Dim defaultAverage = 20.0
                If Not aTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP(i).ExpectedTime.TryGetValue(myCurrentCategoryID, defaultAverage) Then
                    Dim defaultAll = 20.0
                    If Not aTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP(i).ExpectedTime.TryGetValue("All", defaultAll) Then defaultAll = 20.0
                    defaultAverage = defaultAll
                End If
                mySectorInfoList(i).UpdateDefaultAverage(defaultAverage)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Passes the flag on to every track sector; non-track sectors are not touched.
    ''' </summary>
    Public Sub UpdateDefaultMapAverageForExtrapolation(useDefaultAverage As Boolean)
        For i = 0 To mySectorInfoList.Count - 1
            mySectorInfoList(i).UpdateDefaultMapAverageForExtrapolation(useDefaultAverage)
        Next
    End Sub

    ''' <summary>
    ''' Convenience overload that always sends the UI update.
    ''' </summary>
    Public Sub UpdateCurrentCategoryInformation(anID As String, aDescription As String)
        UpdateCurrentCategoryInformation(anID, aDescription, True)
    End Sub

    Public Sub UpdateCurrentCategoryInformation(anID As String, aDescription As String, aDispatchMessage As Boolean)
        myCurrentCategoryID = anID
        myCategoryDesc = aDescription
        If aDispatchMessage Then
            ' Passing False lets a caller change the category silently, for example during setup.
            ' Otherwise a full car message is queued carrying the new category along with the
            ' car's display settings.
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New CarUIUpdateMessage(myCarID, Guid.Empty, myCurrentCategoryID, CarColor, CarUIUpdateMessage.MessageType.OnlyUpdate, OriginalTeamName, OriginalCarMake, myTyreManufacturerName, IsCustomCategory, myUIControlID, CarReportName, LineStyle, LineWidth, myMarkerStyle, myMarkerSize, myMarkerColour))
        End If
    End Sub

    ''' <summary>
    ''' Stores the new status and at once publishes it together with the car's current elapsed time
    ''' and time of day.
    ''' </summary>
    Public Sub HandleCarStatusUpdate(message As CarStatusUpdateMessage)
        myCurrentStatus = message.CarStatus
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New CarStatusUIUpdateMessage(myCarID, Guid.Empty, myCurrentStatus, Me.ElapsedTime, Me.myCurrentTimeOfDay))
    End Sub

    Public Property LastLapUIUpdateMessage As LapUIUpdateMessage

    ''' <summary>
    ''' Reports a message as a repeat only when both SessionTime and LapTime exactly equal those of
    ''' the previous non-repeat message. Only the last pair is kept, so a duplicate that arrives
    ''' after a different message is not caught.
    ''' </summary>
    Public Function CheckIfRepeatBasicTimeCrossingMessage(message As GalveZa.Core.Definitions.Communication.Messages.BasicTimeCrossingMessage) As Boolean

        Dim repeat As Boolean = False

        If message.SessionTime = myLastElapsedTime_BasicTimeCrossingMessage And message.LapTime = myLastLapTime_BasicTimeCrossingMessage Then
            repeat = True
        Else
            myLastElapsedTime_BasicTimeCrossingMessage = message.SessionTime
            myLastLapTime_BasicTimeCrossingMessage = message.LapTime
        End If

        Return repeat

    End Function

    ''' <summary>
    ''' Handles a line crossing that carries only an elapsed time. A car in YELLOWS_OFF returns to
    ''' NORMAL at the line. The status message sends −1 where a time of day would go.
    ''' </summary>
    Public Sub HandleEndOfLap_ElapsedTimeOnly(ByVal elapsedTime As Double, ByVal anAllowUIMessages As Boolean)
        myIsStartFinishReceived = True

        If myCurrentStatus = eCarStatus.YELLOWS_OFF Then
            myCurrentStatus = eCarStatus.NORMAL
        End If

        If anAllowUIMessages Then
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New CarStatusUIUpdateMessage(myCarID, Guid.Empty, myCurrentStatus, elapsedTime, -1))
        End If

        ' The three start/finish times are shifted oldest first, so no value is overwritten before
        ' it moves. Example: 100, 200, 300 followed by a crossing at 400 gives 200, 300, 400.
        myDoublePreviousStartFinishElapsedTime = myPreviousStartFinishElapsedTime
        myPreviousStartFinishElapsedTime = myStartFinishElapsedTime
        myStartFinishElapsedTime = elapsedTime
        myCurrentElapsedTime = elapsedTime

        ' Per-lap sector state is cleared only after the start/finish times have been recorded for
        ' the new lap.
        ResetSectorVariables()

    End Sub


End Class
