' Lets the main window take part in the UI update message system: it receives messages from the
' data distribution, answers initialization requests and offers messages for broadcast.
' ReceiveUIUpdateMessage routes each message by its runtime type. While a bulk message is pending,
' car, driver, driver-option and category updates are queued into it instead of being handled, and
' a reset empties that queue. Session length, time-certain finish and yellow-flag extra time are
' kept in the shared UserOptions singleton and in fields of this partial class. Extra time
' computed from yellow segments goes into myListOfMessagesForBroadcast, which
' BroadcastUIUpdateMessages hands back.
Imports System.Linq.Expressions
Imports BeldeVel.Core.NETStandard.Enums
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.CS.CommunicationInterfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.ProjectFramework
Imports System.ComponentModel


Partial Public Class Main
    Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl, INotifyPropertyChanged






    ''' <summary>
    ''' Type tests run in order and only the first match is handled. Types not listed here are
    ''' ignored. The bulk branch calls back into this method for message types it does not handle
    ''' itself.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage

        If TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            ' A pending bulk message defers the update. The message is only appended to its list
            ' and is not applied here.
            If myCurrentBulkMessage IsNot Nothing Then
                myCurrentBulkMessage.ListOfUIUpdateMessages.Add(anUpdateMessage)
            Else
                HandleCarUIUpdateMessage(anUpdateMessage, False)
            End If
        ElseIf TypeOf anUpdateMessage Is DriverUIUpdateMessage Then
            If myCurrentBulkMessage IsNot Nothing Then
                myCurrentBulkMessage.ListOfUIUpdateMessages.Add(anUpdateMessage)
            Else
                HandleDriverUIUpdateMessage(anUpdateMessage)
            End If
        ElseIf TypeOf anUpdateMessage Is DriverOptionsUIUpdateMessage Then
            If myCurrentBulkMessage IsNot Nothing Then
                myCurrentBulkMessage.ListOfUIUpdateMessages.Add(anUpdateMessage)
            Else
                HandleDriverOptionsUIUpdateMessage(anUpdateMessage)
            End If
        ElseIf TypeOf anUpdateMessage Is CategoryUIUpdateMessage Then
            If myCurrentBulkMessage IsNot Nothing Then
                myCurrentBulkMessage.ListOfUIUpdateMessages.Add(anUpdateMessage)
            Else
                HandleCategoryUIUpdateMessage(anUpdateMessage, False)
            End If
        ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            ' A reset drops every queued update, so no stale car or driver data is applied after
            ' it. The reset itself is always handled at once, even while a bulk message is
            ' pending.
            If myCurrentBulkMessage IsNot Nothing Then
                myCurrentBulkMessage.ListOfUIUpdateMessages.Clear()
            End If
            HandleResetUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is ResetSessionUIUpdateMessage Then
            HandleResetSessionUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is BulkRefreshDataUIUpdateMessage Then
            Dim aBulkRefreshDataUIUpdateMessage As BulkRefreshDataUIUpdateMessage = anUpdateMessage
            ' An empty bulk message returns early, so tree filtering and filter controls are not
            ' refreshed for nothing.
            If aBulkRefreshDataUIUpdateMessage.ListOfUIUpdateMessages.Count = 0 Then
                Return
            End If
            Dim aNewDriverAdded As Boolean = False
            Dim aNewCarOrCategoryAdded As Boolean = False
            ' The item handlers are called with True so they can skip their own follow-up work.
            ' The refreshes run once after the loop. Both flags are set whenever a handler returns
            ' True. For drivers that happens whenever the car is found, even if the driver already
            ' existed.
            For Each anMessage As BaseUIUpdateMessage In DirectCast(anUpdateMessage, BulkRefreshDataUIUpdateMessage).ListOfUIUpdateMessages
                If TypeOf anMessage Is CarUIUpdateMessage Then
                    If HandleCarUIUpdateMessage(anMessage, True) Then
                        aNewDriverAdded = True
                        aNewCarOrCategoryAdded = True

                    End If
                ElseIf TypeOf anMessage Is CategoryUIUpdateMessage Then
                    If HandleCategoryUIUpdateMessage(anMessage, True) Then
                        aNewDriverAdded = True
                        aNewCarOrCategoryAdded = True
                    End If
                ElseIf TypeOf anMessage Is DriverUIUpdateMessage Then
                    If HandleDriverUIUpdateMessage(anMessage) Then

                        aNewDriverAdded = True
                    End If
                Else
                    ReceiveUIUpdateMessage(anMessage)
                End If

            Next

            ' Car or category results refresh only tree filtering. Any handled item also flags the
            ' project for saving and updates the filter controls, but only while a project is
            ' open.
            If aNewCarOrCategoryAdded Then
                UpdateTreeFiltering()
            End If


            If myProject IsNot Nothing AndAlso aNewDriverAdded Then
                myIsSaveRequired = True
                UpdateAllFilterControls()
            End If

        ElseIf TypeOf anUpdateMessage Is BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.SoftwareStatusUIUpdateMessage Then
            HandleSoftwareStatusUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.UserDefinedSessionLengthUIUpdateMessage Then
            ' The user-defined length overwrites hours, extra seconds and laps together. The lap
            ' count is also cached for this window.
            Dim aMessage As UserDefinedSessionLengthUIUpdateMessage = CType(anUpdateMessage, UserDefinedSessionLengthUIUpdateMessage)
            UserOptions.GetInstance().SessionLength = aMessage.SessionLengthHours
            UserOptions.GetInstance().ExtraTime = aMessage.SessionExtraTimeSeconds
            UserOptions.GetInstance().NumberOfLapsInSession = aMessage.SessionLengthLaps
            myTotalNumberOfLaps = aMessage.SessionLengthLaps

        ElseIf TypeOf anUpdateMessage Is TimingFeedDefinedSessionLengthUIUpdateMessage Then
            Dim aMessage As TimingFeedDefinedSessionLengthUIUpdateMessage = CType(anUpdateMessage, TimingFeedDefinedSessionLengthUIUpdateMessage)
            ' Each feed-supplied value is optional, and a missing value leaves the current option
            ' unchanged.
            If aMessage.SessionLengthHours.HasValue Then
                UserOptions.GetInstance().SessionLength = aMessage.SessionLengthHours.Value
            End If
            If aMessage.SessionLengthLaps.HasValue Then
                UserOptions.GetInstance().NumberOfLapsInSession = aMessage.SessionLengthLaps.Value
                myTotalNumberOfLaps = aMessage.SessionLengthLaps.Value
            End If
            If aMessage.RaceLengthMode.HasValue Then
                UserOptions.GetInstance().RaceLengthMode = aMessage.RaceLengthMode.Value
            End If

            ' The time of day is stored as invariant "hh:mm" text, for example 14:30.
            ' myTimeCertainSetByTimingFeed records that the feed turned the option on, so a later
            ' message without a time only switches it off if the feed set it. A time-of-day finish
            ' chosen by the user is left alone.
            If aMessage.TimeCertainTimeOfDay.HasValue Then
                UserOptions.GetInstance().RaceFinishTimeOfDay = aMessage.TimeCertainTimeOfDay.Value.ToString("hh\:mm", System.Globalization.CultureInfo.InvariantCulture)
                UserOptions.GetInstance().UseTimeOfDayForTimedSession = True
                myTimeCertainSetByTimingFeed = True
            Else
                If myTimeCertainSetByTimingFeed Then
                    UserOptions.GetInstance().UseTimeOfDayForTimedSession = False
                    myTimeCertainSetByTimingFeed = False
                End If
            End If

        ElseIf TypeOf anUpdateMessage Is Definitions.Worksheet.WorksheetUIUpdateMessage Then
            HandleWorksheetUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is TrackPathUIUpdateMessage Then
            If myActiveTrackProjectItem IsNot Nothing Then
                myActiveTrackProjectItem.SetTrackProfile(CType(anUpdateMessage, TrackPathUIUpdateMessage))
            End If
        ElseIf TypeOf anUpdateMessage Is TrackPluginStrategyParametersChangedUIUpdateMessage Then
            If myActiveTrackProjectItem IsNot Nothing Then
                Dim message As TrackPluginStrategyParametersChangedUIUpdateMessage = CType(anUpdateMessage, TrackPluginStrategyParametersChangedUIUpdateMessage)
                myActiveTrackProjectItem.HandlePluginParametersChanged(message)
            End If

        ElseIf TypeOf anUpdateMessage Is TrackOptionsUIUpdateMessage Then
            If myActiveTrackProjectItem IsNot Nothing Then
                Dim aMessage As TrackOptionsUIUpdateMessage = CType(anUpdateMessage, TrackOptionsUIUpdateMessage)
                myActiveTrackProjectItem.HandleTrackParametersChanged(aMessage)
            End If
        ElseIf TypeOf anUpdateMessage Is TrackUIUpdateMessage Then
            ' The ghost sectors map sector names to timing lines through the feed's track.
            myGhostSectorPlugIn.TrackDefinition = CType(anUpdateMessage, TrackUIUpdateMessage).TrackDefinition
        ElseIf TypeOf anUpdateMessage Is LapUIUpdateMessage Then
            Dim aMessage As LapUIUpdateMessage = CType(anUpdateMessage, LapUIUpdateMessage)
            ' Only the race leader's laps (position 1) move the leader lap counter.
            If aMessage.Position = 1 Then
                myNumberOfLapsCompletedByLeader = aMessage.LapNumber
            End If
        ElseIf TypeOf anUpdateMessage Is YellowFlagSegmentUIUpdateMessage Then
            ' Yellow segments count only while elapsed time, in minutes, is below the extra-time
            ' limit.
            If myTimeElapsed / 60.0 < UserOptions.GetInstance().ExtraTimeSessionElapsedTimeLimit Then
                Dim aYellowFlagSegment As YellowFlagSegmentUIUpdateMessage = CType(anUpdateMessage, YellowFlagSegmentUIUpdateMessage)
                ' During safety car, FCY or rolling start, the current yellow is recomputed from
                ' whole minutes times 45. For example, a segment from 100 to 400 gives 300 \ 60 =
                ' 5 and 5 * 45 = 225. It is replaced, not added, on each update of the same
                ' yellow.
                If (myCurrentTrackStatus = BrivoVik.Core.Definitions.Enums.eTrackStatus.SafetyCar OrElse myCurrentTrackStatus = BrivoVik.Core.Definitions.Enums.eTrackStatus.FCY OrElse myCurrentTrackStatus = BrivoVik.Core.Definitions.Enums.eTrackStatus.RollingStart) AndAlso aYellowFlagSegment.EndTime < UserOptions.GetInstance().ExtraTimeSessionElapsedTimeLimit * 60.0 Then
                    myTotalExtraTimeCurrentYellow = ((aYellowFlagSegment.EndTime - aYellowFlagSegment.StartTime) \ 60) * 45
                ElseIf myTotalExtraTimeCurrentYellow <> 0 Then
                    If aYellowFlagSegment.EndTime < UserOptions.GetInstance().ExtraTimeSessionElapsedTimeLimit * 60.0 Then
                        myTotalExtraTimeBeforeCurrentYellow += myTotalExtraTimeCurrentYellow
                    End If
                    myTotalExtraTimeCurrentYellow = 0
                End If
                Dim aTotalExtraTime As Double = myTotalExtraTimeBeforeCurrentYellow + myTotalExtraTimeCurrentYellow

                ' The total is capped at MaximumExtratime * 60. For example, a maximum of 5 caps
                ' 400 at 300.
                If aTotalExtraTime > UserOptions.GetInstance().MaximumExtratime * 60 Then
                    aTotalExtraTime = UserOptions.GetInstance().MaximumExtratime * 60
                End If
                ' The message carries Guid.Empty as target and a new Guid. It repeats the current
                ' session hours and laps so that receivers get a full session length with the
                ' updated extra time.
                myListOfMessagesForBroadcast.Add(New UserDefinedSessionLengthUIUpdateMessage(Guid.Empty, Guid.NewGuid, UserOptions.GetInstance().SessionLength, aTotalExtraTime, UserOptions.GetInstance().NumberOfLapsInSession))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tells the update system that this control needs painting after updates.
    ''' </summary>
    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Tells the update system to deliver messages on the UI thread, which the form and project
    ''' item updates here rely on.
    ''' </summary>
    Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Builds the full state a newly attached control needs, in a fixed order. Options and session
    ''' length come first, then tyres and categories, then each car followed by its drivers. Track
    ''' contours, active track, stop times, championship and connection options come last.
    ''' Categories and cars are sent before the driver messages that refer to them.
    ''' </summary>
    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages
        Dim aResult As New List(Of BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage)

        aResult.Add(New TowCalcOptionsUIUpdateMessage(aTargetControlID, myControlID, UserOptions.GetInstance().TowCalculatorSlowSectorThreshold, UserOptions.GetInstance().TowCalculatorNoTowGap, UserOptions.GetInstance().TowCalculatorAditionalSectors))
        aResult.Add(New TrackMapOptionsUIUpdateMessage(aTargetControlID, UserOptions.GetInstance().CarToFollowOnTrackMap, UserOptions.GetInstance().SecondaryCarToFollowOnTrackMap, UserOptions.GetInstance().CarFollowingOnTrackMapEnabled,
UserOptions.GetInstance().TimeLostCarsOnTrackMapEnabled, UserOptions.GetInstance().TimeLostForFuelOnlyPitstop, UserOptions.GetInstance().TimeLostForFuelAndTyresPitstop,
UserOptions.GetInstance().RefuelCompensatedPitTimesEnabled, UserOptions.GetInstance().SecondsToAddPerLapOfFuelUsed, UserOptions.GetInstance().TimeForTyreAndDriverChange))
        aResult.Add(New UserDefinedSessionLengthUIUpdateMessage(aTargetControlID, myControlID, UserOptions.GetInstance().SessionLength, UserOptions.GetInstance().ExtraTime, UserOptions.GetInstance().NumberOfLapsInSession))

        For Each aTyreItem As TyreManufacturerItem In myListOfTyreManufacturers
            aResult.Add(New TyreUIUpdateMessage(aTyreItem.TyreManufacturerName, aTargetControlID, aTyreItem.TyreManufacturerColor))
        Next

        For Each aCategoryItem As CategoryProjectItem In myListOfCategoryProjectItems
            aResult.Add(New CategoryUIUpdateMessage(aCategoryItem.CategoryName, aCategoryItem.CategoryColor))
        Next

        For Each aCarItem As CarProjectItem In myListOfCarProjectItems
            ' A car without a tyre manufacturer is sent with an empty tyre name rather than
            ' dereferencing Nothing.
            If aCarItem.TyreManufacturer Is Nothing Then
                aResult.Add(New CarUIUpdateMessage(aCarItem.CarID, aTargetControlID, CarProjectItem.NO_CALCULATION_REQUIRED, aCarItem.CarColor, CarUIUpdateMessage.MessageType.Add, aCarItem.TeamName, aCarItem.CarMake, "", aCarItem.IsCustomCategory, myControlID, aCarItem.CarReportName, aCarItem.LineStyle, aCarItem.LineWidth, aCarItem.MarkerStyle, aCarItem.MarkerSize, aCarItem.MarkerColour))
            Else
                aResult.Add(New CarUIUpdateMessage(aCarItem.CarID, aTargetControlID, CarProjectItem.NO_CALCULATION_REQUIRED, aCarItem.CarColor, CarUIUpdateMessage.MessageType.Add, aCarItem.TeamName, aCarItem.CarMake, aCarItem.TyreManufacturer.TyreManufacturerName, aCarItem.IsCustomCategory, myControlID, aCarItem.CarReportName, aCarItem.LineStyle, aCarItem.LineWidth, aCarItem.MarkerStyle, aCarItem.MarkerSize, aCarItem.MarkerColour))
            End If

            For Each aDriverItem As DriverProjectItem In aCarItem.ListOfDrivers
                aResult.AddRange(aDriverItem.GetUIUpdateMessage())
            Next
        Next

        ' Both contour messages are always sent, with empty lists or Nothing when no track is
        ' loaded. Receivers can then clear an old track instead of keeping it.
        If myFullTrackData IsNot Nothing Then
            aResult.Add(New TrackContourUIUpdateMessage(myFullTrackData.ListOfPoints, myFullTrackData.SectorInformation))
        Else
            aResult.Add(New TrackContourUIUpdateMessage(New List(Of BrivoVik.Core.Definitions.DataContainers.FullTrackMapDataPoint), New List(Of BrivoVik.Core.Definitions.DataContainers.FullTrackMapSectorInfo)))
        End If

        If myFullTrackDefinition IsNot Nothing Then
            aResult.Add(New TrackContourUIUpdateMessage2(myFullTrackDefinition))
        Else
            aResult.Add(New TrackContourUIUpdateMessage2(Nothing))
        End If

        If myActiveTrackProjectItem IsNot Nothing Then
            aResult.AddRange(myActiveTrackProjectItem.GetUIInitializationMessages(aTargetControlID, myControlID))

        End If

        aResult.Add(New NLSStopTimesUIUpdateMessage(myNLSPitStopTimesDefinition))

        ' Championship and connection option messages are added only when they exist.
        Dim aChampionshipItem As ChampionshipProjectItem = GetActiveChampionship()
        If aChampionshipItem IsNot Nothing Then
            aResult.AddRange(aChampionshipItem.GetUIInitializationMessages(aTargetControlID, myControlID))
        End If

        Dim aConnectionOptionsMessage = GetConnectionOptionsMessage()
        If aConnectionOptionsMessage IsNot Nothing Then
            aResult.Add(aConnectionOptionsMessage)
        End If

        Return aResult
    End Function

    Private Function GetConnectionOptionsMessage() As ConnectionOptionsUIUpdateMessage
        If myLastConnectionOption Is Nothing Then Return Nothing
        ' Copies the additional connection information into a new dictionary keyed the same way.
        ' Without a stored connection option, no message is built.
        Return New ConnectionOptionsUIUpdateMessage(myLastConnectionOption.AdditionalConnectionInformation.ToDictionary(Function(k) k.Key, Function(k) k.Value))
    End Function

    ''' <summary>
    ''' Tells the update system to deliver initialization messages as one bulk set.
    ''' </summary>
    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return True
        End Get
    End Property

    Public Property ReinitializationFlag As Boolean Implements IUIUpdateControl.ReinitializationFlag

    ''' <summary>
    ''' Returns the field's list itself, so messages added by the yellow-flag logic appear in it.
    ''' </summary>
    Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return myListOfMessagesForBroadcast
    End Function


    ''' <summary>
    ''' This control supplies no database messages.
    ''' </summary>
    Function GetDatabaseMessages() As List(Of BrivoVik.Core.Definitions.UIUpdate.Database.IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function


    ''' <summary>
    ''' Stores the latest status message, its state and its status, then forwards the message to
    ''' each workbook. PropertyChanged for IsNetworkConnected lets bindings re-read that property
    ''' after the status changes.
    ''' </summary>
    Private Sub HandleSoftwareStatusUIUpdateMessage(message As BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage)
        Dim aMessage As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.SoftwareStatusUIUpdateMessage = CType(message, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.SoftwareStatusUIUpdateMessage)

        myLastSoftwareStateMessage = aMessage
        myCurrentSoftwareState = aMessage.SoftwareState
        myCurrentSoftwareStatus = aMessage.SoftwareStatus

        For Each aWorkbook In myListOfWorkbooks
            aWorkbook.UpdateSoftwareState(aMessage)
        Next
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsNetworkConnected)))
    End Sub


    ''' <summary>
    ''' Clears the leader lap count and deactivates every driver of every car, without submitting
    ''' driver updates.
    ''' </summary>
    Public Sub HandleResetUIUpdateMessage(message As ResetUIUpdateMessage)
        myNumberOfLapsCompletedByLeader = 0
        For Each aCar As CarProjectItem In myListOfCarProjectItems


            For Each aDriver As DriverProjectItem In aCar.ListOfDrivers
                aDriver.IsActivated = False
            Next
        Next
    End Sub

    ''' <summary>
    ''' Unlike the full reset, this keeps the leader lap count. It submits an update for each
    ''' deactivated driver so other controls see the change.
    ''' </summary>
    Public Sub HandleResetSessionUIUpdateMessage(message As ResetSessionUIUpdateMessage)

        For Each aCar As CarProjectItem In myListOfCarProjectItems
            For Each aDriver As DriverProjectItem In aCar.ListOfDrivers
                aDriver.IsActivated = False
                aDriver.SubmitUIUpdateMessage()
            Next
        Next
    End Sub


    ''' <summary>
    ''' Finds the car by ItemID and returns False when none matches. A known driver, matched by ID
    ''' against DriverName, is activated if needed and submitted once. An unknown driver is created,
    ''' added to the car and activated. Both cases return True.
    ''' </summary>
    Public Function HandleDriverUIUpdateMessage(message As DriverUIUpdateMessage) As Boolean

        Dim aMessage As DriverUIUpdateMessage = message

        For Each aCar As CarProjectItem In myListOfCarProjectItems
            If aCar.CarID = aMessage.ItemID Then
                Dim aDriver As DriverProjectItem = aCar.ListOfDrivers.FirstOrDefault(Function(driver As DriverProjectItem) driver.ID = aMessage.DriverName)
                If aDriver IsNot Nothing Then
                    If aDriver.IsActivated = False Then
                        aDriver.IsActivated = True
                        aDriver.SubmitUIUpdateMessage()
                    End If
                    Return True
                End If

                ' The marker string is kept as the categorisation unless the message carries a
                ' different value, in which case that value is used.
                Dim aCategorisation As String = "%^&*&^%"
                If aMessage.DriverCategorisation <> "%^&*&^%" Then
                    aCategorisation = aMessage.DriverCategorisation
                End If

                ' The line style depends on how many drivers the car already has, so each new
                ' driver of a car gets the next style in turn.
                Dim aNewDriver As New DriverProjectItem(aMessage.DriverName, aCategorisation, aMessage.ItemID, aCar.CarColor, GetLineStyle2(aCar.ListOfDrivers.Count()), myDataDistribution.UIUpdateManager, myControlID)
                aCar.ListOfDrivers.Add(aNewDriver)
                If aNewDriver IsNot Nothing Then
                    If aNewDriver.IsActivated = False Then
                        aNewDriver.IsActivated = True
                        aNewDriver.SubmitUIUpdateMessage()
                    End If
                End If
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Cycles through five dash styles by index. For example, index 7 gives 7 Mod 5 = 2, which is
    ''' Dot.
    ''' </summary>
    Public Shared Function GetLineStyle2(index As Integer) As eDashStyle
        Dim aLineArray() As eDashStyle
        aLineArray = {eDashStyle.Solid, eDashStyle.Dash, eDashStyle.Dot, eDashStyle.DashDot, eDashStyle.DashDotDot}

        index = index Mod aLineArray.Count()
        Return aLineArray(index)
    End Function

    Public Sub HandleDriverOptionsUIUpdateMessage(message As DriverOptionsUIUpdateMessage)
        ' Only driver options sent by the data distribution UI sender are applied. Messages from
        ' any other sender are ignored.
        If message.SenderID <> DataDistribution.DATA_DISTRIBUTION_UI_ID Then Return

        Dim aMessage As DriverOptionsUIUpdateMessage = message
        For Each aCar As CarProjectItem In myListOfCarProjectItems
            If aCar.CarID = message.ItemID Then
                For Each aDriver As DriverProjectItem In aCar.ListOfDrivers
                    ' Stops at the first driver whose ID matches. A report name equal to the
                    ' marker string leaves the existing name unchanged.
                    If aDriver.ID = aMessage.DriverID Then
                        If aMessage.ReportName <> "%^&*&^%" Then
                            aDriver.ReportName = aMessage.ReportName
                        End If
                        Return
                    End If
                Next
            End If
        Next

    End Sub

End Class
