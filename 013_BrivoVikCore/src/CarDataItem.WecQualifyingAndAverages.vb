' Computes WEC-style qualifying figures for a car and builds the UI update messages for its
' lap-time averages. The qualifying value is a lap-weighted average of the per-driver best-X
' averages in myListOfXBestLaptimesForDrivers, which is index-aligned with myListOfDrivers.
' CalculateProjectedWECQualiTime reuses CalculateWECQualiValues to fold a hypothetical lap into
' that figure, and the pole helpers derive the time still needed for pole. The car's three average
' managers, its sectors, non-track sectors, drivers, stints and speed traps are reported either by
' enqueueing to myUIUpdateMessageManager (UpdateAverageManagerUI) or by returning a list
' (GetUpdateMessagesForAllAverageManagers). UpdateNumberOfBestLapsToKeep pushes a new best-X size
' down to all of those same parts.
Option Strict On
Option Explicit On
Option Infer Off

Imports BrivoVik.Core.Definitions.DAL.New_Logged_Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.CS.Messages
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Cars
Imports BrivoVik.Core.Definitions.Cars.Models
Imports BrivoVik.Core.Definitions.DAL.Models
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.FlagHandling
Imports BrivoVik.Core.Definitions.Messages
Imports BrivoVik.Core.Definitions.Paths
Imports BrivoVik.Core.Definitions.Sessions


