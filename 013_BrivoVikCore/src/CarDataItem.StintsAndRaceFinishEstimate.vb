' Builds the UI update messages that describe a car's stints and its projected race finish, and
' keeps the running figures those projections depend on. Stint messages are made from the
' completed-stint list followed by the current stint. They are either enqueued directly through
' the UI update message manager or returned as a list for the caller to dispatch.
' UpdateRaceFinishCalculation stores the primary and alternate estimated races. The private
' getters read from those stored races and return sentinel extremes (MaxValue or MinValue) until
' an estimate exists, and the finishing-position code checks for those sentinels. The longest
' green-lap stint and the average green-flag pit stop length are updated from stint and pit events
' and pushed out at once as partial EstimatedTimeRemaining messages.
Imports BrivoVik.Core.Definitions.Enums
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports BrivoVik.Core.Consistency
Imports BrivoVik.Core.Definitions
Imports System.Collections.Concurrent
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports BeldeVel.Core.NETStandard.Logging

Partial Public Class CarDataItem
    Implements ISelectStatementReceiver


    'the sector.... one for "current

#Region "Stints"

    ''' <summary>
    ''' gets a list of Alll Stint Messages that can be used to update a UI Control
    ''' </summary>
    ''' <param name="aControlID"></param>
    ''' <returns></returns>
    ''' <remarks>Updated this method to dump all the UI Update Messages required for the UI. Not Used whilst doing the liveviewofstintresults stuff on the UI but the code stays here so I dont have to write it again...</remarks>
    Public Function GetStintUIUpdateMessages2(ByVal aControlID As Guid) As List(Of BaseUIUpdateMessage)
        ' Collects at most two messages, in this order: the last completed stint, then the current
        ' stint.
        Dim lMessageList As New List(Of BaseUIUpdateMessage)


        ' Guard needed because indexing at Count - 1 on an empty list would throw; with no
        ' completed stints only the current stint can be reported.
        If myListOfCompletedStints.Count > 0 Then
            Dim lLastStintSentToUI As Stint = myListOfCompletedStints(myListOfCompletedStints.Count - 1)
            'Only send the last completed one - As all the UI takes the message from the Queue before the end of processing each completed message it is never possible to skip sending a complete stint message..
            Dim lStintDriveTime As Double = lLastStintSentToUI.EndTime - lLastStintSentToUI.StartTime
            ' Drive time is the span from StartTime to EndTime. Driving time is taken from the
            ' lookup when this stint ID has an entry, otherwise it is drive time minus red time.
            ' Example: start 1000 and end 4600 give 3600; with 300 of red time and no lookup
            ' entry, driving time is 3300.
            Dim lStintDrivingTime As Double = lStintDriveTime
            If myStintsDrivingTimeLookUp.TryGetValue(lLastStintSentToUI.StintID, lStintDrivingTime) = False Then
                lStintDrivingTime = lStintDriveTime - Me.GetRedTimeForStint(lLastStintSentToUI)
            End If

            ' Here a completed stint lacking either result is not reported at all, whereas the
            ' full-list methods below still send it with MaxValue averages.
            If lLastStintSentToUI.FullStintResult IsNot Nothing AndAlso lLastStintSentToUI.SanitizedStintResult IsNot Nothing Then
                lMessageList.Add(New StintUIUpdateMessage(myCarID, aControlID, lLastStintSentToUI.StintID, lLastStintSentToUI.StintIndex, lLastStintSentToUI.StartingLap, lLastStintSentToUI.TotalNumberOfLaps, lLastStintSentToUI.NumberOfGreenLaps, lLastStintSentToUI.FullStintResult.AverageLaptime, lLastStintSentToUI.SanitizedStintResult.AverageLaptime, lLastStintSentToUI.SanitizedStintResult.Degredation, lLastStintSentToUI.DriverID, StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint, lLastStintSentToUI.StartTime, lLastStintSentToUI.LastLap, lLastStintSentToUI.EndTime, lStintDrivingTime, lStintDriveTime, lLastStintSentToUI.TheoreticalBestLap, lLastStintSentToUI.BestLap, lLastStintSentToUI.EnergyConsumedInStint, lLastStintSentToUI.EnergyAtStintStart, lLastStintSentToUI.EnergyAveragePerLap, lLastStintSentToUI.EnergyAveragePerGreenLap, lLastStintSentToUI.EnergyAveragePerYellowLap))
            End If

        End If


        'No finally do the current stint
        If myCurrentStint IsNot Nothing AndAlso myCurrentStint.FullStintResult IsNot Nothing AndAlso myCurrentStint.SanitizedStintResult IsNot Nothing Then
            ' Same drive/driving time derivation as for completed stints, applied to the stint
            ' still in progress.
            Dim lStintDriveTime As Double = myCurrentStint.EndTime - myCurrentStint.StartTime
            Dim lStintDrivingTime As Double = lStintDriveTime
            If myStintsDrivingTimeLookUp.TryGetValue(myCurrentStint.StintID, lStintDrivingTime) = False Then
                lStintDrivingTime = lStintDriveTime - GetRedTimeForStint(myCurrentStint)
            End If

            ' The current stint uses live lap counts and live energy consumed from the helper
            ' methods instead of stored totals. It passes -1 as last lap and Double.MaxValue as
            ' end time because the stint has not finished.
            lMessageList.Add(New StintUIUpdateMessage(myCarID, aControlID, myCurrentStint.StintID, myCurrentStint.StintIndex, myCurrentStint.StartingLap, GetNumberOfLapsInCurrentStint(), GetNumberOfGreenLapsInCurrentStint(), myCurrentStint.FullStintResult.AverageLaptime, myCurrentStint.SanitizedStintResult.AverageLaptime, myCurrentStint.SanitizedStintResult.Degredation, myCurrentStint.DriverID, StintUIUpdateMessage.StintMessageTypeEnum.CurrentStint, myCurrentStint.StartTime, -1, Double.MaxValue, lStintDrivingTime, lStintDriveTime, myCurrentStint.TheoreticalBestLap, myCurrentStint.BestLap, GetCurrentStintEnergyConsumed(), myCurrentStint.EnergyAtStintStart, myCurrentStint.EnergyAveragePerLap, myCurrentStint.EnergyAveragePerGreenLap, myCurrentStint.EnergyAveragePerYellowLap))
        End If

        ' Can be empty when there are no completed stints and the current stint has no results
        ' yet.
        Return lMessageList
    End Function

    ''' <summary>
    ''' Enqueues to both queues every completed stint in list order, then the current stint, all
    ''' addressed to the given control's ID. Each stint message is preceded by a best-lap message
    ''' when that stint has a best lap.
    ''' </summary>
    Public Sub GetAllStintUIUpdateMessages(ByVal aControl As IUIUpdateControl)
        For Each lStint As Stint In myListOfCompletedStints
            ' Double.MaxValue marks a stint with no best lap, so no best-lap message is queued for
            ' it. Every best-lap message here is typed ClassBest with an empty string argument.
            If lStint.BestLap <> Double.MaxValue Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New BestLapUIUpdateMessage(aControl.ControlID, myCarID, myCurrentCategoryID, lStint.BestLap, eBestType.ClassBest, "", lStint.BestLapIn, lStint.BestLapElapsedTime, lStint.BestLapID, lStint.BestLapStintID, lStint.SectorsFromBestLap))
            End If

            ' Same drive/driving time derivation as in GetStintUIUpdateMessages2.
            Dim lStintDriveTime As Double = lStint.EndTime - lStint.StartTime
            Dim lStintDrivingTime As Double = lStintDriveTime
            If myStintsDrivingTimeLookUp.TryGetValue(lStint.StintID, lStintDrivingTime) = False Then
                lStintDrivingTime = lStintDriveTime - Me.GetRedTimeForStint(lStint)
            End If

            If lStint.FullStintResult IsNot Nothing AndAlso lStint.SanitizedStintResult IsNot Nothing Then

                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New StintUIUpdateMessage(myCarID, aControl.ControlID, lStint.StintID, lStint.StintIndex, lStint.StartingLap, lStint.TotalNumberOfLaps, lStint.NumberOfGreenLaps, lStint.FullStintResult.AverageLaptime, lStint.SanitizedStintResult.AverageLaptime, lStint.SanitizedStintResult.Degredation, lStint.DriverID, StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint, lStint.StartTime, lStint.LastLap, lStint.EndTime, lStintDrivingTime, lStintDriveTime, lStint.TheoreticalBestLap, lStint.BestLap, lStint.EnergyConsumedInStint, lStint.EnergyAtStintStart, lStint.EnergyAveragePerLap, lStint.EnergyAveragePerGreenLap, lStint.EnergyAveragePerYellowLap))
            Else
                ' A stint missing either result still gets an EndOfStint message so the UI sees
                ' every stint. The full average, sanitized average and degradation are sent as
                ' Double.MaxValue.
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New StintUIUpdateMessage(myCarID, aControl.ControlID, lStint.StintID, lStint.StintIndex, lStint.StartingLap, lStint.TotalNumberOfLaps, lStint.NumberOfGreenLaps, Double.MaxValue, Double.MaxValue, Double.MaxValue, lStint.DriverID, StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint, lStint.StartTime, lStint.LastLap, lStint.EndTime, lStintDrivingTime, lStintDriveTime, lStint.TheoreticalBestLap, lStint.BestLap, lStint.EnergyConsumedInStint, lStint.EnergyAtStintStart, lStint.EnergyAveragePerLap, lStint.EnergyAveragePerGreenLap, lStint.EnergyAveragePerYellowLap))

            End If
        Next

        'No finally do the current stint
        If myCurrentStint IsNot Nothing AndAlso myCurrentStint.FullStintResult IsNot Nothing AndAlso myCurrentStint.SanitizedStintResult IsNot Nothing Then
            ' Nested inside the results check, so the current stint's best lap is only sent when
            ' both results exist.
            If myCurrentStint.BestLap <> Double.MaxValue Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New BestLapUIUpdateMessage(aControl.ControlID, myCarID, myCurrentCategoryID, myCurrentStint.BestLap, eBestType.ClassBest, "", myCurrentStint.BestLapIn, myCurrentStint.BestLapElapsedTime, myCurrentStint.BestLapID, myCurrentStint.BestLapStintID, myCurrentStint.SectorsFromBestLap))
            End If


            Dim lStintDriveTime As Double = myCurrentStint.EndTime - myCurrentStint.StartTime
            Dim lStintDrivingTime As Double = lStintDriveTime
            If myStintsDrivingTimeLookUp.TryGetValue(myCurrentStint.StintID, lStintDrivingTime) = False Then
                lStintDrivingTime = lStintDriveTime - Me.GetRedTimeForStint(myCurrentStint)
            End If

            ' Unlike GetStintUIUpdateMessages2, the current stint here carries its own LastLap and
            ' EndTime rather than -1 and Double.MaxValue.
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New StintUIUpdateMessage(myCarID, aControl.ControlID, myCurrentStint.StintID, myCurrentStint.StintIndex, myCurrentStint.StartingLap, Me.GetNumberOfLapsInCurrentStint(), Me.GetNumberOfGreenLapsInCurrentStint(), myCurrentStint.FullStintResult.AverageLaptime, myCurrentStint.SanitizedStintResult.AverageLaptime, myCurrentStint.SanitizedStintResult.Degredation, myCurrentStint.DriverID, StintUIUpdateMessage.StintMessageTypeEnum.CurrentStint, myCurrentStint.StartTime, myCurrentStint.LastLap, myCurrentStint.EndTime, lStintDrivingTime, lStintDriveTime, myCurrentStint.TheoreticalBestLap, myCurrentStint.BestLap, GetCurrentStintEnergyConsumed(), myCurrentStint.EnergyAtStintStart, myCurrentStint.EnergyAveragePerLap, myCurrentStint.EnergyAveragePerGreenLap, myCurrentStint.EnergyAveragePerYellowLap))
        End If


    End Sub

    ''' <summary>
    ''' Produces the same messages in the same order as GetAllStintUIUpdateMessages, but collects
    ''' them into a returned list instead of enqueuing them, so the caller decides where they go.
    ''' </summary>
    Public Function GetAllStintUIUpdateMessages2(ByVal aControlID As Guid) As List(Of BaseUIUpdateMessage)
        Dim lMessageList As New List(Of BaseUIUpdateMessage)
        For Each lStint As Stint In myListOfCompletedStints
            ' Double.MaxValue means no best lap in this stint, so no best-lap message is added.
            If lStint.BestLap <> Double.MaxValue Then
                lMessageList.Add(New BestLapUIUpdateMessage(aControlID, myCarID, myCurrentCategoryID, lStint.BestLap, eBestType.ClassBest, "", lStint.BestLapIn, lStint.BestLapElapsedTime, lStint.BestLapID, lStint.BestLapStintID, lStint.SectorsFromBestLap))
            End If

            ' Drive time is end minus start; a stored driving time for the stint ID takes
            ' precedence over drive time minus red time.
            Dim lStintDriveTime As Double = lStint.EndTime - lStint.StartTime
            Dim lStintDrivingTime As Double = lStintDriveTime
            If myStintsDrivingTimeLookUp.TryGetValue(lStint.StintID, lStintDrivingTime) = False Then
                lStintDrivingTime = lStintDriveTime - GetRedTimeForStint(lStint)
            End If


            If lStint.FullStintResult IsNot Nothing AndAlso lStint.SanitizedStintResult IsNot Nothing Then

                lMessageList.Add(New StintUIUpdateMessage(myCarID, aControlID, lStint.StintID, lStint.StintIndex, lStint.StartingLap, lStint.TotalNumberOfLaps, lStint.NumberOfGreenLaps, lStint.FullStintResult.AverageLaptime, lStint.SanitizedStintResult.AverageLaptime, lStint.SanitizedStintResult.Degredation, lStint.DriverID, StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint, lStint.StartTime, lStint.LastLap, lStint.EndTime, lStintDrivingTime, lStintDriveTime, lStint.TheoreticalBestLap, lStint.BestLap, lStint.EnergyConsumedInStint, lStint.EnergyAtStintStart, lStint.EnergyAveragePerLap, lStint.EnergyAveragePerGreenLap, lStint.EnergyAveragePerYellowLap))
            Else
                ' Stints without both results are still listed, with Double.MaxValue standing in
                ' for the two averages and degradation.
                lMessageList.Add(New StintUIUpdateMessage(myCarID, aControlID, lStint.StintID, lStint.StintIndex, lStint.StartingLap, lStint.TotalNumberOfLaps, lStint.NumberOfGreenLaps, Double.MaxValue, Double.MaxValue, Double.MaxValue, lStint.DriverID, StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint, lStint.StartTime, lStint.LastLap, lStint.EndTime, lStintDrivingTime, lStintDriveTime, lStint.TheoreticalBestLap, lStint.BestLap, lStint.EnergyConsumedInStint, lStint.EnergyAtStintStart, lStint.EnergyAveragePerLap, lStint.EnergyAveragePerGreenLap, lStint.EnergyAveragePerYellowLap))

            End If
        Next

        'No finally do the current stint
        If myCurrentStint IsNot Nothing AndAlso myCurrentStint.FullStintResult IsNot Nothing AndAlso myCurrentStint.SanitizedStintResult IsNot Nothing Then
            ' Only reached when the current stint has both results, so a best lap in a stint
            ' without results is not sent.
            If myCurrentStint.BestLap <> Double.MaxValue Then
                lMessageList.Add(New BestLapUIUpdateMessage(aControlID, myCarID, myCurrentCategoryID, myCurrentStint.BestLap, eBestType.ClassBest, "", myCurrentStint.BestLapIn, myCurrentStint.BestLapElapsedTime, myCurrentStint.BestLapID, myCurrentStint.BestLapStintID, myCurrentStint.SectorsFromBestLap))
            End If

            Dim lStintDriveTime As Double = myCurrentStint.EndTime - myCurrentStint.StartTime
            Dim lStintDrivingTime As Double = lStintDriveTime
            If myStintsDrivingTimeLookUp.TryGetValue(myCurrentStint.StintID, lStintDrivingTime) = False Then
                lStintDrivingTime = lStintDriveTime - GetRedTimeForStint(myCurrentStint)
            End If

            ' Live lap counts and energy are used for the current stint, together with its own
            ' LastLap and EndTime.
            lMessageList.Add(New StintUIUpdateMessage(myCarID, aControlID, myCurrentStint.StintID, myCurrentStint.StintIndex, myCurrentStint.StartingLap, Me.GetNumberOfLapsInCurrentStint(), Me.GetNumberOfGreenLapsInCurrentStint(), myCurrentStint.FullStintResult.AverageLaptime, myCurrentStint.SanitizedStintResult.AverageLaptime, myCurrentStint.SanitizedStintResult.Degredation, myCurrentStint.DriverID, StintUIUpdateMessage.StintMessageTypeEnum.CurrentStint, myCurrentStint.StartTime, myCurrentStint.LastLap, myCurrentStint.EndTime, lStintDrivingTime, lStintDriveTime, myCurrentStint.TheoreticalBestLap, myCurrentStint.BestLap, GetCurrentStintEnergyConsumed(), myCurrentStint.EnergyAtStintStart, myCurrentStint.EnergyAveragePerLap, myCurrentStint.EnergyAveragePerGreenLap, myCurrentStint.EnergyAveragePerYellowLap))
        End If


        Return lMessageList
    End Function

    ''' <summary>
    ''' Returns the field itself, which can be Nothing, as the checks elsewhere in this class show.
    ''' </summary>
    Public Function GetCurrentStint() As Stint
        Return myCurrentStint
    End Function


