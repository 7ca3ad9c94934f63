Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.GameConnectors.Commands
Imports BrivoVik.Core.Definitions.SessionTypes
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports SystemColors = BeldeVel.Core.NETFramework.Drawing.SystemColors
Imports Color = BeldeVel.Core.NETFramework.Drawing.Color
Imports BrivoVik.Core.Telemetry
Imports System.Drawing
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions.Enums.Messaging
Imports BrivoVik.Core.Definitions.Enums.UI
Imports BrivoVik.Core.DAL
Imports BeldeVel.Core.NETFramework
Imports BeldeVel.Core.NETFramework.Math

Partial Public Class DataScoreboard
    'Category data i.e. classes

    'Competitor data

    'We need to know the time at which the leader of each class started their lap 

    'Message passer

#Region "Update Class Positions and Intervals"
    ''' <summary>
    ''' Re-sorts every class and raises ClassLeaderChanged when a new car tops a class. It queues a
    ''' message for each position change, then updates gaps to the leader and to the car ahead. Race
    ''' mode uses start/finish crossings, WEC qualifying uses WecQualiTime, and other qualifying
    ''' uses BestLap.
    ''' </summary>
    Private Sub UpdateCarClassPositionAndInterval(gapUpdateType As eGapUpdateType)
        ' These are declared once and reused across classes and competitors.
        Dim lGapInLaps As Integer = 0
        Dim lGapToClassLeader As Double = Double.MaxValue
        Dim lIntervalToCarBehindClass As Double = Double.MaxValue

        For Each lCategoryCorrelation As CategoryCorrelationItem In myCategoryCorrelationList
            'sort competitors in each class
            lCategoryCorrelation.ListOfCompetitors.Sort(myScoreboardSorter)

            ' Set the list of start/finish times used for race mode 
            If lCategoryCorrelation.ListOfCompetitors.Count > 0 Then
                ' This must follow the sort so that the crossing list belongs to the current class
                ' leader. GetGapToClassLeader reads it.
                lCategoryCorrelation.SetLeaderCrossingList(lCategoryCorrelation.ListOfCompetitors(0).ListOfStartFinishElapsedTimes)
            End If

            For index As Integer = 0 To lCategoryCorrelation.ListOfCompetitors.Count - 1

                If index = 0 Then
                    If lCategoryCorrelation.ListOfCompetitors(index).PositionInClass <> 1 Then
                        ClassLeaderChanged = True
                    End If
                End If

                ' This check and the leader check above must run before UpdateClassPosition, which
                ' overwrites the stored position they compare against.
                If lCategoryCorrelation.ListOfCompetitors(index).PositionInClass <> index + 1 Then
                    myUIUpdateManager.EnqueueMessageToBothQueues(New PositionUIUpdateMessage(lCategoryCorrelation.ListOfCompetitors(index).CarID, Guid.Empty, index + 1, PositionUIUpdateMessage.PositionType.Category, PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap))
                End If

                'for each competitor list position and interval to leader and interval to person in front
                lCategoryCorrelation.ListOfCompetitors(index).UpdateClassPosition(index + 1, mySessionInfo.CurrentSessionIdString)

                ' Cars that have not completed a lap get no gap or interval in race mode.
                If myIsRaceMode Then
                    'Lap race update
                    If lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted > 0 Then
                        lGapToClassLeader = lCategoryCorrelation.GetGapToClassLeader(lCategoryCorrelation.ListOfCompetitors(index).StartFinishElapsedTime, lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted)
                        ' For example, if the leader has 12 laps done and this car 10, the gap in
                        ' laps is 2.
                        lGapInLaps = lCategoryCorrelation.ListOfCompetitors(0).NumberOfLapsCompleted - lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted

                        'interval to person in front in a class
                        If index > 0 Then
                            ' Compare both cars at the line crossing that ended this car's latest
                            ' lap, held at index NumberOfLapsCompleted - 1. For example, if the
                            ' car ahead crossed at 500.0 and this car at 503.2, the interval is
                            ' 3.2. Both lists need an entry at that index.
                            If lCategoryCorrelation.ListOfCompetitors(index).ListOfStartFinishElapsedTimes.Count > lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted - 1 And lCategoryCorrelation.ListOfCompetitors(index - 1).ListOfStartFinishElapsedTimes.Count > lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted - 1 And lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted > 0 And lCategoryCorrelation.ListOfCompetitors(index - 1).NumberOfLapsCompleted > 0 Then
                                lIntervalToCarBehindClass = lCategoryCorrelation.ListOfCompetitors(index).ListOfStartFinishElapsedTimes(lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted - 1) - lCategoryCorrelation.ListOfCompetitors(index - 1).ListOfStartFinishElapsedTimes(lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted - 1)
                            Else
                                ' When either list lacks that entry, fall back to each car's
                                ' latest crossing time, which may come from different laps.
                                lIntervalToCarBehindClass = lCategoryCorrelation.ListOfCompetitors(index).StartFinishElapsedTime - lCategoryCorrelation.ListOfCompetitors(index - 1).StartFinishElapsedTime
                            End If

                            'car ahead in class 
                            lCategoryCorrelation.ListOfCompetitors(index - 1).UpdateIntervalToCarBehindClass(lIntervalToCarBehindClass, gapUpdateType = eGapUpdateType.AtStartFinish)
                        Else
                            ' The class leader has no car ahead, so its interval is 0.
                            lIntervalToCarBehindClass = 0
                        End If

                        'update competitor being updated
                        lCategoryCorrelation.ListOfCompetitors(index).UpdateGapAndIntervalCategory(lGapToClassLeader, lGapInLaps, lIntervalToCarBehindClass, gapUpdateType)

                        ' With no car behind, the last car's interval to the car behind is set to
                        ' Double.MaxValue.
                        If index = lCategoryCorrelation.ListOfCompetitors.Count - 1 Then
                            'Last car in order has no car to update
                            lCategoryCorrelation.ListOfCompetitors(index).UpdateIntervalToCarBehindClass(Double.MaxValue, gapUpdateType = eGapUpdateType.AtStartFinish)
                        End If
                    End If
                ElseIf myIsWecQualiMode Then
                    'Qualifying race style
                    If lCategoryCorrelation.ListOfCompetitors(index).WecQualiTime < Double.MaxValue And lCategoryCorrelation.ListOfCompetitors(0).WecQualiTime < Double.MaxValue Then
                        ' Double.MaxValue marks no time set, so both the car and the leader must
                        ' have a time before subtracting.
                        lGapToClassLeader = lCategoryCorrelation.ListOfCompetitors(index).WecQualiTime - lCategoryCorrelation.ListOfCompetitors(0).WecQualiTime

                        'interval to person in front in a class
                        If index > 0 Then
                            If lCategoryCorrelation.ListOfCompetitors(index - 1).WecQualiTime < Double.MaxValue Then
                                lIntervalToCarBehindClass = lCategoryCorrelation.ListOfCompetitors(index).WecQualiTime - lCategoryCorrelation.ListOfCompetitors(index - 1).WecQualiTime
                            End If

                            'Time required for pole in the category, based on the class leader's time
                            lCategoryCorrelation.ListOfCompetitors(index).CalculateTimeRequiredForWECPole_Category(lCategoryCorrelation.ListOfCompetitors(0).WecQualiTime)

                            'car ahead in class 
                            lCategoryCorrelation.ListOfCompetitors(index - 1).UpdateIntervalToCarBehindClass(lIntervalToCarBehindClass, gapUpdateType = eGapUpdateType.AtStartFinish)
                        Else
                            lIntervalToCarBehindClass = 0
                            ' The class leader measures against 0 for its own pole time.
                            lCategoryCorrelation.ListOfCompetitors(index).CalculateTimeRequiredForWECPole_Category(0)
                        End If

                        'update competitor being updated
                        lCategoryCorrelation.ListOfCompetitors(index).UpdateGapAndIntervalCategory(lGapToClassLeader, 0, lIntervalToCarBehindClass, eGapUpdateType.AtStartFinish)

                        If index = lCategoryCorrelation.ListOfCompetitors.Count - 1 Then
                            'Last car in order has no car to update
                            lCategoryCorrelation.ListOfCompetitors(index).UpdateIntervalToCarBehindClass(Double.MaxValue, gapUpdateType = eGapUpdateType.AtStartFinish)
                        End If
                    End If
                Else
                    'Traditional qualifying
                    If lCategoryCorrelation.ListOfCompetitors(index).BestLap < Double.MaxValue And lCategoryCorrelation.ListOfCompetitors(0).BestLap < Double.MaxValue Then
                        ' For example, a best lap of 92.4 against the leader's 91.9 gives a gap of
                        ' 0.5. Qualifying always reports 0 laps and an AtStartFinish update.
                        lGapToClassLeader = lCategoryCorrelation.ListOfCompetitors(index).BestLap - lCategoryCorrelation.ListOfCompetitors(0).BestLap

                        'interval to person in front in a class
                        If index > 0 Then
                            If lCategoryCorrelation.ListOfCompetitors(index - 1).BestLap < Double.MaxValue Then
                                lIntervalToCarBehindClass = lCategoryCorrelation.ListOfCompetitors(index).BestLap - lCategoryCorrelation.ListOfCompetitors(index - 1).BestLap
                            End If
                        Else
                            lIntervalToCarBehindClass = 0
                        End If

                        'update competitor being updated
                        lCategoryCorrelation.ListOfCompetitors(index).UpdateGapAndIntervalCategory(lGapToClassLeader, 0, lIntervalToCarBehindClass, eGapUpdateType.AtStartFinish)

                        If index = lCategoryCorrelation.ListOfCompetitors.Count - 1 Then
                            'Last car in order has no car to update
                            lCategoryCorrelation.ListOfCompetitors(index).UpdateIntervalToCarBehindClass(Double.MaxValue, gapUpdateType = eGapUpdateType.AtStartFinish)
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    'Given the car just updated (aCarJustUpdated), calculate its gap to the class leader and its interval to the car ahead at the sector it just crossed
    Private Sub UpdateCarClassPositionAndInterval_Sector(aCarJustUpdated As CarDataItem)
        Dim lGapInLaps As Integer = 0
        Dim lGapToClassLeader As Double = Double.MaxValue
        Dim lIntervalToCarBehindClass As Double = Double.MaxValue

        'Can't update the sector times if we don't have sector data for teh leader of teh category
        If myIsRaceMode = False OrElse mySessionInfo.GetCorrectedSessionTime <= 0 OrElse
            Not myLeaderSectorCrossingList.Count >= aCarJustUpdated.PreviousSectorIndex + 1 Then
            ' Sector gaps are only kept in races, once the corrected session time is positive. The
            ' leader crossing list also needs an entry for the sector just left.
            Exit Sub
        End If

        For Each lCategoryCorrelation As CategoryCorrelationItem In myCategoryCorrelationList
            ' Only the class of the car that crossed is re-sorted. Other classes keep their order
            ' until the next full update.
            If lCategoryCorrelation.CategoryID <> aCarJustUpdated.CurrentCategoryID Then Continue For

            'sort competitors in each class
            lCategoryCorrelation.ListOfCompetitors.Sort(myScoreboardSorter)

            For index As Integer = 0 To lCategoryCorrelation.ListOfCompetitors.Count - 1
                If index = 0 Then
                    If lCategoryCorrelation.ListOfCompetitors(index).PositionInClass <> 1 Then
                        ClassLeaderChanged = True
                    End If
                End If

                If lCategoryCorrelation.ListOfCompetitors(index).PositionInClass <> index + 1 Then
                    myUIUpdateManager.EnqueueMessageToBothQueues(New PositionUIUpdateMessage(lCategoryCorrelation.ListOfCompetitors(index).CarID, Guid.Empty, index + 1, PositionUIUpdateMessage.PositionType.Category, PositionUIUpdateMessage.PositionUpdateLocationEnum.Sector))
                End If

                'for each competitor list position and interval to leader and interval to person in front
                lCategoryCorrelation.ListOfCompetitors(index).UpdateClassPosition(index + 1, mySessionInfo.CurrentSessionIdString)

                ' Every car in the class gets its position refreshed, but gaps are only recomputed
                ' for the car that crossed the sector.
                If lCategoryCorrelation.ListOfCompetitors(index).CarID <> aCarJustUpdated.CarID Then Continue For
                ' The lap in progress is NumberOfLapsCompleted + 1. Skip when that is not a
                ' positive lap number.
                If lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted + 1 <= 0 Then Continue For

                'aCarJustUpdated has just crossed a marshal unit - calculate the gap and interval at that point

                'Time that the leader reached the the first wrap line
                'aCarJustUpdated's lap time and gap to the leader are compared at this point in time
                lGapToClassLeader = lCategoryCorrelation.GetGapToClassLeader_Sector(aCarJustUpdated.ElapsedTime, aCarJustUpdated.NumberOfLapsCompleted + 1, aCarJustUpdated.PreviousSectorIndex)
                ' This is the raw lap deficit to the class leader, corrected below for sector
                ' position.
                lGapInLaps = lCategoryCorrelation.ListOfCompetitors(0).NumberOfLapsCompleted - lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted

                'If the current car is further into its lap than the leader, then reduce the gap in laps by 1
                If lCategoryCorrelation.ListOfCompetitors(0).CurrentSectorIndex < lCategoryCorrelation.ListOfCompetitors(index).CurrentSectorIndex Then
                    ' For example, the leader has 12 laps done and is in sector 0, and this car
                    ' has 11 done and is in sector 2. The deficit drops from 1 to 0 because this
                    ' car is still on the leader's lap.
                    lGapInLaps -= 1
                End If

                If index > 0 Then
                    'interval to person in front in a class

                    ' Time that the car ahead crossed aCarJustUpdated's previous sector at the end of their lap prior to aCarJustUpdated.NumberOfLapsCompleted + 1 laps
                    ' This is the time that aCarJustUpdated needs to have for aCarJustUpdated.GetSectorCrossingElapsedTime(...) to be 0
                    Dim lTimeOfLeadingCarsPreviousCrossing As Double = lCategoryCorrelation.ListOfCompetitors(index - 1).GetSectorCrossingElapsedTime(lCategoryCorrelation.ListOfCompetitors(index).PreviousSectorIndex,
                                                                                                                                                      lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted + 1)

                    ' The interval is this car's crossing time minus the car ahead's, at the same
                    ' sector on lap NumberOfLapsCompleted + 1. For example, 1203.4 - 1201.1 = 2.3.
                    lIntervalToCarBehindClass = lCategoryCorrelation.ListOfCompetitors(index).GetSectorCrossingElapsedTime(lCategoryCorrelation.ListOfCompetitors(index).PreviousSectorIndex,
                                                                                                                              lCategoryCorrelation.ListOfCompetitors(index).NumberOfLapsCompleted + 1) - lTimeOfLeadingCarsPreviousCrossing

                    'car ahead in class 
                    lCategoryCorrelation.ListOfCompetitors(index - 1).UpdateIntervalToCarBehindClass(lIntervalToCarBehindClass, False)
                Else
                    ' The class leader has no car ahead, so its interval is 0.
                    lIntervalToCarBehindClass = 0
                End If

                'update competitor being updated
                lCategoryCorrelation.ListOfCompetitors(index).UpdateGapAndIntervalCategory(lGapToClassLeader, lGapInLaps, lIntervalToCarBehindClass, eGapUpdateType.AtSectorCrossing)

                ' With no car behind, the last car's interval to the car behind is cleared with
                ' Double.MaxValue.
                If index = lCategoryCorrelation.ListOfCompetitors.Count - 1 Then
                    'Last car in order has no car to update
                    lCategoryCorrelation.ListOfCompetitors(index).UpdateIntervalToCarBehindClass(Double.MaxValue, False)
                End If
            Next
        Next
    End Sub
#End Region

End Class