Partial Public Class CarDataItem
    Implements ISelectStatementReceiver


    ''' <summary>
    ''' Collects the best-X average and lap count of each driver not in aDriverIDsToIgnore, sorts
    ''' them with WECQualifyingItemSorter, and combines the leading entries into one lap-weighted
    ''' average. The outputs are anAverage (0 when no laps are counted) and aNumberOfItemsInCalc
    ''' (the total laps used). The third output, anIsValid, turns False if any combined entry has
    ''' fewer than mustStartWithLaptimeAsNumber laps.
    ''' </summary>
    Public Sub CalculateWECQualiValues(ByRef anAverage As Double, ByRef anIsValid As Boolean, ByVal aDriverIDsToIgnore As String(), ByRef aNumberOfItemsInCalc As Integer)
        Dim someInfo As New List(Of WECQualifyingCalculationItem)
        ' Number of entries combined when nobody is ignored; each ignored driver lowers it by one
        ' through the loop bound below.
        Dim mustStartWithFastestLaptimeAsNumber As Integer = 2
        ' Stays True unless a combined entry lacks laps, so it is also True when no entry is
        ' combined at all.
        Dim mustClimbToStartWith As Boolean = True
        Dim mustStartWithLaptimeAsNumber As Integer = 1

        REM sort array, set bool if necessary to clear
        Dim sum As Double = 0
        Dim totalNumberOfLaps As Integer = 0
        For i As Integer = 0 To myListOfXBestLaptimesForDrivers.Count - 1
            ' Drivers and best-X lists are paired by index, so a best-X list with no matching
            ' driver is skipped. Matching on DriverID means an ignored driver is dropped whatever
            ' its position.
            If i < myListOfDrivers.Count AndAlso Not aDriverIDsToIgnore.Contains(myListOfDrivers(i).DriverID) Then

                someInfo.Add(New WECQualifyingCalculationItem(myListOfXBestLaptimesForDrivers(i).NumberOfItemsInCalculation, myListOfXBestLaptimesForDrivers(i).Average))
            End If
        Next
        ' The loop below takes entries from the front, so the sorter's order decides which drivers
        ' are counted.
        someInfo.Sort(New WECQualifyingItemSorter)


        ' The upper bound is 1 minus the ignored count, clipped to the list. With nothing ignored,
        ' indices 0 and 1 are used; with one ID ignored, only index 0. With two or more ignored,
        ' the bound is negative, the loop does not run, and sum and laps stay 0.
        For i As Integer = 0 To Math.Min(mustStartWithFastestLaptimeAsNumber - 1 - aDriverIDsToIgnore.Count, someInfo.Count - 1)
            If someInfo(i).NumberOfLapsInAverage < mustStartWithLaptimeAsNumber Then
                mustClimbToStartWith = False
            End If

            ' Entries with no laps add nothing to the weighted sum, but they have already cleared
            ' the validity flag above.
            If someInfo(i).NumberOfLapsInAverage > 0 Then
                ' Weighting by lap count: 100.0 over 3 laps and 102.0 over 2 laps give (300 + 204)
                ' / 5 = 100.8, not the plain mean of 101.0.
                sum += (someInfo(i).Average * someInfo(i).NumberOfLapsInAverage)
                totalNumberOfLaps += someInfo(i).NumberOfLapsInAverage
            End If
        Next


        Dim calculatedAverage As Double = 0
        ' Guards the division, so no counted laps yields an average of 0.
        If totalNumberOfLaps > 0 Then
            calculatedAverage = sum / totalNumberOfLaps
        End If
        aNumberOfItemsInCalc = totalNumberOfLaps
        anAverage = calculatedAverage
        anIsValid = mustClimbToStartWith

    End Sub

    ''' <summary>
    ''' Estimates the qualifying figure if the driver at aCurrentDriverIndex set aProjectedLapTime.
    ''' Returns -1 when the index is out of range or the lap would not enter that driver's best-X
    ''' list.
    ''' </summary>
    Public Function CalculateProjectedWECQualiTime(ByVal aCurrentDriverIndex As Integer, ByVal aProjectedLapTime As Double) As Double
        Dim mustStartWithLaptimeAsNumber As Integer = 1

        Dim sum As Double = 0
        If aCurrentDriverIndex >= 0 And aCurrentDriverIndex < myListOfXBestLaptimesForDrivers.Count Then
            ' The projected lap counts only if the driver has no laps yet or it beats the last
            ' entry of the driver's list, which it then replaces.
            If myListOfXBestLaptimesForDrivers(aCurrentDriverIndex).NumberOfItemsInCalculation < mustStartWithLaptimeAsNumber OrElse myListOfXBestLaptimesForDrivers(aCurrentDriverIndex).GetLastItemInCollection > aProjectedLapTime Then

                REM need to create a list of X best laps - because you cannot change a collection for an "in" in a for loop

                Dim xBestList As New List(Of Double)
                ' Works on a copy, so the driver's stored list stays unchanged.
                xBestList.AddRange(myListOfXBestLaptimesForDrivers(aCurrentDriverIndex).BestXList)

                If xBestList.Count > 0 Then
                    ' Drops the last entry to make room. This is skipped on an empty list, where
                    ' the projected lap becomes the only entry.
                    xBestList.RemoveAt(xBestList.Count - 1)
                End If
                xBestList.Add(aProjectedLapTime)


                For Each item As Double In xBestList
                    sum += item
                Next
                Dim calculatedAverage As Double
                Dim numberOfItemsUsedForAverage As Integer
                Dim mustClimbToStartWithDummy As Boolean
                ' Ignoring the ID from GetCurrentDriverID leaves a single other entry in the
                ' combination, per the loop bound in CalculateWECQualiValues. Its validity flag is
                ' not used here.
                CalculateWECQualiValues(calculatedAverage, mustClimbToStartWithDummy, {GetCurrentDriverID()}, numberOfItemsUsedForAverage)

                ' Merges that entry's lap-weighted total with the raw projected list. For example,
                ' another driver at 100.0 over 3 laps and a projected list of 99 and 98 give (300
                ' + 197) / (3 + 2) = 99.4.
                calculatedAverage = (calculatedAverage * numberOfItemsUsedForAverage + sum) / (numberOfItemsUsedForAverage + xBestList.Count)

                Return calculatedAverage
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Pairs each driver's ID with the best-X list at the same index, stopping at the shorter of
    ''' the two lists. These pairs are packed with the stored WEC values that the other methods here
    ''' compute.
    ''' </summary>
    Public Function GetWECQualiResultUIUpdateMessage(ByVal aControlID As Guid) As WECQualifyingResultUIUpdateMessage
        Dim wecResultList As New List(Of DriverWECQualiResults)
        For i As Integer = 0 To myListOfDrivers.Count - 1
            If i < myListOfXBestLaptimesForDrivers.Count Then

                wecResultList.Add(New DriverWECQualiResults(myListOfDrivers(i).DriverID, myListOfXBestLaptimesForDrivers(i).BestXList))
            End If
        Next

        Return New WECQualifyingResultUIUpdateMessage(myCarID, aControlID, myWECQualiTime, myIsWECResultValid, myProjectedWECQualiTime, myWECQualiTimeRequiredForPoleOverall, myWECQualiTimeRequiredForPoleClass, wecResultList)
    End Function

    ''' <summary>
    ''' The overall and class variants share one calculation and differ only in which field receives
    ''' the result.
    ''' </summary>
    Public Sub CalculateTimeRequiredForWECPole(ByVal aPolePositionTime As Double)
        myWECQualiTimeRequiredForPoleOverall = CalculateTimeRequiredForWECPole_Internal(aPolePositionTime)
    End Sub

    Public Sub CalculateTimeRequiredForWECPole_Category(ByVal aPolePositionTime As Double)
        myWECQualiTimeRequiredForPoleClass = CalculateTimeRequiredForWECPole_Internal(aPolePositionTime)
    End Sub

    ''' <summary>
    ''' Returns the time that, averaged with the best other entry, would equal aPolePositionTime.
    ''' Solving (topAverage + x) / 2 = pole gives x = 2 * pole - topAverage, so pole 100.0 and top
    ''' 101.0 require 99.0.
    ''' </summary>
    Private Function CalculateTimeRequiredForWECPole_Internal(ByVal aPolePositionTime As Double) As Double
        ' A pole time of 0 is treated as no pole and yields 0.
        If aPolePositionTime = 0 Then
            Return 0
        End If
        Dim someInfo As New List(Of WECQualifyingCalculationItem)
        For i As Integer = 0 To myListOfXBestLaptimesForDrivers.Count - 1
            ' Excludes by the index myCurrentDriverIndex, unlike CalculateWECQualiValues, which
            ' excludes by driver ID. It does not check the index against the driver count.
            If i <> myCurrentDriverIndex Then
                someInfo.Add(New WECQualifyingCalculationItem(myListOfXBestLaptimesForDrivers(i).NumberOfItemsInCalculation, myListOfXBestLaptimesForDrivers(i).Average))
            End If
        Next
        someInfo.Sort(New WECQualifyingItemSorter)


        Dim topAverage As Double = 0
        ' With no other entries, or a non-positive top average, the result stays 0.
        If someInfo.Count > 0 Then
            topAverage = someInfo(0).Average

        End If
        Dim requiredTime As Double = 0
        If topAverage > 0 Then
            requiredTime = 2.0 * aPolePositionTime - topAverage

        End If

        Return requiredTime
    End Function

    ''' <summary>
    ''' Enqueues to both queues of myUIUpdateMessageManager a message for each of the three car
    ''' averages. It then adds the messages of every sector, non-track sector, activated driver,
    ''' stint and speed trap, all tied to aControl's ID.
    ''' </summary>
    Public Sub UpdateAverageManagerUI(ByVal aControl As IUIUpdateControl)
        Dim newAverage As Double
        newAverage = myXBestLapsAverageManager.Average
        ' An average of Double.MaxValue or a non-positive average is taken as no result, so an
        ' Update message is sent only in between. Within this branch the MaxValue part of the
        ' validity flag always holds, so validity hinges on WaitingForDatabase.
        If newAverage < Double.MaxValue And newAverage > 0 Then
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, aControl.ControlID, newAverage, myXBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", Not myXBestLapsAverageManager.WaitingForDatabase And newAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, eCompetitorLevel.Car, "", myXBestLapsAverageManager.WorstValue))
        Else
            ' Without a usable average, a message built with the shorter constructor is sent only
            ' while data is still awaited from the database. Otherwise nothing is sent for this
            ' average.
            If myXBestLapsAverageManager.WaitingForDatabase Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, aControl.ControlID, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, eCompetitorLevel.Car, ""))
            End If
        End If
        newAverage = myXPercentBestLapsAverageManager.Average
        If newAverage < Double.MaxValue And newAverage > 0 Then
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, aControl.ControlID, newAverage, myXPercentBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", Not myXPercentBestLapsAverageManager.WaitingForDatabase And newAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, eCompetitorLevel.Car, "", myXPercentBestLapsAverageManager.WorstValue))
        Else
            If myXPercentBestLapsAverageManager.WaitingForDatabase Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, aControl.ControlID, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, eCompetitorLevel.Car, ""))
            End If
        End If
        newAverage = myMovingLaptimeAverageManager.Average
        If newAverage < Double.MaxValue And newAverage > 0 Then
            ' The moving average is reported with an item count of 1 rather than the manager's
            ' count.
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, aControl.ControlID, newAverage, 1, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", Not myMovingLaptimeAverageManager.WaitingForDatabase And newAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, eCompetitorLevel.Car, "", myMovingLaptimeAverageManager.WorstValue))
        Else
            If myMovingLaptimeAverageManager.WaitingForDatabase Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, aControl.ControlID, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, eCompetitorLevel.Car, ""))
            End If
        End If
        ' The Nothing checks on the sector and speed-trap lists let this run before those lists
        ' exist.
        If mySectorInfoList IsNot Nothing Then
            For Each item As SectorTimeInfo In mySectorInfoList
                Dim messageList As List(Of BaseUIUpdateMessage) = item.GetAllUIUpdateMessages
                If messageList IsNot Nothing Then
                    For Each someMessage As BaseUIUpdateMessage In messageList
                        myUIUpdateMessageManager.EnqueueMessageToBothQueues(someMessage)
                    Next
                End If
            Next
        End If

        If myNonTrackSectorInfoList IsNot Nothing Then
            For Each item As SectorTimeInfo In myNonTrackSectorInfoList
                Dim messageList As List(Of BaseUIUpdateMessage) = item.GetAllUIUpdateMessages
                If messageList IsNot Nothing Then
                    For Each someMessage As BaseUIUpdateMessage In messageList
                        myUIUpdateMessageManager.EnqueueMessageToBothQueues(someMessage)
                    Next
                End If
            Next
        End If

        For Each item As DriverDataItem In myListOfDrivers
            If item.IsActivated Then
                ' Drivers and stints produce their messages through their own
                ' GenerateUIUpdateMessages, given only the control ID.
                item.GenerateUIUpdateMessages(aControl.ControlID)
            End If
        Next


        For Each item As Stint In myListOfCompletedStints

            item.GenerateUIUpdateMessages(aControl.ControlID)
        Next

        If myCurrentStint IsNot Nothing Then
            myCurrentStint.GenerateUIUpdateMessages(aControl.ControlID)
        End If
        If mySpeedTrapList IsNot Nothing Then

            For Each item As SpeedTrapResultsInfo In mySpeedTrapList
                Dim messageList As List(Of BaseUIUpdateMessage) = item.GetAllUIUpdateMessages
                If messageList IsNot Nothing Then
                    For Each dr As BaseUIUpdateMessage In messageList
                        myUIUpdateMessageManager.EnqueueMessageToBothQueues(dr)
                    Next
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Builds the same messages as UpdateAverageManagerUI in the same order, but returns them
    ''' instead of enqueueing them. Drivers and stints supply theirs through GetUIUpdateMessages.
    ''' </summary>
    Public Function GetUpdateMessagesForAllAverageManagers(ByVal aControlID As Guid) As List(Of BaseUIUpdateMessage)
        Dim messages As New List(Of BaseUIUpdateMessage)
        Dim newAverage As Double = myXBestLapsAverageManager.Average
        If newAverage < Double.MaxValue And newAverage > 0 Then
            messages.Add(New XBestAverageUIUpdateMessage(myCarID, aControlID, newAverage, myXBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", Not myXBestLapsAverageManager.WaitingForDatabase And newAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, eCompetitorLevel.Car, "", myXBestLapsAverageManager.WorstValue))
        Else
            If myXBestLapsAverageManager.WaitingForDatabase Then
                messages.Add(New XBestAverageUIUpdateMessage(myCarID, aControlID, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, eCompetitorLevel.Car, ""))
            End If
        End If
        newAverage = myXPercentBestLapsAverageManager.Average
        If newAverage < Double.MaxValue And newAverage > 0 Then
            messages.Add(New XBestAverageUIUpdateMessage(myCarID, aControlID, newAverage, myXPercentBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", Not myXPercentBestLapsAverageManager.WaitingForDatabase And newAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, eCompetitorLevel.Car, "", myXPercentBestLapsAverageManager.WorstValue))
        Else
            If myXPercentBestLapsAverageManager.WaitingForDatabase Then
                messages.Add(New XBestAverageUIUpdateMessage(myCarID, aControlID, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, eCompetitorLevel.Car, ""))
            End If
        End If
        newAverage = myMovingLaptimeAverageManager.Average
        If newAverage < Double.MaxValue And newAverage > 0 Then
            messages.Add(New XBestAverageUIUpdateMessage(myCarID, aControlID, newAverage, 1, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", Not myMovingLaptimeAverageManager.WaitingForDatabase And newAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, eCompetitorLevel.Car, "", myMovingLaptimeAverageManager.WorstValue))
        Else
            If myMovingLaptimeAverageManager.WaitingForDatabase Then
                messages.Add(New XBestAverageUIUpdateMessage(myCarID, aControlID, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, eCompetitorLevel.Car, ""))
            End If
        End If

        ' Unlike in UpdateAverageManagerUI, the sector, non-track sector and speed-trap lists are
        ' iterated without a Nothing check, so they must be set before this is called.
        For Each item As SectorTimeInfo In mySectorInfoList
            Dim messageList As List(Of BaseUIUpdateMessage) = item.GetAllUIUpdateMessages
            If messageList IsNot Nothing Then
                messages.AddRange(messageList)
            End If
        Next
        For Each item As SectorTimeInfo In myNonTrackSectorInfoList
            Dim messageList As List(Of BaseUIUpdateMessage) = item.GetAllUIUpdateMessages
            If messageList IsNot Nothing Then
                messages.AddRange(messageList)
            End If
        Next

        For Each item As DriverDataItem In myListOfDrivers
            If item.IsActivated Then
                messages.AddRange(item.GetUIUpdateMessages(aControlID))
            End If
        Next

        For Each item As Stint In myListOfCompletedStints
            messages.AddRange(item.GetUIUpdateMessages(aControlID))
        Next
        If myCurrentStint IsNot Nothing Then
            messages.AddRange(myCurrentStint.GetUIUpdateMessages(aControlID))
        End If
        For Each item As SpeedTrapResultsInfo In mySpeedTrapList
            Dim messageList As List(Of BaseUIUpdateMessage) = item.GetAllUIUpdateMessages
            If messageList IsNot Nothing Then
                messages.AddRange(messageList)
            End If
        Next
        Return messages
    End Function

    ''' <summary>
    ''' Returns the raw manager value; the checks elsewhere here treat Double.MaxValue and
    ''' non-positive averages as having no result.
    ''' </summary>
    ReadOnly Property BestXLapsAverage As Double
        Get
            Return myXBestLapsAverageManager.Average
        End Get
    End Property
    ''' <summary>
    ''' Only the component named "Lap" produces a message, and it goes out with Guid.Empty as the
    ''' control ID. Unlike the percent handler, it is sent even when aNewAverage is Double.MaxValue,
    ''' in which case its validity flag is False.
    ''' </summary>
    Private Sub HandleXBestAverageUpdate(ByVal aComponentName As String, ByVal aNewAverage As Double,
                                             ByVal aWorstValue As Double)
        Select Case aComponentName
            Case "Lap"

                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, aNewAverage, myXBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", Not myXBestLapsAverageManager.WaitingForDatabase And aNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, eCompetitorLevel.Car, "", aWorstValue))
        End Select
    End Sub
    ''' <summary>
    ''' Resizes the car's best-X manager first, then passes newNumber to every driver, completed
    ''' stint, current stint, sector, non-track sector and speed trap, so all best-X figures use the
    ''' same count.
    ''' </summary>
    Public Sub UpdateNumberOfBestLapsToKeep(ByVal newNumber As Integer)
        myXBestLapsAverageManager.UpdateNumberOfBestLapsToKeep(newNumber)
        ' If the resize leaves the manager awaiting the database, an update is sent at once with
        ' its validity flag forced to False.
        If myXBestLapsAverageManager.WaitingForDatabase Then
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, myXBestLapsAverageManager.Average, myXBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", False, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, eCompetitorLevel.Car, "", myXBestLapsAverageManager.WorstValue))
        End If

        For Each driverItem As DriverDataItem In myListOfDrivers

            driverItem.UpdateNumberOfBestLapsToKeep(newNumber)

        Next

        For Each stintItem As Stint In myListOfCompletedStints

            stintItem.UpdateNumberOfBestLapsToKeep(newNumber)

        Next

        If myCurrentStint IsNot Nothing Then
            myCurrentStint.UpdateNumberOfBestLapsToKeep(newNumber)
        End If

        For Each item As SectorTimeInfo In mySectorInfoList
            ' Sectors and speed traps receive the car ID and the message manager so they can raise
            ' their own updates.
            item.UpdateNumberOfLapsInBestX(newNumber, myCarID, myUIUpdateMessageManager)
        Next

        For Each item As SectorTimeInfo In myNonTrackSectorInfoList

            item.UpdateNumberOfLapsInBestX(newNumber, myCarID, myUIUpdateMessageManager)
        Next

        For Each item As SpeedTrapResultsInfo In mySpeedTrapList
            item.UpdateNumberOfLapsInBestX(newNumber, myCarID, myUIUpdateMessageManager)

        Next

    End Sub

    ''' <summary>
    ''' Handles only the "Lap" component, with Guid.Empty as the control ID. Nothing is sent when
    ''' aNewAverage is not positive or equals Double.MaxValue, and the item count comes from the
    ''' manager.
    ''' </summary>
    Private Sub HandleXPercentBestAverageUpdate(ByVal aComponentName As String, ByVal aNewAverage As Double,
                                                ByVal numberOfItemsInPercentage As Integer)
        Select Case aComponentName
            Case "Lap"

                If aNewAverage < Double.MaxValue And aNewAverage > 0 Then
                    myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(myCarID, Guid.Empty, aNewAverage, myXPercentBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "", Not myXPercentBestLapsAverageManager.WaitingForDatabase And aNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, eCompetitorLevel.Car, "", myXPercentBestLapsAverageManager.WorstValue))
                End If
        End Select
    End Sub

End Class
