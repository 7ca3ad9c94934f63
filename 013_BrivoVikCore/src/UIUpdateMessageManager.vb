' Routes UI update messages between the data engine and two sets of registered controls: those
' that run on the UI thread and those that do not. Producers clone each message into two queues
' guarded by the shared lock object. UpdateUIThreadItems and UpdateDataThreadItems each drain one
' queue into their own control list, then collect what those controls broadcast back. Registering
' a control sends it a bulk snapshot built from car, category and scoreboard state, and starts
' database reads. Their results come back through ReceiveData, which turns result columns into
' messages and enqueues them the same way.
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Extensions


''' <summary>
''' Implements ISelectStatementReceiver so the select inbox can hand query results back to this
''' instance. ClientID and TransactionIDList identify which submitted reads belong to it.
''' </summary>
Public Class UIUpdateMessageManager
	Implements ISelectStatementReceiver

	'logging object
	Private Shared logger As ExtendedLogger = NLog.LogManager.LogFactory.GetCurrentClassLogger(Of ExtendedLogger)()

	'lock object shared withe DatabaseSharedMem
	Private myLockObject As Object

	'queues
	Private myUIQueue As New Queue(Of IUIUpdateMessage)
	''' <summary>
	''' myUIQueue feeds UI-thread controls and myDataQueue feeds the others. Producers normally put
	''' a separate clone into each, so both sides see every broadcast message and neither side
	''' dequeues the other's copy.
	''' </summary>
	Private myDataQueue As New Queue(Of IUIUpdateMessage)

	'list for controls
	Private myListOfUIUpdatedItems As New List(Of IUIUpdateControl)
	''' <summary>
	''' A control sits in one of these two lists, chosen by RunsInUIThread at registration.
	''' Deregistration reads RunsInUIThread again to pick the list, so the value has to stay the
	''' same while the control is registered.
	''' </summary>
	Private myListOfDataScoreboardUIUpdateItems As New List(Of IUIUpdateControl)

	'data containers
	Public Property DataScoreboard As DataScoreboard
	''' <summary>
	''' Read only when yellow-flag segment results are turned into messages. While it is Nothing,
	''' those segments are sent with time-of-day values of -1.
	''' </summary>
	Public Property SessionInfo As SessionInformation
	''' <summary>
	''' The same list instance the caller owns, not a copy. GetInitializationMessages and the TLWs
	''' result handler read it only while holding myLockObject.
	''' </summary>
	Private myListOfCars As List(Of CarDataItem)
	Private myListOfCategories As BindingList(Of CategoryCorrelationItem)

	'db inbox
	Private myTransactionIDList As New List(Of Guid)
	''' <summary>
	''' Each Create...DatabaseRead registers this instance here before it queues its select
	''' statement on myDbSharedMem.
	''' </summary>
	Private myDbInbox As SelectResultInbox

	'db outbox
	Private myDbSharedMem As DatabaseSharedMem

	''' <summary>
	''' While True, the single-message EnqueueMessageToBothQueues diverts clones into
	''' myListOfReplayUIUpdateMessage instead of the queues. The array overload does not look at
	''' this flag.
	''' </summary>
	Private myIsAdvancingReplay As Boolean = False
	''' <summary>
	''' Buffered replay messages. Emptied when replay advancing is switched on and when
	''' GetAllReplayUIUpdateMessages hands them out.
	''' </summary>
	Private myListOfReplayUIUpdateMessage As New List(Of IUIUpdateMessage)

	''' <summary>
	''' Bound as a parameter value into every database read this class builds. It must be set before
	''' controls register if their reads are to target the intended session.
	''' </summary>
	Public Property CurrentSessionID As Guid = Guid.Empty

	''' <summary>
	''' When True, both EnqueueMessageToBothQueues overloads drop messages without storing them.
	''' Registration snapshots and requested initialization replies bypass this flag and still reach
	''' the queues.
	''' </summary>
	Public Property BlockUIUpdateMessages As Boolean = False

	''' <summary>
	''' Optional: when Nothing, the initialization snapshot simply has no track message.
	''' </summary>
	Public Property TrackInformation As TrackDefinition

	''' <summary>
	''' Optional: when Nothing, no UserOptionsUIUpdateMessage is added to snapshots.
	''' </summary>
	Private myStatsSettingsContainer As StatisticsSettingsContainer

	''' <summary>
	''' Generated once per instance and passed into every select message this class submits. Also
	''' exposed through ClientID for the inbox.
	''' </summary>
	Private myClientID As Guid = Guid.NewGuid

	''' <summary>
	''' Stores references only. The car list, category list and settings container stay shared with
	''' the caller, and are read later whenever a snapshot is built.
	''' </summary>
	Public Sub New(aDbInbox As SelectResultInbox, aDbSharedMem As DatabaseSharedMem, aLockObject As Object, aListOfCars As List(Of CarDataItem), aListOfCategories As BindingList(Of CategoryCorrelationItem), aStatsSettingsContainer As StatisticsSettingsContainer)
		myDbInbox = aDbInbox
		myDbSharedMem = aDbSharedMem
		myLockObject = aLockObject
		myListOfCars = aListOfCars
		myListOfCategories = aListOfCategories
		myStatsSettingsContainer = aStatsSettingsContainer
	End Sub

	''' <summary>
	''' Returns Nothing when the UI queue is empty, which is the signal UpdateUIThreadItems uses to
	''' end its drain loop. Private because only that loop consumes this queue.
	''' </summary>
	Private Function DequeueMessageFromUIQueue() As IUIUpdateMessage
		Dim tempToReturn As IUIUpdateMessage = Nothing

		SyncLock myLockObject
			If myUIQueue.Count > 0 Then
				tempToReturn = myUIQueue.Dequeue()
			End If
		End SyncLock

		Return tempToReturn
	End Function

	''' <summary>
	''' Data-queue counterpart. It is public, so other code can pull from the same queue. Nothing
	''' means empty and ends the loop in UpdateDataThreadItems.
	''' </summary>
	Public Function DequeueMessageFromDataQueue() As IUIUpdateMessage
		Dim tempToReturn As IUIUpdateMessage = Nothing

		SyncLock myLockObject
			If myDataQueue.Count > 0 Then
				tempToReturn = myDataQueue.Dequeue()
			End If
		End SyncLock

		Return tempToReturn
	End Function

	''' <summary>
	''' Discards every pending data-side message, including bulk snapshots queued by registration.
	''' Controls on that side then miss them unless they are re-registered.
	''' </summary>
	Public Sub ClearDataQueue()
		SyncLock myLockObject
			myDataQueue.Clear()
		End SyncLock
	End Sub

	''' <summary>
	''' With the block flag off, the clone or clones are placed under one lock, so no other producer
	''' can get between the two enqueues. During replay advancing, one clone is buffered and neither
	''' queue receives the message.
	''' </summary>
	Public Sub EnqueueMessageToBothQueues(aMessage As BaseUIUpdateMessage)
		If BlockUIUpdateMessages = False Then
			SyncLock myLockObject
				If myIsAdvancingReplay Then
					myListOfReplayUIUpdateMessage.Add(aMessage.Clone)
				Else
					myUIQueue.Enqueue(aMessage.Clone) 'I need to Enqueue a cloned since each control will dequeue and use it.  If i don't clone, then aMessage copy will be concurrently Dequeued and used across multiple threads causing multiple update events ex: StintUIUpdate raising an event 2 or 3 times...
					myDataQueue.Enqueue(aMessage.Clone)
				End If
			End SyncLock
		End If
	End Sub

	''' <summary>
	''' Takes and releases the lock once per element. Another producer's messages may land between
	''' elements, but each element still reaches both queues together. Replay status is not
	''' consulted here.
	''' </summary>
	Public Sub EnqueueMessageToBothQueues(aMessageArray As IUIUpdateMessage())
		If BlockUIUpdateMessages = False Then
			' An empty array enqueues nothing. The update loops call this every cycle even when no
			' control broadcast anything.
			For tempIdx As Integer = 0 To aMessageArray.Length - 1
				SyncLock myLockObject
					myUIQueue.Enqueue(aMessageArray(tempIdx).Clone) 'I need to Enqueue a cloned since each control will dequeue and use it.  If i don't clone, then aMessage copy will be concurrently Dequeued and used across multiple threads causing multiple update events ex: StintUIUpdate raising an event 2 or 3 times...
					myDataQueue.Enqueue(aMessageArray(tempIdx).Clone)
				End SyncLock
			Next
		End If
	End Sub

	''' <summary>
	''' Switching on discards anything buffered from an earlier replay pass. Switching off keeps the
	''' buffer, so GetAllReplayUIUpdateMessages can still collect it.
	''' </summary>
	Public Sub SetAdvancingReplayStatus(advanceReplay As Boolean)
		myIsAdvancingReplay = advanceReplay
		If myIsAdvancingReplay Then
			myListOfReplayUIUpdateMessage.Clear()
		End If
	End Sub

	''' <summary>
	''' Copies and clears inside one lock. A message buffered concurrently is therefore either in
	''' the returned list or kept for the next call; it is never lost between the copy and the
	''' clear.
	''' </summary>
	Public Function GetAllReplayUIUpdateMessages() As List(Of IUIUpdateMessage)
		SyncLock myLockObject
			GetAllReplayUIUpdateMessages = myListOfReplayUIUpdateMessage.ToList
			myListOfReplayUIUpdateMessage.Clear()
		End SyncLock
	End Function

	''' <summary>
	''' Public entry point that always records the control in a list. Re-registration from
	''' RefreshAllControls, or from a set reinitialization flag, reuses the private overload with
	''' aShouldAddControl False.
	''' </summary>
	Public Sub RegiesterIUIUpdateControl(aControl As IUIUpdateControl, aListOfCars As List(Of CarDataItem), aListOfCategories As BindingList(Of CategoryCorrelationItem), aTrackInfo As TrackDefinition, aDataScoreboard As DataScoreboard, aStatsSettingsContainer As StatisticsSettingsContainer)
		RegiesterIUIUpdateControl(aControl, aListOfCars, aListOfCategories, aTrackInfo, True, aDataScoreboard, aStatsSettingsContainer)
	End Sub

	''' <summary>
	''' Builds the snapshot first, then queues it as a system bulk message on both queues, then
	''' optionally records the control. Any exception is logged and swallowed, so a failure while
	''' building the snapshot leaves a new control unregistered.
	''' </summary>
	Private Sub RegiesterIUIUpdateControl(aControl As IUIUpdateControl, aListOfCars As List(Of CarDataItem), aListOfCategories As BindingList(Of CategoryCorrelationItem), aTrackInfo As TrackDefinition, aShouldAddControl As Boolean, aDataScoreboard As DataScoreboard, aStatsSettingsContainer As StatisticsSettingsContainer)
		Dim tempListOfInitializationMessage As List(Of IUIUpdateMessage)
		Try
			' The snapshot leaves out this control's own initialization messages, because
			' GetInitializationMessages skips the entry whose ControlID matches the sender.
			tempListOfInitializationMessage = GetInitializationMessages(aControl)

			SyncLock myLockObject
				' The two bulk messages share one inner list. Both are addressed to this control's
				' ID, so the target filter in the update loops lets only this control receive
				' them. Only the queue for the control's own side actually delivers one.
				myUIQueue.Enqueue(New BulkRefreshDataUIUpdateMessage(aControl.ControlID, tempListOfInitializationMessage, eBulkMessageSource.System))
				myDataQueue.Enqueue(New BulkRefreshDataUIUpdateMessage(aControl.ControlID, tempListOfInitializationMessage, eBulkMessageSource.System))
			End SyncLock

			' False on re-registration, which keeps the same control from being added to a list
			' twice.
			If aShouldAddControl Then
				If aControl.RunsInUIThread Then
					myListOfUIUpdatedItems.Add(aControl)
				Else
					myListOfDataScoreboardUIUpdateItems.Add(aControl)
				End If

				' Controls that can trigger their own snapshots get a delegate bound to the
				' one-argument GetInitializationMessages. It returns the list to them directly
				' instead of queueing it.
				If GetType(ITriggerUIUpdateInitializationMessages).IsAssignableFrom(aControl.GetType) Then
					CType(aControl, ITriggerUIUpdateInitializationMessages).TriggerInitializationMessagesDelegate = New GetInitializationMessagesDelegate(AddressOf GetInitializationMessages)
				End If

				If GetType(IInitializationRequesterControl).IsAssignableFrom(aControl.GetType) Then
					' Lets the control ask for a fresh snapshot later. The handler is removed
					' again in DeregisterIUIUpdateControl.
					AddHandler CType(aControl, IInitializationRequesterControl).RequestInitializationMessages, AddressOf HandleRequestInitializationMessages
				End If
			End If
		Catch ex As Exception
			' Logs with a fixed tag and returns normally, so callers get no signal that
			' registration failed.
			logger.Error(ex, "{8AD6236A-01BF-41A6-9D0B-64799A0DAFF5}", "Error in RegiesterIUIUpdateControl")
		End Try
	End Sub

	''' <summary>
	''' Answers a control's own request. The snapshot uses the database requests carried in the
	''' event args instead of the control's GetDatabaseRequests. Unlike registration, nothing here
	''' catches exceptions.
	''' </summary>
	Private Sub HandleRequestInitializationMessages(sender As Object, e As UIUpdateRequestInitializationEventArgs)
		Dim tempListOfInitializationMessage As List(Of IUIUpdateMessage)
		tempListOfInitializationMessage = GetInitializationMessages(e.Sender, e)
		' e.Id becomes the bulk message's routing ID, so the requesting control can match this
		' reply to its request.
		Dim tempNewBulkRefreshDataUIUpdateMsg As New BulkRefreshDataUIUpdateMessage(e.Sender.ControlID, tempListOfInitializationMessage, e.Id, eBulkMessageSource.System)

		SyncLock myLockObject
			' The reply goes into only the queue for the side the control runs on, so controls on
			' the other side never see it.
			If e.Sender.RunsInUIThread Then
				myUIQueue.Enqueue(tempNewBulkRefreshDataUIUpdateMsg.Clone)
			Else
				myDataQueue.Enqueue(tempNewBulkRefreshDataUIUpdateMsg.Clone)
			End If
		End SyncLock

	End Sub

	''' <summary>
	''' Overload used by registration and by the delegate given to controls. With no event args, the
	''' control's own GetDatabaseRequests decide which reads are started.
	''' </summary>
	Function GetInitializationMessages(sender As IUIUpdateControl) As List(Of IUIUpdateMessage)
		Return GetInitializationMessages(sender, Nothing)
	End Function

	''' <summary>
	''' Builds a full snapshot under the shared lock, in a fixed order. First a reset, then track,
	''' per-car, per-category and scoreboard messages, then other controls' contributions and user
	''' options. Last, it starts the database reads the sender asked for. Those reads only queue
	''' select statements here; their rows arrive later through ReceiveData as separate messages.
	''' </summary>
	Function GetInitializationMessages(sender As IUIUpdateControl, uiUpdateRequestInitializationEventArgs As UIUpdateRequestInitializationEventArgs) As List(Of IUIUpdateMessage)
		Dim tempToReturn As New List(Of IUIUpdateMessage)

		SyncLock myLockObject
			'add unsubscribed message to invalidate all data
			tempToReturn.Add(New ResetUIUpdateMessage())

			If Not TrackInformation Is Nothing Then
				' The count passed is the number of on-track sectors in the track definition. For
				' example, a track with three on-track sectors sends 3.
				tempToReturn.Add(New TrackUIUpdateMessage("All", TrackInformation.ListOfOnTrackSectors.Count, TrackInformation))
			End If

			' Every car contributes the same sequence of messages. The whole list is later wrapped
			' in one bulk message, so the order here is the order in which the receiver processes
			' them.
			For Each tempCarDataItem In myListOfCars
				'adding subscribed messages to be read by recipient during initialization
				tempToReturn.Add(New CarUIUpdateMessage(tempCarDataItem.CarID, Guid.Empty, tempCarDataItem.CurrentCategoryID, tempCarDataItem.CarColor, CarUIUpdateMessage.MessageType.Add, tempCarDataItem.OriginalTeamName, tempCarDataItem.OriginalCarMake, "", tempCarDataItem.IsCustomCategory, DataDistribution.DATA_DISTRIBUTION_UI_ID, tempCarDataItem.CarReportName, tempCarDataItem.LineStyle, tempCarDataItem.LineWidth, tempCarDataItem.MarkerStyle, tempCarDataItem.MarkerSize, tempCarDataItem.MarkerColour))
				tempToReturn.Add(New PositionUIUpdateMessage(tempCarDataItem.CarID, Guid.Empty, tempCarDataItem.Position, PositionUIUpdateMessage.PositionType.Overall, PositionUIUpdateMessage.PositionUpdateLocationEnum.AllLocations, tempCarDataItem.NumberOfPositionsGainedLastLapOverall))
				' The class position passes Integer.MaxValue for positions gained. The overall
				' message above carries the car's last-lap gain instead.
				tempToReturn.Add(New PositionUIUpdateMessage(tempCarDataItem.CarID, Guid.Empty, tempCarDataItem.PositionInClass, PositionUIUpdateMessage.PositionType.Category, PositionUIUpdateMessage.PositionUpdateLocationEnum.ClassOnly, Integer.MaxValue))
				tempToReturn.AddRange(tempCarDataItem.GetDriverUIUpdateMessages(Me, Guid.Empty))
				tempToReturn.AddRange(tempCarDataItem.GetAllStintUIUpdateMessages2(Guid.Empty))
				tempToReturn.AddRange(tempCarDataItem.GetDriverBestUIUpdateMessages(Guid.Empty))
				tempToReturn.AddRange(tempCarDataItem.GetLapBestUIUpdateMessage(Guid.Empty))
				tempToReturn.AddRange(tempCarDataItem.GetGapMessages(Guid.Empty))
				tempToReturn.Add(New CarStatusUIUpdateMessage(tempCarDataItem.CarID, Guid.Empty, tempCarDataItem.CurrentStatus, tempCarDataItem.ElapsedTime, tempCarDataItem.CurrentTimeOfDay))
				tempToReturn.Add(tempCarDataItem.GetLastPitstopUIUpdateMessage2(Guid.Empty))
				tempToReturn.AddRange(tempCarDataItem.GetStintUIUpdateMessages2(Guid.Empty))
				' Lap messages and estimated-time-remaining messages can come back as Nothing and
				' are skipped then. The other per-car getters are added without a check.
				Dim tempGetLapUIUpdateMessage = tempCarDataItem.GetLapUIUpdateMessage(Me, Guid.Empty)
				If Not tempGetLapUIUpdateMessage Is Nothing Then
					tempToReturn.AddRange(tempGetLapUIUpdateMessage)
				End If
				tempToReturn.AddRange(tempCarDataItem.GetUpdateMessagesForAllAverageManagers(Guid.Empty))
				tempToReturn.Add(tempCarDataItem.GetWECQualiResultUIUpdateMessage(Guid.Empty))
				tempToReturn.Add(tempCarDataItem.GetAttackModeUIMessage(Guid.Empty))
				tempToReturn.Add(tempCarDataItem.GetJokerMessage(Guid.Empty))
				tempToReturn.Add(tempCarDataItem.GetTechnicalPitStopMessage(Guid.Empty))
				tempToReturn.Add(tempCarDataItem.GetTrackGapUIUpdateMessage(False))
				Dim temp = tempCarDataItem.GetEstimatedTimeRemainingUIUpdateMessage(Guid.Empty, True)
				If Not temp Is Nothing Then
					For Each tempMessage In temp
						tempToReturn.Add(tempMessage)
					Next
				End If
				tempToReturn.AddRange(tempCarDataItem.GetTrackLimitsRefreshMessages(Guid.Empty))
			Next

			' Each category adds its colour message and then its best messages. The scoreboard
			' bests follow after all categories.
			For Each tempCategoryCorrelationItem In myListOfCategories
				tempToReturn.Add(New CategoryUIUpdateMessage(tempCategoryCorrelationItem.CategoryID, tempCategoryCorrelationItem.ClassColor))
				tempToReturn.AddRange(tempCategoryCorrelationItem.GetBestsUIMessages(Guid.Empty))
			Next
			' DataScoreboard must be set before any snapshot is built, because it is dereferenced
			' here without a check. From registration the resulting exception is logged; from a
			' control's request it propagates.
			tempToReturn.AddRange(Me.DataScoreboard.GetBestsUIMessages(Guid.Empty))

			' The sender is skipped, so it does not receive its own contributions back. A control
			' that throws is logged and skipped, and the rest of the snapshot stays intact.
			For Each tempUIUpdatedItem In myListOfUIUpdatedItems
				If tempUIUpdatedItem.ControlID = sender.ControlID Then
					Continue For
				End If
				Try
					Dim tempGetInitMsgs = tempUIUpdatedItem.GetInitializationMessages(Guid.Empty)
					' A control returning Nothing or an empty list adds nothing.
					If Not tempGetInitMsgs Is Nothing AndAlso tempGetInitMsgs.Count > 0 Then
						tempToReturn.AddRange(tempGetInitMsgs)
					End If
				Catch ex As Exception
					logger.Error(ex, "{18C48127-382E-4AC6-9613-B530099A9671}", "Exception thrown by control when getting initialization messages")
				End Try
			Next
			' Same pass over controls that do not run on the UI thread, so each side's controls
			' feed the other side's snapshots too.
			For Each tempUIUpdatedItem In myListOfDataScoreboardUIUpdateItems
				If tempUIUpdatedItem.ControlID = sender.ControlID Then
					Continue For
				End If
				Try
					Dim tempGetInitMsgs = tempUIUpdatedItem.GetInitializationMessages(Guid.Empty)
					If Not tempGetInitMsgs Is Nothing AndAlso tempGetInitMsgs.Count > 0 Then
						tempToReturn.AddRange(tempGetInitMsgs)
					End If
				Catch ex As Exception
					logger.Error(ex, "{47D686B0-BDEA-4F97-8486-966D659AEE39}", "Exception thrown by control when getting initialization messages")
				End Try
			Next

			' User options carry the statistics settings plus the global flag for showing lap
			' times as speed.
			If Not myStatsSettingsContainer Is Nothing Then
				tempToReturn.Add(New UserOptionsUIUpdateMessage(Guid.Empty, myStatsSettingsContainer.XBestLapsQuantity, myStatsSettingsContainer.XPercentBestLapsPercentage, myStatsSettingsContainer.MovingLaptimeAverageWindowSize, myStatsSettingsContainer.MovingLaptimeAverageXBestLaps, BrivoVikCoreGlobals.ShowLapTimesAsSpeed))
			End If

			'if uiUpdateRequestInitializationEventArgs is not null, use this instead of sender.Getdatabaserequests
			Dim tempDatabaseRequests As DatabaseRequest()
			If Not uiUpdateRequestInitializationEventArgs Is Nothing Then
				tempDatabaseRequests = uiUpdateRequestInitializationEventArgs.DatabaseRequests
			Else
				tempDatabaseRequests = sender.GetDatabaseRequests
			End If

			' A control with no database requests gets only the in-memory snapshot and no later
			' database messages.
			If tempDatabaseRequests IsNot Nothing Then
				' Each request starts one or more independent reads. For example, a
				' LapsAndSectorsCar request whose first ID is a car ID starts three reads for that
				' car: laps with sectors, speed traps and pit stops.
				For tempDbRequestIdx As Integer = 0 To tempDatabaseRequests.Count - 1
					Dim tempDbRequest As DatabaseRequest = tempDatabaseRequests(tempDbRequestIdx)
					Select Case tempDbRequest.DatabaseRequestType
						Case Enums.eDatabaseRequestType.LapCar
							' CreateLapDatabaseRead filters only on the session, so this reads
							' laps of every car. Its reply is always requested as a bulk message.
							CreateLapDatabaseRead(CurrentSessionID, tempDbRequest.ControlID, sender, True, tempDbRequest.RoutingId)
						Case Enums.eDatabaseRequestType.LapsAndSectorsCar
							' Only the first ID is used. An empty ID array starts no read for this
							' request.
							If tempDbRequest.IDs.Length > 0 Then
								CreateLapAndSectorTimeDatabaseRead(CurrentSessionID, tempDbRequest.IDs(0), tempDbRequest.ControlID, sender.UseBulkInitialization, tempDbRequest.RoutingId)
								CreateSpeedTrapDatabaseRead(CurrentSessionID, tempDbRequest.IDs(0), tempDbRequest.ControlID, sender.UseBulkInitialization, tempDbRequest.RoutingId)
								CreatePitStopDatabaseRead(CurrentSessionID, tempDbRequest.IDs(0), tempDbRequest.ControlID, sender.UseBulkInitialization, tempDbRequest.RoutingId)
							End If
						Case Enums.eDatabaseRequestType.PitStops
							' String.Empty makes CreatePitStopDatabaseRead leave out the car
							' filter, so stops for every car in the session are read.
							CreatePitStopDatabaseRead(CurrentSessionID, String.Empty, tempDbRequest.ControlID, sender.UseBulkInitialization, tempDbRequest.RoutingId)
						Case Enums.eDatabaseRequestType.RaceControlMessages
							' Race control, track-limits warning and yellow-flag segment reads
							' always request bulk replies, whatever the sender's
							' UseBulkInitialization says.
							CreateRaceControlMessageDatabaseRead(CurrentSessionID, tempDbRequest.ControlID, True, tempDbRequest.RoutingId)
						Case Enums.eDatabaseRequestType.TLWs
							CreateTLWsDatabaseRead(CurrentSessionID, tempDbRequest.ControlID, True, tempDbRequest.RoutingId)
						Case Enums.eDatabaseRequestType.YellowFlagSegments
							CreateAllYellowFlagSegmentInfoDatabaseRead(CurrentSessionID, tempDbRequest.ControlID, True, tempDbRequest.RoutingId)
						Case Enums.eDatabaseRequestType.LapsAndSectorsAllCars
							CreateLapAndSectorTimeAllCarsDatabaseRead(CurrentSessionID, tempDbRequest.ControlID, sender.UseBulkInitialization, tempDbRequest.RoutingId)
						Case Enums.eDatabaseRequestType.StintTyresForAllCars
							CreateAllTyresLapTimeDatabaseRead(CurrentSessionID, tempDbRequest.ControlID, sender.UseBulkInitialization, tempDbRequest.RoutingId)
						Case Enums.eDatabaseRequestType.SpeedTraps
							CreateAllSpeedTrapDatabaseRead(CurrentSessionID, tempDbRequest.ControlID, sender.UseBulkInitialization, tempDbRequest.RoutingId)
						Case Enums.eDatabaseRequestType.SessionNotes
							CreateSessionNotesDatabaseRead(CurrentSessionID, tempDbRequest.ControlID, sender.UseBulkInitialization, tempDbRequest.RoutingId)
						Case Enums.eDatabaseRequestType.LapNumericTags
							CreateLapNumericTagsDatabaseRead(CurrentSessionID, tempDbRequest.IDs, tempDbRequest.ControlID, sender.UseBulkInitialization, tempDbRequest.RoutingId)
						Case Enums.eDatabaseRequestType.StintNumericTags
							CreateStintNumericTagsDatabaseRead(CurrentSessionID, tempDbRequest.IDs, tempDbRequest.ControlID, sender.UseBulkInitialization, tempDbRequest.RoutingId)
						Case Else
							'ignore
					End Select
				Next tempDbRequestIdx
			End If
		End SyncLock

		Return tempToReturn
	End Function

	''' <summary>
	''' Sends a fresh snapshot to every registered control without changing the lists. Each
	''' control's database requests are started again as part of its snapshot.
	''' </summary>
	Public Sub RefreshAllControls(aListOfCars As List(Of CarDataItem), aListOfCategories As BindingList(Of CategoryCorrelationItem), aTrackInfo As TrackDefinition, aDataScoreboard As DataScoreboard, aStatsSettingsContainer As StatisticsSettingsContainer)

		'Also resend all records

		'Reregieser all controls
		For Each tempUIUpdatedItem In myListOfUIUpdatedItems
			RegiesterIUIUpdateControl(tempUIUpdatedItem, aListOfCars, aListOfCategories, aTrackInfo, False, aDataScoreboard, aStatsSettingsContainer)
		Next
		For Each tempUIUpdatedItem In myListOfDataScoreboardUIUpdateItems
			RegiesterIUIUpdateControl(tempUIUpdatedItem, aListOfCars, aListOfCategories, aTrackInfo, False, aDataScoreboard, aStatsSettingsContainer)
		Next

	End Sub

	''' <summary>
	''' Removes the control from the list chosen by its current RunsInUIThread and unhooks the
	''' request handler. Messages already queued for it stay queued, but the update loops no longer
	''' reach it because no list holds it.
	''' </summary>
	Public Sub DeregisterIUIUpdateControl(aControl As IUIUpdateControl)
		SyncLock myLockObject
			If aControl.RunsInUIThread Then
				myListOfUIUpdatedItems.Remove(aControl)
			Else
				myListOfDataScoreboardUIUpdateItems.Remove(aControl)
			End If
		End SyncLock

		If GetType(IInitializationRequesterControl).IsAssignableFrom(aControl.GetType) Then
			RemoveHandler CType(aControl, IInitializationRequesterControl).RequestInitializationMessages, AddressOf HandleRequestInitializationMessages
		End If

	End Sub

	''' <summary>
	''' Runs one UI-thread cycle: re-register flagged controls, deliver the session status message
	''' and then everything in the UI queue, paint, and gather what controls emitted. Returns True
	''' when an untargeted ResetUIUpdateMessage was delivered during the cycle. If
	''' aSessionStatusUIUpdateMessage is Nothing, the delivery loop does not run and the queue waits
	''' for the next cycle.
	''' </summary>
	Public Function UpdateUIThreadItems(aSessionStatusUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean, aListOfCars As List(Of CarDataItem), aListOfCategories As BindingList(Of CategoryCorrelationItem), aTrackInfo As TrackDefinition, aDataScoreboard As DataScoreboard, aStatsSettingsContainer As StatisticsSettingsContainer) As Boolean

		'----------------------------------------------------------------------------
		'Loop through all uichangecontrol and check for reinitialization
		'----------------------------------------------------------------------------

		'----------------------------------------------------------------------------
		'Loop through all messageHandlers to have them handle the messages
		'----------------------------------------------------------------------------

		Dim tempDataReset As Boolean = False

		For Each tempUIUpdatedItem In myListOfUIUpdatedItems
			' The flag is cleared before re-registering, so a control that sets it again later is
			' picked up on a later cycle. The snapshot queued here is delivered by the drain loop
			' below, in this same call.
			If tempUIUpdatedItem.ReinitializationFlag Then
				tempUIUpdatedItem.ReinitializationFlag = False
				RegiesterIUIUpdateControl(tempUIUpdatedItem, aListOfCars, aListOfCategories, aTrackInfo, False, aDataScoreboard, aStatsSettingsContainer)
			End If
		Next

		Dim tempUIUpdateMessage As IUIUpdateMessage = aSessionStatusUIUpdateMessage

		' Loops until the queue is empty. Messages enqueued by other threads while it drains are
		' delivered in this same call.
		Do Until tempUIUpdateMessage Is Nothing

			' The filters apply in order: target ID, then sender, then black list. For example, a
			' message targeted at control X reaches only X, and if X is also its sender, not even
			' X.
			For Each tempUIUpdatedItem In myListOfUIUpdatedItems
				If tempUIUpdateMessage.TargetControlID <> Guid.Empty AndAlso tempUIUpdatedItem.ControlID <> tempUIUpdateMessage.TargetControlID Then
					Continue For 'When a targetControlID is set, we only update this specific control which matches the ID...
				End If
				If tempUIUpdateMessage.SenderID <> Guid.Empty AndAlso tempUIUpdateMessage.SenderID = tempUIUpdatedItem.ControlID Then
					Continue For 'Changes made by a specific control should not be updated by the same control itself
				End If
				If tempUIUpdateMessage.BlackListedIDs().Contains(tempUIUpdatedItem.ControlID) Then
					Continue For ' Do not send this message to this control
				End If

				Try
					' Controls without bulk support get the bulk's inner messages one by one, in
					' list order. If one of them throws, the rest of that bulk is skipped for that
					' control, and delivery goes on with the next control.
					If TypeOf tempUIUpdateMessage Is BulkRefreshDataUIUpdateMessage AndAlso Not tempUIUpdatedItem.UseBulkInitialization Then
						'If it's a buik but the control cannot handle it, then send messages individually
						With CType(tempUIUpdateMessage, BulkRefreshDataUIUpdateMessage)
							For Each tempUIUpdateMessageData In .ListOfUIUpdateMessages
								tempUIUpdatedItem.ReceiveUIUpdateMessage(tempUIUpdateMessageData)
							Next
						End With
					Else
						tempUIUpdatedItem.ReceiveUIUpdateMessage(tempUIUpdateMessage)
					End If
				Catch ex As Exception
					logger.Error(ex, "{14FEF79E-BA89-4DA5-AFC5-2E8F3641BE09}", "Exception thrown by control when receiving UIUpdateMessage")
				End Try
			Next
			' Only a reset with no target counts. The resets at the head of registration snapshots
			' sit inside bulk messages, so they fail this TypeOf check.
			If TypeOf tempUIUpdateMessage Is ResetUIUpdateMessage AndAlso tempUIUpdateMessage.TargetControlID = Guid.Empty Then
				tempDataReset = True
			End If

			' Dequeues only after handling, so the session status message always goes first and
			' never enters the queue itself.
			tempUIUpdateMessage = DequeueMessageFromUIQueue()

		Loop

		'----------------------------------------------------------------------------
		'Repaint all controls requiring repaint
		'----------------------------------------------------------------------------
		Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)
		' After delivery, each control paints only when it reports that it needs to. It then hands
		' over its broadcast messages and database messages. Each step has its own Try, so one
		' failing neither stops the others nor the remaining controls.
		For Each tempUIUpdatedItem In myListOfUIUpdatedItems
			'only repaint controls that need it
			If tempUIUpdatedItem.RequiresPaint Then
				Try
					tempUIUpdatedItem.PaintControl(aSessionStatusUIUpdateMessage, aFlashFlag)
				Catch ex As Exception
					logger.Error(ex, "{51E039A6-6BEA-4EF1-BAAC-674D8362976C}", "Error painting UIUpdateControl")
				End Try
			End If


			Try
				Dim tempBroadcastMessaged = tempUIUpdatedItem.BroadcastUIUpdateMessages
				If Not tempBroadcastMessaged Is Nothing AndAlso tempBroadcastMessaged.Count > 0 Then
					tempListOfUIUpdateMessage.AddRange(tempBroadcastMessaged)
					' Clears the returned collection after copying it, so the same broadcasts are
					' not collected again in the next cycle.
					tempBroadcastMessaged.Clear()
				End If
			Catch ex As Exception
				logger.Error(ex, "{969E6BBE-7FA2-405B-BF13-2658338CDDBC}", "Error getting UIUpdateMessages from control")
			End Try
			Try
				Dim tempBroadcastDatabaseMessage = tempUIUpdatedItem.GetDatabaseMessages
				If Not tempBroadcastDatabaseMessage Is Nothing AndAlso tempBroadcastDatabaseMessage.Count > 0 Then
					For Each tempDatabaseMessage In tempBroadcastDatabaseMessage
						' The first matching TypeOf branch wins. Inserts, insert-or-updates and
						' deletes all go through AddInsertMessageToQueue; only plain updates use
						' AddUpdateMessageToQueue.
						If TypeOf tempDatabaseMessage Is DbInsertUpdateMessage Then
							Dim tempDbInsertUpdateMessage As DbInsertUpdateMessage = CType(tempDatabaseMessage, DbInsertUpdateMessage)
							Me.myDbSharedMem.AddInsertMessageToQueue(New DB_GenericInsertUpdateMessage(tempDbInsertUpdateMessage.InsertString, tempDbInsertUpdateMessage.InsertParameters, tempDbInsertUpdateMessage.UpdateString, tempDbInsertUpdateMessage.UpdateParameters))
						ElseIf TypeOf tempDatabaseMessage Is DbInsertMessage Then
							Dim tempDbInsertMessage As DbInsertMessage = CType(tempDatabaseMessage, DbInsertMessage)
							Me.myDbSharedMem.AddInsertMessageToQueue(New DB_GenericInsertMessage(tempDbInsertMessage.InsertString, tempDbInsertMessage.InsertParameters))
						ElseIf TypeOf tempDatabaseMessage Is DbUpdateMessage Then
							Dim tempDbUpdateMessage As DbUpdateMessage = CType(tempDatabaseMessage, DbUpdateMessage)
							Me.myDbSharedMem.AddUpdateMessageToQueue(New DB_GenericUpdateMessage(tempDbUpdateMessage.UpdateString, tempDbUpdateMessage.UpdateParameters))
						ElseIf TypeOf tempDatabaseMessage Is DbDeleteMessage Then
							Dim tempDbDeleteMessage As DbDeleteMessage = CType(tempDatabaseMessage, DbDeleteMessage)
							Dim tempParameters As GenericParameter() = Nothing
							If tempDbDeleteMessage.DeleteParameters IsNot Nothing Then
								' Delete parameters arrive as key-value pairs and become
								' GenericParameter objects. Nothing is passed on as Nothing.
								tempParameters = tempDbDeleteMessage.DeleteParameters.Select(Function(x) New GenericParameter(x.Key, x.Value)).ToArray
							End If
							Me.myDbSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage(tempDbDeleteMessage.DeleteString, tempParameters))
						End If
					Next
					' Clearing the control's database message collection after forwarding keeps
					' the same statements from being submitted twice.
					tempBroadcastDatabaseMessage.Clear()
				End If

			Catch ex As Exception
				logger.Error(ex, "{7060C9E7-85EB-4226-85FD-15255F92ED0E}", "Error getting UI Db Messages from control")
			End Try
		Next
		' Collected broadcasts go to both queues, so data-side controls receive them. They also
		' come back to this side on the next cycle, where the SenderID filter keeps a message away
		' from the control it names as sender.
		Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)

		Return tempDataReset

	End Function

	''' <summary>
	''' Drops all pending UI-side messages without delivering them.
	''' </summary>
	Public Sub ClearUIUpdateQueue()
		SyncLock myLockObject
			myUIQueue.Clear()
		End SyncLock
	End Sub

	''' <summary>
	''' Data-thread twin of UpdateUIThreadItems. It works on the non-UI control list and the data
	''' queue, with the same filters, bulk unpacking, painting and collection steps.
	''' </summary>
	Public Function UpdateDataThreadItems(aSessionStatusUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean, aListOfCars As List(Of CarDataItem), aListOfCategories As BindingList(Of CategoryCorrelationItem), aTrackInfo As TrackDefinition, aDataScoreboard As DataScoreboard, aStatsSettingsContainer As StatisticsSettingsContainer) As Boolean

		'----------------------------------------------------------------------------
		'Loop through all uichangecontrol and check for reinitialization
		'----------------------------------------------------------------------------

		'----------------------------------------------------------------------------
		'Loop through all messageHandlers to have them handle the messages
		'----------------------------------------------------------------------------

		Dim tempDataReset As Boolean = False

		For Each tempUIUpdatedItem In Me.myListOfDataScoreboardUIUpdateItems
			If tempUIUpdatedItem.ReinitializationFlag Then
				tempUIUpdatedItem.ReinitializationFlag = False
				RegiesterIUIUpdateControl(tempUIUpdatedItem, aListOfCars, aListOfCategories, aTrackInfo, False, aDataScoreboard, aStatsSettingsContainer)
			End If
		Next

		Dim tempUIUpdateMessage As IUIUpdateMessage = aSessionStatusUIUpdateMessage

		Do Until tempUIUpdateMessage Is Nothing

			For Each tempUIUpdatedItem In Me.myListOfDataScoreboardUIUpdateItems
				' In Visual Basic, comparing a Guid with Nothing compares it with Guid.Empty, so
				' these checks behave like the Guid.Empty checks in the UI loop.
				If tempUIUpdateMessage.TargetControlID <> Nothing AndAlso tempUIUpdatedItem.ControlID <> tempUIUpdateMessage.TargetControlID Then
					Continue For 'When a targetControlID is set, we only update this specific control which matches the ID...
				End If
				If tempUIUpdateMessage.SenderID <> Nothing AndAlso tempUIUpdateMessage.SenderID = tempUIUpdatedItem.ControlID Then
					Continue For 'Changes made by a specific control should not be updated by the same control itself
				End If
				If tempUIUpdateMessage.BlackListedIDs().Contains(tempUIUpdatedItem.ControlID) Then
					Continue For ' Do not send this message to this control
				End If

				Try
					If TypeOf tempUIUpdateMessage Is BulkRefreshDataUIUpdateMessage AndAlso Not tempUIUpdatedItem.UseBulkInitialization Then
						'If it's a buik but the control cannot handle it, then send messages individually
						With CType(tempUIUpdateMessage, BulkRefreshDataUIUpdateMessage)
							For Each tempUIUpdateMessageData In .ListOfUIUpdateMessages
								tempUIUpdatedItem.ReceiveUIUpdateMessage(tempUIUpdateMessageData)
							Next
						End With
					Else
						tempUIUpdatedItem.ReceiveUIUpdateMessage(tempUIUpdateMessage)
					End If
				Catch ex As Exception
					logger.Error(ex, "{AD2FA16D-E527-4CA6-B15A-E47317E43F9A}", "Exception thrown by control when receiving UIUpdateMessage")
				End Try
			Next
			If TypeOf tempUIUpdateMessage Is ResetUIUpdateMessage AndAlso tempUIUpdateMessage.TargetControlID = Nothing Then
				tempDataReset = True
			End If


			' Drains the data queue. DequeueMessageFromDataQueue is public, so any other caller
			' takes messages from this same queue.
			tempUIUpdateMessage = DequeueMessageFromDataQueue()

		Loop

		'----------------------------------------------------------------------------
		'Repaint all controls requiring repaint
		'----------------------------------------------------------------------------
		Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)
		' Broadcasts collected here also go to both queues, so UI-thread controls see what
		' data-side controls emit.
		For Each tempUIUpdatedItem In Me.myListOfDataScoreboardUIUpdateItems
			'only repaint controls that need it
			If tempUIUpdatedItem.RequiresPaint Then
				Try
					tempUIUpdatedItem.PaintControl(aSessionStatusUIUpdateMessage, aFlashFlag)
				Catch ex As Exception
					logger.Error(ex, "{E545BD22-2380-4B70-8B12-52CAAFD2BF2A}", "Error painting UIUpdateControl")
				End Try
			End If

			Try
				Dim tempBroadcastMessaged = tempUIUpdatedItem.BroadcastUIUpdateMessages
				If Not tempBroadcastMessaged Is Nothing AndAlso tempBroadcastMessaged.Count > 0 Then
					tempListOfUIUpdateMessage.AddRange(tempBroadcastMessaged)
					tempBroadcastMessaged.Clear()
				End If
			Catch ex As Exception
				logger.Error(ex, "{26412BF4-6E5E-4A6F-843A-C8DD9C51BC0C}", "Error getting UIUpdateMessages from control")
			End Try

			Try
				Dim tempBroadcastDatabaseMessage = tempUIUpdatedItem.GetDatabaseMessages
				If Not tempBroadcastDatabaseMessage Is Nothing AndAlso tempBroadcastDatabaseMessage.Count > 0 Then
					For Each tempDatabaseMessage In tempBroadcastDatabaseMessage
						If TypeOf tempDatabaseMessage Is DbInsertUpdateMessage Then
							Dim tempDbInsertUpdateMessage As DbInsertUpdateMessage = CType(tempDatabaseMessage, DbInsertUpdateMessage)
							Me.myDbSharedMem.AddInsertMessageToQueue(New DB_GenericInsertUpdateMessage(tempDbInsertUpdateMessage.InsertString, tempDbInsertUpdateMessage.InsertParameters, tempDbInsertUpdateMessage.UpdateString, tempDbInsertUpdateMessage.UpdateParameters))
						ElseIf TypeOf tempDatabaseMessage Is DbInsertMessage Then
							Dim tempDbInsertMessage As DbInsertMessage = CType(tempDatabaseMessage, DbInsertMessage)
							Me.myDbSharedMem.AddInsertMessageToQueue(New DB_GenericInsertMessage(tempDbInsertMessage.InsertString, tempDbInsertMessage.InsertParameters))
						ElseIf TypeOf tempDatabaseMessage Is DbUpdateMessage Then
							Dim tempDbUpdateMessage As DbUpdateMessage = CType(tempDatabaseMessage, DbUpdateMessage)
							Me.myDbSharedMem.AddUpdateMessageToQueue(New DB_GenericUpdateMessage(tempDbUpdateMessage.UpdateString, tempDbUpdateMessage.UpdateParameters))
						ElseIf TypeOf tempDatabaseMessage Is DbDeleteMessage Then
							Dim tempDbDeleteMessage As DbDeleteMessage = CType(tempDatabaseMessage, DbDeleteMessage)
							Dim tempParameters As GenericParameter() = Nothing
							If tempDbDeleteMessage.DeleteParameters IsNot Nothing Then
								tempParameters = tempDbDeleteMessage.DeleteParameters.Select(Function(x) New GenericParameter(x.Key, x.Value)).ToArray
							End If
							Me.myDbSharedMem.AddInsertMessageToQueue(New DB_SubmitDeleteMessage(tempDbDeleteMessage.DeleteString, tempParameters))
						End If
					Next
					tempBroadcastDatabaseMessage.Clear()
				End If

			Catch ex As Exception
				logger.Error(ex, "{C1539B87-B21E-4FE1-BC19-0E2E76973C7C}", "Error getting UI Db Messages from control")
			End Try

		Next
		Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)

		Return tempDataReset

	End Function

	''' <summary>
	''' Empty, so deregistration by the inbox changes nothing in this class.
	''' </summary>
	Public Sub HandleRecipientDeregistration() Implements ISelectStatementReceiver.HandleRecipientDeregistration

	End Sub


	''' <summary>
	''' Turns one select result into UI messages. DataStruct holds one list per result column,
	''' indexed by row, and each case reads the columns by position. Failed results and results
	''' without a UIRoutingObject are dropped. Each case sends either one DatabaseInitialization
	''' bulk addressed to the requesting control with its routing ID, or separate messages, as
	''' UseBulkMessage says. Every path that does not throw returns True.
	''' </summary>
	Public Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean Implements ISelectStatementReceiver.ReceiveData
		If message.IsSuccessful AndAlso Not message.RoutingTagObject Is Nothing AndAlso TypeOf message.RoutingTagObject Is UIRoutingObject Then
			Dim tempUIRoutingObject As UIRoutingObject = CType(message.RoutingTagObject, UIRoutingObject)
			Select Case tempUIRoutingObject.QueryType
				Case UIRoutingObject.QueryTypeEnum.LapsAllCars
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)
					Dim tempPreviousStintStartingLap As Integer = 1

					' The row count comes from column 0, and every other column is indexed with
					' the same row number.
					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of Integer)).Count - 1
						Dim tempLapNumber As Integer = CType(message.DataStruct(0), Generic.List(Of Integer))(tempIdx)
						Dim tempLaptime As Double = CType(message.DataStruct(1), Generic.List(Of Double))(tempIdx)
						Dim tempDriverID As String = CType(message.DataStruct(2), Generic.List(Of String))(tempIdx)
						Dim tempTrackStatus As Integer = CType(message.DataStruct(3), Generic.List(Of Integer))(tempIdx)
						Dim tempElapsedTime As Double = CType(message.DataStruct(4), Generic.List(Of Double))(tempIdx)
						Dim tempPosition As Integer = CType(message.DataStruct(5), Generic.List(Of Integer))(tempIdx)
						Dim tempPositionInClass As Integer = CType(message.DataStruct(6), Generic.List(Of Integer))(tempIdx)
						Dim tempNumberOfCarsPassed As Integer = CType(message.DataStruct(7), Generic.List(Of Integer))(tempIdx)
						Dim tempNumberOfCarsPassedBy As Integer = CType(message.DataStruct(8), Generic.List(Of Integer))(tempIdx)
						Dim tempCarID As String = CType(message.DataStruct(9), Generic.List(Of String))(tempIdx)
						Dim tempLapID As String = CType(message.DataStruct(10), Generic.List(Of String))(tempIdx)
						Dim tempTempLapID As Guid = Guid.Empty
						Dim tempIsInLap = CType(message.DataStruct(11), Generic.List(Of Boolean))(tempIdx)
						Dim tempIsOutLap = CType(message.DataStruct(12), Generic.List(Of Boolean))(tempIdx)
						' A LapID that does not parse as a GUID leaves tempTempLapID as
						' Guid.Empty.
						Guid.TryParse(tempLapID, tempTempLapID)
						Dim tempStintID = CType(message.DataStruct(13), Generic.List(Of Guid))(tempIdx)
						Dim tempComments = CType(message.DataStruct(14), Generic.List(Of String))(tempIdx)
						Dim tempEnabledForCalculations = CType(message.DataStruct(15), Generic.List(Of Boolean))(tempIdx)
						Dim tempStintStartingLap = CType(message.DataStruct(16), Generic.List(Of Integer))(tempIdx)
						Dim tempStintNumber = CType(message.DataStruct(17), Generic.List(Of Integer))(tempIdx)
						Dim tempPowerMode = CType(message.DataStruct(18), Generic.List(Of Integer))(tempIdx)
						Dim tempIsJokerLap = CType(message.DataStruct(19), Generic.List(Of Boolean))(tempIdx)
						Dim tempTOD = CType(message.DataStruct(20), Generic.List(Of Double))(tempIdx)
						Dim tempIsTrackLimits As Boolean = False
						' Column 21 is optional. A result with only 21 columns is still read, and
						' track limits stays False.
						If message.DataStruct.Count > 21 Then
							tempIsTrackLimits = CType(message.DataStruct(21), Generic.List(Of Boolean))(tempIdx)
						End If

						' tempPreviousStintStartingLap counts rows since the last row with
						' position 1, across all cars, in the query's elapsed-time order.
						' Positions 1, 4, 2, 1 give 1, 2, 3, 1.
						If tempPosition = 1 Then
							tempPreviousStintStartingLap = 1
						Else
							tempPreviousStintStartingLap += 1
						End If
						' Rows with position 0 or below produce no lap message, but their comments
						' are still sent.
						If tempPosition > 0 Then
							' Lap in stint is lap number minus stint starting lap plus one. Lap 12
							' of a stint starting at lap 10 is therefore 3.
							tempListOfUIUpdateMessage.Add(New LapUIUpdateMessage(tempCarID, tempUIRoutingObject.TargetControlID, tempTempLapID, tempStintID, tempLapNumber, tempLaptime, tempDriverID, CType(tempTrackStatus, eTrackStatus), tempElapsedTime, eBestType.NotSet, tempNumberOfCarsPassed, tempNumberOfCarsPassedBy, tempPreviousStintStartingLap, Double.MaxValue, tempPosition, tempPositionInClass, Double.MaxValue, tempStintNumber, tempLapNumber - tempStintStartingLap + 1, tempIsInLap, tempIsOutLap, tempEnabledForCalculations, tempPowerMode, tempIsJokerLap, tempIsTrackLimits, tempTOD, False))
						End If
						If Not String.IsNullOrEmpty(tempComments) Then
							tempListOfUIUpdateMessage.Add(New LapCommentsUIUpdateMessage(tempCarID, tempUIRoutingObject.TargetControlID, Guid.Empty, tempTempLapID, tempComments))
						End If
					Next

					' A bulk reply targets the requesting control with its routing ID. Otherwise,
					' the individual messages go out through the array overload, one clone per
					' queue each.
					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

					Return True

				Case UIRoutingObject.QueryTypeEnum.LapsAndSectors
					' tempCurrentLaptime holds the last lap number seen, not a time. Starting at
					' -1 makes the first row begin a lap.
					Dim tempCurrentLaptime As Integer = -1
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)

					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of Integer)).Count - 1   'The collection should be in lap/end time order

						' Column 12 is the query's CarID column. It is used as the first argument
						' of the lap, comment and sector messages below.
						Dim tempTempLapID As String = CType(message.DataStruct(12), List(Of String))(tempIdx)
						Dim tempLapID As String = CType(message.DataStruct(13), List(Of String))(tempIdx)
						Dim tempGuidForLapID As Guid = Guid.Empty
						Guid.TryParse(tempLapID, tempGuidForLapID)
						Dim tempIsInLap = CType(message.DataStruct(14), Generic.List(Of Boolean))(tempIdx)
						Dim tempIsOutLap = CType(message.DataStruct(15), Generic.List(Of Boolean))(tempIdx)
						Dim tempStintID = CType(message.DataStruct(16), Generic.List(Of Guid))(tempIdx)

						Dim tempLapNumber = CType(message.DataStruct(0), Generic.List(Of Integer))(tempIdx)
						Dim tempDriverID As String = CType(message.DataStruct(2), Generic.List(Of String))(tempIdx)
						Dim tempTrackStatus = CType(message.DataStruct(3), Generic.List(Of Integer))(tempIdx)
						Dim tempLapElapsedTime = CType(message.DataStruct(4), Generic.List(Of Double))(tempIdx)
						Dim tempStintNumber = CType(message.DataStruct(18), Generic.List(Of Integer))(tempIdx)
						Dim tempStintStartingLap = CType(message.DataStruct(17), Generic.List(Of Integer))(tempIdx)
						Dim tempComments = CType(message.DataStruct(19), Generic.List(Of String))(tempIdx)
						Dim tempEnabledForCalculations = CType(message.DataStruct(20), Generic.List(Of Boolean))(tempIdx)
						Dim tempPowerMode = CType(message.DataStruct(22), Generic.List(Of Integer))(tempIdx)
						Dim tempIsJokerLap = CType(message.DataStruct(23), Generic.List(Of Boolean))(tempIdx)
						Dim tempTOD = CType(message.DataStruct(24), Generic.List(Of Double))(tempIdx)
						Dim tempIsTrackLimits As Boolean = CType(message.DataStruct(25), Generic.List(Of Boolean))(tempIdx)
						Dim tempPosition = CType(message.DataStruct(26), Generic.List(Of Integer))(tempIdx)
						Dim tempPositionInClass = CType(message.DataStruct(27), Generic.List(Of Integer))(tempIdx)
						Dim tempSectorExitTOD = CType(message.DataStruct(28), Generic.List(Of Double))(tempIdx)
						Dim tempNumberOfCarsPassed As Integer = CType(message.DataStruct(29), Generic.List(Of Integer))(tempIdx)
						Dim tempNumberOfCarsPassedBy As Integer = CType(message.DataStruct(30), Generic.List(Of Integer))(tempIdx)

						' The join gives one row per sector, with the lap fields repeated. Lap and
						' comment messages are built only on the first row of each lap number. For
						' example, lap 5 with three sector rows gives one lap message and up to
						' three sector messages.
						If tempLapNumber <> tempCurrentLaptime Then
							tempCurrentLaptime = tempLapNumber

							Dim tempLapTime = CType(message.DataStruct(1), Generic.List(Of Double))(tempIdx)

							If tempPosition > 0 Then
								Dim tempLapUIUpdateMessage As New LapUIUpdateMessage(tempTempLapID, tempUIRoutingObject.TargetControlID, tempGuidForLapID, tempStintID, tempLapNumber, tempLapTime, tempDriverID, CType(tempTrackStatus, eTrackStatus), tempLapElapsedTime, tempIsInLap, tempIsOutLap, tempStintNumber, tempLapNumber - tempStintStartingLap + 1, tempEnabledForCalculations, tempPowerMode, tempIsJokerLap, tempIsTrackLimits, tempTOD, tempPosition, tempPositionInClass) With {.NumberOfCarsPassed = tempNumberOfCarsPassed, .NumberOfCarsPassedBy = tempNumberOfCarsPassedBy}
								tempListOfUIUpdateMessage.Add(tempLapUIUpdateMessage)
							End If
							If Not String.IsNullOrEmpty(tempComments) Then
								tempListOfUIUpdateMessage.Add(New LapCommentsUIUpdateMessage(tempTempLapID, tempUIRoutingObject.TargetControlID, Guid.Empty, tempGuidForLapID, tempComments))
							End If
						End If

						'add a sectorUIUpdateMessage

						Dim tempSectorName = CType(message.DataStruct(5), Generic.List(Of String))(tempIdx)
						Dim tempSectorTime = CType(message.DataStruct(6), Generic.List(Of Double))(tempIdx)
						' tempTrackStatus is reused here: from now on it holds the sector's track
						' status from column 7, not the lap's from column 3.
						tempTrackStatus = CType(message.DataStruct(7), Generic.List(Of Integer))(tempIdx)
						Dim tempSectorType = CType(message.DataStruct(8), Generic.List(Of Integer))(tempIdx)
						Dim tempSectorSpeed = CType(message.DataStruct(9), Generic.List(Of Double))(tempIdx)
						Dim tempSectorIndex = CType(message.DataStruct(10), Generic.List(Of Integer))(tempIdx)
						Dim tempSectorExitTime = CType(message.DataStruct(11), Generic.List(Of Double))(tempIdx)
						Dim tempSectorIsPit = CType(message.DataStruct(21), Generic.List(Of Boolean))(tempIdx)

						' Integer.MaxValue as sector type produces no sector message. Sectors
						' before the finish line are skipped too, so only on-track and finish-line
						' sectors produce messages.
						If tempSectorType <> Integer.MaxValue Then
							Select Case CType(tempSectorType, DataContainers.TrackDefinition.SectorType)
								Case DataContainers.TrackDefinition.SectorType.SectorBeforeFinishLine
								'do nothing
								Case DataContainers.TrackDefinition.SectorType.OnTrack
									' On-track sector messages also carry the pit flag from column
									' 21. Finish-line messages do not set it.
									Dim tempSectorMessage As New SectorUIUpdateMessage(tempTempLapID, tempUIRoutingObject.TargetControlID, tempGuidForLapID, tempLapNumber, tempSectorTime, tempSectorIndex, tempSectorName, tempDriverID, CType(tempTrackStatus, eTrackStatus), tempSectorExitTime, tempSectorExitTOD, eSectorTypes.OnTrack, tempStintNumber, tempLapNumber - tempStintStartingLap + 1, tempStintID) With {.IsInPits = tempSectorIsPit}

									tempListOfUIUpdateMessage.Add(tempSectorMessage)
								Case DataContainers.TrackDefinition.SectorType.FinishLine
									tempListOfUIUpdateMessage.Add(New SectorUIUpdateMessage(tempTempLapID, tempUIRoutingObject.TargetControlID, tempGuidForLapID, tempLapNumber, tempSectorTime, tempSectorIndex, tempSectorName, tempDriverID, CType(tempTrackStatus, eTrackStatus), tempSectorExitTime, tempSectorExitTOD, eSectorTypes.FinishLine, tempStintNumber, tempLapNumber - tempStintStartingLap + 1, tempStintID))
							End Select
						End If
					Next

					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

					Return True

				' The per-car and all-car speed trap reads select the same columns in the same
				' order, so one handler serves both.
				Case UIRoutingObject.QueryTypeEnum.SpeedTraps, UIRoutingObject.QueryTypeEnum.SpeedTrapsAllCars
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)

					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of Integer)).Count - 1   'The collection should be in lap/end time order

						Dim tempLapNumber = CType(message.DataStruct(0), Generic.List(Of Integer))(tempIdx)
						Dim tempSpeed = CType(message.DataStruct(1), Generic.List(Of Double))(tempIdx)
						Dim tempSectorIndex = CType(message.DataStruct(2), Generic.List(Of Integer))(tempIdx)
						Dim tempSectorName As String = CType(message.DataStruct(3), Generic.List(Of String))(tempIdx)
						Dim tempDriverID As String = CType(message.DataStruct(4), Generic.List(Of String))(tempIdx)
						Dim tempTrackStatus = CType(message.DataStruct(5), Generic.List(Of Integer))(tempIdx)
						Dim tempSectorEndTime = CType(message.DataStruct(6), Generic.List(Of Double))(tempIdx)
						Dim tempCarID As String = CType(message.DataStruct(7), Generic.List(Of String))(tempIdx)
						Dim tempStintID = CType(message.DataStruct(8), Generic.List(Of Guid))(tempIdx)
						Dim tempStintNumber = CType(message.DataStruct(10), Generic.List(Of Integer))(tempIdx)
						Dim tempStintStartingLap = CType(message.DataStruct(9), Generic.List(Of Integer))(tempIdx)
						Dim tempLapID = CType(message.DataStruct(11), Generic.List(Of Guid))(tempIdx)

						' Here the lap-in-stint argument is lap number minus stint starting lap
						' with no plus one. Lap 12 of a stint starting at lap 10 gives 2.
						tempListOfUIUpdateMessage.Add(New SpeedTrapUIUpdateMessage(tempCarID, tempUIRoutingObject.TargetControlID, tempLapNumber, tempLapID, tempSpeed, tempSectorIndex, tempSectorName, tempDriverID, CType(tempTrackStatus, eTrackStatus), tempSectorEndTime, eSectorTypes.SpeedTrap, eBestType.NotSet, tempStintNumber, tempLapNumber - tempStintStartingLap, tempStintID))

					Next

					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

					Return True

				Case UIRoutingObject.QueryTypeEnum.PitStops
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)
					' Maps each value of the first column (PCarID in the pit stop query) to a
					' dictionary of pit stop index to the sum of columns 4 and 3. Later stops of
					' the same car can then look back at an earlier one.
					Dim dicOfAllLapTimeAtGivenPitstop As New Dictionary(Of String, Dictionary(Of Integer, Double))
					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of String)).Count - 1
						Dim dicOfAllLapTimeForGivenPitStop As New Dictionary(Of Integer, Double)
						Dim tempDriverID As String = CType(message.DataStruct(0), Generic.List(Of String))(tempIdx)
						If dicOfAllLapTimeAtGivenPitstop.ContainsKey(tempDriverID) Then
							dicOfAllLapTimeForGivenPitStop = dicOfAllLapTimeAtGivenPitstop(tempDriverID)
						Else
							dicOfAllLapTimeAtGivenPitstop(tempDriverID) = dicOfAllLapTimeForGivenPitStop
						End If
						Dim tempPitStopIndex As Integer = CType(message.DataStruct(1), Generic.List(Of Integer))(tempIdx)
						Dim tempStopTime As Double = CType(message.DataStruct(3), Generic.List(Of Double))(tempIdx)
						Dim tempStop As Double = CType(message.DataStruct(4), Generic.List(Of Double))(tempIdx)
						Dim tempDeltaWithEmptyRaceRace As Double = CType(message.DataStruct(13), Generic.List(Of Double))(tempIdx)
						Dim tempGap As Double = -1
						' A gap is computed only for a positive delta other than Double.MaxValue.
						' For example, delta 20.5 with stop time 24.0 gives 44.5; otherwise the
						' gap stays -1.
						If tempDeltaWithEmptyRaceRace > 0 AndAlso tempDeltaWithEmptyRaceRace <> Double.MaxValue Then
							tempGap = tempDeltaWithEmptyRaceRace + tempStopTime
						End If
						Dim tempInLapnumber As Integer = CType(message.DataStruct(2), Generic.List(Of Integer))(tempIdx)
						Dim tempInDriver = CType(message.DataStruct(5), Generic.List(Of String))(tempIdx)
						Dim tempOutDriver = CType(message.DataStruct(6), Generic.List(Of String))(tempIdx)
						Dim tempStatus = CType(message.DataStruct(7), Generic.List(Of Integer))(tempIdx)
						Dim tempIsFuelOnly = CType(message.DataStruct(8), Generic.List(Of Boolean))(tempIdx)
						' Each row gives one NewStop message. The last lap argument is the in lap
						' plus one, so a stop on in lap 17 passes 18.
						tempListOfUIUpdateMessage.Add(New PitstopUIUpdateMessage(tempDriverID, tempUIRoutingObject.TargetControlID, tempPitStopIndex, tempInLapnumber, tempStopTime, tempStop, tempDeltaWithEmptyRaceRace, tempStopTime + tempStop, tempGap, tempInDriver, tempOutDriver, CType(tempStatus, eTrackStatus), PitstopUIUpdateMessage.PitStopMessageType.NewStop, tempIsFuelOnly, Double.MaxValue, tempInLapnumber + 1, -1))


						Dim tempAfterStop As Double = tempStop
						Dim tempStationaryTime As Double = tempStopTime
						Dim tempLaptimeAtnPmin1 = CType(message.DataStruct(9), Generic.List(Of Double))(tempIdx)
						Dim tempLaptimeAtnOutLap = CType(message.DataStruct(10), Generic.List(Of Double))(tempIdx)
						Dim tempLaptimeAtnOutLapP1 = CType(message.DataStruct(11), Generic.List(Of Double))(tempIdx)
						Dim tempIsLastStopOfTheRace As Boolean = CType(message.DataStruct(12), Generic.List(Of Boolean))(tempIdx)

						dicOfAllLapTimeForGivenPitStop(tempPitStopIndex) = tempAfterStop + tempStationaryTime

						' IsValid comes from the imported extensions. In and out lap messages are
						' sent only when all five inputs pass it.
						If tempAfterStop.IsValid AndAlso tempStationaryTime.IsValid AndAlso tempLaptimeAtnPmin1.IsValid AndAlso tempLaptimeAtnOutLap.IsValid AndAlso tempLaptimeAtnOutLapP1.IsValid Then
							' The out-lap delta is tempAfterStop minus the difference of columns
							' 10 and 9. For example, 3650.0 - (3700.0 - 95.0) gives 45.0.
							Dim tempOutLapDelta = tempAfterStop - (tempLaptimeAtnOutLap - tempLaptimeAtnPmin1)
							' When column 12 is True and the same car already had stop index minus
							' one earlier in this result, the delta is taken against that earlier
							' stop's stored sum. That look-back only works when stops of a car
							' arrive in index order.
							If tempIsLastStopOfTheRace AndAlso dicOfAllLapTimeForGivenPitStop.ContainsKey(tempPitStopIndex - 1) Then
								'There was a drive-thru penalty the laptime difference between nOutlap and nOutlap+1 is bigger...
								tempOutLapDelta = tempAfterStop - dicOfAllLapTimeForGivenPitStop(tempPitStopIndex - 1)
							End If
							' Column 11 minus this stop's stored sum of columns 4 and 3.
							Dim tempInLapDelta = tempLaptimeAtnOutLapP1 - (tempAfterStop + tempStationaryTime)
							' The InLap message passes -1 and the in lap number. The OutLap
							' message passes 1 and the in lap plus one.
							tempListOfUIUpdateMessage.Add(New InOutLapUIUpdateMessage(tempDriverID, tempUIRoutingObject.TargetControlID, eInOutLapType.InLap, tempPitStopIndex, tempOutLapDelta, -1, tempInLapnumber))
							tempListOfUIUpdateMessage.Add(New InOutLapUIUpdateMessage(tempDriverID, tempUIRoutingObject.TargetControlID, eInOutLapType.OutLap, tempPitStopIndex, tempInLapDelta, 1, tempInLapnumber + 1))
						End If
					Next
					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If
					Return True
				Case UIRoutingObject.QueryTypeEnum.Stints
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)
					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of String)).Count - 1
						Dim tempCarID As String = CType(message.DataStruct(0), Generic.List(Of String))(tempIdx)
						Dim tempStintID As Guid = CType(message.DataStruct(1), Generic.List(Of Guid))(tempIdx)
						Dim tempStartingLap As Integer = CType(message.DataStruct(2), Generic.List(Of Integer))(tempIdx)
						Dim tempNumberOfLaps As Integer = CType(message.DataStruct(3), Generic.List(Of Integer))(tempIdx)
						Dim tempNumberOfGreenLaps As Integer = CType(message.DataStruct(4), Generic.List(Of Integer))(tempIdx)
						Dim tempAverageLaptime As Double = CType(message.DataStruct(5), Generic.List(Of Double))(tempIdx)
						Dim tempSanitizedAverageLaptime = CType(message.DataStruct(6), Generic.List(Of Double))(tempIdx)
						Dim tempLaptimeDegradation = CType(message.DataStruct(7), Generic.List(Of Double))(tempIdx)
						Dim tempDriverID = CType(message.DataStruct(8), Generic.List(Of String))(tempIdx)
						Dim tempStintNumber = CType(message.DataStruct(9), Generic.List(Of Integer))(tempIdx)
						Dim tempStintStartTime = CType(message.DataStruct(10), Generic.List(Of Double))(tempIdx)
						Dim tempStintEndTime = CType(message.DataStruct(11), Generic.List(Of Double))(tempIdx)
						' An end time of Double.MaxValue keeps the duration at Double.MaxValue.
						' Otherwise, a start of 3600 and an end of 5400 give 1800.
						Dim tempStintDuration = If(tempStintEndTime = Double.MaxValue, Double.MaxValue, tempStintEndTime - tempStintStartTime)
						' The stint's last lap is starting lap plus lap count minus one, so
						' starting lap 10 with 5 laps ends on lap 14.
						tempListOfUIUpdateMessage.Add(New StintUIUpdateMessage(tempCarID, tempUIRoutingObject.TargetControlID, tempStintID, tempStintNumber, tempStartingLap, tempNumberOfLaps, tempNumberOfGreenLaps, tempAverageLaptime, tempSanitizedAverageLaptime, tempLaptimeDegradation, tempDriverID, StintUIUpdateMessage.StintMessageTypeEnum.Insert, tempStintStartTime, tempStartingLap + tempNumberOfLaps - 1, tempStintEndTime, tempStintDuration, tempStintDuration, Double.MaxValue, Double.MaxValue, Nothing, Nothing, Nothing, Nothing, Nothing))
					Next
					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If
					Return True

				Case UIRoutingObject.QueryTypeEnum.RaceControlMessages
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)

					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of Double)).Count - 1
						' Column 0 is session time, column 2 is day time and column 1 is the
						' message text, matching the select's SessionTime, MessageString, DayTime
						' order.
						tempListOfUIUpdateMessage.Add(New RaceControlUIUpdateMessage(tempUIRoutingObject.TargetControlID, CType(message.DataStruct(0), Generic.List(Of Double))(tempIdx), CType(message.DataStruct(2), Generic.List(Of Double))(tempIdx), CType(message.DataStruct(1), Generic.List(Of String))(tempIdx), False))
					Next

					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

					Return True

				Case UIRoutingObject.QueryTypeEnum.TLWs
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)

					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of String)).Count - 1
						Dim tempCarID As String = CType(message.DataStruct(0), Generic.List(Of String))(tempIdx)
						Dim tempLapNumber As Integer = CType(message.DataStruct(1), Generic.List(Of Integer))(tempIdx)
						Dim tempDriverName As String = ""
						' Each row takes the lock to look the car up in the shared car list. A car
						' missing from the list gets an empty driver name.
						SyncLock myLockObject
							Dim tempCardDataItem = myListOfCars.FirstOrDefault(Function(c) c.CarID = tempCarID)
							If tempCardDataItem IsNot Nothing Then
								tempDriverName = tempCardDataItem.GetDriverNameAtLap(tempLapNumber)
							End If
						End SyncLock
						' Columns 5 and 4 of the select, Location and WarningType, are passed in
						' that order.
						tempListOfUIUpdateMessage.Add(New TrackLimitsWarningUIUpdateMessage(tempCarID, tempLapNumber, tempUIRoutingObject.TargetControlID, CType(message.DataStruct(2), Generic.List(Of Double))(tempIdx), CType(message.DataStruct(3), Generic.List(Of Double))(tempIdx), -1, CType(message.DataStruct(5), Generic.List(Of String))(tempIdx), CType(message.DataStruct(4), Generic.List(Of String))(tempIdx), "", False, tempDriverName))
					Next

					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

					Return True

				Case UIRoutingObject.QueryTypeEnum.YellowFlagSegments
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)

					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of Guid)).Count - 1

						Dim tempStartTime As Double = CType(message.DataStruct(1), Generic.List(Of Double))(tempIdx)
						Dim tempEndTime As Double = CType(message.DataStruct(2), Generic.List(Of Double))(tempIdx)

						' -1 stays in place while SessionInfo is Nothing or the session time is
						' outside the accepted range.
						Dim tempStartTOD As Double = -1
						Dim tempEndTOD As Double = -1
						If SessionInfo IsNot Nothing Then 'This is a fix for the reports. In the reports, we need to start the robot before we initialize the SessionInfo in the UI. Otherwise we get a weird deadlock in the Robot.
							' A start of 0 is converted, but an end of 0 is not, because the end
							' check is strictly greater than zero. Double.MaxValue on either side
							' means no conversion.
							If tempStartTime >= 0 AndAlso tempStartTime <> Double.MaxValue Then
								tempStartTOD = SessionInfo.GetTimeOfDayFromSessionTime(tempStartTime)
							End If
							If tempEndTime > 0 AndAlso tempEndTime <> Double.MaxValue Then
								tempEndTOD = SessionInfo.GetTimeOfDayFromSessionTime(tempEndTime)
							End If
						End If
						Dim tempYellowFlagSegmentUIUpdateMessage As New YellowFlagSegmentUIUpdateMessage(tempUIRoutingObject.TargetControlID, CType(message.DataStruct(0), Generic.List(Of Guid))(tempIdx), CType(CType(message.DataStruct(4), Generic.List(Of Integer))(tempIdx), eTrackStatus), tempStartTime, tempEndTime, CType(message.DataStruct(3), Generic.List(Of String))(tempIdx), CType(message.DataStruct(5), Generic.List(Of Integer))(tempIdx), CType(message.DataStruct(6), Generic.List(Of Integer))(tempIdx), tempStartTOD, tempEndTOD)
						tempListOfUIUpdateMessage.Add(tempYellowFlagSegmentUIUpdateMessage)
					Next

					' This case has no Return of its own. After the Select, the function reaches
					' its final Return True.
					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

				Case UIRoutingObject.QueryTypeEnum.LapsAndSectorsAllCars
					' Uses the same lap-then-sectors grouping as the per-car case, but rows come
					' ordered by car first. Columns 28 to 30 are passed, passed-by and sector time
					' of day, the order this query selects them.
					Dim tempCurrentLaptime As Integer = -1
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)

					Dim tempprevCarID As String = ""
					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of Integer)).Count - 1   'The collection should be in lap/end time order
						Dim tempCarID As String = CType(message.DataStruct(12), List(Of String))(tempIdx)
						' Resetting on each new car keeps a lap from being skipped when
						' consecutive cars share a lap number. Car A ending on lap 1 followed by
						' car B's lap 1 would otherwise give B no lap message.
						If tempCarID <> tempprevCarID Then
							tempprevCarID = tempCarID
							tempCurrentLaptime = -1
						End If

						Dim tempLapID As String = CType(message.DataStruct(13), List(Of String))(tempIdx)
						Dim tempGuidForLapID As Guid = Guid.Empty
						Guid.TryParse(tempLapID, tempGuidForLapID)
						Dim tempIsInLap = CType(message.DataStruct(14), Generic.List(Of Boolean))(tempIdx)
						Dim tempIsOutLap = CType(message.DataStruct(15), Generic.List(Of Boolean))(tempIdx)
						Dim tempStintID = CType(message.DataStruct(16), Generic.List(Of Guid))(tempIdx)

						Dim tempLapNumber = CType(message.DataStruct(0), Generic.List(Of Integer))(tempIdx)
						Dim tempDriverID As String = CType(message.DataStruct(2), Generic.List(Of String))(tempIdx)
						Dim tempTrackStatus = CType(message.DataStruct(3), Generic.List(Of Integer))(tempIdx)
						Dim tempLapElapsedTime = CType(message.DataStruct(4), Generic.List(Of Double))(tempIdx)
						Dim tempStintNumber = CType(message.DataStruct(18), Generic.List(Of Integer))(tempIdx)
						Dim tempStintStartingLap = CType(message.DataStruct(17), Generic.List(Of Integer))(tempIdx)
						Dim tempComments = CType(message.DataStruct(19), Generic.List(Of String))(tempIdx)
						Dim tempEnabledForCalculations = CType(message.DataStruct(20), Generic.List(Of Boolean))(tempIdx)
						Dim tempPowerMode = CType(message.DataStruct(22), Generic.List(Of Integer))(tempIdx)
						Dim tempIsJokerLap = CType(message.DataStruct(23), Generic.List(Of Boolean))(tempIdx)
						Dim tempTOD = CType(message.DataStruct(24), Generic.List(Of Double))(tempIdx)
						Dim tempIsTrackLimits As Boolean = CType(message.DataStruct(25), Generic.List(Of Boolean))(tempIdx)
						Dim tempPosition = CType(message.DataStruct(26), Generic.List(Of Integer))(tempIdx)
						Dim tempPositionInClass = CType(message.DataStruct(27), Generic.List(Of Integer))(tempIdx)
						Dim tempNumberOfCarsPassed As Integer = CType(message.DataStruct(28), Generic.List(Of Integer))(tempIdx)
						Dim tempNumberOfCarsPassedBy As Integer = CType(message.DataStruct(29), Generic.List(Of Integer))(tempIdx)
						Dim tempSectorExitTOD = CType(message.DataStruct(30), Generic.List(Of Double))(tempIdx)

						If tempLapNumber <> tempCurrentLaptime Then
							tempCurrentLaptime = tempLapNumber

							Dim tempLapTime As Double = CType(message.DataStruct(1), Generic.List(Of Double))(tempIdx)

							If tempPosition > 0 Then
								Dim tempLapUIUpdateMessage As New LapUIUpdateMessage(tempCarID, tempUIRoutingObject.TargetControlID, tempGuidForLapID, tempStintID, tempLapNumber, tempLapTime, tempDriverID, CType(tempTrackStatus, eTrackStatus), tempLapElapsedTime, tempIsInLap, tempIsOutLap, tempStintNumber, tempLapNumber - tempStintStartingLap + 1, tempEnabledForCalculations, tempPowerMode, tempIsJokerLap, tempIsTrackLimits, tempTOD, tempPosition, tempPositionInClass) With {.NumberOfCarsPassed = tempNumberOfCarsPassed, .NumberOfCarsPassedBy = tempNumberOfCarsPassedBy}
								tempListOfUIUpdateMessage.Add(tempLapUIUpdateMessage)
							End If
							If Not String.IsNullOrEmpty(tempComments) Then
								tempListOfUIUpdateMessage.Add(New LapCommentsUIUpdateMessage(tempCarID, tempUIRoutingObject.TargetControlID, Guid.Empty, tempGuidForLapID, tempComments))
							End If
						End If

						'add a sectorUIUpdateMessage

						Dim tempSectorName As String = CType(message.DataStruct(5), Generic.List(Of String))(tempIdx)
						Dim tempSectorTime = CType(message.DataStruct(6), Generic.List(Of Double))(tempIdx)
						tempTrackStatus = CType(message.DataStruct(7), Generic.List(Of Integer))(tempIdx)
						Dim tempSectorType As Integer = CType(message.DataStruct(8), Generic.List(Of Integer))(tempIdx)
						Dim tempSectorSpeed = CType(message.DataStruct(9), Generic.List(Of Double))(tempIdx)
						Dim tempSectorIndex = CType(message.DataStruct(10), Generic.List(Of Integer))(tempIdx)
						Dim tempSectorExitTime = CType(message.DataStruct(11), Generic.List(Of Double))(tempIdx)
						Dim tempSectorIsPit As Boolean = CType(message.DataStruct(21), Generic.List(Of Boolean))(tempIdx)


						If tempSectorType <> Integer.MaxValue Then

							Select Case CType(tempSectorType, DataContainers.TrackDefinition.SectorType)
								Case DataContainers.TrackDefinition.SectorType.SectorBeforeFinishLine
								Case DataContainers.TrackDefinition.SectorType.OnTrack
									' Sector messages here pass -1 for stint number and lap in
									' stint, where the per-car case derives both.
									Dim tempSectorMessage As New SectorUIUpdateMessage(tempCarID, tempUIRoutingObject.TargetControlID, tempGuidForLapID, tempLapNumber, tempSectorTime, tempSectorIndex, tempSectorName, tempDriverID, CType(tempTrackStatus, eTrackStatus), tempSectorExitTime, tempSectorExitTOD, eSectorTypes.OnTrack, -1, -1, tempStintID) With {.IsInPits = tempSectorIsPit}
									tempListOfUIUpdateMessage.Add(tempSectorMessage)
								Case DataContainers.TrackDefinition.SectorType.FinishLine
									tempListOfUIUpdateMessage.Add(New SectorUIUpdateMessage(tempCarID, tempUIRoutingObject.TargetControlID, tempGuidForLapID, tempLapNumber, tempSectorTime, tempSectorIndex, tempSectorName, tempDriverID, CType(tempTrackStatus, eTrackStatus), tempSectorExitTime, tempSectorExitTOD, eSectorTypes.FinishLine, -1, -1, tempStintID))
							End Select
						End If
					Next

					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

					Return True

				Case UIRoutingObject.QueryTypeEnum.StintTyresForAllCars
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)

					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of String)).Count - 1   'The collection should be in lap/end time order

						Dim tempCarID = CType(message.DataStruct(0), List(Of String))(tempIdx)
						Dim tempStintId = CType(message.DataStruct(1), Generic.List(Of String))(tempIdx)
						Dim tempStintNumber = CType(message.DataStruct(2), Generic.List(Of Integer))(tempIdx)
						Dim tempFLTyreName = CType(message.DataStruct(3), Generic.List(Of String))(tempIdx)
						Dim tempFLTyreType = CType(message.DataStruct(4), Generic.List(Of String))(tempIdx)
						Dim tempFLIsNew = CType(message.DataStruct(5), Generic.List(Of Boolean))(tempIdx)
						Dim tempFRTyreName = CType(message.DataStruct(6), Generic.List(Of String))(tempIdx)
						Dim tempFRTyreType = CType(message.DataStruct(7), Generic.List(Of String))(tempIdx)
						Dim tempFRIsNew = CType(message.DataStruct(8), Generic.List(Of Boolean))(tempIdx)
						Dim tempRLTyreName = CType(message.DataStruct(9), Generic.List(Of String))(tempIdx)
						Dim tempRLTyreType = CType(message.DataStruct(10), Generic.List(Of String))(tempIdx)
						Dim tempRLIsNew = CType(message.DataStruct(11), Generic.List(Of Boolean))(tempIdx)
						Dim tempRRTyreName = CType(message.DataStruct(12), Generic.List(Of String))(tempIdx)
						Dim tempRRTyreType = CType(message.DataStruct(13), Generic.List(Of String))(tempIdx)
						Dim tempRRIsNew = CType(message.DataStruct(14), Generic.List(Of Boolean))(tempIdx)
						Dim tempFLAge = CType(message.DataStruct(15), Generic.List(Of Integer))(tempIdx)
						Dim tempFRAge = CType(message.DataStruct(16), Generic.List(Of Integer))(tempIdx)
						Dim tempRLAge = CType(message.DataStruct(17), Generic.List(Of Integer))(tempIdx)
						Dim tempRRAge = CType(message.DataStruct(18), Generic.List(Of Integer))(tempIdx)
						' Guid.Parse throws on a StintID string that is not a GUID. The exception
						' leaves ReceiveData before anything from this result is enqueued. The
						' four tyres are built in FL, FR, RL, RR order.
						Dim tempStintTyreUIUpdateMessage As New StintTyresUIUpdateMessage(tempCarID, Guid.Parse(tempStintId), tempStintNumber, New StintTyreSet(New StintTyre(tempFLTyreName, tempFLTyreType, tempFLIsNew, tempFLAge), New StintTyre(tempFRTyreName, tempFRTyreType, tempFRIsNew, tempFRAge), New StintTyre(tempRLTyreName, tempRLTyreType, tempRLIsNew, tempRLAge), New StintTyre(tempRRTyreName, tempRRTyreType, tempRRIsNew, tempRRAge)), Guid.Empty, Guid.Empty, New Guid() {})
						tempListOfUIUpdateMessage.Add(tempStintTyreUIUpdateMessage)
					Next

					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

					Return True
				Case UIRoutingObject.QueryTypeEnum.SessionNotes
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)
					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of String)).Count - 1
						Dim tempNoteID As String = CType(message.DataStruct(1), Generic.List(Of String))(tempIdx)
						Dim tempCarID As String = CType(message.DataStruct(0), Generic.List(Of String))(tempIdx)
						Dim tempComment = CType(message.DataStruct(3), Generic.List(Of String))(tempIdx)
						' The time of day is formatted with the round-trip "R" specifier and
						' parsed back under the same current culture, so the value comes through
						' unchanged.
						Dim tempTimeOfDayString As String = CType(message.DataStruct(2), Generic.List(Of Double))(tempIdx).ToString("R")
						Dim tempTimeOfDay As Double = -1
						Double.TryParse(tempTimeOfDayString, tempTimeOfDay)
						' CarID goes through Guid.Parse, which throws on a non-GUID value. Every
						' note is sent as an Update operation.
						tempListOfUIUpdateMessage.Add(New SessionNotesUIUpdateMessage(tempNoteID, tempUIRoutingObject.TargetControlID, Guid.Empty, Guid.Parse(tempCarID), tempComment, tempTimeOfDay, eSessionNoteOperation.Update))
					Next

					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

					Return True
				Case UIRoutingObject.QueryTypeEnum.LapNumericTags
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)
					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of String)).Count - 1
						Dim tempCarID As String = CType(message.DataStruct(0), Generic.List(Of String))(tempIdx)
						Dim tempLapID As String = CType(message.DataStruct(1), Generic.List(Of String))(tempIdx)
						Dim tempTagTypeID As String = CType(message.DataStruct(2), Generic.List(Of String))(tempIdx)
						Dim tempValue As Double = CType(message.DataStruct(3), Generic.List(Of Double))(tempIdx)
						' The lap ID is the message's first argument. Car and tag type IDs must
						' parse as GUIDs, or Guid.Parse throws.
						tempListOfUIUpdateMessage.Add(New LapNumericTagUIUpdateMessage(tempLapID, tempUIRoutingObject.TargetControlID, Guid.Empty, Guid.Parse(tempCarID), Guid.Parse(tempTagTypeID), tempValue))
					Next

					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

					Return True
				Case UIRoutingObject.QueryTypeEnum.StintNumericTags
					Dim tempListOfUIUpdateMessage As New List(Of IUIUpdateMessage)
					For tempIdx As Integer = 0 To CType(message.DataStruct(0), Generic.List(Of String)).Count - 1
						Dim tempCarID As String = CType(message.DataStruct(0), Generic.List(Of String))(tempIdx)
						Dim tempStintID As String = CType(message.DataStruct(1), Generic.List(Of String))(tempIdx)
						Dim tempTagTypeID As String = CType(message.DataStruct(2), Generic.List(Of String))(tempIdx)
						' The same "R" round trip as for session notes, here for the tag value.
						Dim tempValueRaw As String = CType(message.DataStruct(3), Generic.List(Of Double))(tempIdx).ToString("R")
						Dim tempValue As Double = -1
						Double.TryParse(tempValueRaw, tempValue)
						tempListOfUIUpdateMessage.Add(New StintNumericTagUIUpdateMessage(tempStintID, tempUIRoutingObject.TargetControlID, Guid.Empty, Guid.Parse(tempCarID), Guid.Parse(tempTagTypeID), tempValue))
					Next

					If tempUIRoutingObject.UseBulkMessage Then
						Me.EnqueueMessageToBothQueues(New BulkRefreshDataUIUpdateMessage(tempUIRoutingObject.TargetControlID, tempListOfUIUpdateMessage, tempUIRoutingObject.RoutingId, eBulkMessageSource.DatabaseInitialization))
					Else
						Me.EnqueueMessageToBothQueues(tempListOfUIUpdateMessage.ToArray)
					End If

					Return True
				Case Else
					'Just ignore the message and remove it from the state
			End Select
		End If

		' Reached by failed results, results without a UIRoutingObject, unknown query types and
		' the yellow-flag case.
		Return True
	End Function

	''' <summary>
	''' Every Create...DatabaseRead appends its new transaction ID here. Nothing in this class
	''' removes entries.
	''' </summary>
	Public ReadOnly Property TransactionIDList As List(Of Guid) Implements ISelectStatementReceiver.TransactionIDList
		Get
			Return myTransactionIDList
		End Get
	End Property

	''' <summary>
	''' Reads every lap of the session with a positive lap time, joined with its stint for starting
	''' lap and stint number. Rows are ordered by elapsed time. The LapsAllCars case in ReceiveData
	''' reads the 22 columns by position 0 to 21, in exactly this order.
	''' </summary>
	Private Sub CreateLapDatabaseRead(aCurrentSessionID As Guid, aTargetControlID As Guid, aTargetControl As IUIUpdateControl, aUseBulkMessage As Boolean, aRoutingId As Guid)
		Dim tempWhereClause As String = ""

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		' A parameter name is "@a" followed by a random integer. Only the name is concatenated
		' into the where clause; the session ID travels as a parameter value. For example,
		' "@a18734" yields "LapTable.SessionID=@a18734 AND LapTable.LapTime > 0 ".
		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		tempWhereClause = "LapTable.SessionID=" & tempParamName & " AND LapTable.LapTime > 0 "

		Dim tempDbTransactionID As Guid = Guid.NewGuid

		Dim tempTableName = "LapTable JOIN Stint ON Stint.StintID = LapTable.StintID "

		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, tempTableName, {"LapTable.LapNumber", "LapTable.Laptime", "LapTable.DriverID", "LapTable.TrackStatus", "LapTable.ElapsedTime", "LapTable.Position", "LapTable.PositionInClass", "LapTable.NumberOfCarsPassed", "LapTable.NumberOfCarsPassedBy", "LapTable.CarID", "LapTable.LapID", "LapTable.InLap", "LapTable.OutLap", "LapTable.StintID", "LapTable.Comments", "LapTable.EnabledForCalculations", "Stint.StartingLap AS StintStartingLap", "Stint.StintNumber AS StintNumber", "LapTable.PowerMode", "LapTable.JokerLap", "LapTable.TimeOfDay AS TimeOfDay", "LapTable.TrackLimits AS TrackLimits"}, {GetType(Integer), GetType(Double), GetType(String), GetType(Integer), GetType(Double), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(String), GetType(String), GetType(Boolean), GetType(Boolean), GetType(Guid), GetType(String), GetType(Boolean), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Boolean), GetType(Double), GetType(Boolean)}, tempWhereClause, Me, -1, "LapTable.ElapsedTime ASC", New String() {"LapNumber", "Laptime", "DriverID", "TrackStatus", "ElapsedTime", "Position", "PositionInClass", "NumberOfCarsPassed", "NumberOfCarsPassedBy", "CarID", "LapID", "InLap", "OutLap", "StintID", "Comments", "EnabledForCalculations", "StintStartingLap", "StintNumber", "PowerMode", "JokerLap", "TimeOfDay", "TrackLimits"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.LapsAllCars, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		' The transaction ID is recorded and the inbox registration is made before the select is
		' queued, so both are in place by the time the select can run.
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub

	''' <summary>
	''' Reads one car's laps with their sectors. The left joins keep laps that have no sector rows.
	''' Ordering by lap number, then sector exit time, lets the LapsAndSectors handler group rows
	''' per lap. Columns 28 to 30 here are sector time of day, passed and passed-by, and the handler
	''' reads them in that order.
	''' </summary>
	Private Sub CreateLapAndSectorTimeDatabaseRead(aCurrentSessionID As Guid, aCarID As String, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)
		Dim tempWhereClause As String = ""

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCarID
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		tempWhereClause = "LapTable.CarID=" & tempParamName

		tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		' Two parameters, car first and then session, giving for example "LapTable.CarID=@a1 AND
		' LapTable.SessionID=@a2".
		tempWhereClause = tempWhereClause & " AND LapTable.SessionID=" & tempParamName

		Dim tempDbTransactionID As Guid = Guid.NewGuid

		Dim tempTableName = "LapTable JOIN Stint ON Stint.StintID = LapTable.StintID JOIN SessionTable ON SessionTable.ID = LapTable.SessionID JOIN TrackTable ON SessionTable.TrackID = TrackTable.TrackID LEFT JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID LEFT JOIN TrackSectorTable ON (TrackTable.TrackID = TrackSectorTable.TrackID AND TrackSectorTable.SectorName = LapSectorTable.SectorName) "

		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, tempTableName, {"LapNumber", "Laptime", "LapTable.DriverID AS DriverID", "LapTable.TrackStatus AS LapTrackStatus", "LapTable.ElapsedTime AS LapElapsedTime", "LapSectorTable.SectorName AS LapSectorName", "SectorTime", "LapSectorTable.TrackStatus AS SectorTrackStatus", "LapSectorTable.SectorType AS LapSectorType", "SectorSpeed", "SectorIndex", "SectorExitTime", "LapTable.CarID AS CarID", "LapTable.LapID AS LapID", "InLap", "OutLap", "LapTable.StintID AS StintID", "Stint.StartingLap AS StintStartingLap", "Stint.StintNumber AS StintNumber", "LapTable.Comments", "LapTable.EnabledForCalculations", "LapSectorTable.Pit AS Pit", "LapTable.PowerMode", "LapTable.JokerLap", "LapTable.TimeOfDay AS TimeOfDay", "LapTable.TrackLimits AS TrackLimits", "LapTable.Position AS Position", "LapTable.PositionInClass AS PositionInClass", "LapSectorTable.TimeOfDay AS SectorTimeOfDay", "LapTable.NumberOfCarsPassed", "LapTable.NumberOfCarsPassedBy"}, {GetType(Integer), GetType(Double), GetType(String), GetType(Integer), GetType(Double), GetType(String), GetType(Double), GetType(Integer), GetType(Integer), GetType(Double), GetType(Integer), GetType(Double), GetType(String), GetType(String), GetType(Boolean), GetType(Boolean), GetType(Guid), GetType(Integer), GetType(Integer), GetType(String), GetType(Boolean), GetType(Boolean), GetType(Integer), GetType(Boolean), GetType(Double), GetType(Boolean), GetType(Integer), GetType(Integer), GetType(Double), GetType(Integer), GetType(Integer)}, tempWhereClause, Me, -1, "LapNumber ASC, LapSectorTable.SectorExitTime ASC", {"LapNumber", "Laptime", "DriverID", "LapTrackStatus", "LapElapsedTime", "LapSectorName", "SectorTime", "SectorTrackStatus", "LapSectorType", "SectorSpeed", "SectorIndex", "SectorExitTime", "CarID", "LapID", "InLap", "OutLap", "StintID", "StintStartingLap", "StintNumber", "Comments", "EnabledForCalculations", "Pit", "PowerMode", "JokerLap", "TimeOfDay", "TrackLimits", "Position", "PositionInClass", "SectorTimeOfDay", "NumberOfCarsPassed", "NumberOfCarsPassedBy"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.LapsAndSectors, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub

	''' <summary>
	''' Reads one car's speed traps. The inner join to the track's sector table keeps only traps
	''' whose name matches a track sector, which supplies SectorIndex. Rows are ordered by lap, then
	''' sector index.
	''' </summary>
	Private Sub CreateSpeedTrapDatabaseRead(aCurrentSessionID As Guid, aCarID As String, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)
		Dim tempWhereClause As String = ""

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCarID
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		tempWhereClause = "LapTable.CarID=" & tempParamName

		tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		tempWhereClause = tempWhereClause & " AND LapTable.SessionID=" & tempParamName

		Dim tempDbTransactionID As Guid = Guid.NewGuid

		Dim tempTableName = "LapTable JOIN SpeedTrapTable ON LapTable.LapID = SpeedTrapTable.LapID JOIN Stint ON Stint.StintID = LapTable.StintID JOIN SessionTable ON SessionTable.ID = LapTable.SessionID JOIN TrackTable ON SessionTable.TrackID = TrackTable.TrackID JOIN TrackSectorTable ON (TrackTable.TrackID = TrackSectorTable.TrackID AND TrackSectorTable.SectorName = SpeedTrapTable.SpeedTrapName) "

		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, tempTableName, {"LapNumber", "Speed", "SectorIndex", "SpeedTrapName", "LapTable.DriverID AS DriverID", "SpeedTrapTable.TrackStatus AS SpeedTrapTrackStatus", "SpeedTrapCrossingTime", "LapTable.CarID AS CarID", "LapTable.StintID AS StintID", "Stint.StartingLap AS StintStartingLap", "Stint.StintNumber AS StintNumber", "LapTable.LapID AS LapID"}, {GetType(Integer), GetType(Double), GetType(Integer), GetType(String), GetType(String), GetType(Integer), GetType(Double), GetType(String), GetType(Guid), GetType(Integer), GetType(Integer), GetType(Guid)}, tempWhereClause, Me, -1, "LapNumber ASC, SectorIndex ASC", New String() {"LapNumber", "Speed", "SectorIndex", "SpeedTrapName", "DriverID", "SpeedTrapTrackStatus", "SpeedTrapCrossingTime", "CarID", "StintID", "StintStartingLap", "StintNumber", "LapID"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.SpeedTraps, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub

	''' <summary>
	''' Reads pit stops of the session, narrowed to one car when aCarID is not empty. Uses the
	''' shared PITSTOP_JOIN_INOUT_LAPS table expression and a constructor overload that takes no
	''' order clause.
	''' </summary>
	Private Sub CreatePitStopDatabaseRead(aCurrentSessionID As Guid, aCarID As String, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName As String
		Dim tempParamValue As String
		Dim tempWhereClause As String = String.Empty
		tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))
		tempWhereClause = tempWhereClause & "PitStopTable.SessionID=" & tempParamName

		' With a car, the clause becomes for example "PitStopTable.SessionID=@a1 AND
		' PitStopTable.CarID=@a2".
		If Not String.IsNullOrEmpty(aCarID) Then
			tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
			tempParamValue = aCarID
			tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))
			tempWhereClause = tempWhereClause & " AND PitStopTable.CarID=" & tempParamName
		End If
		Dim tempDbTransactionID As Guid = Guid.NewGuid

		' The PitStops case of ReceiveData reads these 14 columns by position, 0 to 13.
		Dim tempOutputTags = {"PitStopTable.CarID AS PCarID", "PitStopIndex", "LIn.LapNumber AS InLapNumber", "StopTime", "StopSessionElapsedTime", "SIn.DriverID AS InDriver", "SOut.DriverID AS OutDriver", "LIn.TrackStatus AS StopStatus", "FuelOnly", "LIn.Laptime AS InLapTime", "LIn.ElapsedTime AS InLapElapsedTime", "LOut.ElapsedTime AS OutLapElapsedTime", "LIn.OutLap as IsOutInLap", "StopTimeOfDay"}
		Dim tempOutputTypes() As Type = {GetType(String), GetType(Integer), GetType(Integer), GetType(Double), GetType(Double), GetType(String), GetType(String), GetType(Integer), GetType(Boolean), GetType(Double), GetType(Double), GetType(Double), GetType(Boolean), GetType(Double)}
		Dim tempOutputDestList = {"PCarID", "PitStopIndex", "InLapNumber", "StopTime", "StopSessionElapsedTime", "InDriver", "OutDriver", "StopStatus", "FuelOnly", "InLapTime", "InLapElapsedTime", "OutLapElapsedTime", "IsOutInLap", "StopTimeOfDay"}
		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, DatabaseGlobals.PITSTOP_JOIN_INOUT_LAPS, tempOutputTags, tempOutputTypes, tempWhereClause, Me, tempOutputDestList, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.PitStops, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)
	End Sub

	''' <summary>
	''' Reads one car's stints in the session, routed as QueryTypeEnum.Stints, with no order clause.
	''' </summary>
	Private Sub CreateStintDatabaseRead(aCurrentSessionID As Guid, aCarID As String, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)
		Dim tempWhereClause As String = ""

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCarID
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		tempWhereClause = "Stint.CarID=" & tempParamName

		tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		tempWhereClause = tempWhereClause & " AND Stint.SessionID=" & tempParamName

		Dim tempDbTransactionID As Guid = Guid.NewGuid

		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, "Stint", {"CarID", "StintID", "StartingLap", "TotalNumberOfLaps", "NumberOfGreenLaps", "AverageLaptime", "SanitizedAverageLaptime", "LaptimeDegradation", "DriverID", "StintNumber", "StartTime", "EndTime"}, {GetType(String), GetType(String), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Double), GetType(Double), GetType(Double), GetType(String), GetType(Integer), GetType(Double), GetType(Double)}, tempWhereClause, Me, {"CarID", "StintID", "StartingLap", "TotalNumberOfLaps", "NumberOfGreenLaps", "AverageLaptime", "SanitizedAverageLaptime", "LaptimeDegradation", "DriverID", "StintNumber", "StartTime", "EndTime"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.Stints, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub

	''' <summary>
	''' The same stint read for every car in the session, with a single session parameter.
	''' </summary>
	Private Sub CreateAllStintsDatabaseRead(aCurrentSessionID As Guid, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)

		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		Dim tempWhereClause As String = "Stint.SessionID=" & tempParamName

		Dim tempDbTransactionID As Guid = Guid.NewGuid

		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, "Stint", {"CarID", "StintID", "StartingLap", "TotalNumberOfLaps", "NumberOfGreenLaps", "AverageLaptime", "SanitizedAverageLaptime", "LaptimeDegradation", "DriverID", "StintNumber", "StartTime", "EndTime"}, {GetType(String), GetType(String), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Double), GetType(Double), GetType(Double), GetType(String), GetType(Integer), GetType(Double), GetType(Double)}, tempWhereClause, Me, {"CarID", "StintID", "StartingLap", "TotalNumberOfLaps", "NumberOfGreenLaps", "AverageLaptime", "SanitizedAverageLaptime", "LaptimeDegradation", "DriverID", "StintNumber", "StartTime", "EndTime"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.Stints, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		Me.myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub


	''' <summary>
	''' Reads race control messages in session-time order. The handler reads their columns by
	''' position as time, text and day time.
	''' </summary>
	Private Sub CreateRaceControlMessageDatabaseRead(aCurrentSessionID As Guid, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		'Select
		Dim tempWhereClause = "RaceControlMessagesTable.SessionID=" & tempParamName
		Dim tempDbTransactionID As Guid = Guid.NewGuid
		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, "RaceControlMessagesTable", {"SessionTime", "MessageString", "DayTime"}, {GetType(Double), GetType(String), GetType(Double)}, tempWhereClause, Me, -1, "SessionTime ASC", {"SessionTime", "MessageString", "DayTime"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.RaceControlMessages, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub

	''' <summary>
	''' Reads track limits warnings for the session in session-time order. The TLWs handler adds the
	''' driver name from the in-memory car list.
	''' </summary>
	Private Sub CreateTLWsDatabaseRead(aCurrentSessionID As Guid, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		'Select
		Dim tempWhereClause = "TLWsTable.SessionID=" & tempParamName

		Dim tempDbTransactionID As Guid = Guid.NewGuid
		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, "TLWsTable", {"CarID", "LapNumber", "SessionTime", "DayTime", "WarningType", "Location"}, {GetType(String), GetType(Integer), GetType(Double), GetType(Double), GetType(String), GetType(String)}, tempWhereClause, Me, -1, "SessionTime ASC", {"CarID", "LapNumber", "SessionTime", "DayTime", "WarningType", "Location"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.TLWs, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub

	''' <summary>
	''' Reads yellow flag segments for the session with no order clause, so the handler processes
	''' them in the order they are returned.
	''' </summary>
	Private Sub CreateAllYellowFlagSegmentInfoDatabaseRead(aCurrentSessionID As Guid, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		'Select
		Dim tempWhereClause = "YellowFlagSegmentsTable.SessionID=" & tempParamName
		Dim tempDbTransactionID As Guid = Guid.NewGuid
		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, "YellowFlagSegmentsTable", {"ID", "StartTime", "EndTime", "Location", "TrackStatus", "StartLap", "EndLap"}, {GetType(Guid), GetType(Double), GetType(Double), GetType(String), GetType(Integer), GetType(Integer), GetType(Integer)}, tempWhereClause, Me, {"ID", "StartTime", "EndTime", "Location", "TrackStatus", "StartLap", "EndLap"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.YellowFlagSegments, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub

	''' <summary>
	''' Reads session notes with car, session time and text. The handler requires CarID to be a
	''' GUID.
	''' </summary>
	Private Sub CreateSessionNotesDatabaseRead(aCurrentSessionID As Guid, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)
		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))
		'Select
		Dim tempWhereClause = "SessionNotes.SessionID=" & tempParamName
		Dim tempDbTransactionID As Guid = Guid.NewGuid
		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, "SessionNotes", {"NoteID", "CarID", "SessionTime", "Comments"}, {GetType(String), GetType(String), GetType(Double), GetType(String)}, tempWhereClause, Me, {"NoteID", "CarID", "SessionTime", "Comments"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.SessionNotes, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub

	''' <summary>
	''' Adds one parameter for the session plus one per tag ID, in the order given. Two tag IDs
	''' therefore give three parameters and an IN list of two names.
	''' </summary>
	Private Sub CreateLapNumericTagsDatabaseRead(aCurrentSessionID As Guid, aTagIds As String(), aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)
		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName As String
		Dim tempSessionParamName As String = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempSessionParamName, tempParamValue))
		Dim tempListofTagParamNames As New List(Of String)
		For Each tempTagID In aTagIds
			tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
			tempParamValue = tempTagID
			tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))
			tempListofTagParamNames.Add(tempParamName)
		Next
		' ConvertListToCSVString joins the parameter names for the IN (...) clause. The tag IDs
		' themselves travel only as parameter values.
		Dim tempTagParamCSVString = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ConvertListToCSVString(tempListofTagParamNames)
		'Select
		Dim tempWhereClause As String

		tempWhereClause = "LapTable.SessionID=" & tempSessionParamName & " AND LapNumericTags.TagTypeID IN (" & tempTagParamCSVString & ")"

		Dim tempDbTransactionID As Guid = Guid.NewGuid
		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, "LapTable INNER JOIN LapNumericTags ON LapTable.LapID = LapNumericTags.LapID", {"LapTable.LapID", "LapTable.CarID", "LapNumericTags.TagTypeID", "LapNumericTags.Value"}, {GetType(String), GetType(String), GetType(String), GetType(Double)}, tempWhereClause, Me, {"LapID", "CarID", "TagTypeID", "Value"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.LapNumericTags, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)

		myTransactionIDList.Add(tempDbTransactionID)
		Me.myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)
	End Sub

	''' <summary>
	''' Stint counterpart of the lap tag read. Its where clause tests StintNumericTags.TagTypeID, so
	''' stints from the left join that have no tag row fail the IN test and are not returned.
	''' </summary>
	Private Sub CreateStintNumericTagsDatabaseRead(aCurrentSessionID As Guid, aTagIds As String(), aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)
		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName As String
		Dim tempSessionParamName As String = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValueRaw = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempSessionParamName, tempParamValueRaw))
		Dim tempListofTagParamNames As New List(Of String)
		For Each tempTagID In aTagIds
			tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
			tempParamValueRaw = tempTagID
			tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValueRaw))
			tempListofTagParamNames.Add(tempParamName)
		Next
		Dim tempTagParamCSVString = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ConvertListToCSVString(tempListofTagParamNames)
		'Select
		Dim tempWhereClause As String
		tempWhereClause = "StintTable.SessionID=" & tempSessionParamName & " AND StintNumericTags.TagTypeID IN (" & tempTagParamCSVString & ")"
		Dim tempDbTransactionID As Guid = Guid.NewGuid
		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, "StintTable LEFT JOIN StintNumericTags ON StintTable.StintID = StintNumericTags.StintID", {"StintTable.StintID", "StintTable.CarID", "StintNumericTags.TagTypeID", "StintNumericTags.Value"}, {GetType(String), GetType(String), GetType(String), GetType(Double)}, tempWhereClause, Me, {"StintID", "CarID", "TagTypeID", "Value"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.StintNumericTags, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		Me.myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)
	End Sub

	''' <summary>
	''' Reads laps with sectors for all cars, ordered by car, lap and sector exit time. That order
	''' lets the LapsAndSectorsAllCars handler reset its lap tracking on each car change. The last
	''' three columns are passed, passed-by and sector time of day, a different order from the
	''' per-car query.
	''' </summary>
	Private Sub CreateLapAndSectorTimeAllCarsDatabaseRead(aCurrentSessionID As Guid, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)

		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		Dim tempWhereClause = "LapTable.SessionID=" & tempParamName

		Dim tempDbTransactionID As Guid = Guid.NewGuid

		Dim tempManyTableToLeftJoin As String = "LapTable JOIN Stint ON Stint.StintID = LapTable.StintID JOIN SessionTable ON SessionTable.ID = LapTable.SessionID JOIN TrackTable ON SessionTable.TrackID = TrackTable.TrackID LEFT JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID LEFT JOIN TrackSectorTable ON (TrackTable.TrackID = TrackSectorTable.TrackID AND TrackSectorTable.SectorName = LapSectorTable.SectorName) "

		'Select
		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, tempManyTableToLeftJoin, {"LapNumber", "Laptime", "LapTable.DriverID AS DriverID", "LapTable.TrackStatus AS LapTrackStatus", "LapTable.ElapsedTime AS LapElapsedTime", "LapSectorTable.SectorName AS LapSectorName", "SectorTime", "LapSectorTable.TrackStatus AS SectorTrackStatus", "LapSectorTable.SectorType AS LapSectorType", "SectorSpeed", "SectorIndex", "SectorExitTime", "LapTable.CarID AS CarID", "LapTable.LapID AS LapID", "InLap", "OutLap", "LapTable.StintID AS StintID", "Stint.StartingLap AS StintStartingLap", "Stint.StintNumber AS StintNumber", "LapTable.Comments", "LapTable.EnabledForCalculations", "LapSectorTable.Pit AS Pit", "LapTable.PowerMode", "LapTable.JokerLap", "LapTable.TimeOfDay AS TimeOfDay", "LapTable.TrackLimits AS TrackLimits", "LapTable.Position AS Position", "LapTable.PositionInClass AS PositionInClass", "LapTable.NumberOfCarsPassed", "LapTable.NumberOfCarsPassedBy", "LapSectorTable.TimeOfDay AS SectorTimeOfDay"}, {GetType(Integer), GetType(Double), GetType(String), GetType(Integer), GetType(Double), GetType(String), GetType(Double), GetType(Integer), GetType(Integer), GetType(Double), GetType(Integer), GetType(Double), GetType(String), GetType(String), GetType(Boolean), GetType(Boolean), GetType(Guid), GetType(Integer), GetType(Integer), GetType(String), GetType(Boolean), GetType(Boolean), GetType(Integer), GetType(Boolean), GetType(Double), GetType(Boolean), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Double)}, tempWhereClause, Me, -1, "CarID ASC, LapNumber ASC, LapSectorTable.SectorExitTime ASC", New String() {"LapNumber", "Laptime", "DriverID", "LapTrackStatus", "LapElapsedTime", "LapSectorName", "SectorTime", "SectorTrackStatus", "LapSectorType", "SectorSpeed", "SectorIndex", "SectorExitTime", "CarID", "LapID", "InLap", "OutLap", "StintID", "StintStartingLap", "StintNumber", "Comments", "EnabledForCalculations", "Pit", "PowerMode", "JokerLap", "TimeOfDay", "TrackLimits", "Position", "PositionInClass", "NumberOfCarsPassed", "NumberOfCarsPassedBy", "SectorTimeOfDay"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.LapsAndSectorsAllCars, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub

	''' <summary>
	''' Reads the tyre set of each stint for all cars, ordered by stint number. The
	''' StintTyresForAllCars handler reads the 19 columns by position.
	''' </summary>
	Private Sub CreateAllTyresLapTimeDatabaseRead(aCurrentSessionID As Guid, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)

		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		Dim tempWhereClause As String = "SessionID=" & tempParamName

		Dim tempDbTransactionID As Guid = Guid.NewGuid

		Dim tempTable As String = "StintTyre ST JOIN Stint S ON ST.StintID = S.StintID"

		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, tempTable, {"S.CarID AS CarID", "S.StintID AS StintID", "S.StintNumber AS StintNumber", "ST.FLTyreId AS FLTyreId", "ST.FLTyreType AS FLTyreType", "ST.FLIsNew AS FLIsNew", "ST.FRTyreId AS FRTyreId", "ST.FRTyreType AS FRTyreType", "ST.FRIsNew AS FRIsNew", "ST.RLTyreId AS RLTyreId", "ST.RLTyreType AS RLTyreType", "ST.RLIsNew AS RLIsNew", "ST.RRTyreId AS RRTyreId", "ST.RRTyreType AS RRTyreType", "ST.RRIsNew AS RRIsNew", "ST.FLAge AS FLAge", "ST.FRAge AS FRAge", "ST.RLAge AS RLAge", "ST.RRAge AS RRAge"}, {GetType(String), GetType(String), GetType(Integer), GetType(String), GetType(String), GetType(Boolean), GetType(String), GetType(String), GetType(Boolean), GetType(String), GetType(String), GetType(Boolean), GetType(String), GetType(String), GetType(Boolean), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer)}, tempWhereClause, Me, -1, "S.StintNumber ASC", New String() {"CarID", "StintID", "StintNumber", "FLTyreId", "FLTyreType", "FLIsNew", "FRTyreId", "FRTyreType", "FRIsNew", "RLTyreId", "RLTyreType", "RLIsNew", "RRTyreId", "RRTyreType", "RRIsNew", "FLAge", "FRAge", "RLAge", "RRAge"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.StintTyresForAllCars, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)

	End Sub

	''' <summary>
	''' Speed traps for all cars, with the same joins and columns as the per-car read, routed as
	''' SpeedTrapsAllCars.
	''' </summary>
	Private Sub CreateAllSpeedTrapDatabaseRead(aCurrentSessionID As Guid, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)
		Dim tempWhereClause As String = ""

		'Build list of parameter
		Dim tempListOfParameter As New List(Of GenericParameter)
		Dim tempParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
		Dim tempParamValue = aCurrentSessionID.ToString
		tempListOfParameter.Add(New GenericParameter(tempParamName, tempParamValue))

		tempWhereClause = "LapTable.SessionID=" & tempParamName

		Dim tempDbTransactionID As Guid = Guid.NewGuid

		Dim tempTableName = "LapTable JOIN SpeedTrapTable ON LapTable.LapID = SpeedTrapTable.LapID JOIN Stint ON Stint.StintID = LapTable.StintID JOIN SessionTable ON SessionTable.ID = LapTable.SessionID JOIN TrackTable ON SessionTable.TrackID = TrackTable.TrackID JOIN TrackSectorTable ON (TrackTable.TrackID = TrackSectorTable.TrackID AND TrackSectorTable.SectorName = SpeedTrapTable.SpeedTrapName) "

		Dim tempMessage As New DB_SubmitSelectMessage(myClientID, tempDbTransactionID, tempTableName, {"LapNumber", "Speed", "SectorIndex", "SpeedTrapName", "LapTable.DriverID AS DriverID", "SpeedTrapTable.TrackStatus AS SpeedTrapTrackStatus", "SpeedTrapCrossingTime", "LapTable.CarID AS CarID", "LapTable.StintID AS StintID", "Stint.StartingLap AS StintStartingLap", "Stint.StintNumber AS StintNumber", "LapTable.LapID AS LapID"}, {GetType(Integer), GetType(Double), GetType(Integer), GetType(String), GetType(String), GetType(Integer), GetType(Double), GetType(String), GetType(Guid), GetType(Integer), GetType(Integer), GetType(Guid)}, tempWhereClause, Me, -1, "LapNumber ASC, SectorIndex ASC", New String() {"LapNumber", "Speed", "SectorIndex", "SpeedTrapName", "DriverID", "SpeedTrapTrackStatus", "SpeedTrapCrossingTime", "CarID", "StintID", "StintStartingLap", "StintNumber", "LapID"}, New UIRoutingObject(UIRoutingObject.QueryTypeEnum.SpeedTrapsAllCars, aTargetControlID, aUseBulkMessage, aRoutingId), tempListOfParameter)
		myTransactionIDList.Add(tempDbTransactionID)
		myDbInbox.RegisterSelectStatement(Me)
		myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(tempMessage)
	End Sub

	''' <summary>
	''' Returns all UI Controls
	''' </summary>
	''' <returns></returns>
	Public Function GetAllIUIUpdateControl() As List(Of IUIUpdateControl)
		' Returns a copy, so callers can change it without touching the registry. It lists only
		' controls that run on the UI thread.
		Return New List(Of IUIUpdateControl)(myListOfUIUpdatedItems)
	End Function

	''' <summary>
	''' Picks UI-thread controls that also implement the chart provider interface. Controls in the
	''' data-side list are not searched.
	''' </summary>
	Public Function GetAllIReportJsonChartProvider() As List(Of IReportJsonChartProvider)
		Dim tempToReturn As New List(Of IReportJsonChartProvider)
		For Each tempUIUpdatedItem In myListOfUIUpdatedItems
			If GetType(IReportJsonChartProvider).IsAssignableFrom(tempUIUpdatedItem.GetType()) Then
				tempToReturn.Add(CType(tempUIUpdatedItem, IReportJsonChartProvider))
			End If
		Next

		Return tempToReturn
	End Function

	''' <summary>
	''' The same filter for table providers, again over UI-thread controls only.
	''' </summary>
	Public Function GetAllIReportJsonTableProvider() As List(Of IReportJsonTableProvider)
		Dim tempToReturn As New List(Of IReportJsonTableProvider)
		For Each tempUIUpdatedItem In myListOfUIUpdatedItems
			If GetType(IReportJsonTableProvider).IsAssignableFrom(tempUIUpdatedItem.GetType()) Then
				tempToReturn.Add(CType(tempUIUpdatedItem, IReportJsonTableProvider))
			End If
		Next

		Return tempToReturn
	End Function

	''' <summary>
	''' The same filter for best-sector scoreboard providers, over UI-thread controls only.
	''' </summary>
	Public Function GetAllIBestSectorScoreboardProvider() As List(Of IBestSectorScoreboardProvider)
		Dim tempToReturn As New List(Of IBestSectorScoreboardProvider)
		For Each tempUIUpdatedItem In myListOfUIUpdatedItems
			If GetType(IBestSectorScoreboardProvider).IsAssignableFrom(tempUIUpdatedItem.GetType()) Then
				tempToReturn.Add(CType(tempUIUpdatedItem, IBestSectorScoreboardProvider))
			End If
		Next

		Return tempToReturn
	End Function

	Public ReadOnly Property ClientID As Guid Implements ISelectStatementReceiver.ClientID
		Get
			Return myClientID
		End Get
	End Property

	''' <summary>
	''' Matches the one-argument GetInitializationMessages. Instances are handed at registration to
	''' controls that implement ITriggerUIUpdateInitializationMessages.
	''' </summary>
	Delegate Function GetInitializationMessagesDelegate(sender As IUIUpdateControl) As List(Of IUIUpdateMessage)

End Class
