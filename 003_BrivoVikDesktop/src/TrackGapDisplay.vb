' Shows, for one reference car, which running car is just ahead and just behind it and the time
' gap to each, with an "nL" prefix when they are on different laps. Incoming UI update messages,
' singly or in bulk, feed one shared car list: car entries come from UICarManager, track gaps are
' stored in both directions, and pit status, positions, laps and sector crossings are kept on each
' car. Sort marks stopped cars and numbers the running ones in on-track order. PaintControl then
' redraws the labels from that state. Changing the reference car, gap type or lap-down option
' raises ReinitializationFlag, and SaveToXML/LoadFromXML persist the settings with the layout.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.WinForms.Helpers
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.LiveCrossingOrder
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Workbook

Public Class TrackGapDisplay
    Implements IWorksheetControlInternal
    Implements IUIUpdateControl
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' One logger is shared by all instances; bulk-message failures are written to it and the loop
    ''' carries on.
    ''' </summary>
    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so setters can call this with no
    ''' argument.
    ''' </summary>
    Protected Sub OnPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Starts at the user's default reference car. The text box and reference label are bound to
    ''' CarNumber in the constructor.
    ''' </summary>
    Private myCarNumber As String = WinFormsControlsUserOptions.DefaultReferenceCar

    Public Property CarNumber As String
        Get
            Return myCarNumber
        End Get
        Set(value As String)
            ' Ends early when the value is unchanged, so re-bound identical text neither re-raises
            ' PropertyChanged nor requests reinitialization.
            If String.Equals(myCarNumber, value) Then
                Return
            End If
            If myCarNumber <> value Then
                myCarNumber = value
                OnPropertyChanged()
                ' The car may not be known yet. In that case the colour is applied later, when its
                ' CarUIUpdateMessage arrives in HandleUIUpdateMessage.
                Dim matchingCar = myListOfCars.OriginalList.FirstOrDefault(Function(x) x.CarID = myCarNumber)
                If matchingCar IsNot Nothing Then
                    SetBackgroundColor(matchingCar.CarColor)
                End If
                ' Any change of reference car flags the control for reinitialization through the
                ' IUIUpdateControl interface.
                ReinitializationFlag = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keeps Double.MaxValue until a pit-in message for the reference car records its pit-in
    ''' session time.
    ''' </summary>
    Private myLastTimeOfPitIn As Double = Double.MaxValue

    ''' <summary>
    ''' Decides on-track order from sector and lap messages. It works on the same OriginalList as
    ''' myListOfCars, so it sees every car the car manager adds.
    ''' </summary>
    Private myOnTrackOrderManager As OnTrackOrderManager(Of LiveCrossingOrderCar)

    ''' <summary>
    ''' Creates and updates car entries in myListOfCars from car and position messages, using
    ''' GetNewLiveCrossingOrderCar as its factory.
    ''' </summary>
    Private myUICarManager As UICarManager(Of LiveCrossingOrderCar)

    ''' <summary>
    ''' Holds only running cars (not in pits, not stopped), sorted into on-track order. Sort
    ''' rebuilds it, and a reset message clears it.
    ''' </summary>
    Private myCombinedList As New List(Of LiveCrossingOrderCar)

    ''' <summary>
    ''' The single car store for this control. Cars are looked up by CarID in OriginalList
    ''' throughout, and the first match wins.
    ''' </summary>
    Private myListOfCars As New AdvBindingList(Of LiveCrossingOrderCar)

    ''' <summary>
    ''' Track picks neighbours by crossing order. Any other value picks them by overall or class
    ''' position through GetOrderedCars.
    ''' </summary>
    Private myGapType As eGapType = eGapType.Track
    Public Property GapType As eGapType
        Get
            Return myGapType
        End Get
        Set(value As eGapType)
            If myGapType = value Then
                Return
            End If
            myGapType = value
            OnPropertyChanged()
            ' Keeps the combo box in step when GapType is set from code, for example from a loaded
            ' layout. The binding set up in the constructor covers the opposite direction.
            cmb_GapType.ComboBoxEx.SelectedValue = value
            ReinitializationFlag = True

        End Set
    End Property
    Private myHideLapDown As Boolean = False
    ''' <summary>
    ''' When True, the Track display leaves out the "nL" lap prefix. The position-based display does
    ''' not read this setting.
    ''' </summary>
    Public Property HideLapDown As Boolean
        Get
            Return myHideLapDown
        End Get
        Set(value As Boolean)
            If myHideLapDown = value Then
                Return
            End If
            myHideLapDown = value
            OnPropertyChanged()
            ReinitializationFlag = True

        End Set
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.Dock = DockStyle.Fill
        ' OnPropertyChanged updates CarNumber as the text changes, so each keystroke can select a
        ' different reference car and set ReinitializationFlag.
        Me.tb_CarNumber.DataBindings.Add(New Windows.Forms.Binding("Text", Me, "CarNumber", True, DataSourceUpdateMode.OnPropertyChanged))
        lbl_ReferenceCar.DataBindings.Add("Text", Me, "CarNumber")
        Me.RibbonBar2.Visible = True
        ' The factory lambda lets subclasses build their own car type through the overridable
        ' GetNewLiveCrossingOrderCar.
        myUICarManager = New UICarManager(Of LiveCrossingOrderCar)(Color.White, myListOfCars, Function(x) GetNewLiveCrossingOrderCar(x))

        ' These three styles together make the control paint double-buffered, which reduces
        ' flicker from frequent repaints.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.UserPaint, True)

        ' The control's Name also serves as the worksheet name, so this is the tab title until it
        ' is renamed.
        Me.Name = "Track Gap"
        myOnTrackOrderManager = New OnTrackOrderManager(Of LiveCrossingOrderCar)(myListOfCars.OriginalList)

        Me.cmb_GapType.DisplayMember = NameOf(GapTypeComboBoxItem.Name)
        Me.cmb_GapType.ComboBoxEx.ValueMember = NameOf(GapTypeComboBoxItem.Value)
        ' Fills the combo box with one item per eGapType value. Each item's display text is read
        ' from that value's DisplayAttribute name.
        Me.cmb_GapType.ComboBoxEx.DataSource = [Enum].GetValues(GetType(eGapType)).Cast(Of [Enum])().Select(Function(x) New GapTypeComboBoxItem() With {
                                                                                                                            .Name = x.GetAttribute(Of DisplayAttribute)().Name,
                                                                                                                            .Value = x
                                                                                                                        }).ToList()
        ' Two-way binding of SelectedValue to GapType, formatted, updating the property as soon as
        ' the selection changes.
        Me.cmb_GapType.ComboBoxEx.DataBindings.Add(New Binding(NameOf(DevComponents.DotNetBar.Controls.ComboBoxEx.SelectedValue), Me, NameOf(GapType), True, DataSourceUpdateMode.OnPropertyChanged))
        Me.chb_HideLapDown.DataBindings.Add(NameOf(DevComponents.DotNetBar.CheckBoxItem.CheckedBindable), Me, NameOf(HideLapDown), False, DataSourceUpdateMode.OnPropertyChanged)

    End Sub

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged
    Public Event AddNewWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    ''' <summary>
    ''' No project object is tied to this worksheet.
    ''' </summary>
    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl
        Return Nothing
    End Function

    Public Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject

    ''' <summary>
    ''' Each label's text colour is chosen by GetTextColor from the new background, so the text
    ''' stays readable on any car colour.
    ''' </summary>
    Public Sub SetBackgroundColor(aColor As Color)
        Me.TableLayoutPanel1.BackColor = aColor
        Me.lbl_CarAhead.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor)
        Me.lbl_DeltaAhead.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor)
        Me.lbl_CarBehind.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor)
        Me.lbl_DeltaBehind.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor)
        Me.lbl_ReferenceCar.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor)
    End Sub

    ''' <summary>
    ''' Builds a car from the message's ID, colour, category string and tyre manufacturer.
    ''' UICarManager calls it when a new car appears.
    ''' </summary>
    Protected Overridable Function GetNewLiveCrossingOrderCar(aMessage As CarUIUpdateMessage) As LiveCrossingOrderCar
        Return New LiveCrossingOrderCar(aMessage.ItemID, aMessage.CarColor, aMessage.CategoryString, aMessage.TyreManufacturer)
    End Function

    ''' <summary>
    ''' Only RibbonBar2, which holds the car number box, gap type combo and lap-down checkbox, is
    ''' handed to the host.
    ''' </summary>
    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar
        Return New DevComponents.DotNetBar.RibbonBar() {RibbonBar2}
    End Function

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Writes CarNumber, the background colour as an ARGB integer, and HideLapDown as child
    ''' elements. LoadFromXML reads them back by element name.
    ''' </summary>
    Public Sub SaveToXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControlInternal.SaveToXML
        Dim ownerDoc = parentXMLElement.OwnerDocument
        Dim lElement As Xml.XmlElement

        lElement = ownerDoc.CreateElement("CarNumber")
        lElement.InnerText = CarNumber
        parentXMLElement.AppendChild(lElement)

        lElement = ownerDoc.CreateElement("CarColor")
        ' The colour is stored as ToArgb's signed integer, so opaque colours come out negative.
        ' Color.FromArgb restores the exact value.
        lElement.InnerText = CStr(Me.TableLayoutPanel1.BackColor.ToArgb())
        parentXMLElement.AppendChild(lElement)

        lElement = ownerDoc.CreateElement("HideLapDown")
        lElement.InnerText = HideLapDown.ToString()
        parentXMLElement.AppendChild(lElement)

    End Sub

    ''' <summary>
    ''' Reads the child elements in document order. A CarColor element that follows CarNumber
    ''' overrides the colour that the CarNumber setter applied from a known car.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControlInternal.LoadFromXML
        For i = 0 To parentXMLElement.ChildNodes.Count - 1
            Select Case parentXMLElement.ChildNodes(i).Name
                Case "CarNumber"
                    CarNumber = parentXMLElement.ChildNodes(i).InnerText
                Case "CarColor"
                    ' CInt throws on text that is not a number, unlike the TryParse used for
                    ' HideLapDown below.
                    SetBackgroundColor(Color.FromArgb(CInt(parentXMLElement.ChildNodes(i).InnerText)))
                Case "HideLapDown"
                    Dim lHideLapDown As Boolean = False
                    If Boolean.TryParse(parentXMLElement.ChildNodes(i).InnerText, lHideLapDown) Then
                        Me.HideLapDown = lHideLapDown
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The same per-instance GUID, created when the control is built, answers both interfaces.
    ''' </summary>
    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID
        Get
            Return myID
        End Get
    End Property


    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        Return Nothing
    End Function

    Private myID As Guid = Guid.NewGuid()

    Private myCarStatus As eCarStatus

    ''' <summary>
    ''' Both arguments are ignored. Each paint simply recomputes the neighbour labels from the
    ''' current car state.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
        UpdateCarsAndGaps()
    End Sub

    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage

        ' Bulk messages are applied one by one with any failure logged and skipped. A single Sort
        ' then runs after the whole batch instead of once per sector message.
        If TypeOf anUpdateMessage Is BulkRefreshDataUIUpdateMessage Then
            Dim bulkMessage = DirectCast(anUpdateMessage, BulkRefreshDataUIUpdateMessage)
            For Each lMessage As BaseUIUpdateMessage In bulkMessage.ListOfUIUpdateMessages
                Try
                    HandleUIUpdateMessage(lMessage, True)
                Catch ex As Exception
                    logger.Error(ex, "{B8A5F2C7-1C24-4F61-9326-45ADBE3F1D6A}", "Error processing bulk message in LiveCrossingOrder")
                End Try
            Next
            Sort()
        Else
            HandleUIUpdateMessage(anUpdateMessage, False)
        End If


    End Sub

    ''' <summary>
    ''' Dispatches on the message's runtime type. Only the first matching branch runs, and unknown
    ''' types are ignored.
    ''' </summary>
    Private Sub HandleUIUpdateMessage(anUpdateMessage As IUIUpdateMessage, refresh As Boolean)
        If TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            ' A reset empties the car list, the running-car list and the car manager together, so
            ' no car from the old session survives.
            myListOfCars.ResetList()
            myCombinedList.Clear()
            myUICarManager.Reset()
        ElseIf TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            Dim carMessage As CarUIUpdateMessage = anUpdateMessage
            myUICarManager.HandleCarUIUpdateMessage(carMessage)
            ' Recolours the display whenever the reference car's own car message arrives.
            If carMessage.ItemID = myCarNumber Then
                SetBackgroundColor(carMessage.CarColor)
            End If
        ElseIf TypeOf anUpdateMessage Is TrackGapUIUpdateMessage Then
            ' Each entry in ListOfGapsBehind gives the gap from this car to another car ahead of
            ' it. The gap is stored on this car, and the negated value is stored on the other car
            ' as a gap behind. For example, car 7 with gap 1.5 to car 3 gives
            ' car7.GapsToCarsAhead(3) = 1.5 and car3.GapsToCarsBehind(7) = -1.5, which is shown
            ' later as "1.500" through Math.Abs.
            Dim trackGapMessage = DirectCast(anUpdateMessage, TrackGapUIUpdateMessage)
            Dim carOfInterest = myListOfCars.OriginalList.FirstOrDefault(Function(x) x.CarID = trackGapMessage.ItemID)
            ' Gaps for a car that is not yet in the list are dropped, and so is the reverse entry
            ' for an unknown car ahead.
            If carOfInterest IsNot Nothing Then
                For Each gapItem In trackGapMessage.ListOfGapsBehind

                    If carOfInterest.GapsToCarsAhead.ContainsKey(gapItem.CarID) Then
                        carOfInterest.GapsToCarsAhead(gapItem.CarID) = gapItem.Gap
                    Else
                        carOfInterest.GapsToCarsAhead.Add(gapItem.CarID, gapItem.Gap)
                    End If

                    Dim carAheadOfInterest = myListOfCars.OriginalList.FirstOrDefault(Function(x) x.CarID = gapItem.CarID)
                    If carAheadOfInterest IsNot Nothing Then
                        If carAheadOfInterest.GapsToCarsBehind.ContainsKey(trackGapMessage.ItemID) Then
                            carAheadOfInterest.GapsToCarsBehind(trackGapMessage.ItemID) = gapItem.Gap * -1.0
                        Else
                            carAheadOfInterest.GapsToCarsBehind.Add(trackGapMessage.ItemID, gapItem.Gap * -1.0)
                        End If
                    End If

                Next
            End If


        ElseIf TypeOf anUpdateMessage Is CarStatusUIUpdateMessage Then
            Dim carStatusMessage As CarStatusUIUpdateMessage = anUpdateMessage
            Dim carOfInterest = myListOfCars.OriginalList.FirstOrDefault(Function(x) x.CarID = carStatusMessage.ItemID)
            If carOfInterest IsNot Nothing Then
                ' InPitlane and InPitBox set the flag. Every other status clears it.
                If carStatusMessage.CarStatus = eCarStatus.InPitlane OrElse carStatusMessage.CarStatus = eCarStatus.InPitBox Then
                    carOfInterest.IsInPits = True
                Else
                    carOfInterest.IsInPits = False
                End If
            End If
            ' The status is kept only for the reference car; for every car, IsInPits was set
            ' above.
            If carStatusMessage.ItemID = myCarNumber Then
                myCarStatus = carStatusMessage.CarStatus
                RefreshCarStatusLabel()
            End If
        ElseIf TypeOf anUpdateMessage Is SectorUIUpdateMessage Then
            Dim sectorMessage As SectorUIUpdateMessage = anUpdateMessage
            ' The manager reports whether the on-track order may have changed, and only then is
            ' the order recomputed.
            If myOnTrackOrderManager.HandleSectorUIUpdateMessage(sectorMessage) Then
                Me.Sort()
            End If
        ElseIf TypeOf anUpdateMessage Is PositionUIUpdateMessage Then
            Dim positionUpdateMessage = DirectCast(anUpdateMessage, PositionUIUpdateMessage)
            myUICarManager.HandlePositionUIUpdateMessage(positionUpdateMessage)
            Dim lCarOfInterest = myListOfCars.OriginalList.FirstOrDefault(Function(x) x.CarID = positionUpdateMessage.ItemID)
            If lCarOfInterest IsNot Nothing Then
                ' Any position type other than Overall is treated as a class position.
                If positionUpdateMessage.PosType = PositionUIUpdateMessage.PositionType.Overall Then
                    lCarOfInterest.OverallPosition = positionUpdateMessage.Position
                Else
                    lCarOfInterest.ClassPosition = positionUpdateMessage.Position

                End If
            End If
        ElseIf TypeOf anUpdateMessage Is PitstopUIUpdateMessage Then
            Dim pitMessage As PitstopUIUpdateMessage = anUpdateMessage
            ' Pit stop messages for other cars are ignored.
            If pitMessage.ItemID = myCarNumber Then
                If pitMessage.MessageType = PitstopUIUpdateMessage.PitStopMessageType.PitIn Then
                    myLastTimeOfPitIn = pitMessage.PitInSessionTime
                End If
                RefreshCarStatusLabel()
            End If
        ElseIf TypeOf anUpdateMessage Is LapUIUpdateMessage Then
            Dim lapMessage = DirectCast(anUpdateMessage, LapUIUpdateMessage)
            Dim matchingCar = myListOfCars.OriginalList.FirstOrDefault(Function(x) x.CarID = lapMessage.ItemID)
            If matchingCar IsNot Nothing Then
                ' The lap count is stored before the manager handles the lap, because it feeds the
                ' "nL" prefix in UpdateCarsAndGaps.
                matchingCar.NumberOfLaps = lapMessage.LapNumber
            End If
            myOnTrackOrderManager.HandleLapUIUpdateMessage(lapMessage)
        End If
    End Sub

    Private Sub UpdateCarsAndGaps()
        ' Nothing is updated until the reference car exists in the list, so the labels keep their
        ' previous text.
        Dim matchingCar = myListOfCars.OriginalList.FirstOrDefault(Function(x) x.CarID = myCarNumber)
        If matchingCar IsNot Nothing Then

            If Me.GapType <> eGapType.Track Then
                ' In position modes the neighbours are the entries directly before and after the
                ' reference car in the position-ordered list.
                Dim lCarList = GetOrderedCars()
                Dim indexOfFirst = lCarList.FindIndex(Function(c) c.CarID = Me.CarNumber)

                If indexOfFirst >= 0 Then


                    ' A neighbour that is in the pits or stopped shows as "-" rather than being
                    ' skipped in favour of the next car.
                    Dim carAhead As LiveCrossingOrderCar = If(indexOfFirst > 0, lCarList(indexOfFirst - 1), Nothing)
                    If carAhead IsNot Nothing Then
                        If carAhead.IsInPits OrElse carAhead.IsStoppedOnTrack Then
                            carAhead = Nothing
                        End If
                    End If
                    Dim carBehind As LiveCrossingOrderCar = If(indexOfFirst < lCarList.Count - 1, lCarList(indexOfFirst + 1), Nothing)
                    If carBehind IsNot Nothing Then
                        If carBehind.IsInPits OrElse carBehind.IsStoppedOnTrack Then
                            carBehind = Nothing
                        End If
                    End If

                    Me.lbl_CarAhead.Text = If(carAhead IsNot Nothing, carAhead.CarID, "-")
                    Me.lbl_CarBehind.Text = If(carBehind IsNot Nothing, carBehind.CarID, "-")
                    ' The displayed gap is the reference car's stored track gap to that car.
                    ' Without one, only the car ID is shown and the delta is "-".
                    If carAhead IsNot Nothing AndAlso myListOfCars.OriginalList.First(Function(c) c.CarID = Me.CarNumber).GapsToCarsAhead.ContainsKey(carAhead.CarID) Then
                        Dim referenceCar As LiveCrossingOrderCar = myListOfCars.OriginalList.First(Function(c) c.CarID = Me.CarNumber)
                        Dim lapDelta = carAhead.NumberOfLaps - referenceCar.NumberOfLaps
                        ' At equal lap counts, a car ahead with a lower last sector index counts
                        ' as a lap down. For example, 10 laps each with sector 1 against sector 3
                        ' gives lapDelta -1, shown as "1L -2.345".
                        If lapDelta = 0 AndAlso carAhead.LastSectorIndexCrossing < referenceCar.LastSectorIndexCrossing Then
                            lapDelta = -1
                        End If
                        Dim lapString As String = If(lapDelta <> 0, $"{Math.Abs(lapDelta)}L ", String.Empty)
                        Me.lbl_CarAhead.Text = carAhead.CarID
                        ' The custom format places a literal minus before the value, so a stored
                        ' gap of 2.345 displays as "-2.345".
                        Dim gapStr As String = referenceCar.GapsToCarsAhead(carAhead.CarID).ToString("-0.000")
                        Me.lbl_DeltaAhead.Text = lapString & gapStr
                    Else
                        Me.lbl_DeltaAhead.Text = "-"
                    End If

                    If carBehind IsNot Nothing AndAlso myListOfCars.OriginalList.First(Function(c) c.CarID = Me.CarNumber).GapsToCarsBehind.ContainsKey(carBehind.CarID) Then
                        Dim referenceCar As LiveCrossingOrderCar = myListOfCars.OriginalList.First(Function(c) c.CarID = Me.CarNumber)
                        ' The subtraction is mirrored here: reference laps minus laps of the car
                        ' behind. For example, 12 against 10 gives "2L " followed by the absolute
                        ' gap.
                        Dim lapDelta = referenceCar.NumberOfLaps - carBehind.NumberOfLaps
                        If lapDelta = 0 AndAlso referenceCar.LastSectorIndexCrossing < carBehind.LastSectorIndexCrossing Then
                            lapDelta = -1
                        End If

                        Dim lapString As String = If(lapDelta <> 0, $"{Math.Abs(lapDelta)}L ", String.Empty)
                        Me.lbl_CarBehind.Text = carBehind.CarID
                        Dim gapStr As String = Math.Abs(referenceCar.GapsToCarsBehind(carBehind.CarID)).ToString("0.000")
                        Me.lbl_DeltaBehind.Text = lapString & gapStr
                    Else
                        Me.lbl_DeltaBehind.Text = "-"
                    End If
                End If
            Else
                ' Track mode takes its neighbours from crossing order, limited to cars that have a
                ' recorded gap to or from the reference car.
                Dim carAheadAndBehind = GetCarAheadAndBehind(matchingCar)
                Dim carAhead = carAheadAndBehind.Item1
                Dim carBehind = carAheadAndBehind.Item2

                If carAhead IsNot Nothing AndAlso matchingCar.GapsToCarsAhead.ContainsKey(carAhead.CarID) Then
                    Dim lapDelta = carAhead.NumberOfLaps - matchingCar.NumberOfLaps
                    ' Unlike the position branch, a lower last sector index on the car ahead sets
                    ' lapDelta to -1 whatever the lap counts are, so the prefix reads "1L".
                    If carAhead.LastSectorIndexCrossing < matchingCar.LastSectorIndexCrossing Then
                        lapDelta = -1
                    End If
                    ' HideLapDown suppresses the prefix only in this branch. Without a prefix, the
                    ' gap alone is shown.
                    Dim lLapString As String = If(lapDelta <> 0 AndAlso Not Me.HideLapDown, $"{Math.Abs(lapDelta)}L ", String.Empty)
                    Me.lbl_CarAhead.Text = carAhead.CarID
                    Dim lGapString As String = matchingCar.GapsToCarsAhead(carAhead.CarID).ToString("-0.000")
                    Me.lbl_DeltaAhead.Text = If(String.IsNullOrEmpty(lLapString), lGapString, $"{lLapString} {lGapString}")
                Else
                    Me.lbl_CarAhead.Text = "-"
                    Me.lbl_DeltaAhead.Text = "-"
                End If

                If carBehind IsNot Nothing AndAlso matchingCar.GapsToCarsBehind.ContainsKey(carBehind.CarID) Then
                    Dim lapDelta = matchingCar.NumberOfLaps - carBehind.NumberOfLaps
                    If matchingCar.LastSectorIndexCrossing < carBehind.LastSectorIndexCrossing Then
                        lapDelta = -1
                    End If
                    Dim lLapString As String = If(lapDelta <> 0 AndAlso Not Me.HideLapDown, $"{Math.Abs(lapDelta)}L ", String.Empty)
                    Me.lbl_CarBehind.Text = carBehind.CarID
                    Dim lGapString As String = Math.Abs(matchingCar.GapsToCarsBehind(carBehind.CarID)).ToString("0.000")
                    Me.lbl_DeltaBehind.Text = If(String.IsNullOrEmpty(lLapString), lGapString, $"{lLapString} {lGapString}")
                Else
                    Me.lbl_CarBehind.Text = "-"
                    Me.lbl_DeltaBehind.Text = "-"
                End If
            End If


        End If
    End Sub

    ''' <summary>
    ''' Returns (ahead, behind), and either may be Nothing. Candidates are running cars that the
    ''' reference car holds a gap entry for.
    ''' </summary>
    Private Function GetCarAheadAndBehind(referenceCar As LiveCrossingOrderCar) As (LiveCrossingOrderCar, LiveCrossingOrderCar)
        Dim leaderList = myListOfCars.OriginalList.Where(Function(x) Not x.IsInPits AndAlso Not x.IsStoppedOnTrack AndAlso referenceCar.GapsToCarsAhead.ContainsKey(x.CarID))
        ' The car ahead is the candidate with the highest CrossingOrder below the reference car's.
        ' If none exists, it wraps to the highest overall. For example, reference 0 with
        ' candidates 3 and 5 gives 5.
        Dim carAhead = leaderList.Where(Function(x) x.CrossingOrder < referenceCar.CrossingOrder).OrderByDescending(Function(x) x.CrossingOrder).FirstOrDefault()
        If carAhead Is Nothing Then
            carAhead = leaderList.OrderByDescending(Function(x) x.CrossingOrder).FirstOrDefault()
        End If


        Dim closerList = myListOfCars.OriginalList.Where(Function(x) Not x.IsInPits AndAlso Not x.IsStoppedOnTrack AndAlso referenceCar.GapsToCarsBehind.ContainsKey(x.CarID))
        ' The car behind is the lowest CrossingOrder above the reference car's, wrapping to the
        ' lowest overall when none exists. For example, reference 5 with candidates 1 and 3 gives
        ' 1.
        Dim carBehind = closerList.Where(Function(x) x.CrossingOrder > referenceCar.CrossingOrder).OrderBy(Function(x) x.CrossingOrder).FirstOrDefault()
        If carBehind Is Nothing Then
            carBehind = closerList.OrderBy(Function(x) x.CrossingOrder).FirstOrDefault()
        End If

        Return (carAhead, carBehind)
    End Function


    Private Sub Sort()

        ' The reference point is the car with the largest SFCrossing1 + SFCrossing2. Any car not
        ' in the pits whose last sector crossing time is earlier than that car's SFCrossing2 is
        ' marked stopped on track.
        Dim maxStartXheck = myListOfCars.OrderByDescending(Function(x) x.SFCrossing1 + x.SFCrossing2).FirstOrDefault()
        If maxStartXheck IsNot Nothing Then
            For Each version In myListOfCars
                If version.IsInPits Then
                    version.IsStoppedOnTrack = False
                ElseIf version.LastSectorTimeCrossing < maxStartXheck.SFCrossing2 Then
                    version.IsStoppedOnTrack = True
                Else
                    version.IsStoppedOnTrack = False
                End If
            Next
        Else
            For Each version In myListOfCars
                version.IsStoppedOnTrack = False
            Next
        End If

        ' A new list is built each time, so references taken from the previous myCombinedList are
        ' no longer updated.
        myCombinedList = myListOfCars.OriginalList.Where(Function(x) Not x.IsInPits AndAlso Not x.IsStoppedOnTrack).ToList()

        ' The comparison comes from the on-track order manager, so the sort uses the same ordering
        ' rules the manager applies to sector and lap messages.
        myCombinedList.Sort(myOnTrackOrderManager.CompareCarsForOnTrackOrder)

        ' CrossingOrder becomes a zero-based rank among running cars only. Cars in the pits or
        ' stopped keep whatever CrossingOrder they had before.
        For i = 0 To myCombinedList.Count - 1
            myCombinedList(i).CrossingOrder = i
        Next

    End Sub

    ''' <summary>
    ''' Builds the neighbour list for the position modes. Category returns an empty list when the
    ''' reference car is unknown, which makes FindIndex return -1 so no labels change.
    ''' </summary>
    Private Function GetOrderedCars() As List(Of LiveCrossingOrderCar)
        Dim lList = myListOfCars.ToList()

        Select Case (Me.GapType)
            Case eGapType.Overall
                ' Cars without a position keep the default OverallPosition and sort together at
                ' that value.
                Return lList.OrderBy(Function(c) c.OverallPosition).ToList()
            Case eGapType.Category
                Dim referenceCar = lList.FirstOrDefault(Function(c) c.CarID = CarNumber)
                If referenceCar Is Nothing Then Return New List(Of LiveCrossingOrderCar)

                Return lList.Where(Function(c) c.CategoryID = referenceCar.CategoryID).OrderBy(Function(c) c.ClassPosition).ToList()
            Case Else
                ' Any other gap type returns the cars in their stored order.
                Return myListOfCars.OriginalList.ToList()
        End Select

    End Function

    ''' <summary>
    ''' Orders running cars by CrossingOrder and, in Category mode, keeps only those in the
    ''' reference car's category, returning an empty list if the reference car is not running.
    ''' </summary>
    Private Function GetSortedByGapType() As List(Of LiveCrossingOrderCar)
        Dim lList = myCombinedList.OrderBy(Function(c) c.CrossingOrder).ToList()
        If Me.GapType = eGapType.Category Then
            Dim lReferenceCar = lList.FirstOrDefault(Function(c) c.CarID = CarNumber)
            If lReferenceCar Is Nothing Then Return New List(Of LiveCrossingOrderCar)
            Return lList.Where(Function(c) c.CategoryID = lReferenceCar.CategoryID).ToList()
        Else
            Return lList
        End If
    End Function


    Private Sub RefreshCarStatusLabel()
    End Sub

    ''' <summary>
    ''' True, so the host calls PaintControl, which is the only place the labels are refreshed.
    ''' </summary>
    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returning True keeps message handling on the UI thread, where the labels are written
    ''' directly.
    ''' </summary>
    Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' The control asks for no initialization messages of its own.
    ''' </summary>
    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages
        Return Nothing
    End Function

    Public Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet
        Return True
    End Function


    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars
        Return Nothing
    End Function

    ''' <summary>
    ''' The worksheet name is the control's Name. Renaming raises WorksheetNameChanged for the host
    ''' as well as PropertyChanged.
    ''' </summary>
    Public Property WorksheetName As String Implements IWorksheetControl.WorksheetName
        Get
            Return Me.Name
        End Get
        Set(value As String)
            If String.Equals(Me.WorksheetName, value) Then
                Return
            End If
            Me.Name = value
            RaiseEvent WorksheetNameChanged(Me, value)
            OnPropertyChanged()
        End Set
    End Property

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True, which matches the BulkRefreshDataUIUpdateMessage branch in ReceiveUIUpdateMessage.
    ''' </summary>
    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return True
        End Get
    End Property

    Private myReinitializationFlag As Boolean = False
    ''' <summary>
    ''' Set to True by the CarNumber, GapType and HideLapDown setters. PropertyChanged is raised
    ''' only on an actual change.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean Implements IUIUpdateControl.ReinitializationFlag
        Get
            Return myReinitializationFlag
        End Get
        Set(value As Boolean)
            If myReinitializationFlag = value Then
                Return
            End If
            myReinitializationFlag = value
            OnPropertyChanged()
        End Set
    End Property

    ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControl.WorksheetIcon
        Get
            Return My.Resources.CarStopwatchIcon
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' This control consumes messages and broadcasts none.
    ''' </summary>
    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function


    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function
End Class
