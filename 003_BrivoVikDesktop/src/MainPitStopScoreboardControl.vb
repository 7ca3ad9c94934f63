' Shows one row per car that lists every pit stop with its lap number, stop time, in-lap and
' out-lap times, pit-in session time and drivers. The data arrives as UI update messages for cars,
' categories, positions, track options, pit stops and in/out laps. Each handler finds the car's
' data container in myList, pads all containers to the same number of stop slots, writes the
' values into one slot, recomputes the totals and asks the grid to redraw. The shared DATA_TO_SHOW
' list, rebuilt from the Show flags, tells every container which per-stop series to render, and
' the same flags and order drive the CSV export. Settings round-trip through SaveToXML and
' LoadFromXML.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions
Imports BeldeVel.Core.NETStandard.Logging
Imports DevComponents.DotNetBar.Controls
Imports System.Text
Imports BeldeVel.Core.NETFramework
Imports BrivoVik.WinFormsControls

Partial Public Class MainPitStopScoreboardControl
    Inherits Scoreboards.BaseScoreboardControl(Of MainPitStopScoreboardDataContainer)

    ''' <summary>
    ''' Used only by ExportScoreboardToCsv, to log a failed export before the red alert is shown.
    ''' </summary>
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' Holds one MainPitStopScoreboardDataContainer per car. The handlers iterate OriginalList, so
    ''' they reach every car, including rows the grid filter may hide.
    ''' </summary>
    Private myList As Scoreboards.AdvBindingList(Of MainPitStopScoreboardDataContainer)
    ''' <summary>
    ''' Grid built over myList in the constructor. Every data change here ends with
    ''' ForceScoreboardRedraw so the grid shows the new values.
    ''' </summary>
    Private myDGV As PitStopDGV
    ''' <summary>
    ''' Shared with the grid and fed every added car and every category colour, so the grid can
    ''' colour rows through it.
    ''' </summary>
    Private myUICarManager As New ElementConfiguration.BasicUICarManager(Color.Empty)
    ''' <summary>
    ''' Stays Nothing until the first track options message arrives. Until then no drive-through
    ''' correction is applied, even with CorrectTimesForDriveThroughTime on.
    ''' </summary>
    Private myLatestTrackOptionsMessage As Core.Definitions.UIUpdate.Implementations.Messages.TrackOptionsUIUpdateMessage
    ''' <summary>
    ''' When True, the displayed stop times are the raw times minus the pit lane drive-through time.
    ''' The raw times stay in RawListOfPitStops so the correction can be undone.
    ''' </summary>
    Private myCorrectTimesForDriveThroughTime As Boolean = False

    ''' <summary>
    ''' Ordered list of the per-stop series names passed to every container's UpdateValues and
    ''' UpdateLabels. Only RefreshAllDisplayProperties rebuilds it.
    ''' </summary>
    Private DATA_TO_SHOW As New List(Of String)
    ''' <summary>
    ''' Passed to UpdateValues on every refresh. It only changes how the values render, not the
    ''' data.
    ''' </summary>
    Private myUseReverseOrder As Boolean = False
    Private myPitstopUnderYellowBetweenBrackets As Boolean = True

    ''' <summary>
    ''' The seven Show flags choose which series appear in DATA_TO_SHOW and in the CSV export.
    ''' </summary>
    Private myShowLapNumber As Boolean = True
    Private myShowInLapTime As Boolean = True
    Private myShowOutLapTime As Boolean = True
    Private myShowPitInTime As Boolean = True
    Private myShowStopTime As Boolean = True
    Private myShowDriverIn As Boolean = True
    Private myShowDriverOut As Boolean = True

    ''' <summary>
    ''' Setting this recomputes every displayed stop time from the raw times, so toggling it back
    ''' and forth gives the original values again.
    ''' </summary>
    Public Property CorrectTimesForDriveThroughTime As Boolean
        Get
            Return myCorrectTimesForDriveThroughTime
        End Get
        Set(value As Boolean)
            ' The equality guard skips the notification and the full recompute when the value does
            ' not change, for example when LoadFromXML writes the value already set.
            If value <> myCorrectTimesForDriveThroughTime Then
                myCorrectTimesForDriveThroughTime = value
                OnPropertyChanged("CorrectTimesForDriveThroughTime")
                RefreshAllPitStopTimes()
            End If
        End Set
    End Property

    Public Property UseReverseOrder As Boolean
        Get
            Return myUseReverseOrder
        End Get
        Set(value As Boolean)
            If value <> myUseReverseOrder Then
                myUseReverseOrder = value
                OnPropertyChanged("UseReverseOrder")

                ' Only the values are re-rendered here. The labels depend only on DATA_TO_SHOW,
                ' which this setting does not touch.
                For Each ctrl In myList.OriginalList
                    ctrl.UpdateValues(DATA_TO_SHOW, myUseReverseOrder, myPitstopUnderYellowBetweenBrackets)
                Next

                ' Redraws without auto-sizing, since the number of lines per row stays the same.
                myDGV.ForceScoreboardRedraw()
            End If
        End Set
    End Property

    Public Property PitstopUnderYellowBetweenBrackets As Boolean
        Get
            Return myPitstopUnderYellowBetweenBrackets
        End Get
        Set(value As Boolean)
            If value <> myPitstopUnderYellowBetweenBrackets Then
                myPitstopUnderYellowBetweenBrackets = value
                OnPropertyChanged("PitstopUnderYellowBetweenBrackets")

                For Each ctrl In myList.OriginalList
                    ctrl.UpdateValues(DATA_TO_SHOW, myUseReverseOrder, myPitstopUnderYellowBetweenBrackets)
                Next

                myDGV.ForceScoreboardRedraw()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each Show setter rebuilds DATA_TO_SHOW through RefreshAllDisplayProperties, because adding
    ''' or removing a series changes both the labels and the row height.
    ''' </summary>
    Public Property ShowLapNumber As Boolean
        Get
            Return myShowLapNumber
        End Get
        Set(value As Boolean)
            If value <> myShowLapNumber Then
                myShowLapNumber = value
                OnPropertyChanged("ShowLapNumber")
                RefreshAllDisplayProperties()
            End If
        End Set
    End Property

    Public Property ShowInLapTime As Boolean
        Get
            Return myShowInLapTime
        End Get
        Set(value As Boolean)
            If value <> myShowInLapTime Then
                myShowInLapTime = value
                OnPropertyChanged("ShowInLapTime")
                RefreshAllDisplayProperties()
            End If
        End Set
    End Property

    Public Property ShowOutLapTime As Boolean
        Get
            Return myShowOutLapTime
        End Get
        Set(value As Boolean)
            If value <> myShowOutLapTime Then
                myShowOutLapTime = value
                OnPropertyChanged("ShowOutLapTime")
                RefreshAllDisplayProperties()
            End If
        End Set
    End Property

    Public Property ShowPitInTime As Boolean
        Get
            Return myShowPitInTime
        End Get
        Set(value As Boolean)
            If value <> myShowPitInTime Then
                myShowPitInTime = value
                OnPropertyChanged("ShowPitInTime")
                RefreshAllDisplayProperties()
            End If
        End Set
    End Property

    Public Property ShowStopTime As Boolean
        Get
            Return myShowStopTime
        End Get
        Set(value As Boolean)
            If value <> myShowStopTime Then
                myShowStopTime = value
                OnPropertyChanged("ShowStopTime")
                RefreshAllDisplayProperties()
            End If
        End Set
    End Property

    Public Property ShowDriverIn As Boolean
        Get
            Return myShowDriverIn
        End Get
        Set(value As Boolean)
            If value <> myShowDriverIn Then
                myShowDriverIn = value
                OnPropertyChanged("ShowDriverIn")
                RefreshAllDisplayProperties()
            End If
        End Set
    End Property

    Public Property ShowDriverOut As Boolean
        Get
            Return myShowDriverOut
        End Get
        Set(value As Boolean)
            If value <> myShowDriverOut Then
                myShowDriverOut = value
                OnPropertyChanged("ShowDriverOut")
                RefreshAllDisplayProperties()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the list and grid, hands both to the base class, and then applies the appearance and
    ''' filtering setup. The order matters: SetListAndDGV runs before the two setup calls.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The list is created with the "Position" property name and a placeholder container. Real
        ' cars are added later by HandleCarUIUpdateMessage.
        myList = New Scoreboards.AdvBindingList(Of MainPitStopScoreboardDataContainer)("Position", _
                                                         New MainPitStopScoreboardDataContainer("", Color.White, "blah blah"))
        myDGV = New PitStopDGV(myList, "\g", myUICarManager, True, False, True)
        myDGV.AllowUserToResizeRows = False
        ' The cast hands the grid to the base class as a generic ScoreboardDGV, the type
        ' SetListAndDGV takes.
        SetListAndDGV(myList, DirectCast(myDGV, Scoreboards.ScoreboardDGV(Of MainPitStopScoreboardDataContainer)))
        SetAppearanceOptions()
        InitializeFiltering()

        ' Fills DATA_TO_SHOW from the default flags (all True) before any message arrives, so new
        ' containers get labels straight away.
        RefreshAllDisplayProperties()
        ' CloseControl removes this handler. Re-filtering can change which rows are visible, so
        ' the row heights are recomputed.
        AddHandler FilterObject.FilterChanged, AddressOf HandleFilterChanged
    End Sub

    Private Sub HandleFilterChanged(sender As Object, e As Filtering.FilterChangedEventArgs)
        myAppearanceOptions.ExecuteAutoSizeRows()
    End Sub

    ''' <summary>
    ''' Rebuilds DATA_TO_SHOW and then re-renders every container's values and labels. Rows gain or
    ''' lose lines, so rows are auto-sized after the redraw.
    ''' </summary>
    Private Sub RefreshAllDisplayProperties()
        ' The order of the adds below (LapNumber, StopTime, OutLapTime, InLapTime, PitInTime,
        ' DriverIn, DriverOut) is the order of the series lines in each row. ExportScoreboardToCsv
        ' writes them in the same order.
        DATA_TO_SHOW.Clear()
        If myShowLapNumber Then DATA_TO_SHOW.Add("LapNumber")
        If myShowStopTime Then DATA_TO_SHOW.Add("StopTime")
        If myShowOutLapTime Then DATA_TO_SHOW.Add("OutLapTime")
        If myShowInLapTime Then DATA_TO_SHOW.Add("InLapTime")
        If myShowPitInTime Then DATA_TO_SHOW.Add("PitInTime")
        If myShowDriverIn Then DATA_TO_SHOW.Add("DriverIn")
        If myShowDriverOut Then DATA_TO_SHOW.Add("DriverOut")

        ' UpdateLabels runs only here and for newly added cars, because only DATA_TO_SHOW decides
        ' the labels.
        For Each ctrl In myList.OriginalList
            ctrl.UpdateValues(DATA_TO_SHOW, myUseReverseOrder, myPitstopUnderYellowBetweenBrackets)
            ctrl.UpdateLabels(DATA_TO_SHOW)
        Next

        myDGV.ForceScoreboardRedraw()
        myAppearanceOptions.ExecuteAutoSizeRows()
    End Sub

    ''' <summary>
    ''' Re-renders every container's display text with the current settings without changing any
    ''' stored times. A caller can use it to refresh time-dependent formatting.
    ''' </summary>
    Public Sub UpdateTimesInSecond()
        For Each ctrl In myList.OriginalList
            ctrl.UpdateValues(DATA_TO_SHOW, myUseReverseOrder, myPitstopUnderYellowBetweenBrackets)
        Next

        myDGV.ForceScoreboardRedraw()
    End Sub

    ''' <summary>
    ''' Recomputes each displayed stop time from RawListOfPitStops, then the totals and the rendered
    ''' values. Example: a raw stop of 32.5 with a drive-through time of 20.0 shows 12.5 when
    ''' correction is on, and 32.5 again when it is off.
    ''' </summary>
    Private Sub RefreshAllPitStopTimes()
        For Each ctrl In myList.OriginalList
            ' Loops over the StopTimes count and indexes RawListOfPitStops with the same index.
            ' Both lists are padded together by the two pit-stop handlers, so they have equal
            ' lengths.
            For stopCount = 0 To ctrl.StopTimes.Count - 1
                Dim origVal = ctrl.RawListOfPitStops(stopCount)
                ' Slots whose raw value fails IsValid keep their current StopTime, so padding
                ' slots are not overwritten.
                If origVal.IsValid Then
                    Dim pitstopTimeVal As Double = 0

                    ' The subtraction can go below zero. The NewStop stop-time format has a
                    ' separate negative section for that case.
                    If myCorrectTimesForDriveThroughTime AndAlso Not myLatestTrackOptionsMessage Is Nothing Then
                        pitstopTimeVal = origVal - myLatestTrackOptionsMessage.PitLaneDriveThroughTime
                    Else
                        pitstopTimeVal = origVal
                    End If
                    ctrl.StopTimes(stopCount).SetValue(pitstopTimeVal)
                End If
            Next
            ' Totals are recomputed per car after all its slots are adjusted, so the total and
            ' average follow the corrected values.
            UpdateTotalPitTime(ctrl)
            ctrl.UpdateValues(DATA_TO_SHOW, myUseReverseOrder, myPitstopUnderYellowBetweenBrackets)
        Next

        myDGV.ForceScoreboardRedraw()
    End Sub

