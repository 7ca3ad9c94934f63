' Keeps per-car scoreboard data in step with incoming events. It pushes a session ID to the
' fastest-lap trackers and the cars, and builds UI messages for the current overall, rolling,
' sector, non-track sector and speed-trap bests. It also activates cars with their category and
' drivers, and routes telemetry, status, penalty and position messages to the matching
' CarDataItem. Most handlers find a car by CarID in myListOfCars with FirstOrDefault and quietly
' ignore unknown cars, while activation, session-ID and driver routines walk myListOfAllCars.
' Database insert messages held by cars are gathered or discarded here, and GPS points are queued
' to the shared database memory.
Imports System.Configuration
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports GalveZa.Core.Definitions.Communication.Messages

Partial Public Class DataScoreboard


    ''' <summary>
    ''' Rekeys the overall best lap with the session alone, each category's class best with the
    ''' session plus its CategoryID, and every car with the session string. The column-name array
    ''' and the value array are paired by index, so both must keep the same length and order.
    ''' </summary>
    Public Sub UpdateSessionID(aSessionID As Guid)

        OverallFastestLap.UpdateSubjectIDAndColumn(New String() {"LapTable.SessionID"}, New String() {aSessionID.ToString()})

        For Each aCategory As CategoryCorrelationItem In CategoryList

            ' For a category whose CategoryID is "GT3", the pairs become LapTable.SessionID with
            ' the session GUID text and CompetitorTable.CategoryID with "GT3".
            aCategory.ClassBestLap.UpdateSubjectIDAndColumn(New String() {"LapTable.SessionID", "CompetitorTable.CategoryID"},
                                                            New String() {aSessionID.ToString(), aCategory.CategoryID})
        Next
        ' myListOfAllCars is used, so cars that are not in myListOfCars also receive the new
        ' session ID.
        For Each loc_CarDataItem As CarDataItem In myListOfAllCars
            loc_CarDataItem.UpdateSessionID(aSessionID.ToString())
        Next
    End Sub

    ''' <summary>
    ''' Builds the bests snapshot for this control's ControlID and enqueues each message to both UI
    ''' queues in the order the list holds them.
    ''' </summary>
    Public Sub CreateBestsUIMessages(aUIUpdateManager As UIUpdateMessageManager, aControl As IUIUpdateControl)

        Dim msgList As List(Of BaseUIUpdateMessage) = GetBestsUIMessages(aControl.ControlID)

        For Each msg As BaseUIUpdateMessage In msgList
            aUIUpdateManager.EnqueueMessageToBothQueues(msg)
        Next

    End Sub

    ''' <summary>
    ''' A message is added only when the best's holder matches a car in myListOfCars and its time is
    ''' not Double.MaxValue, which marks a best that has not been set. Output is grouped: lap bests
    ''' per car, then track sectors, then non-track sectors, then speed traps. Cars in
    ''' myListOfAllCars but not in myListOfCars never produce a message.
    ''' </summary>
    Public Function GetBestsUIMessages(anID As Guid) As List(Of BaseUIUpdateMessage)

        Dim result As New List(Of BaseUIUpdateMessage)()


        'Car specific bests - overall fastest, class fastest, driver fastest
        ' lap, sectors, speed trap
        For Each loc_CarDataItem As CarDataItem In myListOfCars

            'Overall fastest lap
            If loc_CarDataItem.CarID = OverallFastestLap.BestLapBy AndAlso
           OverallFastestLap.BestTime <> Double.MaxValue Then

                ' Carries the car's current category, its fastest driver and the lap, stint,
                ' elapsed time and sector details of the overall best.
                result.Add(New BestLapUIUpdateMessage(anID, loc_CarDataItem.CarID, loc_CarDataItem.CurrentCategoryID, OverallFastestLap.BestTime, Definitions.Enums.eBestType.CarOverallFastest, loc_CarDataItem.GetFastestDriver(), OverallFastestLap.BestLapIn, OverallFastestLap.BestLapElapsedTime, OverallFastestLap.BestLapID, OverallFastestLap.BestLapStintID, OverallFastestLap.GetBestLapBestSectorsInformation()))

            End If

            ' The rolling lap message takes its car ID from myBestRollingLap.BestLapBy and is
            ' tagged OverallFastest, not CarOverallFastest like the other bests here.
            If loc_CarDataItem.CarID = myBestRollingLap.BestLapBy AndAlso
                    myBestRollingLap.BestTime <> Double.MaxValue Then

                result.Add(New BestRollingLapUIUpdateMessage(myBestRollingLap.BestLapBy, anID, myBestRollingLap.BestTime, Definitions.Enums.eBestType.OverallFastest, loc_CarDataItem.GetDriverForBestRollingLap(), loc_CarDataItem.GetSectorsForBestRollingLap()))

            End If


        Next

        ' loc_Count is the inclusive upper bound of the For loops. When a list is empty it is -1,
        ' so that loop body never runs.
        Dim loc_Count, loc_I As Integer

        loc_Count = bestSectors.Count - 1

        For loc_I = 0 To loc_Count

            ' get best lap sector
            Dim loc_SectorTimeInfo As SectorTimeInfo = bestSectors(loc_I)

            For Each loc_CarDataItem As CarDataItem In myListOfCars


                ' If the car id equals the best lap car id
                If loc_CarDataItem.CarID = loc_SectorTimeInfo.BestTime.BestLapBy AndAlso
                   loc_SectorTimeInfo.BestTime.BestTime <> Double.MaxValue Then


                    ' loc_I serves both as the sector number and as the index for the car's
                    ' fastest driver in that sector. The Double array holds fixed 0.0 and MaxValue
                    ' entries, with the car's theoretical best lap at index 3 and the overall
                    ' theoretical best at index 5.
                    result.Add(New BestSectorUIUpdateMessage(anID, loc_SectorTimeInfo.BestTime.BestLapBy, loc_CarDataItem.CurrentCategoryID, loc_SectorTimeInfo.SectorName, loc_I, loc_SectorTimeInfo.BestTime.BestTime, Definitions.Enums.eBestType.CarOverallFastest, loc_CarDataItem.GetFastestDriver_Sector(loc_I), loc_SectorTimeInfo.BestTime.BestLapIn, Definitions.Enums.eSectorTypes.Track, New Double() {0.0, Double.MaxValue, Double.MaxValue, loc_CarDataItem.TheoreticalBestLap, Double.MaxValue, myTheoreticalBest}, loc_SectorTimeInfo.BestTime.BestLapStintID))

                    'Check whether speed is a top speed sector or not

                    If loc_SectorTimeInfo.TopSpeedSector Then
                        ' Only sectors flagged TopSpeedSector add a speed message. Its index comes
                        ' from SectorTimeInfo.GetTopSpeedIndex, looked up by this sector's name,
                        ' not from loc_I.
                        result.Add(New BestSpeedTrapUIUpdateMessage(anID, loc_SectorTimeInfo.BestTime.BestLapBy, loc_CarDataItem.CurrentCategoryID, loc_SectorTimeInfo.BestTime.BestLapIn, loc_SectorTimeInfo.BestSpeed, SectorTimeInfo.GetTopSpeedIndex(bestSectors, bestSectors(loc_I).SectorName), bestSectors(loc_I).TopSpeedSectorName, loc_CarDataItem.GetFastestDriver_Sector(loc_I), Definitions.Enums.eBestType.CarOverallFastest, loc_SectorTimeInfo.BestTime.BestLapStintID))
                    End If
                End If


            Next
        Next


        ' Non-track sectors have their own index range starting at 0, so a non-track index can
        ' repeat a track sector index.
        loc_Count = myBestNonTrackSectors.Count - 1

        For loc_I = 0 To loc_Count

            ' get best lap sector
            Dim loc_SectorTimeInfo As SectorTimeInfo = myBestNonTrackSectors(loc_I)

            For Each loc_CarDataItem As CarDataItem In myListOfCars

                ' If the car id equals the best lap car id
                If loc_CarDataItem.CarID = loc_SectorTimeInfo.BestTime.BestLapBy AndAlso
                   loc_SectorTimeInfo.BestTime.BestTime <> Double.MaxValue Then


                    ' Tagged NonTrack with an empty Double array, and the driver comes from
                    ' GetFastestDriver_NonTrackSector for the same loc_I.
                    result.Add(New BestSectorUIUpdateMessage(anID, loc_SectorTimeInfo.BestTime.BestLapBy, loc_CarDataItem.CurrentCategoryID, loc_SectorTimeInfo.SectorName, loc_I, loc_SectorTimeInfo.BestTime.BestTime, Definitions.Enums.eBestType.CarOverallFastest, loc_CarDataItem.GetFastestDriver_NonTrackSector(loc_I), loc_SectorTimeInfo.BestTime.BestLapIn, Definitions.Enums.eSectorTypes.NonTrack, New Double() {}, loc_SectorTimeInfo.BestTime.BestLapStintID))
                End If

            Next
        Next


        ' speed traps
        loc_Count = myBestSpeedTraps.Count - 1
        For loc_I = 0 To loc_Count

            Dim loc_SpeedTrapInfo As SpeedTrapResultsInfo = myBestSpeedTraps(loc_I)

            For Each aCar As CarDataItem In myListOfCars

                ' If the car id equals the best lap car id
                If aCar.CarID = loc_SpeedTrapInfo.BestSpeed.BestLapBy AndAlso
                   loc_SpeedTrapInfo.BestSpeed.BestTime <> Double.MaxValue Then
                    ' BestSpeed.BestTime supplies the speed value here, and Double.MaxValue in it
                    ' likewise means no speed has been recorded. loc_I is the speed-trap index.
                    result.Add(New BestSpeedTrapUIUpdateMessage(anID, aCar.CarID, aCar.CurrentCategoryID, loc_SpeedTrapInfo.BestSpeed.BestLapIn, loc_SpeedTrapInfo.BestSpeed.BestTime, loc_I, loc_SpeedTrapInfo.SpeedTrapName, aCar.GetFastestDriver_SpeedTrap(loc_I), Definitions.Enums.eBestType.CarOverallFastest, loc_SpeedTrapInfo.BestSpeed.BestLapStintID))
                End If


            Next
        Next

        Return result

    End Function


    ''' <summary>
    ''' Stops at the first car in myListOfAllCars with the given CarID. If none matches, nothing
    ''' happens.
    ''' </summary>
    Public Sub ActivateCarAndDrivers(aCarDriverActivateItem As CarDriverActivateItem)

        For Each car As CarDataItem In myListOfAllCars
            If car.CarID = aCarDriverActivateItem.CarID Then
                If Not String.IsNullOrEmpty(aCarDriverActivateItem.CarMake) Then
                    ' The make is applied only when it is non-empty and differs from this fixed
                    ' marker string.
                    If aCarDriverActivateItem.CarMake <> "%^&*&^%" Then
                        car.UpdateOriginalCarMake(aCarDriverActivateItem.CarMake)
                    End If
                End If
                ' The car is added to the lists before any category or driver work.
                AddCarToLists(car)

                For Each cat As CategoryCorrelationItem In CategoryList
                    ' A custom-category car, or a message whose ClassID is "Unknown", keeps the
                    ' car's current category. Otherwise the car takes the message's ClassID and
                    ' that category's description. If no category matches, the car joins none, but
                    ' its drivers are still activated.
                    If car.IsCustomCategory OrElse aCarDriverActivateItem.ClassID = "Unknown" Then
                        If cat.CategoryID = car.CurrentCategoryID Then
                            cat.AddCarToCategory(car)
                            Exit For
                        End If
                    Else
                        If cat.CategoryID = aCarDriverActivateItem.ClassID Then
                            car.UpdateCurrentCategoryInformation(cat.CategoryID, cat.CategoryDescription)
                            cat.AddCarToCategory(car)
                            Exit For
                        End If
                    End If
                Next

                ' Each driver ID in the message is activated on this car, in list order.
                For Each driverId As String In aCarDriverActivateItem.ListOfDriverIDs
                    car.ActivateDriver(driverId)
                Next
                Exit For
            End If
        Next

    End Sub


    ''' <summary>
    ''' Only cars in myListOfCars are cleared.
    ''' </summary>
    Public Sub ClearAllDataBaseTimingMessagesFromAllCars()

        For Each aCar As CarDataItem In myListOfCars
            aCar.ClearAllDBInsertMessages()
        Next

    End Sub

    ''' <summary>
    ''' In recovery mode every car's pending insert messages are dropped and Nothing is returned, so
    ''' callers must handle Nothing rather than an empty list.
    ''' </summary>
    Public Function GetAllDataBaseTimingMessagesFromAllCars(anIsRecoveryMode As Boolean) As List(Of DB_AbstractInsertionMessage)

        If anIsRecoveryMode Then
            For Each aCar As CarDataItem In myListOfCars
                aCar.ClearAllDBInsertMessages()
            Next
            Return Nothing
        Else
            Dim loc_AllInsertionMessages As New List(Of DB_AbstractInsertionMessage)()
            For Each aCar As CarDataItem In myListOfCars
                ' Messages are concatenated car by car, in myListOfCars order.
                loc_AllInsertionMessages.AddRange(aCar.GetAllDBInsertMessages())
            Next

            Return loc_AllInsertionMessages

        End If

    End Function

    ''' <summary>
    ''' Runs once recovery ends: it requests the remaining-time estimate first, then resets the
    ''' X-percent best calculations.
    ''' </summary>
    Public Sub HandleRecoverFinished()

        RequestUpdateEstimatedTimeRemainingCalculation()

        ResetXPercentBestCalculations()

    End Sub

    ''' <summary>
    ''' Searches for the car id in the list of all the cars
    ''' then adds then driver data item to that car.
    ''' </summary>
    ''' <param name="aCarID">ID of the car that the driver data item is for</param>
    ''' <param name="aDriver">Driver data item to add to the car</param>
    ''' <remarks></remarks>
    Public Sub AddDriverToCar(aCarID As String, aDriver As DriverDataItem)

        ' There is no Exit For, so every car with this ID gets the same DriverDataItem appended.
        ' Nothing checks whether the driver is already listed.
        For Each loc_Car As CarDataItem In myListOfAllCars
            If loc_Car.CarID = aCarID Then
                loc_Car.ListOfDrivers.Add(aDriver)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses myCategoryCorrelationList and stops at the first category matching the car's current
    ''' category. An unmatched category leaves the car in none.
    ''' </summary>
    Private Sub AddCarToCategory(aCar As CarDataItem)

        For Each loc_CategoryCorrelationItem As CategoryCorrelationItem In myCategoryCorrelationList
            If loc_CategoryCorrelationItem.CategoryID = aCar.CurrentCategoryID Then
                loc_CategoryCorrelationItem.AddCarToCategory(aCar)
                Return
            End If
        Next

    End Sub

    ''' <summary>
    ''' Unlike AddCarToCategory, it keeps scanning and removes the car from every category whose ID
    ''' matches its current one.
    ''' </summary>
    Private Sub RemoveCarFromCategory(aCar As CarDataItem)

        Dim loc_IsCarFound As Boolean = False
        For Each loc_CategoryCorrelationItem As CategoryCorrelationItem In myCategoryCorrelationList

            If loc_CategoryCorrelationItem.CategoryID = aCar.CurrentCategoryID Then
                loc_CategoryCorrelationItem.RemoveCarFromCategory(aCar)
                loc_IsCarFound = True
            End If

        Next

    End Sub

    ''' <summary>
    ''' Copies only these two settings into the existing container, so every car keeps sharing the
    ''' same container instance. Each car in ListOfCars is then recalculated with the session length
    ''' converted to Double.
    ''' </summary>
    Public Sub UpdateDrivingTimeCalculationSettingsContainer(aDrivingTimeCalculationSettingsContainer As DrivingTimeCalculationSettingsContainer)

        myDrivingTimeCalculationSettingsContainer.GTWCEPitStopRules = aDrivingTimeCalculationSettingsContainer.GTWCEPitStopRules
        myDrivingTimeCalculationSettingsContainer.DrivingTimeStopsAtSessionDuration = aDrivingTimeCalculationSettingsContainer.DrivingTimeStopsAtSessionDuration

        For Each loc_CarDataItem As CarDataItem In ListOfCars

            loc_CarDataItem.UpdateDrivingTimeCalculationsOnly(myDrivingTimeCalculationSettingsContainer, CDbl(GetSessionLengthForDriveTimeCalculations()))

        Next

    End Sub


    Public Sub RemoveCarFromListOfAllCars(aCar As CarDataItem)

        myListOfAllCars.Remove(aCar)

    End Sub

    Public Function FindFromListOfAllCars(aCarID As String) As CarDataItem

        ' Returns Nothing when no car in myListOfAllCars has this ID.
        Return myListOfAllCars.FirstOrDefault(Function(x) x.CarID = aCarID)

    End Function

    Public Function FindFromListOfAllSafetyCars(aCarID As String) As CarDataItem

        ' Searches only the safety car list and returns Nothing on no match.
        Return listOfSafetyCars.FirstOrDefault(Function(x) x.CarID = aCarID)

    End Function

    Public Sub HandleCarStatusMessage(aMessage As Definitions.Communication.Implementation.Messages.CarStatusUpdateMessage)

        Dim aCar = myListOfCars.FirstOrDefault(Function(x) x.CarID = aMessage.CarID)

        If aCar IsNot Nothing Then
            aCar.HandleCarStatusUpdate(aMessage)
        End If

    End Sub

    Public Sub RefreshAllDriveTimeCalculations()

    End Sub

    ''' <summary>
    ''' GPS points for cars not in myListOfCars are ignored entirely, including their database
    ''' storage.
    ''' </summary>
    Public Sub HandleCarGpsPointMessage(aMessage As Definitions.Communication.Messages.CarGpsPointMessage)

        ' find car
        Dim aCar = myListOfCars.FirstOrDefault(Function(x) x.CarID = aMessage.CarID)

        If aCar IsNot Nothing Then

            If aMessage.OtherData IsNot Nothing Then
                ' add the energy data to the register, only fuel currently
                For Each aItem In New String() {"EnergyRemaining", "EnergyRefillRate"}
                    If aMessage.OtherData.ContainsKey(aItem) Then
                        aCar.TelemetryRegister(aItem) = aMessage.OtherData(aItem).Value
                    End If
                Next

                ' If we are starting a new stint, assign the fuel level at stint start
                If aMessage.OtherData.ContainsKey("EnergyRemaining") Then
                    ' Called on every point that carries EnergyRemaining. The car method decides
                    ' whether a stint start is being captured.
                    aCar.TryCaptureEnergyAtStintStart(aMessage.OtherData("EnergyRemaining").Value)
                End If

            End If

            ' Gps points can in theory be sent from the db, if we don't want to store it again
            If aMessage.StorePointInDatabase = True Then

                ' Each stored point gets a fresh GUID. The lap ID is the car's current lap when
                ' LinkToLap is set, otherwise the text of Guid.Empty.
                myDatabaseSharedMem.AddInsertMessageToQueue(New DB_CarGpsPointMessage(Guid.NewGuid(), aCar.CarID, mySessionInfo.CurrentSessionIdString,
                                                                                      If(Not aMessage.LinkToLap, Guid.Empty.ToString(), aCar.CurrentLapID.ToString()),
                                                                                      aMessage.ReceiveTime, aMessage.Latitude, aMessage.Longitude,
                                                                                      aMessage.Speed, aMessage.GPSType, aMessage.Validity, aMessage.OtherData))

            End If
        End If

    End Sub

    Public Sub HandleBulkCarGpsPointMessage(aMessage As Definitions.Communication.Implementation.Messages.BulkCarGpsPointMessage)

        ' The null-conditional skips a missing bulk message or a missing point list, and null
        ' entries are skipped individually.
        If aMessage?.GpsPoints IsNot Nothing Then
            For Each point In aMessage.GpsPoints
                If point IsNot Nothing Then
                    ' Every point takes the bulk message's ReceiveTime and then goes through the
                    ' single-point handler, so the same lookup and storage rules apply.
                    Dim gpsMessage = New Definitions.Communication.Messages.CarGpsPointMessage(aMessage.ReceiveTime, point.CarID, point.Latitude, point.Longitude, point.Speed, point.StorePointInDatabase, point.IsSafetyCar, point.LinkToLap, point.Validity, point.OtherData)
                    HandleCarGpsPointMessage(gpsMessage)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a car not in myListOfCars. Otherwise returns the stint message the car
    ''' builds for the current session.
    ''' </summary>
    Public Function UpdateStintNumberForCar(aCarID As String, aStintNumber As Integer, aStartingLapNumber As Integer) As DB_StintMessage

        Dim aCar = myListOfCars.FirstOrDefault(Function(x) x.CarID = aCarID)

        If aCar Is Nothing Then
            Return Nothing
        End If

        Return aCar.UpdateStintNumberForCar(aStintNumber, mySessionInfo.CurrentSessionID, aStartingLapNumber)

    End Function

    Public Sub SetAllCarsToNotFinished(aSessionTime As Double, aTimeOfDay As Double)

        ' Only cars whose status is Finished are reset, using the given session time and time of
        ' day. Cars in every other status are left unchanged.
        For Each loc_CarDataItem As CarDataItem In myListOfAllCars
            If loc_CarDataItem.CurrentStatus = Definitions.Enums.eCarStatus.Finished Then
                loc_CarDataItem.SetCarToNotFinished(aSessionTime, aTimeOfDay)
            End If
        Next

    End Sub

    Public Sub HandleKilowattMessage(aMessage As KilowattMessage)

        Dim loc_CarDataItem As CarDataItem = myListOfCars.FirstOrDefault(Function(x) x.CarID = aMessage.CarID)

        If loc_CarDataItem IsNot Nothing Then
            loc_CarDataItem.HandleKilowattMessage(aMessage)
        End If

    End Sub


    Public Sub HandleAttackModeMessage(aMessage As AttackModeMessage)

        ' The corrected session time is read before the car lookup and passed to the car along
        ' with the message.
        Dim loc_CorrectedSessionTime As Double = mySessionInfo.GetCorrectedSessionTime()

        Dim loc_CarDataItem As CarDataItem = myListOfCars.FirstOrDefault(Function(x) x.CarID = aMessage.CarID)

        If loc_CarDataItem IsNot Nothing Then
            loc_CarDataItem.HandleAttackModeMessage(aMessage, loc_CorrectedSessionTime)
        End If

    End Sub

    Public Sub HandleJokerMessage(aMessage As JokerMessage)

        Dim loc_CarDataItem As CarDataItem = myListOfCars.FirstOrDefault(Function(x) x.CarID = aMessage.CarID)

        If loc_CarDataItem IsNot Nothing Then
            loc_CarDataItem.HandleJokerMessage(aMessage)
        End If

    End Sub

    Public Sub HandleTrackLimitsWarningMessage(aMessage As Definitions.Communication.Implementation.Messages.TrackLimitsWarningMessage, recoveryMode As Boolean)

        ' A reset message ignores CarID: it is passed to every car in myListOfCars, and the method
        ' returns without a single-car lookup.
        If aMessage.Reset = True Then
            ' Loop all cars after setting reset and handle messages

            For Each aCar In myListOfCars
                aCar.HandleTrackLimitsWarningMessage(aMessage, recoveryMode, mySessionInfo.CurrentSessionID.ToString())
            Next
            Return
        End If

        ' find car
        Dim loc_CarDataItem = myListOfCars.FirstOrDefault(Function(x) x.CarID = aMessage.CarID)


        If loc_CarDataItem IsNot Nothing Then
            Dim results = loc_CarDataItem.HandleTrackLimitsWarningMessage(aMessage, recoveryMode, mySessionInfo.CurrentSessionID.ToString())

            ' recalculate driving time info due to penalty being given
            If results IsNot Nothing Then
                ' Only a four-item result triggers a laptime update, with results(0) converted to
                ' Integer and results(1) passed alongside the car's lap count, last lap and
                ' elapsed time. Any other count or Nothing skips the update.
                If results.Count() = 4 Then

                    UpdateLaptimeResult(New LaptimeResultsUpdateMessage(aMessage.CarID, loc_CarDataItem.NumberOfLapsCompleted, loc_CarDataItem.LastLap, results(1), CInt(results(0)), loc_CarDataItem.StartFinishElapsedTime), True)

                End If
            End If

        End If
    End Sub

    Public Sub HandleDeletedLapMessage(aMessage As Definitions.Communication.Implementation.Messages.DeletedLapMessage)

        Dim loc_CarDataItem = myListOfCars.FirstOrDefault(Function(x) x.CarID = aMessage.CarID)

        If loc_CarDataItem IsNot Nothing Then
            Dim results = loc_CarDataItem.HandleDeletedLapMessage(aMessage, mySessionInfo.CurrentSessionID.ToString())

            ' A cancelled deletion, or a deletion on the car holding the overall best, forces the
            ' overall best to rewrite its database record.
            If aMessage.IsCancelled OrElse OverallFastestLap.BestLapBy = aMessage.CarID Then
                OverallFastestLap.ForceDatabaseUpdate()
            End If


            Dim loc_CategoryCorrelationItem = CategoryList.FirstOrDefault(Function(x) x.CategoryID = loc_CarDataItem.CurrentCategoryID)

            If loc_CategoryCorrelationItem IsNot Nothing Then
                ' The same rule applies to the class best of the car's current category. The step
                ' is skipped if that category is not in CategoryList.
                If aMessage.IsCancelled OrElse loc_CategoryCorrelationItem.ClassBestLap.BestLapBy = aMessage.CarID Then
                    loc_CategoryCorrelationItem.ClassBestLap.ForceDatabaseUpdate()
                End If
            End If


            If results IsNot Nothing Then
                If results.Count() = 4 Then

                    UpdateLaptimeResult(New LaptimeResultsUpdateMessage(aMessage.CarID, loc_CarDataItem.NumberOfLapsCompleted, loc_CarDataItem.LastLap, results(1), CInt(results(0)), loc_CarDataItem.StartFinishElapsedTime), True)

                End If
            End If


        End If

    End Sub

    Public Sub HandlePositionUpdateMessage(aMessage As Definitions.Communication.Implementation.Messages.PositionUpdateMessage)

        ' find car
        Dim aCar As CarDataItem = myListOfCars.FirstOrDefault(Function(x) x.CarID = aMessage.CarID)

        If aCar IsNot Nothing Then
            ' -1 means the message has no class position. Each supplied position updates the car
            ' and enqueues a leaderboard UI message that uses Guid.Empty and Integer.MaxValue.
            If aMessage.ClassPosition <> -1 Then
                aCar.UpdateClassPosition(aMessage.ClassPosition, mySessionInfo.CurrentSessionIdString)
                myUIUpdateManager.EnqueueMessageToBothQueues(New PositionUIUpdateMessage(aMessage.CarID, Guid.Empty, aCar.PositionInClass, PositionUIUpdateMessage.PositionType.Category, PositionUIUpdateMessage.PositionUpdateLocationEnum.Leaderboard, Integer.MaxValue))
            End If
            If aMessage.OverallPosition <> -1 Then
                aCar.UpdateOverallPosition(aMessage.OverallPosition, False, False, mySessionInfo.CurrentSessionIdString, aMessage.FixedPosition)
                myUIUpdateManager.EnqueueMessageToBothQueues(New PositionUIUpdateMessage(aMessage.CarID, Guid.Empty, aCar.Position, PositionUIUpdateMessage.PositionType.Overall, PositionUIUpdateMessage.PositionUpdateLocationEnum.Leaderboard, Integer.MaxValue))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the car's PreviousLapID, not its current lap, and Guid.Empty when the car is not in
    ''' myListOfCars.
    ''' </summary>
    Friend Function GetLapIdForCar(carID As String) As Guid
        Dim car = myListOfCars.FirstOrDefault(Function(x) x.CarID = carID)
        If car Is Nothing Then
            Return Guid.Empty
        Else
            Return car.PreviousLapID
        End If
    End Function

End Class
