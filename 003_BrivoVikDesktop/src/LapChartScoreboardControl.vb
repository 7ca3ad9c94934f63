' Keeps a race lap chart in two orientations and shows one of them in a grid: one row per lap with
' a column per position slot, or one row per position with a column per lap. Lap messages place
' each car into a slot of its lap's row and then copy that slot's item into the position list.
' Pit, gap and tyre messages decorate cells that already exist, or park the data until the car's
' lap cell appears. Small edits notify a single grid column. Structural growth only sets reset
' flags, and a timer acts on them every 2.7–3.3 seconds, so grids are not rebound on every
' message.
Imports System.ComponentModel
Imports System.Xml

Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging

Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.ElementConfiguration.UICar

Public Class LapChartScoreboardControl
  Inherits BaseScoreboardControl(Of LapChartScoreboardDataContainer)

  ''' <summary>
  ''' One container per lap in arrival order, so lap N is expected at index N-1; each holds one item
  ''' per position slot.
  ''' </summary>
  Private myLapList As AdvBindingList(Of LapChartScoreboardDataContainer)
  ''' <summary>
  ''' One container per position slot; its LapNumber holds the position number, and its items are
  ''' indexed by lap.
  ''' </summary>
  Private myPositionList As AdvBindingList(Of LapChartScoreboardDataContainer)
  Private myLapDGV As LapChartScoreboardDGV
  Private myPositionDGV As LapChartScoreboardDGV
  ''' <summary>
  ''' Points at whichever grid RotateScoreboard selects; scrolling, headers and FocusCarID reads go
  ''' through it.
  ''' </summary>
  Private myActiveDGV As LapChartScoreboardDGV
  Private myActiveList As AdvBindingList(Of LapChartScoreboardDataContainer)
  Private myUICarManager As New ElementConfiguration.BasicUICarManager(System.Drawing.Color.Empty)
  ''' <summary>
  ''' Pit markers as (lap, car, kind) whose car had no cell on that lap yet; the lap handler applies
  ''' and removes the first match.
  ''' </summary>
  Private ReadOnly myPendingPits As New List(Of (Integer, String, PitEventType))
  ''' <summary>
  ''' Latest overall laps-down per car from gap messages, clamped to zero or more and applied to
  ''' every new cell of that car.
  ''' </summary>
  Private ReadOnly myCurrentLapsDownByCar As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' Laps-down values as (lap, car, count) for a car not yet placed on that lap; when applied, they
  ''' override the running count.
  ''' </summary>
  Private ReadOnly myPendingLapsDown As New List(Of (Integer, String, Integer))
  ''' <summary>
  ''' Latest tyre text per car, applied to each new cell the lap handler fills for that car.
  ''' </summary>
  Private ReadOnly myCurrentTyreTextByCar As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' Structural-change flags for each grid, read and cleared by the timer handler and set directly
  ''' by handlers that can't notify one column.
  ''' </summary>
  Private myIsLapResetRequired As Boolean = False
  Private myIsPositionResetRequired As Boolean = False
  Private myIsRotated As Boolean = False

  Public Event ActiveGridChanged(newGrid As Control)
  Public Event RotateScoreboardChanged(newValue As Boolean)

  ''' <summary>
  ''' Drives the periodic flag check in HandleBSResetTimer.
  ''' </summary>
  Private myBSResetTimer As Timer
  ''' <summary>
  ''' Last lap number received; it also sets how many lap cells each position row needs.
  ''' </summary>
  Private myCurrentLapNumber As Integer
  ''' <summary>
  ''' Widest lap row seen, used to pre-size new laps so every row has the same column count.
  ''' </summary>
  Private myMaxNumberOfPositions As Integer

  Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

  ''' <summary>
  ''' Getter/Setter to focussing on car ID
  ''' </summary>
  ''' <value>The focus car identifier.</value>
  ''' <returns>The car ID to focus on.</returns>
  Public Property FocusCarID As String
    Get
      ' Returns an empty string, not Nothing, when no grid is active.
      Return If(myActiveDGV Is Nothing, "", myActiveDGV.FocusCarID)
    End Get
    Set(value As String)
      ' Compares case-sensitively, so a change only in letter case is still pushed to both grids
      ' and announced.
      If String.Equals(FocusCarID, value, StringComparison.Ordinal) = False Then
        ' Both grids get the focus car so it survives a rotation.
        If myLapDGV IsNot Nothing Then myLapDGV.FocusCarID = value
        If myPositionDGV IsNot Nothing Then myPositionDGV.FocusCarID = value
        OnPropertyChanged(NameOf(FocusCarID))
      End If
    End Set
  End Property

  Public Sub New()
    myCurrentLapNumber = 1
    myMaxNumberOfPositions = 0
    ' Both lists are built with the same "LapNumber" key because position containers reuse that
    ' property for the position number.
    myLapList = New AdvBindingList(Of LapChartScoreboardDataContainer)("LapNumber")
    myPositionList = New AdvBindingList(Of LapChartScoreboardDataContainer)("LapNumber")
    ' Both grids share one car manager, so car and category colours set once apply in either
    ' orientation.
    myLapDGV = New LapChartScoreboardDGV(myLapList, myUICarManager)
    myPositionDGV = New LapChartScoreboardDGV(myPositionList, myUICarManager)
    myActiveList = myLapList
    myActiveDGV = myLapDGV
    SetListAndDGV(myActiveList, myActiveDGV)
    SetAppearanceOptions()
    ' The interval is 3000 ms plus a value from -300 to 299, giving 2700–3299 ms.
    myBSResetTimer = New Timer With {
      .Interval = 3000 + RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next(-300, 300)
    }
    AddHandler myBSResetTimer.Tick, AddressOf HandleBSResetTimer
    myBSResetTimer.Start()
    UpdateLapNumberHeader()
    RaiseEvent ActiveGridChanged(myActiveDGV)
  End Sub

  ''' <summary>
  ''' Rotate scoreboard between lap and position orientation
  ''' </summary>
  ''' <value>True then sort by position not lap</value>
  Property RotateScoreboard As Boolean
    Get
      Return myIsRotated
    End Get
    Set(aValue As Boolean)
      ' An unchanged value exits early, so no events fire and the grid is not rebound.
      If myIsRotated = aValue Then Exit Property
      myIsRotated = aValue
      OnPropertyChanged(NameOf(RotateScoreboard))
      UpdateActiveGrid()
      RaiseEvent RotateScoreboardChanged(myIsRotated)
    End Set
  End Property

  ''' <summary>
  ''' Property containing the currently active DataGridView
  ''' </summary>
  ''' <returns></returns>
  ReadOnly Property ActiveGrid As Control
    Get
      Return myActiveDGV
    End Get
  End Property

  ''' <summary>
  ''' Handles the setup of active grid
  ''' </summary>
  Private Sub UpdateActiveGrid()
    ' Update the active list and DGV based on the mode
    myActiveList = If(myIsRotated, myPositionList, myLapList)
    ' Rotation only swaps which list and grid are bound; both lists are maintained all the time.
    myActiveDGV = If(myIsRotated, myPositionDGV, myLapDGV)

    SetListAndDGV(myActiveList, myActiveDGV)

    ' Appearance options are pushed again so the newly bound grid gets the same styling.
    If myAppearanceOptions IsNot Nothing Then
      myAppearanceOptions.PushOptions()
    End If

    UpdateLapNumberHeader()
    RaiseEvent ActiveGridChanged(myActiveDGV)
  End Sub

  ''' <summary>
  ''' Updates the column header for the lap/position column based on current mode
  ''' </summary>
  Private Sub UpdateLapNumberHeader()
    If myActiveDGV IsNot Nothing Then
      ' The same column shows lap numbers unrotated and position numbers rotated, so only its
      ' caption changes.
      Dim headerText As String = If(myIsRotated, "Pos", "Lap")
      If myActiveDGV.Columns.Contains("LapNumber") Then
        myActiveDGV.Columns("LapNumber").HeaderText = headerText
      End If
    End If
  End Sub

  ''' <summary>
  ''' Handles determining if any bindings in the Scoreboard need to be reset
  ''' </summary>
  Private Sub HandleBSResetTimer()
    ' The timer is stopped while resetting so a slow rebind cannot overlap the next tick; it
    ' restarts with a fresh random interval.
    myBSResetTimer.Stop()
    If myIsLapResetRequired OrElse myIsPositionResetRequired Then
      ' The visible grid is reset through ResetBS so its scroll position is kept. Example:
      ' unrotated with only the position flag set skips this and resets the hidden position grid
      ' below.
      If (Not myIsRotated AndAlso myIsLapResetRequired) OrElse (myIsRotated AndAlso myIsPositionResetRequired) Then
        ResetBS()
      End If
      ' The hidden grid needs no scroll handling and is reset directly.
      If myIsLapResetRequired AndAlso myIsRotated Then
        myLapDGV.ResetBS()
      End If
      If myIsPositionResetRequired AndAlso Not myIsRotated Then
        myPositionDGV.ResetBS()
      End If
      ' Both flags are cleared after any reset, since each grid has now been handled.
      myIsLapResetRequired = False
      myIsPositionResetRequired = False
    End If
    myBSResetTimer.Interval = 3000 + RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next(-300, 300)
    myBSResetTimer.Start()
  End Sub

  ''' <summary>
  ''' Raised when a LapUIUpdate message is sent by the driver.
  ''' </summary>
  ''' <param name="message"></param>
  Public Sub HandleLapUIUpdateMessage(message As LapUIUpdateMessage)
    HandleLapUIUpdateMessage(message, False)
  End Sub

  ''' <summary>
  ''' aBlockDGVReset is True during a bulk refresh: no per-column notifications go out, only flags
  ''' are raised, and the bulk handler resets the visible grid at the end.
  ''' </summary>
  Private Sub HandleLapUIUpdateMessage(message As LapUIUpdateMessage, aBlockDGVReset As Boolean)
    Dim carID As String = message.ItemID
    Dim position As Integer = message.Position

    Dim isResetRequired As Boolean = False
    Dim isPositionResetRequired As Boolean = False

    ' The current lap is stored before the validity check, so a message with a zero position still
    ' moves it.
    myCurrentLapNumber = message.LapNumber
    If message.LapNumber > 0 AndAlso position > 0 Then

      Dim isActiveGridResetRequired As Boolean = False
      Dim scrollStatus As ScrollStatus = New ScrollStatus(myActiveDGV)

      ' New lap rows are pre-sized to the larger of this position and the widest row so far.
      Dim numberOfPositions As Integer = Math.Max(position, myMaxNumberOfPositions)

      ' A position beyond every existing row adds columns, which needs a full rebind of both
      ' grids.
      If position > myMaxNumberOfPositions Then
        isResetRequired = True
        isPositionResetRequired = True
      End If

      'check if we have the lap number in the list
      While myLapList.Count < myCurrentLapNumber
        ' Missing laps up to the current one are appended in order. Example: 3 laps, a message for
        ' lap 5 with max 6 positions adds laps 4 and 5 with 6 empty items each.
        Dim newLapChartContainer = New LapChartScoreboardDataContainer(myLapList.Count + 1)

        myLapList.Add(newLapChartContainer)
        isActiveGridResetRequired = True
        isPositionResetRequired = True

        ' Pre-filling empty items gives each new lap row its full set of slot columns before any
        ' car lands in it.
        While newLapChartContainer.ListOfLapChartItems.Count < numberOfPositions
          newLapChartContainer.ListOfLapChartItems.Add(New LapChartItem)
        End While

        ' The first lap ever added forces a lap-grid rebind even when no column count changed.
        If myLapList.OriginalList.Count = 1 Then 'because of rotation
          isResetRequired = True
        End If
      End While

      ' Indexing by lap minus one relies on laps being appended consecutively from 1, as the loop
      ' above does.
      Dim currentLapContainer = myLapList(myCurrentLapNumber - 1) 'this is now the current lap

      'so we now have a lap item for this car, check the position item
      While currentLapContainer.ListOfLapChartItems.Count < position
        ' The row must reach the reported position so GetSlotForCar can index position-1 safely.
        currentLapContainer.ListOfLapChartItems.Add(New LapChartItem)
        isResetRequired = True
        isPositionResetRequired = True
      End While

      ' Track status is taken only from the leader's message and then copied onto each car's cell
      ' for the lap.
      If message.Position = 1 Then
        currentLapContainer.LapTrackStatus = message.TrackStatus
      End If

      'loop through and get the location of the this car (and the empty slots)
      Dim positionsBefore As Integer = currentLapContainer.ListOfLapChartItems.Count

      ' GetSlotForCar may append an item, which the count comparison next detects.
      Dim slot = GetSlotForCar(currentLapContainer, carID, position)
      Dim targetContainer As LapChartItem = currentLapContainer.ListOfLapChartItems(slot)

      If currentLapContainer.ListOfLapChartItems.Count > positionsBefore Then
        isResetRequired = True
        isPositionResetRequired = True
      End If

      ' A car already on this lap keeps its slot even if its reported position changed; only its
      ' Position value is updated.
      targetContainer.CarID = carID
      targetContainer.Position = position

      targetContainer.PIC = message.PositionInClass

      targetContainer.LapTrackStatus = currentLapContainer.LapTrackStatus

      ' --- apply current Laps Down ---
      Dim ld As Integer = 0
      ' Running laps-down and tyre text are applied first, so a pending exact-lap value below can
      ' override them.
      If myCurrentLapsDownByCar.TryGetValue(carID, ld) Then
        targetContainer.LapsDown = ld
      End If

      ' --- apply pushed tyre combo (if we have one) ---
      Dim txt As String = Nothing
      If myCurrentTyreTextByCar.TryGetValue(carID, txt) Then
        targetContainer.TyreText = txt
      End If

      ' --- apply any pending Laps Down for this exact (lap, car) ---
      Dim lapsDownIdx As Integer =
            myPendingLapsDown.FindIndex(Function(p) p.Item1 = myCurrentLapNumber AndAlso
                                                    String.Equals(p.Item2, carID, StringComparison.OrdinalIgnoreCase))
      ' Only the first pending entry for this lap and car is consumed; duplicates wait for a later
      ' message for the same lap.
      If lapsDownIdx >= 0 Then
        targetContainer.LapsDown = myPendingLapsDown(lapsDownIdx).Item3
        myPendingLapsDown.RemoveAt(lapsDownIdx)
      End If

      ' --- apply any pending Pit for this exact (lap, car) ---
      Dim pitIdx As Integer =
            myPendingPits.FindIndex(Function(p) p.Item1 = myCurrentLapNumber AndAlso
                                               String.Equals(p.Item2, carID, StringComparison.OrdinalIgnoreCase))
      If pitIdx >= 0 Then
        targetContainer.Pit = myPendingPits(pitIdx).Item3
        myPendingPits.RemoveAt(pitIdx)
      End If


      Dim columnName As String = $"ListOfLapChartItems[{slot}]" 'localised because of background threading

      'get the max number of positions
      Dim maxPositions As Integer = 0

      ' The max is taken over the underlying list so that every stored lap counts.
      Dim localList As List(Of LapChartScoreboardDataContainer) = myLapList.OriginalList

      For i As Integer = 0 To localList.Count - 1
        If localList(i).ListOfLapChartItems.Count > maxPositions Then
          maxPositions = localList(i).ListOfLapChartItems.Count
        End If
      Next

      ' The cached max is recomputed from the rows rather than just raised, so it tracks the rows
      ' after a reset.
      myMaxNumberOfPositions = maxPositions


      'ok now check every lap-item and ensure the max positions has been met.

      For i As Integer = 0 To localList.Count - 1
        ' Every lap row is padded to the widest, so the bound columns line up across rows.
        While localList(i).ListOfLapChartItems.Count < maxPositions
          localList(i).ListOfLapChartItems.Add(New LapChartItem())
          isResetRequired = True
          isPositionResetRequired = True
        End While
      Next


      ' Passes slot+1, so the position row chosen is the slot the car occupies, not necessarily
      ' its reported position.
      SyncPositionList(maxPositions, slot + 1, currentLapContainer)

      ' In normal mode, a change without structural growth notifies just the affected column: slot
      ' index in the lap grid, lap index in the position grid.
      If Not aBlockDGVReset Then
        'ok tell the active datagrid to update
        If isResetRequired Then
          myIsLapResetRequired = True
        Else
          myLapDGV.NotifyColumnChanged(columnName)
        End If

        Dim positionColumnName As String = String.Format("ListOfLapChartItems[{0}]", myCurrentLapNumber - 1)

        If isPositionResetRequired Then
          myIsPositionResetRequired = True
        Else
          myPositionDGV.NotifyColumnChanged(positionColumnName)
        End If

        ' Scroll positions captured before a lap was appended are put back on the visible grid.
        If isActiveGridResetRequired Then
          scrollStatus.ResetScrollLocations(myActiveDGV)
        End If
      Else
        'Caught in the middle of a bulk data change block
        If isResetRequired Then
          ' Bulk mode only records flags; the visible grid is reset at the end of the bulk, and
          ' the hidden one on the next timer tick.
          myIsLapResetRequired = True
        End If
        If isPositionResetRequired Then
          myIsPositionResetRequired = True
        End If
      End If
    End If ' End if message.LapNumber > 0
  End Sub

  ''' <summary>
  ''' Chooses the item index for a car on one lap: its existing cell, else the reported slot if
  ''' empty, else the nearest empty slot above it, else the nearest below, else a new item. Needs at
  ''' least position items in the list. Example: position 3 with [A,B,C,empty] for car D gives index
  ''' 3.
  ''' </summary>
  Private Shared Function GetSlotForCar(lapItem As LapChartScoreboardDataContainer, carId As String, position As Integer) As Integer
    Dim itemList = lapItem.ListOfLapChartItems
    For i = 0 To itemList.Count - 1
      If String.Equals(itemList(i).CarID, carId, StringComparison.OrdinalIgnoreCase) Then
        Return i
      End If
    Next

    ' Empty means a null or empty CarID on the item.
    If String.IsNullOrEmpty(itemList(position - 1).CarID) Then
      Return position - 1
    End If

    ' Searching upward first fills gaps left by cars reported at better positions.
    For i = position - 2 To 0 Step -1
      If String.IsNullOrEmpty(itemList(i).CarID) Then
        Return i
      End If
    Next

    For i = position To itemList.Count - 1
      If String.IsNullOrEmpty(itemList(i).CarID) Then
        Return i
      End If
    Next

    ' With no empty slot anywhere, the row grows by one, which widens the lap row.
    itemList.Add(New LapChartItem)
    Return itemList.Count - 1
  End Function


  ''' <summary>
  ''' Syncs position cells in the position list
  ''' </summary>
  ''' <param name="maxPositions">Max positions</param>
  ''' <param name="position">Position</param>
  ''' <param name="lapItem">The lap item to sync against</param>
  Private Sub SyncPositionList(maxPositions As Integer, position As Integer, lapItem As LapChartScoreboardDataContainer)


    ' Capacity is ensured before the lookup, so the position row and lap cell exist for the
    ' assignment below.
    EnsurePositionListCapacity(maxPositions)


    Dim lapIndex As Integer = myCurrentLapNumber - 1
    ' Out-of-range input is ignored instead of throwing.
    If lapIndex >= 0 AndAlso position > 0 AndAlso position <= myPositionList.Count Then
      Dim posContainer = myPositionList(position - 1)
      If lapIndex < posContainer.ListOfLapChartItems.Count Then
        ' The lap item's slot is placed at the lap's column of the position row, so both
        ' orientations show the same cell.
        posContainer.ListOfLapChartItems(lapIndex) = lapItem.ListOfLapChartItems(position - 1)
      End If
    End If

  End Sub

  Private Sub EnsurePositionListCapacity(maxPositions As Integer)
    ' New position rows are numbered from 1, and their growth raises the position flag directly
    ' even during a bulk refresh.
    While myPositionList.Count < maxPositions
      myPositionList.Add(New LapChartScoreboardDataContainer(myPositionList.Count + 1))
      myIsPositionResetRequired = True
    End While

    For Each posContainer In myPositionList
      ' Every position row is padded to the current lap count so each has a cell for every lap so
      ' far.
      While posContainer.ListOfLapChartItems.Count < myCurrentLapNumber
        posContainer.ListOfLapChartItems.Add(New LapChartItem())
        myIsPositionResetRequired = True
      End While
    Next
  End Sub


  Public Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage)
    myUICarManager.HandleCarUIUpdateMessage(aMessage)
  End Sub

  ''' <summary>
  ''' Handles the processing of <see cref="CategoryUIUpdateMessage"/> asynchronously received from the message dispatch thread
  ''' </summary>
  ''' <param name="message"></param>
  ''' <remarks>
  ''' In this implementation of the function is passes the information off to the underlying <see cref="UICarManager"/> for processing. 
  ''' </remarks>
  Public Sub HandleCategoryUIUpdateMessage(message As CategoryUIUpdateMessage)
    myUICarManager.SetCategoryColour(message.ItemID, message.CategoryColour)
  End Sub

  ''' <summary>
  ''' Handles the processing of <see cref="BulkRefreshDataUIUpdateMessage"/> that are asynchronously received from the message dispatch thread
  ''' </summary>
  ''' <param name="message">The message.</param>
  Public Sub HandleBulkRefreshDataUIUpdateMessage(message As BulkRefreshDataUIUpdateMessage)
    ' Messages are dispatched by runtime type; unrecognised types are skipped.
    For Each uiMessageObject As BaseUIUpdateMessage In message.ListOfUIUpdateMessages

      If TypeOf uiMessageObject Is CarUIUpdateMessage Then
        'call car code
        HandleCarUIUpdateMessage(CType(uiMessageObject, CarUIUpdateMessage))
      ElseIf TypeOf uiMessageObject Is LapUIUpdateMessage Then
        ' Lap messages are applied with notifications blocked to avoid one grid refresh per
        ' message.
        HandleLapUIUpdateMessage(CType(uiMessageObject, LapUIUpdateMessage), True)
      ElseIf TypeOf uiMessageObject Is CategoryUIUpdateMessage Then
        HandleCategoryUIUpdateMessage(CType(uiMessageObject, CategoryUIUpdateMessage))
      ElseIf TypeOf uiMessageObject Is PitstopUIUpdateMessage Then
        HandlePitstopUIUpdateMessage(CType(uiMessageObject, PitstopUIUpdateMessage))
      ElseIf TypeOf uiMessageObject Is GapUIUpdateMessage Then
        HandleGapUIUpdateMessage(CType(uiMessageObject, GapUIUpdateMessage))
      ElseIf TypeOf uiMessageObject Is StintTyresUIUpdateMessage Then
        HandleStintTyresUIUpdateMessage(CType(uiMessageObject, StintTyresUIUpdateMessage))
      ElseIf TypeOf uiMessageObject Is ResetUIUpdateMessage Then
        HandleResetUIUpdateMessage()
      End If
    Next
    ' One scroll-preserving reset of the visible grid covers the whole batch.
    ResetBS()
  End Sub


  Public Sub HandlePitstopUIUpdateMessage(m As PitstopUIUpdateMessage)
    Dim carId As String = m.ItemID

    If m.LapNumber > 0 Then
      ' Only pit-in events with a positive lap are marked; other pit message types are ignored
      ' here.
      If m.MessageType = PitstopUIUpdateMessage.PitStopMessageType.PitIn Then
        SetPitMarker(m.LapNumber, carId, PitEventType.PitIn)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Store what states for the BackgroundThread to know when applying changes to the Lap Chart
  ''' </summary>
  ''' <param name="m"></param>
  Public Sub HandleGapUIUpdateMessage(m As GapUIUpdateMessage)
    Dim carId As String = m.ItemID

    ' Only overall gaps carry laps-down; class gaps are ignored.
    If m.GapType = GapUIUpdateMessage.PositionType.Overall Then
      ' Keep authoritative running count
      myCurrentLapsDownByCar(carId) = Math.Max(0, m.LapsBack)

      ' A lap in range updates the car's existing cell; if the car isn't there, or the lap doesn't
      ' exist yet, the value is parked as pending.
      If m.LapNumber > 0 AndAlso m.LapNumber <= myLapList.Count Then
        Dim lapContainer = myLapList(m.LapNumber - 1)
        For i = 0 To lapContainer.ListOfLapChartItems.Count - 1
          If String.Equals(lapContainer.ListOfLapChartItems(i).CarID, carId, StringComparison.OrdinalIgnoreCase) Then
            lapContainer.ListOfLapChartItems(i).LapsDown = myCurrentLapsDownByCar(carId)
            myLapDGV.NotifyColumnChanged($"ListOfLapChartItems[{i}]")
            myPositionDGV.NotifyColumnChanged($"ListOfLapChartItems[{m.LapNumber - 1}]")
            Exit Sub
          End If
        Next
        ' car not yet placed on that lap snapshot
        myPendingLapsDown.Add((m.LapNumber, carId, myCurrentLapsDownByCar(carId)))
      Else

        ' Laps numbered zero or less are not parked, but the running count is still updated.
        If m.LapNumber > 0 Then
          myPendingLapsDown.Add((m.LapNumber, carId, myCurrentLapsDownByCar(carId)))
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Handles the tyre set information of a car's stint
  ''' </summary>
  ''' <param name="m">StintTyres object</param>
  Public Sub HandleStintTyresUIUpdateMessage(m As StintTyresUIUpdateMessage)
    If m Is Nothing Then Exit Sub
    Dim carId As String = m.ItemID
    If String.IsNullOrEmpty(carId) Then Exit Sub
    If m.StintTyreSet Is Nothing Then Exit Sub

    Dim FLTyreStart As String = m.StintTyreSet.FLTyre.TyreType
    Dim FRTyreStart As String = m.StintTyreSet.FRTyre.TyreType
    Dim RLTyreStart As String = m.StintTyreSet.RLTyre.TyreType
    Dim RRTyreStart As String = m.StintTyreSet.RRTyre.TyreType

    ' Equal means equal after trimming, ignoring case, and the first tyre's text is shown.
    ' Example: Soft, soft, Soft, Soft gives Soft; Soft, Soft, Medium, Medium gives
    ' Soft/Soft/Medium/Medium.
    Dim comboStart = If(StringEquals(FLTyreStart, FRTyreStart) AndAlso
                      StringEquals(FLTyreStart, RLTyreStart) AndAlso
                      StringEquals(FLTyreStart, RRTyreStart),
                      FLTyreStart,
                      $"{FLTyreStart}/{FRTyreStart}/{RLTyreStart}/{RRTyreStart}")

    myCurrentTyreTextByCar(carId) = comboStart

    ' The text is stored before this exit, so cells filled later still pick it up.
    If myLapList Is Nothing OrElse myLapList.Count = 0 Then Exit Sub

    ' Use the latest lap container
    Dim lapContainer = myLapList(myLapList.Count - 1)


    ' Only the newest lap's cell is updated; if the car isn't on it yet, the next lap message
    ' applies the stored text.
    For i = 0 To lapContainer.ListOfLapChartItems.Count - 1
      If String.Equals(lapContainer.ListOfLapChartItems(i).CarID, carId, StringComparison.OrdinalIgnoreCase) Then
        lapContainer.ListOfLapChartItems(i).TyreText = comboStart

        myLapDGV.NotifyColumnChanged($"ListOfLapChartItems[{i}]")
        myPositionDGV.NotifyColumnChanged($"ListOfLapChartItems[{myLapList.Count - 1}]")
        Exit Sub
      End If
    Next

  End Sub

  ''' <summary>
  ''' Treats Nothing as an empty string and ignores surrounding spaces and case.
  ''' </summary>
  Private Shared Function StringEquals(a As String, b As String) As Boolean
    Dim aTrimmed As String = If(a, "").Trim()
    Dim bTrimmed As String = If(b, "").Trim()
    Return String.Equals(aTrimmed, bTrimmed, StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>
  ''' Sets a pit marker on a specific lap
  ''' </summary>
  ''' <param name="lap">The integer lap number to mark the pit marker is applied to</param>
  ''' <param name="carId">The car that is pitting</param>
  ''' <param name="kind">The kind of pit event</param>
  Private Sub SetPitMarker(lap As Integer, carId As String, kind As PitEventType)
    ' A lap in range marks the car's existing cell; otherwise the marker is parked until the lap
    ' handler places the car on that lap.
    If lap <= 0 Then Exit Sub

    If lap <= myLapList.Count Then
      Dim lapContainer = myLapList(lap - 1)
      For i As Integer = 0 To lapContainer.ListOfLapChartItems.Count - 1
        If String.Equals(lapContainer.ListOfLapChartItems(i).CarID, carId, StringComparison.OrdinalIgnoreCase) Then
          lapContainer.ListOfLapChartItems(i).Pit = kind
          myLapDGV.NotifyColumnChanged($"ListOfLapChartItems[{i}]")
          myPositionDGV.NotifyColumnChanged($"ListOfLapChartItems[{lap - 1}]")
          Exit Sub
        End If
      Next
      myPendingPits.Add((lap, carId, kind))
    Else
      myPendingPits.Add((lap, carId, kind))
    End If
  End Sub

#Region "Inherited Methods"

  ''' <summary>
  ''' Empties both lists and the cached width. The running laps-down, tyre text, pending markers and
  ''' current lap number are kept.
  ''' </summary>
  Public Overridable Sub HandleResetUIUpdateMessage()
    MyBase.HandleResetUIUpdateMessage()

    myLapList.ResetList()
    myPositionList.ResetList()
    myMaxNumberOfPositions = 0

    ' Both flags are set so the next timer tick rebinds the visible and hidden grids.
    myIsLapResetRequired = True
    myIsPositionResetRequired = True
  End Sub

  Public Overrides Sub UpdateFilter()

  End Sub

  ''' <summary>
  ''' Main control for resetting the binding sources within this scoreboard.
  ''' </summary>
  Public Overrides Sub ResetBS()
    ' Scroll state is captured before the rebind, which moves the grid back to the top left.
    Dim tempHoriz As Integer = myActiveDGV.FirstDisplayedScrollingColumnIndex
    Dim tempVert As Integer = myActiveDGV.FirstDisplayedScrollingRowIndex
    Dim wasAtBottom As Boolean = False
    Dim wasAtRight As Boolean = False

    ' At bottom when the first shown row is at or past row count minus shown rows, counting
    ' partial rows. Example: 50 rows, 20 shown, first 30 gives 30 ≤ 30, so at bottom.
    If (myActiveDGV.RowCount - myActiveDGV.DisplayedRowCount(True)) <= myActiveDGV.FirstDisplayedScrollingRowIndex Then
      wasAtBottom = True
    End If

    If (myActiveDGV.ColumnCount - myActiveDGV.DisplayedColumnCount(True)) <= myActiveDGV.FirstDisplayedScrollingColumnIndex Then
      wasAtRight = True
    End If

    ' Rebinding picks up added rows and columns but resets the header, so the caption is set
    ' again.
    myActiveDGV.ResetBS()

    UpdateLapNumberHeader()

    Try
      ' Rotated grids grow sideways with each new lap, so horizontal scrolling is restored;
      ' unrotated grids grow downward.
      If myIsRotated Then
        TryRestoreHorizontalScrolling(tempHoriz, wasAtRight)
      Else
        TryRestoreVerticalScrolling(tempVert, wasAtBottom)
      End If
    Catch ex As Exception
      ' Scroll restore failures are logged and swallowed, since the rebind has already succeeded.
      logger.Error(ex, "{3CF8C0AD-2E4A-4FC2-BB64-00A0EAC90594}", "Error resetting binding source in lap chart scoreboard")
    End Try

  End Sub

  Private Sub TryRestoreVerticalScrolling(tempVert As Integer, isAtBottom As Boolean)
    ' A valid earlier row is restored unless the grid was at the bottom; at the bottom it jumps to
    ' the last row to follow new laps.
    If tempVert >= 0 And tempVert < myActiveDGV.RowCount And isAtBottom = False Then
      myActiveDGV.FirstDisplayedScrollingRowIndex = tempVert
    Else
      If myActiveDGV.RowCount > 0 Then
        ' An empty grid is left unscrolled.
        myActiveDGV.FirstDisplayedScrollingRowIndex = myActiveDGV.RowCount - 1
      End If
    End If
  End Sub

  Private Sub TryRestoreHorizontalScrolling(tempHoriz As Integer, isAtRight As Boolean)
    If tempHoriz >= 0 And tempHoriz < myActiveDGV.ColumnCount And isAtRight = False Then
      myActiveDGV.FirstDisplayedScrollingColumnIndex = tempHoriz
    Else
      If myActiveDGV.ColumnCount > 0 Then
        myActiveDGV.FirstDisplayedScrollingColumnIndex = myActiveDGV.ColumnCount - 1
      End If
    End If
  End Sub

  ''' <summary>
  ''' Containers are created by the lap and position handlers, so none is supplied here.
  ''' </summary>
  Protected Overrides Function GetNewDataContainer() As LapChartScoreboardDataContainer
    Return Nothing
  End Function


  Public Overrides Sub LoadFromXML(parentXMLElement As Xml.XmlElement)
    MyBase.LoadFromXML(parentXMLElement)

    ' Child elements are matched by property name and others are ignored; setting RotateScoreboard
    ' here switches the bound grid at once.
    For i As Integer = 0 To parentXMLElement.ChildNodes.Count - 1
      Select Case parentXMLElement.ChildNodes(i).Name
        Case NameOf(FocusCarID)
          FocusCarID = parentXMLElement.ChildNodes(i).InnerText
        Case NameOf(RotateScoreboard)
          Dim lRotateBoolean As Boolean
          ' Text that doesn't parse as a Boolean leaves the orientation unchanged.
          If Boolean.TryParse(parentXMLElement.ChildNodes(i).InnerText, lRotateBoolean) Then
            RotateScoreboard = lRotateBoolean
          End If
      End Select
    Next
  End Sub

  'lap chart scoreboard data container:
  '- lap number
  '-a new item: lap item... contains x items where x is the number of positions.
  ' 

  Public Overrides Sub SaveToXML(parentXMLElement As Xml.XmlElement)
    MyBase.SaveToXML(parentXMLElement)

    ' Writes the same element names that LoadFromXML matches, so saved settings load back.
    XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(FocusCarID), FocusCarID, parentXMLElement)
    XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, NameOf(RotateScoreboard), RotateScoreboard, parentXMLElement)
  End Sub

#End Region


End Class