#Region "Update Message Handling"

    ''' <summary>
    ''' Stores the message for later NewStop handling and re-applies the correction at once, in case
    ''' the drive-through time changed.
    ''' </summary>
    Public Sub HandleTrackOptionsUIUpdateMessage(message As Core.Definitions.UIUpdate.Implementations.Messages.TrackOptionsUIUpdateMessage)
        myLatestTrackOptionsMessage = message
        RefreshAllPitStopTimes()
    End Sub

    ''' <summary>
    ''' Add creates a container for a new car ID, OnlyUpdate refreshes colour, category, team and
    ''' make on any existing container with that ID, and Remove changes nothing.
    ''' </summary>
    Public Sub HandleCarUIUpdateMessage(aMessage As Core.Definitions.UIUpdate.Implementations.Messages.CarUIUpdateMessage, anAllowUpdate As Boolean)
        Select Case aMessage.CarMessageType
            Case Core.Definitions.UIUpdate.Implementations.Messages.CarUIUpdateMessage.MessageType.Add
                ' A duplicate Add for a car ID already in the list is ignored, so repeated Add
                ' messages never create two rows.
                For Each aBaseCar In myList.OriginalList
                    If aBaseCar.CarID = aMessage.ItemID Then
                        Return
                    End If
                Next

                ' The third argument is the category string. The constructor's placeholder passes
                ' text in that same position.
                Dim aNewDC As New MainPitStopScoreboardDataContainer(aMessage.ItemID, aMessage.CarColor, aMessage.CategoryString)
                aNewDC.TeamName = aMessage.TeamName
                aNewDC.CarMake = aMessage.CarMake

                ' Labels are set from the current DATA_TO_SHOW before the row is added, because
                ' RefreshAllDisplayProperties only reaches containers already in the list.
                aNewDC.UpdateLabels(DATA_TO_SHOW)

                ' The car is registered with the shared car manager before it enters the list, so
                ' the grid can look it up once the row appears.
                myUICarManager.AddCar(aNewDC)

                ' anAllowUpdate is passed through unchanged to the base class AddNewItem.
                AddNewItem(aNewDC, anAllowUpdate)

            Case Core.Definitions.UIUpdate.Implementations.Messages.CarUIUpdateMessage.MessageType.OnlyUpdate
                ' The loop does not stop at the first match, so every container with this car ID
                ' is updated.
                For Each aBaseCar In myList.OriginalList
                    If aBaseCar.CarID = aMessage.ItemID Then
                        aBaseCar.CarColor = aMessage.CarColor
                        ' When the category string equals this literal marker, the existing
                        ' category is kept and only the other fields are updated.
                        If aMessage.CategoryString <> "%^&*&^%" Then
                            aBaseCar.Category = aMessage.CategoryString
                        End If

                        aBaseCar.TeamName = aMessage.TeamName
                        aBaseCar.CarMake = aMessage.CarMake
                    End If
                Next
            Case Core.Definitions.UIUpdate.Implementations.Messages.CarUIUpdateMessage.MessageType.Remove
        End Select
    End Sub

    ''' <summary>
    ''' Only the shared car manager is updated. The grid picks up the colour from it on its next
    ''' draw.
    ''' </summary>
    Sub HandleCategoryUIUpdateMessage(message As UIUpdate.Implementations.Messages.CategoryUIUpdateMessage)
        myUICarManager.SetCategoryColour(message.ItemID, message.CategoryColour)
    End Sub

    ''' <summary>
    ''' A completed stop (NewStop) fills every per-stop value for one slot, while an out-driver
    ''' update only updates the out driver of a slot that already exists.
    ''' </summary>
    Public Sub HandlePitStopUIUpdateMessage(aMessage As Core.Definitions.UIUpdate.Implementations.Messages.PitstopUIUpdateMessage)
        ' Stop indexes are 1-based. Zero or negative indexes are ignored entirely.
        If aMessage.PitStopIndex > 0 Then
            Dim aDGVItemAdded As Boolean = False
            Dim aDGVItemUpdated As Boolean = False

            ' Any track status other than Green counts as a stop under caution for the bracket
            ' display.
            Dim isGreen As Boolean = aMessage.TrackStatus = eTrackStatus.Green
            ' Converts the 1-based index to a slot index. Example: PitStopIndex 3 gives slot 2,
            ' and every car is padded to at least 3 slots.
            Dim invCnt = aMessage.PitStopIndex - 1

            If aMessage.MessageType = Core.Definitions.UIUpdate.Implementations.Messages.PitstopUIUpdateMessage.PitStopMessageType.NewStop Then
                For Each ctrl In myList.OriginalList
                    ' Every car is padded, not only the one that stopped, so all rows have the
                    ' same number of stop columns. The ten parallel lists grow together, one entry
                    ' each per pass.
                    Do While ctrl.InLapTimes.Count < invCnt + 1
                        ' Whichever handler first creates a slot fixes its formats. NewStop uses
                        ' "0.000;-0.000;0.000" for the stop time and shows pit-in in the lap-time
                        ' unit setting.
                        Dim aNewTDT As New Scoreboards.TimeDataType("", False, True, True, True, "0.000", Scoreboards.RefDisplayMode.Both, False, True, False, 1, False)
                        aNewTDT.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds)
                        ctrl.InLapTimes.Add(aNewTDT)

                        aNewTDT = New Scoreboards.TimeDataType("", False, True, True, True, "0.000", Scoreboards.RefDisplayMode.Both, False, True, False, 1, False)
                        aNewTDT.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds)
                        ctrl.OutLapTimes.Add(aNewTDT)

                        ' .NET custom format with positive, negative and zero sections. A
                        ' corrected stop time below zero therefore keeps its minus sign.
                        aNewTDT = New Scoreboards.TimeDataType("", False, True, True, True, "0.000;-0.000;0.000", Scoreboards.RefDisplayMode.Both, False, True, False, 1, False)
                        aNewTDT.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds)
                        ctrl.StopTimes.Add(aNewTDT)

                        aNewTDT = New Scoreboards.TimeDataType("", False, True, True, True, "0.000", Scoreboards.RefDisplayMode.Both, False, True, False, 1, False)
                        aNewTDT.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds)
                        ctrl.PitInTimes.Add(aNewTDT)

                        ' Padding placeholders: Green status, lap -1, empty driver names and
                        ' Double.MaxValue as the raw stop time until a real stop fills the slot.
                        ctrl.PitStopStatuses.Add(eTrackStatus.Green)

                        ctrl.LapNumbers.Add(-1)

                        ctrl.DriversIn.Add("")
                        ctrl.DriversOut.Add("")
                        ' The raw, uncorrected stop time is kept in a separate list so
                        ' RefreshAllPitStopTimes can recompute the corrected value later.
                        ctrl.RawListOfPitStops.Add(Double.MaxValue)

                        aDGVItemAdded = True
                    Loop

                    ' Re-renders every car, because padding adds slots to rows that had no change
                    ' of their own.
                    ctrl.UpdateValues(DATA_TO_SHOW, myUseReverseOrder, myPitstopUnderYellowBetweenBrackets)


                    ' Only the container matching the message's car ID receives the stop data.
                    If ctrl.CarID = aMessage.ItemID Then
                        ' Brackets are applied to the four timing values when the stop was not
                        ' under Green and the option is on. They are decided from the status at
                        ' the time the message arrives.
                        ctrl.InLapTimes(invCnt).SetInBrackets(Not isGreen AndAlso PitstopUnderYellowBetweenBrackets)
                        ctrl.OutLapTimes(invCnt).SetInBrackets(Not isGreen AndAlso PitstopUnderYellowBetweenBrackets)
                        ctrl.StopTimes(invCnt).SetInBrackets(Not isGreen AndAlso PitstopUnderYellowBetweenBrackets)
                        ctrl.PitInTimes(invCnt).SetInBrackets(Not isGreen AndAlso PitstopUnderYellowBetweenBrackets)

                        ctrl.DriversIn(invCnt) = aMessage.InDriverName
                        ctrl.DriversOut(invCnt) = aMessage.OutDriverName
                        ctrl.LapNumbers(invCnt) = aMessage.LapNumber

                        ' An invalid stop time leaves both the displayed and the raw stop value as
                        ' they were, while the drivers, lap and pit-in time are still written.
                        If aMessage.StopTime.IsValid Then
                            Dim pitstopTimeVal As Double = aMessage.StopTime
                            If myCorrectTimesForDriveThroughTime AndAlso Not myLatestTrackOptionsMessage Is Nothing Then
                                pitstopTimeVal = aMessage.StopTime - myLatestTrackOptionsMessage.PitLaneDriveThroughTime
                            Else
                                pitstopTimeVal = aMessage.StopTime
                            End If
                            ctrl.StopTimes(invCnt).SetValue(pitstopTimeVal)
                            ' The raw value is stored after the corrected one is shown, so
                            ' toggling correction later starts from the message's original time.
                            ctrl.RawListOfPitStops(invCnt) = aMessage.StopTime
                        End If


                        ' Runs after the stop time is set, so the total and average include this
                        ' stop.
                        UpdateTotalPitTime(ctrl)
                        ctrl.PitInTimes(invCnt).SetValue(aMessage.PitInSessionTime)

                        ctrl.PitStopStatuses(invCnt) = aMessage.TrackStatus

                        ' The number of stops is taken from the index. Example: a message for stop
                        ' 3 sets it to 3, even if stops 1 and 2 were never received.
                        UpdateTimeDataTypeValue(ctrl.NumberOfPitstops, ctrl, "NumberOfPitstops", aMessage.PitStopIndex)

                        ' Or keeps the flag True if an earlier container already reported a
                        ' change.
                        aDGVItemUpdated = ctrl.UpdateValues(DATA_TO_SHOW, myUseReverseOrder, myPitstopUnderYellowBetweenBrackets) Or aDGVItemUpdated
                    End If
                Next
            ElseIf aMessage.MessageType = Core.Definitions.UIUpdate.Implementations.Messages.PitstopUIUpdateMessage.PitStopMessageType.UpdateOutDriver Then
                ' Find the pitstop & update the DriverOut list
                Dim aRecord = myList.OriginalList.FirstOrDefault(Function(x) x.CarID = aMessage.ItemID)
                ' Unknown car IDs are ignored, and no slots are padded for an out-driver update.
                If aRecord IsNot Nothing Then
                    ' Only an existing slot is changed. Example: PitStopIndex 3 needs at least 3
                    ' entries in DriversOut, otherwise the message is dropped.
                    If aRecord.DriversOut.Count > invCnt Then
                        aRecord.DriversOut(invCnt) = aMessage.OutDriverName
                        aDGVItemUpdated = True
                    End If
                End If
            End If

            ' ResetBS(False) runs only when a slot was added or a value changed, which spares the
            ' grid a rebind on messages that changed nothing.
            If aDGVItemAdded OrElse aDGVItemUpdated Then
                myDGV.ForceScoreboardRedraw()
                myDGV.ResetBS(False)
            End If
        End If
    End Sub

    Public Sub HandleInOutLapUIUpdateMessage(aMessage As Core.Definitions.UIUpdate.Implementations.Messages.InOutLapUIUpdateMessage)
        If aMessage.PitStopIndex > 0 Then
            Dim aDGVItemAdded As Boolean = False
            Dim aDGVItemUpdated As Boolean = False

            ' Same 1-based to slot conversion and padding rule as HandlePitStopUIUpdateMessage, so
            ' either message type can be the first to create a slot.
            Dim invCnt = aMessage.PitStopIndex - 1

            For Each ctrl In myList.OriginalList
                Do While ctrl.InLapTimes.Count < invCnt + 1
                    Dim aNewTDT As New Scoreboards.TimeDataType("", False, True, True, True, "0.000", Scoreboards.RefDisplayMode.Both, False, True, False, 1, False)
                    aNewTDT.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds)
                    ctrl.InLapTimes.Add(aNewTDT)

                    aNewTDT = New Scoreboards.TimeDataType("", False, True, True, True, "0.000", Scoreboards.RefDisplayMode.Both, False, True, False, 1, False)
                    aNewTDT.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds)
                    ctrl.OutLapTimes.Add(aNewTDT)

                    ' Slots created here get a signed "+0.000" stop-time format and a different
                    ' fourth constructor flag from the NewStop slots.
                    aNewTDT = New Scoreboards.TimeDataType("", False, True, False, True, "+0.000;-0.000;0.000", Scoreboards.RefDisplayMode.Both, False, True, False, 1, False)
                    aNewTDT.SetDisplayInSeconds(myAppearanceOptions.LaptimeInSeconds)
                    ctrl.StopTimes.Add(aNewTDT)

                    ' Pit-in times created here are not switched to the lap-time seconds display,
                    ' unlike in the NewStop handler.
                    aNewTDT = New Scoreboards.TimeDataType("", False, True, True, True, "0.000", Scoreboards.RefDisplayMode.Both, False, True, False, 1, False)
                    aNewTDT.SetDisplayInSeconds(False)
                    ctrl.PitInTimes.Add(aNewTDT)

                    ctrl.PitStopStatuses.Add(eTrackStatus.Green)

                    ctrl.LapNumbers.Add(-1)

                    ctrl.DriversIn.Add("")
                    ctrl.DriversOut.Add("")
                    ctrl.RawListOfPitStops.Add(Double.MaxValue)

                    aDGVItemAdded = True
                Loop

                ' Re-renders every car, because padding may have added columns to rows this
                ' message does not concern.
                ctrl.UpdateValues(DATA_TO_SHOW, myUseReverseOrder, myPitstopUnderYellowBetweenBrackets)

                ' The in/out lap type picks the list that receives the lap time. All other slot
                ' data is left to the NewStop message.
                If ctrl.CarID = aMessage.ItemID Then
                    If aMessage.InOutLapType = Core.Definitions.UIUpdate.Implementations.Messages.eInOutLapType.InLap Then
                        ctrl.InLapTimes(invCnt).SetValue(aMessage.LapTime)
                    Else
                        ctrl.OutLapTimes(invCnt).SetValue(aMessage.LapTime)
                    End If

                    ' The flag is assigned from the matching container's UpdateValues result. It
                    ' is not combined with earlier values.
                    aDGVItemUpdated = ctrl.UpdateValues(DATA_TO_SHOW, myUseReverseOrder, myPitstopUnderYellowBetweenBrackets)

                    ' Totals are recomputed after the value is rendered. Neither total feeds into
                    ' UpdateValues here.
                    UpdateTotalInOutTime(ctrl)
                End If
            Next

            If aDGVItemAdded OrElse aDGVItemUpdated Then
                myDGV.ForceScoreboardRedraw()
                myDGV.ResetBS(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sums every stop value that is not Double.MaxValue and averages over those values. Example:
    ''' stops 12.5 and 14.0 plus one unfilled slot give total 26.5 and average 13.25.
    ''' </summary>
    Private Sub UpdateTotalPitTime(ByRef item As MainPitStopScoreboardDataContainer)
        Dim aTotalTime As Double = 0
        Dim aTotalTimeItems As Integer = 0
        For Each aStopValue In item.StopTimes
            ' Double.MaxValue marks a slot with no value, so leaving it out keeps the sum from
            ' overflowing to infinity.
            If aStopValue.Value <> Double.MaxValue Then
                aTotalTime += aStopValue.Value
                aTotalTimeItems += 1
            End If
        Next

        ' UpdateTimeDataTypeValue receives the property name along with the value to store.
        UpdateTimeDataTypeValue(item.TotalPitStopTime, item, "TotalPitStopTime", aTotalTime)

        ' With no counted stops the total stays 0 and the average becomes Double.MaxValue, so
        ' there is no division by zero.
        If aTotalTimeItems > 0 Then
            UpdateTimeDataTypeValue(item.AveragePitStopTime, item, "AveragePitStopTime", aTotalTime / aTotalTimeItems)
        Else
            UpdateTimeDataTypeValue(item.AveragePitStopTime, item, "AveragePitStopTime", Double.MaxValue)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the total in-lap and out-lap times from the filled slots, as UpdateTotalPitTime
    ''' does for the stops.
    ''' </summary>
    Private Sub UpdateTotalInOutTime(ByRef item As MainPitStopScoreboardDataContainer)
        Dim aTotalInTime As Double = 0
        For Each aLapValue In item.InLapTimes
            If aLapValue.Value <> Double.MaxValue Then aTotalInTime += aLapValue.Value
        Next
        Dim aTotalOutTime As Double = 0
        For Each aLapValue In item.OutLapTimes
            If aLapValue.Value <> Double.MaxValue Then aTotalOutTime += aLapValue.Value
        Next

        UpdateTimeDataTypeValue(item.TotalInLapTime, item, "TotalInLapTime", aTotalInTime)
        UpdateTimeDataTypeValue(item.TotalOutLapTime, item, "TotalOutLapTime", aTotalOutTime)
    End Sub

    ''' <summary>
    ''' Overall positions go through UpdateTimeDataTypeValue under "Position", the property name the
    ''' list was created with. Class positions are assigned directly.
    ''' </summary>
    Public Sub HandlePositionUIUpdateMessage(aMessage As Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage)
        For Each ctrl In myList.OriginalList
            If ctrl.CarID = aMessage.ItemID Then
                Select Case aMessage.PosType
                    Case Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionType.Overall
                        UpdateTimeDataTypeValue(ctrl.Position, ctrl, "Position", aMessage.Position)

                    Case Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionType.Category
                        ctrl.PositionInClass = aMessage.Position
                End Select
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Writes a header row of the visible columns in display order. For each grid row it writes the
    ''' leading columns and then one line per enabled per-stop series, indented with empty cells so
    ''' the series line up under the label column. Success shows a clickable green alert, and any
    ''' exception is logged and shown as a red alert.
    ''' </summary>
    Public Sub ExportScoreboardToCsv(aFilePath As String)
        Try
            Using writer As New System.IO.StreamWriter(aFilePath, False, Encoding.UTF8)

                ' Write the header row
                Dim sortedColumns = New List(Of DataGridViewColumn)()
                For Each column As DataGridViewColumn In myDGV.Columns
                    sortedColumns.Add(column)
                Next

                ' Sorting by DisplayIndex follows the column order the user sees, not the order
                ' the columns were created in.
                sortedColumns.Sort(Function(x, y) x.DisplayIndex.CompareTo(y.DisplayIndex))
                For idx = 0 To sortedColumns.Count - 1
                    If sortedColumns.Item(idx).Visible Then
                        ' Every header cell, the last one too, ends with the separator, so each
                        ' CSV line has a trailing separator.
                        writer.Write("""" & sortedColumns.Item(idx).HeaderText & """" & BrivoVik.Desktop.Globals.CSVSeparator)
                    End If
                Next
                writer.WriteLine() ' Move to the next line after writing the header

                ' Find index of first non pit stop column
                Dim lastDBIndex As Integer = Integer.MaxValue
                ' Without a "DataLabel" column, lastDBIndex stays Integer.MaxValue and every
                ' sorted column counts as a leading column. The subtraction below then cannot
                ' overflow.
                If myDGV.Columns("DataLabel") IsNot Nothing Then
                    lastDBIndex = sortedColumns.IndexOf(myDGV.Columns("DataLabel"))
                End If
                ' Leading columns stop just before the label column. Example: DataLabel at sorted
                ' index 4 writes columns 0 to 3 on the first line of each row.
                Dim maxCSVIndex As Integer = Math.Min(lastDBIndex - 1, sortedColumns.Count - 1)

                ' Write the data rows
                For row = 0 To myDGV.Rows.Count - 1
                    ' Counts the visible leading columns written, so each following series line
                    ' gets the same number of empty cells. Example: 3 visible leading columns give
                    ' 3 empty cells before "Stop Time".
                    Dim breakCount As Integer = 0
                    For colIndex = 0 To maxCSVIndex
                        If sortedColumns(colIndex).Visible Then
                            ' Looks up the live column by name so the cell is read by its grid
                            ' index rather than its display position.
                            For Each column As DataGridViewColumn In myDGV.Columns
                                ' Find the matching column by name
                                If column.Name = sortedColumns(colIndex).Name Then
                                    ' Check if the cell value is not null before writing
                                    If myDGV.Rows(row).Cells(column.Index).Value IsNot Nothing Then
                                        ' Embedded double quotes are doubled, so values containing
                                        ' quotes stay inside one CSV field.
                                        writer.Write("""" & myDGV.Rows(row).Cells(column.Index).Value.ToString().Replace("""", """""") & """" & BrivoVik.Desktop.Globals.CSVSeparator)
                                    Else
                                        writer.Write("""""" & BrivoVik.Desktop.Globals.CSVSeparator)
                                    End If
                                End If
                            Next
                            breakCount += 1
                        End If
                    Next
                    ' Pairs grid row n with list item n to read the per-stop lists that are not in
                    ' grid cells.
                    Dim aDataItem = myList(row)
                    ' The first enabled series continues the line holding the leading columns.
                    ' Each later one starts a new line padded with breakCount empty cells.
                    Dim prevExists As Boolean = False
                    ' The series run in the same order as DATA_TO_SHOW, so the export mirrors the
                    ' on-screen lines.
                    If myShowLapNumber Then
                        writer.Write("""Lap Number""" & BrivoVik.Desktop.Globals.CSVSeparator)
                        For Each aVal In aDataItem.LapNumbers
                            writer.Write("""" & aVal.ToString() & """" & BrivoVik.Desktop.Globals.CSVSeparator)
                        Next
                        prevExists = True
                    End If

                    If myShowStopTime Then
                        If prevExists Then
                            writer.WriteLine()
                            WriteEmptyLine(writer, breakCount)
                        End If


                        ' Each series writes a quoted label and then one quoted cell per slot,
                        ' using each TimeDataType's ToString text.
                        writer.Write("""Stop Time""" & BrivoVik.Desktop.Globals.CSVSeparator)
                        For Each aVal In aDataItem.StopTimes
                            writer.Write("""" & aVal.ToString() & """" & BrivoVik.Desktop.Globals.CSVSeparator)
                        Next
                        prevExists = True
                    End If

                    If myShowOutLapTime Then
                        If prevExists Then
                            writer.WriteLine()
                            WriteEmptyLine(writer, breakCount)
                        End If

                        writer.Write("""OutLap Time""" & BrivoVik.Desktop.Globals.CSVSeparator)
                        For Each aVal In aDataItem.OutLapTimes
                            writer.Write("""" & aVal.ToString() & """" & BrivoVik.Desktop.Globals.CSVSeparator)
                        Next
                        prevExists = True
                    End If

                    If myShowInLapTime Then
                        If prevExists Then
                            writer.WriteLine()
                            WriteEmptyLine(writer, breakCount)
                        End If

                        writer.Write("""InLap Time""" & BrivoVik.Desktop.Globals.CSVSeparator)
                        For Each aVal In aDataItem.InLapTimes
                            writer.Write("""" & aVal.ToString() & """" & BrivoVik.Desktop.Globals.CSVSeparator)
                        Next
                        prevExists = True
                    End If

                    If myShowPitInTime Then
                        If prevExists Then
                            writer.WriteLine()
                            WriteEmptyLine(writer, breakCount)
                        End If
                        writer.Write("""Pit In Time""" & BrivoVik.Desktop.Globals.CSVSeparator)
                        For Each aVal In aDataItem.PitInTimes
                            writer.Write("""" & aVal.ToString() & """" & BrivoVik.Desktop.Globals.CSVSeparator)
                        Next
                        prevExists = True
                    End If

                    If myShowDriverIn Then
                        If prevExists Then
                            writer.WriteLine()
                            WriteEmptyLine(writer, breakCount)
                        End If

                        writer.Write("""Driver In""" & BrivoVik.Desktop.Globals.CSVSeparator)
                        For Each aVal In aDataItem.DriversIn
                            ' Driver names are the only series values that get quote escaping
                            ' here.
                            writer.Write("""" & aVal.ToString().Replace("""", """""") & """" & BrivoVik.Desktop.Globals.CSVSeparator)
                        Next
                        prevExists = True
                    End If

                    If myShowDriverOut Then
                        If prevExists Then
                            writer.WriteLine()
                            WriteEmptyLine(writer, breakCount)
                        End If

                        writer.Write("""Driver Out""" & BrivoVik.Desktop.Globals.CSVSeparator)
                        For Each aVal In aDataItem.DriversOut
                            writer.Write("""" & aVal.ToString().Replace("""", """""") & """" & BrivoVik.Desktop.Globals.CSVSeparator)
                        Next
                        prevExists = True
                    End If

                    ' Ends the last series line of the row. If no Show flag is set, this ends the
                    ' line of leading columns.
                    writer.WriteLine() ' Move to the next line after writing each row
                Next
            End Using


            ' A random ID ties the alert to the exported file path, so a click on the alert can
            ' find the file.
            Dim aDesktopAlertID As Long = BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
            myDictionaryOfDesktopAlertIDsAndFileNames.Add(aDesktopAlertID, aFilePath)

            ' Shows the alert for 10 units with the random ID, and a click calls
            ' HandleCSVExportAlertClick with that ID.
            DevComponents.DotNetBar.Controls.DesktopAlert.Show("The CSV file was successfully created at: " & aFilePath, Nothing, DevComponents.DotNetBar.eSymbolSet.Awesome, Color.Empty, _
                                                                   DevComponents.DotNetBar.Controls.eDesktopAlertColor.Green, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight, _
                                                                   10, aDesktopAlertID, AddressOf HandleCSVExportAlertClick)
        Catch ex As Exception
            ' Any failure in writing, in the dictionary Add or in showing the success alert ends
            ' up here.
            logger.Error(ex, "{411693B9-5897-40C9-8354-21B4F43FC032}", "Error exporting scoreboard to CSV")
            DesktopAlert.Show("There was an error creating the CSV file " & aFilePath, DevComponents.DotNetBar.Controls.eDesktopAlertColor.Red, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight)
        End Try
    End Sub

    ''' <summary>
    ''' Entries are added per successful export and looked up on alert clicks. They are never
    ''' removed.
    ''' </summary>
    Dim myDictionaryOfDesktopAlertIDsAndFileNames As New Dictionary(Of Long, String)

    ''' <summary>
    ''' Opens Windows Explorer with the exported file selected. Exceptions are swallowed, so a
    ''' failing click never reaches the caller.
    ''' </summary>
    Public Sub HandleCSVExportAlertClick(anID As Long)
        Try
            Dim aFilePath As String = ""
            ' IDs that are not in the dictionary are ignored.
            If myDictionaryOfDesktopAlertIDsAndFileNames.TryGetValue(anID, aFilePath) Then
                BeldeVel.Core.NETFramework.Helpers.WindowsFileHelpers.OpenWindowsExplorerAndSelectFile(aFilePath)
            End If
        Catch ex As Exception
            'Nothing much we can do here
        End Try
    End Sub

    ''' <summary>
    ''' Writes index empty quoted cells so a new series line starts under the label column.
    ''' Integer.MaxValue writes nothing.
    ''' </summary>
    Private Sub WriteEmptyLine(writer As System.IO.StreamWriter, index As Integer)
        If index <> Integer.MaxValue Then
            For idx = 0 To index - 1
                writer.Write("""""" & BrivoVik.Desktop.Globals.CSVSeparator)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing. Containers are created only in HandleCarUIUpdateMessage.
    ''' </summary>
    Protected Overrides Function GetNewDataContainer() As MainPitStopScoreboardDataContainer
        Return Nothing
    End Function

    ''' <summary>
    ''' The base settings are written first, then a child element named
    ''' "MainPitStopScoreboardControl" with one entry per setting. LoadFromXML looks for that exact
    ''' element name.
    ''' </summary>
    Public Overrides Sub SaveToXML(parentXMLElement As Xml.XmlElement)
        MyBase.SaveToXML(parentXMLElement)
        Dim aXMLDocument As Xml.XmlDocument = parentXMLElement.OwnerDocument
        Dim selfElement As Xml.XmlElement = aXMLDocument.CreateElement("MainPitStopScoreboardControl")

        WriteToXML(aXMLDocument, "CorrectTimesForDriveThroughTime", CorrectTimesForDriveThroughTime, selfElement)
        WriteToXML(aXMLDocument, "UseReverseOrder", UseReverseOrder, selfElement)
        WriteToXML(aXMLDocument, "PitstopUnderYellowBetweenBrackets", PitstopUnderYellowBetweenBrackets, selfElement)
        WriteToXML(aXMLDocument, "ShowInLapTime", ShowInLapTime, selfElement)
        WriteToXML(aXMLDocument, "ShowLapNumber", ShowLapNumber, selfElement)
        WriteToXML(aXMLDocument, "ShowOutLapTime", ShowOutLapTime, selfElement)
        WriteToXML(aXMLDocument, "ShowPitInTime", ShowPitInTime, selfElement)
        WriteToXML(aXMLDocument, "ShowStopTime", ShowStopTime, selfElement)
        WriteToXML(aXMLDocument, "ShowDriverIn", ShowDriverIn, selfElement)
        WriteToXML(aXMLDocument, "ShowDriverOut", ShowDriverOut, selfElement)

        parentXMLElement.AppendChild(selfElement)
    End Sub

    ''' <summary>
    ''' The first three settings go through their properties, so each one recomputes and redraws as
    ''' it loads. The Show flags are written straight to fields, and one RefreshAllDisplayProperties
    ''' call at the end rebuilds DATA_TO_SHOW once.
    ''' </summary>
    Public Overrides Sub LoadFromXML(parentXMLElement As Xml.XmlElement)
        MyBase.LoadFromXML(parentXMLElement)
        ' Scans all children for the element SaveToXML wrote. Unknown entries inside it are
        ' ignored, and missing entries keep their current values.
        For idx = 0 To parentXMLElement.ChildNodes.Count - 1
            If parentXMLElement.ChildNodes(idx).Name = "MainPitStopScoreboardControl" Then
                Dim selfElement = parentXMLElement.ChildNodes(idx)

                For subIDX = 0 To selfElement.ChildNodes.Count - 1
                    Dim subElement = selfElement.ChildNodes(subIDX)
                    Select Case subElement.Name
                        ' CType parses "True" or "False" text. Other text throws
                        ' InvalidCastException, which this method does not catch.
                        Case "CorrectTimesForDriveThroughTime" : CorrectTimesForDriveThroughTime() = CType(selfElement.ChildNodes(subIDX).InnerText, Boolean)
                        Case "UseReverseOrder" : UseReverseOrder = CType(selfElement.ChildNodes(subIDX).InnerText, Boolean)
                        Case "PitstopUnderYellowBetweenBrackets" : PitstopUnderYellowBetweenBrackets = CType(selfElement.ChildNodes(subIDX).InnerText, Boolean)
                        ' Writing the field skips the setter's refresh. The refresh at the end
                        ' covers all seven flags together.
                        Case "ShowInLapTime" : myShowInLapTime = CType(selfElement.ChildNodes(subIDX).InnerText, Boolean)
                        Case "ShowLapNumber" : myShowLapNumber = CType(selfElement.ChildNodes(subIDX).InnerText, Boolean)
                        Case "ShowOutLapTime" : myShowOutLapTime = CType(selfElement.ChildNodes(subIDX).InnerText, Boolean)
                        Case "ShowPitInTime" : myShowPitInTime = CType(selfElement.ChildNodes(subIDX).InnerText, Boolean)
                        Case "ShowStopTime" : myShowStopTime = CType(selfElement.ChildNodes(subIDX).InnerText, Boolean)
                        Case "ShowDriverIn" : myShowDriverIn = CType(selfElement.ChildNodes(subIDX).InnerText, Boolean)
                        Case "ShowDriverOut" : myShowDriverOut = CType(selfElement.ChildNodes(subIDX).InnerText, Boolean)
                    End Select
                Next
            End If
        Next
        ' Needed because the Show fields were set without their setters. It also re-renders values
        ' and re-sizes rows.
        RefreshAllDisplayProperties()
    End Sub

    ''' <summary>
    ''' Detaches the filter handler added in the constructor after the base class has closed.
    ''' </summary>
    Public Overrides Sub CloseControl()
        MyBase.CloseControl()
        RemoveHandler FilterObject.FilterChanged, AddressOf HandleFilterChanged
    End Sub
End Class