#End Region


#Region "Estimated Race Finish Calculations"

    Public Sub UpdateRaceFinishCalculation(ByVal aRaceFinishTime As Double, ByVal officialRaceFinishTime As Double, ByVal aRaceProjectionSettingsContainer As RaceProjectionSettingsContainer, ByVal aCurrentSessionTime As Double)
        ' Keeps its own Clone of the settings, so the stored container read later by the getters
        ' and messages is not the caller's instance.
        myRaceProjectionSettingsContainer = aRaceProjectionSettingsContainer.Clone()

        ' Feeds the moving-average lap time, longest-stint lap counts, pit timings, pit counts and
        ' status into the calculator. It reads myCurrentStint.TotalNumberOfLaps, so a current
        ' stint must exist. The minimum pit stop values come from the caller's container rather
        ' than the clone.
        myEstimatedRaceResult = myRaceFinishEstimationCalculations.PerformCalculation(aRaceFinishTime, officialRaceFinishTime, myRaceProjectionSettingsContainer, myMovingLapTimeAverageForCalculation.Average, myCarID, myCurrentCategoryID, myNumberOfGreenLapsInLongestStint, myNumberOfYellowLapsInLongestStint, Me.myStartFinishElapsedTime, aCurrentSessionTime, myNumberOfLapsCompleted, myCurrentStint.TotalNumberOfLaps, Me.myLastPitOutSessionTime, myAveragePitStopLength, myNumberOfPitstops, aRaceProjectionSettingsContainer.MinimumNumberOfPitStopsEnforced, aRaceProjectionSettingsContainer.MinimumNumberOfPitStops, myCurrentStatus, Me.myLastPitInSessionTime)
        ' When the calculation returns Nothing, the alternate is cleared as well, so the getters
        ' and messages never pair a fresh alternate with a missing primary.
        If myEstimatedRaceResult IsNot Nothing Then
            ' The alternate race is derived from the primary one, using its estimated laps per
            ' complete stint and the current average pit stop length.
            myEstimatedRaceResultAlternate = myRaceFinishEstimationCalculations.GetAlternateEstimatedRace(myEstimatedRaceResult, officialRaceFinishTime, Me.myAveragePitStopLength, myEstimatedRaceResult.EstimatedNumberOfLapsInACompleteStint, aRaceProjectionSettingsContainer, myMovingLapTimeAverageForCalculation.Average, myCarID, myCurrentCategoryID, myCurrentStint.TotalNumberOfLaps, myNumberOfPitstops, myStartFinishElapsedTime)
            If myRaceProjectionSettingsContainer.StintLengthLimit = eStintLengthLimit.ElmsGtc Then
                ' ELMS GTC stint figures are only recalculated in that stint-limit mode, using the
                ' primary estimate's lap time.
                UpdateELMSGTCStintCalculation(aCurrentSessionTime, myEstimatedRaceResult.EstimatedLapTime, aRaceProjectionSettingsContainer)
            End If

        Else
            myEstimatedRaceResultAlternate = Nothing
        End If


    End Sub

    ''' <summary>
    ''' Double.MaxValue until an estimated race has been calculated.
    ''' </summary>
    Public ReadOnly Property EstimatedFinishTime As Double
        Get
            Return GetEstimatedFinishTime()
        End Get
    End Property

    ''' <summary>
    ''' Holds whichever value the last call to either UpdateEstimatedFinishingPosition overload
    ''' stored.
    ''' </summary>
    Public ReadOnly Property EstimatedFinishingPosition As Integer
        Get
            Return myEstimatedFinishingPosition
        End Get
    End Property

    ''' <summary>
    ''' Integer.MinValue until an estimated race has been calculated.
    ''' </summary>
    Public ReadOnly Property EstimatedNumberOfLapsCompleted As Integer
        Get
            Return GetEstimatedNumberOfLapsCompleted()
        End Get
    End Property

    Public Function GetAverageLapTimeForCalculations() As Double
        Return myMovingLapTimeAverageForCalculation.Average
    End Function

    ''' <summary>
    ''' Tracks the stint with the most green laps. Only a strictly larger count replaces it, so a
    ''' tie keeps the earlier stint.
    ''' </summary>
    Private Sub UpdateStintLength(aStint As Stint)
        'does the average stint length get updated before or after this fires....

        If aStint.NumberOfGreenLaps > myNumberOfGreenLapsInLongestStint Then
            myNumberOfGreenLapsInLongestStint = aStint.NumberOfGreenLaps
            ' Yellow laps are the rest of that stint's laps. Example: a stint of 35 laps with 32
            ' green beats a stored 30, giving 32 green and 3 yellow.
            myNumberOfYellowLapsInLongestStint = aStint.TotalNumberOfLaps - aStint.NumberOfGreenLaps

            ' A partial message addressed to Guid.Empty. Only the longest-stint counts carry new
            ' values; the other numeric fields hold MaxValue placeholders, and the stored
            ' estimated races and settings ride along.
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New EstimatedTimeRemainingUIUpdateMessage(myCarID, Guid.Empty, Double.MaxValue, myNumberOfGreenLapsInLongestStint, myNumberOfYellowLapsInLongestStint, Double.MaxValue, Integer.MaxValue, Integer.MaxValue, Integer.MaxValue, Double.MaxValue, Double.MaxValue, Integer.MaxValue, Integer.MaxValue, Double.MaxValue, myEstimatedRaceResult, Integer.MaxValue, Double.MaxValue, myEstimatedRaceResultAlternate, myRaceProjectionSettingsContainer.RaceFinishMode, myRaceProjectionSettingsContainer.RaceLengthMode, Nothing, myRaceProjectionSettingsContainer.StintLengthLimit))
        End If

    End Sub

    Private Sub UpdatePitStopLength(ByVal aStopTime As Double, ByVal inLapIsGreen As Boolean)
        If inLapIsGreen Then 'only concerned about "normal stops under green flag condtions... When the car is boxing at any other time, repair time is too much of an issue.. 
            ' Running mean over green-flag stops. Example: an average of 60 over 2 stops plus a 66
            ' second stop gives (120 + 66) / 3 = 62.
            myAveragePitStopLength = (myAveragePitStopLength * myNumberOfPitStopsInCalculation + aStopTime) / (myNumberOfPitStopsInCalculation + 1)
            ' Sent after the average includes the new stop but before the counter is incremented.
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New EstimatedTimeRemainingUIUpdateMessage(myCarID, Guid.Empty, Double.MaxValue, Integer.MaxValue, Integer.MaxValue, myAveragePitStopLength, Integer.MaxValue, Integer.MaxValue, Integer.MaxValue, Double.MaxValue, Double.MaxValue, Integer.MaxValue, Integer.MaxValue, Double.MaxValue, myEstimatedRaceResult, Integer.MaxValue, Double.MaxValue, myEstimatedRaceResultAlternate, myRaceProjectionSettingsContainer.RaceFinishMode, myRaceProjectionSettingsContainer.RaceLengthMode, Nothing, myRaceProjectionSettingsContainer.StintLengthLimit))
            myNumberOfPitStopsInCalculation += 1
        Else
            'first pit stop of the race.. dont want zero length pit stops
            If myAveragePitStopLength = 0 Then
                ' Non-green stops are never counted in the mean; they only seed it while it is
                ' zero. The first green stop then computes (seed * 0 + t) / 1 = t, replacing the
                ' seed.
                myAveragePitStopLength = aStopTime
            End If
        End If


    End Sub

    Private Function CalculatePaceRequiredForOneLessLap_ForEveryone(ByVal aLeaderLapTime As Double, ByVal aLeaderFinishTime As Double, ByVal aNumberOfLapsInCurrentStint As Integer, ByVal aNumberOfLapsInFullStint As Integer, ByVal aNumberOfFullStints As Integer, ByVal aNumberOfLapsInFinalStint As Integer, ByVal aMyAverageLapTime As Double, ByVal aMyEstimatedFinishTime As Double) As Double
        Dim lTotalTimeToAdd As Double


    End Function

    ''' <summary>
    ''' Records the position and estimates the gap to the leader at the finish. This only happens
    ''' when the leader's finish time and lap count are real values rather than MaxValue or MinValue
    ''' sentinels.
    ''' </summary>
    Public Sub UpdateEstimatedFinishingPosition(ByVal aPos As Integer, ByVal aLeaderFinishingTime As Double, ByVal aLeaderNumberOfLaps As Integer)

        Dim lMyLapTime As Double = -1
        Dim lMyNumberOfLapsCompleted As Integer = Integer.MinValue
        Dim lMyFinishTime As Double = Double.MaxValue

        ' With sentinel leader inputs nothing changes, not even the stored position.
        If aLeaderFinishingTime <> Double.MaxValue AndAlso aLeaderNumberOfLaps <> Integer.MinValue Then


            Try

                ' Position is stored before the checks, so an early return below keeps the new
                ' position but leaves the previous gap untouched.
                myEstimatedFinishingPosition = aPos
                lMyLapTime = myMovingLapTimeAverageForCalculation.Average
                ' A non-positive or MaxValue average lap time means there is no usable pace yet.
                If lMyLapTime <= 0 OrElse lMyLapTime = Double.MaxValue Then
                    Return
                End If

                lMyNumberOfLapsCompleted = GetEstimatedNumberOfLapsCompleted()
                ' Integer.MinValue is the getter's marker for no estimated race.
                If lMyNumberOfLapsCompleted = Integer.MinValue Then
                    Return
                End If


                lMyFinishTime = GetEstimatedFinishTime()
                ' Double.MaxValue is the getter's marker for no estimated finish time.
                If lMyFinishTime = Double.MaxValue Then
                    Return
                End If

                Dim lDifferenceInLaps As Integer = aLeaderNumberOfLaps - lMyNumberOfLapsCompleted
                Dim lTimeToAddToFinishTime As Double = lDifferenceInLaps * lMyLapTime
                ' The lap deficit is converted into time at this car's pace and added to the
                ' finish-time difference. Example: leader 200 laps finishing at 86400, this car
                ' 198 laps finishing at 86350 with a 120 average, gives 86350 - 86400 + 2 * 120 =
                ' 190.
                myEstimatedGapToLeaderAtEnd = lMyFinishTime - aLeaderFinishingTime + lTimeToAddToFinishTime

            Catch ex As Exception
                ' The locals keep their starting sentinels for any step not reached, so the logged
                ' values show how far the calculation got.
                logger.Error(ex, "{A1A579DD-9381-43C2-9AD7-63B3E92A445C}", String.Format("Error updating estimated finishing position with the following inputs: Pos {0}; Leader finishing time {1}; Leader number of laps {2}; Avg LT{3}; Laps completed {4}; Finish time {5}", aPos, aLeaderFinishingTime, aLeaderNumberOfLaps, lMyLapTime, lMyNumberOfLapsCompleted, lMyFinishTime))
            End Try

        End If

    End Sub
    Public Sub UpdateEstimatedFinishingPosition(ByVal aPos As Integer)
        ' Sets only the position; the estimated gap to the leader keeps its last value.
        myEstimatedFinishingPosition = aPos
    End Sub

    'probably should change these to take the values from the EstimatedRace message values........
    'also who is the one that should actually return these values to the UI through the routine that returns all the currently stored UI values..
    Private Function GetEstimatedNumberOfLapsCompleted() As Integer
        ' Uses MinValue rather than MaxValue as its no-estimate marker, which
        ' UpdateEstimatedFinishingPosition tests for.
        If myEstimatedRaceResult IsNot Nothing Then
            Return myEstimatedRaceResult.EstimatedTotalNumberOfLapsCompleted
        End If

        Return Integer.MinValue

    End Function

    Private Function GetAddOneLapInFinalStint() As Boolean
        If myEstimatedRaceResult IsNot Nothing Then
            ' Reports False when there is no estimated race.
            Return myEstimatedRaceResult.AddOneLapInFinalStint
        End If

        Return False

    End Function

    Private Function GetEstimatedNumberOfLapsInFinalStint() As Integer
        If myEstimatedRaceResult IsNot Nothing Then
            ' The count getters below fall back to Integer.MaxValue when no estimated race is
            ' stored.
            Return myEstimatedRaceResult.EstimatedNumberOfLapsInFinalStint
        End If

        Return Integer.MaxValue

    End Function

    Private Function GetEstimatedNumberOfPitStopsRemaining() As Integer
        If myEstimatedRaceResult IsNot Nothing Then
            Return myEstimatedRaceResult.EstimatedNumberOfPitStopsRemaining
        End If

        Return Integer.MaxValue

    End Function

    Private Function GetEstimatedNumberOfLapsInCurrentStint() As Integer
        If myEstimatedRaceResult IsNot Nothing Then
            Return myEstimatedRaceResult.EstimatedNumberOfLapsInCurrentStint
        End If

        Return Integer.MaxValue

    End Function

    Private Function GetEstimatedFinishTime() As Double
        If myEstimatedRaceResult IsNot Nothing Then
            ' Double.MaxValue fallback when no race has been estimated.
            Return myEstimatedRaceResult.EstimatedRaceFinishTime
        End If

        Return Double.MaxValue

    End Function

    Private Function GetEstimatedNumberOfPitStopsRemainingFixedStint() As Integer
        ' The fixed-stint variants only return figures in ElmsGtc mode; in any other mode they
        ' return Integer.MaxValue, so the ELMS message carries no stint counts.
        If myEstimatedRaceResult IsNot Nothing AndAlso myRaceProjectionSettingsContainer.StintLengthLimit = eStintLengthLimit.ElmsGtc Then
            Return myEstimatedRaceResult.EstimatedNumberOfPitStopsRemaining
        End If

        Return Integer.MaxValue

    End Function

    Private Function GetEstimatedNumberOfLapsInCurrentStintFixedStint() As Integer
        If myEstimatedRaceResult IsNot Nothing AndAlso myRaceProjectionSettingsContainer.StintLengthLimit = eStintLengthLimit.ElmsGtc Then
            Return myEstimatedRaceResult.EstimatedNumberOfLapsInCurrentStint
        End If

        Return Integer.MaxValue

    End Function

    Private Function GetEstimatedNumberOfLapsInFinalStintFixedStint() As Integer
        If myEstimatedRaceResult IsNot Nothing AndAlso myRaceProjectionSettingsContainer.StintLengthLimit = eStintLengthLimit.ElmsGtc Then
            Return myEstimatedRaceResult.EstimatedNumberOfLapsInFinalStint
        End If

        Return Integer.MaxValue
    End Function

    Private Function GetFullEstimatedTimeRemainingUIUpdateMessage(ByVal aTargetId As Guid, showEstimatedRaces As Boolean) As EstimatedTimeRemainingUIUpdateMessage
        Dim lEstimatedLongRace As EstimatedRace = Nothing
        Dim lEstimatedShortRace As EstimatedRace = Nothing
        ' When estimated races are hidden, both race slots are sent as Nothing, while the scalar
        ' fields are still filled from the stored estimate.
        If showEstimatedRaces Then
            lEstimatedLongRace = myEstimatedRaceResult
            lEstimatedShortRace = myEstimatedRaceResultAlternate
        End If
        ' The moving average lap time fills two slots, and one time slot is sent as
        ' Double.MaxValue.
        Return New EstimatedTimeRemainingUIUpdateMessage(myCarID, aTargetId, myMovingLapTimeAverageForCalculation.Average, myNumberOfGreenLapsInLongestStint, myNumberOfYellowLapsInLongestStint, myAveragePitStopLength, Me.GetEstimatedNumberOfPitStopsRemaining(), Me.GetEstimatedNumberOfLapsInCurrentStint(), Me.GetEstimatedNumberOfLapsInFinalStint(), Me.GetEstimatedFinishTime(), Double.MaxValue, Me.myEstimatedFinishingPosition, Me.GetEstimatedNumberOfLapsCompleted(), myEstimatedGapToLeaderAtEnd, lEstimatedLongRace, myEstimatedNumberOfLapsInAStint, myMovingLapTimeAverageForCalculation.Average, lEstimatedShortRace, myRaceProjectionSettingsContainer.RaceFinishMode, myRaceProjectionSettingsContainer.RaceLengthMode, GetAddOneLapInFinalStint(), myRaceProjectionSettingsContainer.StintLengthLimit)

    End Function

    Private Function GetFullElmsGtcUIUpdateMessage(ByVal aTargetId As Guid) As ELMSGTCStintUIUpdateMessage
        ' Combines the fixed-stint counts with the pit advice text and the fractional laps left
        ' that UpdateELMSGTCStintCalculation stores.
        Return New ELMSGTCStintUIUpdateMessage(myCarID, aTargetId, Me.GetEstimatedNumberOfPitStopsRemainingFixedStint(), Me.GetEstimatedNumberOfLapsInCurrentStintFixedStint(), Me.GetEstimatedNumberOfLapsInFinalStintFixedStint(), myELMSGTCAdditionalInfo, myELMSGTCDecimalNumberOfLapsLeftInCurrentStint)
    End Function

    Public Function GetEstimatedTimeRemainingUIUpdateMessage(ByVal aTargetID As Guid, showEstimatedRaces As Boolean) As List(Of BaseUIUpdateMessage)
        Dim lReturnList As New List(Of BaseUIUpdateMessage)
        ' Always returns two messages: the general estimate first, then the ELMS GTC one.
        lReturnList.Add(GetFullEstimatedTimeRemainingUIUpdateMessage(aTargetID, showEstimatedRaces))
        lReturnList.Add(GetFullElmsGtcUIUpdateMessage(aTargetID))
        Return lReturnList
    End Function
    Private Sub UpdateELMSGTCStintCalculation(ByVal aCurrentSessionTime As Double, anAverageLapTime As Double, aRaceProjectionSettingsContainer As RaceProjectionSettingsContainer)

        ' MaxValue means the settings impose no stint time limit, so the advice text and
        ' fractional laps are cleared.
        If aRaceProjectionSettingsContainer.MaxStintLengthTime = Double.MaxValue Then
            myELMSGTCAdditionalInfo = ""
            myELMSGTCDecimalNumberOfLapsLeftInCurrentStint = Double.MaxValue
            Exit Sub
        End If

        ' Time into the stint runs from the last pit out to the last start-finish crossing.
        Dim lTimeIntoStint As Double = myStartFinishElapsedTime - myLastPitOutSessionTime
        ' Example: with a 3600 limit and a 120 average, 3400 into the stint gives 3400 + 240 =
        ' 3640 > 3600, so "Pit THIS lap". At 3300 into the stint, 3540 is not over the limit but
        ' 3300 + 360 = 3660 is, so "Pit NEXT lap".
        If lTimeIntoStint + 2.0 * anAverageLapTime > aRaceProjectionSettingsContainer.MaxStintLengthTime Then
            myELMSGTCAdditionalInfo = "Pit THIS lap"
        ElseIf lTimeIntoStint + 3.0 * anAverageLapTime > aRaceProjectionSettingsContainer.MaxStintLengthTime Then
            myELMSGTCAdditionalInfo = "Pit NEXT lap"
        End If
        ' Measured from the current session time, so the result is fractional. Example: with a
        ' 3600 limit, 3000 since pit out and a 120 average, (3600 - 3000) / 120 = 5.0 laps left.
        myELMSGTCDecimalNumberOfLapsLeftInCurrentStint = (aRaceProjectionSettingsContainer.MaxStintLengthTime - (aCurrentSessionTime - myLastPitOutSessionTime)) / anAverageLapTime
    End Sub
#End Region

    Public Sub ResetXPercentBestCalculations()

        ' The reset is followed by a refresh with the completed lap count, so the average is
        ' rebuilt from existing laps rather than left empty.
        Me.myXPercentBestLapsAverageManager.Reset()
        myXPercentBestLapsAverageManager.RefreshCalculation(myNumberOfLapsCompleted)

        ' Each driver, track sector, non-track sector and speed trap then resets its own
        ' best-X-percent figures, and the sector and speed trap ones also receive the completed
        ' lap count.
        For Each lDriver As DriverDataItem In myListOfDrivers
            lDriver.ResetBestXPercentCalculation()
        Next

        For Each lSector As SectorTimeInfo In mySectorInfoList
            lSector.ResetBestXPercentCalculation(myNumberOfLapsCompleted)
        Next
        For Each lSector As SectorTimeInfo In myNonTrackSectorInfoList
            lSector.ResetBestXPercentCalculation(myNumberOfLapsCompleted)
        Next

        For Each lSector As SpeedTrapResultsInfo In mySpeedTrapList
            lSector.ResetBestXPercentCalculation(myNumberOfLapsCompleted)
        Next

    End Sub

End Class
