' Sets up a full track map control: the constructors wire designer controls to the control's own
' properties through two-way data bindings, fill option combo boxes from enum Display attributes,
' and attach resize and optional click handlers. The highlight properties recompute each car's
' highlight type and re-sort the car list by HighlightCategoryForSorting before repainting. The
' scale and rotation properties keep internal values, raise change notifications so bound sliders
' follow, and call HandleResize(True) to rebuild the view. Initialize must call
' InitializeComponent before any binding, because every binding targets a designer-created
' control.
Imports System.Drawing.Drawing2D

Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports BrivoVik.Core.Helpers
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports System.Security.Cryptography
Imports System.ComponentModel.DataAnnotations
Imports BrivoVik.Core.Definitions
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap

Partial Public Class FullTrackMap2
    Inherits BaseTrackMapControl
    Implements BrivoVik.Core.IReportJsonChartProvider

    ''' <summary>
    ''' Initialize sets this car's AverageLapTime to 100 before the control is used.
    ''' </summary>
    Private myVirtualFinishCar As New VirtualFinishTrackMapCar


    ''' <summary>
    ''' Bound to chb_HighlightLeaders. The setter acts only on a real change: it notifies, reassigns
    ''' every car's highlight type, then Refresh repaints at once instead of waiting for the next
    ''' invalidation.
    ''' </summary>
    Public Property HighlightClassLeaders As Boolean
        Get
            Return myHighlightClassLeaders
        End Get
        Set(value As Boolean)
            If value <> myHighlightClassLeaders Then
                myHighlightClassLeaders = value
                OnPropertyChanged(eProps.HighlightClassLeaders)
                UpdateClassHighlight()
                Me.Refresh()
            End If
        End Set
    End Property

    Public Property HighlightClasses As String
        Get
            Return myHighlightClasses
        End Get
        Set(value As String)
            ' A change is applied only when the new text differs from the stored one; the update
            ' then recomputes highlights and repaints, as the leader setter does.
            If Not String.Equals(myHighlightClasses, value, StringComparison.Ordinal) Then
                If value <> myHighlightClasses Then

                    myHighlightClasses = value
                    OnPropertyChanged(eProps.HighlightClasses)
                    UpdateClassHighlight()
                    Me.Refresh()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Highlight priority per car is class leader (only while HighlightClassLeaders is on), then
    ''' extra car, then category match. Category matching runs only while class highlighting is on
    ''' and the class list is non-empty; otherwise non-leader, non-extra cars get None rather than
    ''' NotHighlighted.
    ''' </summary>
    Private Sub UpdateClassHighlight()

        If myHighlightMyClasses AndAlso Not String.IsNullOrEmpty(myHighlightClasses) Then
            ' Semicolons and commas both separate classes. For example, "GT3; LMP2" becomes "GT3,
            ' LMP2", then splits into "GT3" and " LMP2"; trimming and upper-casing at compare time
            ' lets a car with CategoryID "lmp2" match.
            Dim classArray() As String = myHighlightClasses.Replace(";"c, ","c).Split(",")
            For Each car As FullTrackMapCar2 In myListOfCars
                ' Resets every car first, so a car that matches nothing stays NotHighlighted
                ' instead of keeping its old type.
                car.HighlightType = Enums.eCarHighlightType.NotHighlighted

                If car.IsClassLeader And myHighlightClassLeaders Then

                    ' A leader that is also in myExtraCars gets the combined type, so both kinds
                    ' of highlight can be shown.
                    If myExtraCars IsNot Nothing AndAlso myExtraCars.Contains(car.CarID) Then
                        car.HighlightType = Enums.eCarHighlightType.ClassLeaderExtra
                    Else
                        car.HighlightType = Enums.eCarHighlightType.ClassLeader
                    End If

                Else
                    If myExtraCars IsNot Nothing AndAlso myExtraCars.Contains(car.CarID) Then
                        car.HighlightType = Enums.eCarHighlightType.Extra
                    Else

                        ' An empty entry, for example from a trailing comma, matches only a car
                        ' whose CategoryID is empty. The loop stops at the first match.
                        For i As Integer = 0 To classArray.Length - 1
                            If car.CategoryID.ToUpper() = classArray(i).Trim.ToUpper Then
                                car.HighlightType = Enums.eCarHighlightType.Category
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        Else
            ' With class highlighting off, only leader and extra highlighting still apply.
            For Each car As FullTrackMapCar2 In myListOfCars

                If car.IsClassLeader And myHighlightClassLeaders Then

                    If myExtraCars IsNot Nothing AndAlso myExtraCars.Contains(car.CarID) Then
                        car.HighlightType = Enums.eCarHighlightType.ClassLeaderExtra
                    Else
                        car.HighlightType = Enums.eCarHighlightType.ClassLeader
                    End If

                Else

                    If myExtraCars IsNot Nothing AndAlso myExtraCars.Contains(car.CarID) Then
                        car.HighlightType = Enums.eCarHighlightType.Extra
                    Else
                        car.HighlightType = Enums.eCarHighlightType.None
                    End If
                End If
            Next
        End If

        ' Sorts by HighlightCategoryForSorting so the highlight groups follow a fixed order in the
        ' list. List.Sort is not stable, so cars with equal keys may change places on each call.
        ' The casts assume every item is a FullTrackMapCar2, the type GetNewCar creates.
        myListOfCars.Sort(
            Function(x As BaseUICar, y As BaseUICar)
                Dim c1 As FullTrackMapCar2 = x
                Dim c2 As FullTrackMapCar2 = y
                Return c1.HighlightCategoryForSorting.CompareTo(c2.HighlightCategoryForSorting)
            End Function)

    End Sub

    ''' <summary>
    ''' Lets a host leave out the built-in click handling by passing False.
    ''' </summary>
    Public Sub New(UseDefaultClickHandler As Boolean)
        MyBase.New()
        Initialize(UseDefaultClickHandler)
    End Sub

    ''' <summary>
    ''' The default constructor always attaches the built-in click handler.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Initialize(True)
    End Sub

    ''' <summary>
    ''' Order matters here: designer controls are created first, then bindings attach them to this
    ''' control's properties, then defaults are applied, and the click handler comes last.
    ''' </summary>
    Private Sub Initialize(UseDefaultClickHandler As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        itemContainer2.Visible = False 'session clock
        itemContainerSectorLength.Visible = False 'sector 1,2,3...Lenght

        itc_RadarLine.Visible = True
        chb_UseComputerTime.Visible = True
        itemContainerUseComputerTime.Visible = True

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.Resize, AddressOf HandleResize

        ' With OnPropertyChanged, dragging a slider writes to the property at once, and the
        ' property's change notification moves the slider back. Formatting is enabled so the
        ' slider value converts to and from the property types, such as the Integer degrees.
        sli_TrackRotation.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me, "RotationAngleDegrees", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        sli_XScale.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me, "XScale", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        sli_YScale.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me, "YScale", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))

        ' Same two-way pattern, using the string-based overload of DataBindings.Add.
        sli_CarScaling.DataBindings.Add("Value", Me, "CarScalingValue", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)
        sli_RefCarScaling.DataBindings.Add("Value", Me, "RefCarScalingValue", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)
        sli_ArrowSize.DataBindings.Add("Value", Me, "ArrowSize", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)
        sli_CornerScaling.DataBindings.Add("Value", Me, "CornerScaling", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)
        sli_SectorLabelSize.DataBindings.Add("Value", Me, "SectorLabelSize", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)
        sli_Zoom.DataBindings.Add("Value", Me, "ZoomValue", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)

        ' Check boxes bind through CheckedBindable with formatting off, so the Boolean passes
        ' through unchanged in both directions.
        chb_FocusOnCarRef.DataBindings.Add(New System.Windows.Forms.Binding("CheckedBindable", Me, "FocusOnCarRef", False, DataSourceUpdateMode.OnPropertyChanged))

        chb_SectorLabels.DataBindings.Add(New System.Windows.Forms.Binding("CheckedBindable", Me, "ShowSectorLabels", False, DataSourceUpdateMode.OnPropertyChanged))
        chb_CornerLabels.DataBindings.Add(New System.Windows.Forms.Binding("CheckedBindable", Me, "ShowCornerLabels", False, DataSourceUpdateMode.OnPropertyChanged))

        chb_ShowMarshalSectors.DataBindings.Add("CheckedBindable", Me, "ShowMarshalSectors", False, DataSourceUpdateMode.OnPropertyChanged)
        chb_ShowMarshalSectorLabels.DataBindings.Add("CheckedBindable", Me, "ShowMarshalSectorLabels", False, DataSourceUpdateMode.OnPropertyChanged)

        chb_ShowSlowZoneSectors.DataBindings.Add("CheckedBindable", Me, "ShowSlowZoneSectors", False, DataSourceUpdateMode.OnPropertyChanged)
        chb_ShowSlowZoneSectorLabels.DataBindings.Add("CheckedBindable", Me, "ShowSlowZoneSectorLabels", False, DataSourceUpdateMode.OnPropertyChanged)


        chb_HighlightClass.DataBindings.Add("CheckedBindable", Me, "HighlightMyClasses", False, DataSourceUpdateMode.OnPropertyChanged)

        ' Ticking this box goes through the HighlightClassLeaders setter, which recomputes
        ' highlights and repaints.
        chb_HighlightLeaders.DataBindings.Add("CheckedBindable", Me, "HighlightClassLeaders", False, DataSourceUpdateMode.OnPropertyChanged)


        chb_ShowStoppedCars.DataBindings.Add("CheckedBindable", Me, "ShowStoppedCarsArrow", False, DataSourceUpdateMode.OnPropertyChanged)

        chb_HighlightLeadersUnderYellow.DataBindings.Add(New System.Windows.Forms.Binding("CheckedBindable", Me, "HighlightLeadersUnderYellow", False, DataSourceUpdateMode.OnPropertyChanged))
        chb_ShowDeployAndRegenValues.DataBindings.Add(New System.Windows.Forms.Binding("CheckedBindable", Me, "ShowDeployAndRegen", False, DataSourceUpdateMode.OnPropertyChanged))

        chb_ShowVirtualCar.DataBindings.Add(New System.Windows.Forms.Binding("CheckedBindable", Me, "ShowVirtualFinishCar", False, DataSourceUpdateMode.OnPropertyChanged))
        chb_ShowVirtualCarLapOnDot.DataBindings.Add(New System.Windows.Forms.Binding("CheckedBindable", Me, "ShowVirtualCarLapOnDot", False, DataSourceUpdateMode.OnPropertyChanged))
        chb_ShowVirtualCarLapTopLeft.DataBindings.Add(New System.Windows.Forms.Binding("CheckedBindable", Me, "ShowVirtualCarLapTopLeft", False, DataSourceUpdateMode.OnPropertyChanged))


        'Sector Color mode
        cmb_SectorColourMode.DisplayMember = "Name"
        ' The item list maps each enum value to an item whose Name comes from its
        ' DisplayAttribute. Every member of the enum needs that attribute, since a.Name is read
        ' without a check. SelectedValue is bound, so the property exchanges the enum value and
        ' never the display text.
        cmb_SectorColourMode.ComboBoxEx.ValueMember = "Value"
        cmb_SectorColourMode.ComboBoxEx.DataSource =
            System.Enum.GetValues(GetType(eFullTrackMapSectorColourMode)).Cast(Of [Enum]).
            Select(Function(x)
                       Dim a As DisplayAttribute = x.GetAttribute(Of DisplayAttribute)()
                       Return New SessionClock.ClockModeComboBoxItem With {.Name = a.Name, .Value = x}
                   End Function).
            ToList()
        cmb_SectorColourMode.ComboBoxEx.DataBindings.Add("SelectedValue",
                                                          Me,
                                                          "FullTrackMapSectorColourMode",
                                                          False,
                                                          System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)



        'Delta Car Heat mode
        cmb_HeatModeDeltaCar.DisplayMember = "Name"
        cmb_HeatModeDeltaCar.ComboBoxEx.ValueMember = "Value"
        ' Both heat-map combos use the same enum, but each gets its own list, so their selections
        ' move independently.
        cmb_HeatModeDeltaCar.ComboBoxEx.DataSource =
            System.Enum.GetValues(GetType(eFullTrackMapHeatMapType)).Cast(Of [Enum]).
            Select(Function(x)
                       Dim a As DisplayAttribute = x.GetAttribute(Of DisplayAttribute)()
                       Return New SessionClock.ClockModeComboBoxItem With {.Name = a.Name, .Value = x}
                   End Function).
            ToList()
        cmb_HeatModeDeltaCar.ComboBoxEx.DataBindings.Add("SelectedValue",
                                                          Me,
                                                          "HeatMapModeDelta",
                                                          False,
                                                          System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)


        'Ref Car Heat mode
        cmb_HeatModeRefCar.DisplayMember = "Name"
        cmb_HeatModeRefCar.ComboBoxEx.ValueMember = "Value"
        cmb_HeatModeRefCar.ComboBoxEx.DataSource =
            System.Enum.GetValues(GetType(eFullTrackMapHeatMapType)).Cast(Of [Enum]).
            Select(Function(x)
                       Dim a As DisplayAttribute = x.GetAttribute(Of DisplayAttribute)()
                       Return New SessionClock.ClockModeComboBoxItem With {.Name = a.Name, .Value = x}
                   End Function).
            ToList()
        cmb_HeatModeRefCar.ComboBoxEx.DataBindings.Add("SelectedValue",
                                                          Me,
                                                          "HeatMapModeReference",
                                                          False,
                                                          System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)

        'Car Position mode
        cmb_CarPositionMode.DisplayMember = "Name"
        cmb_CarPositionMode.ComboBoxEx.ValueMember = "Value"
        cmb_CarPositionMode.ComboBoxEx.DataSource =
            System.Enum.GetValues(GetType(eFullTrackMapCarPositionMode)).Cast(Of [Enum]).
            Select(Function(x)
                       Dim a As DisplayAttribute = x.GetAttribute(Of DisplayAttribute)()
                       Return New SessionClock.ClockModeComboBoxItem With {.Name = a.Name, .Value = x}
                   End Function).
            ToList()
        cmb_CarPositionMode.ComboBoxEx.DataBindings.Add("SelectedValue",
                                                          Me,
                                                          "CarPositionMode",
                                                          False,
                                                          System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)

        ' Plain text bindings with formatting off: the typed text reaches the property as it is,
        ' with each change.
        tb_HeatMapReferenceCar.DataBindings.Add("Text", Me, "HeatMapReferenceCar", False, DataSourceUpdateMode.OnPropertyChanged)
        tb_HeatMapDeltaCar.DataBindings.Add("Text", Me, "HeatMapDeltaCar", False, DataSourceUpdateMode.OnPropertyChanged)


        ' Formatting is on here, so typed text is parsed into the property's type before it is
        ' stored.
        tb_VirtualCarAvgLT.DataBindings.Add("Text", Me, "VirtualCarAverageLapTime", True, DataSourceUpdateMode.OnPropertyChanged)

        ' The default comes from the user options before the binding is added, so the text box
        ' shows it on the first bind.
        Me.ReferenceCar = WinFormsControlsUserOptions.DefaultReferenceCar
        tb_ReferenceCar.DataBindings.Add("Text", Me, "ReferenceCar", True, DataSourceUpdateMode.OnPropertyChanged)


        chb_ShowHeatMapValues.DataBindings.Add("CheckedBindable", Me, "ShowHeatMapText", False, DataSourceUpdateMode.OnPropertyChanged)
        chb_ShowHeatMapValuesAsPercent.DataBindings.Add("CheckedBindable", Me, "ShowHeatMapValuesAsPercent", False, DataSourceUpdateMode.OnPropertyChanged)
        chb_ShowHeatMapValuesOnTrack.DataBindings.Add("CheckedBindable", Me, "ShowHeatMapValuesOnTrack", False, DataSourceUpdateMode.OnPropertyChanged)


        ' DataSourceUpdateMode.Never keeps typing in this box from writing to HighlightClasses.
        ' Changes to the property still show in the box, and individual keystrokes never trigger
        ' the highlight pass and repaint.
        tb_HighlightClass.DataBindings.Add("Text", Me, "HighlightClasses", False, DataSourceUpdateMode.Never)


        Me.Name = "Full Track Map"



        chb_PitCommitVisible.Visible = True

        UpdateCalculatedPoints()

        myVirtualFinishCar.AverageLapTime = 100

        ' Skipped when the constructor was given False, so the host can supply its own click
        ' handling.
        If UseDefaultClickHandler Then AddHandler Me.Click, AddressOf HandleTrackMapClick

    End Sub

    ''' <summary>
    ''' Factory that the base class calls for new cars. It builds this map's car type from the
    ''' message's ID, report name, colour, category and tyre maker, which later casts in this class
    ''' depend on.
    ''' </summary>
    Protected Overrides Function GetNewCar(aCarMessage As Core.Definitions.UIUpdate.Implementations.Messages.CarUIUpdateMessage) As BaseUICar
        Return New FullTrackMapCar2(aCarMessage.ItemID,
                                           aCarMessage.ReportName,
                                           aCarMessage.CarColor,
                                           aCarMessage.CategoryString,
                                           aCarMessage.TyreManufacturer)
    End Function

    ''' <summary>
    ''' Scales relative to a 600-unit reference and never goes below 0.5. A MaxDimension of 1200
    ''' gives 2.0; 240 would give 0.4 and is raised to 0.5. With no transform, it returns 1.
    ''' </summary>
    Private Shared Function GetConstrainedScalingValue(aAutoScaleTranslationTransform As AutoScaleTranslationTransform) As Double
        If aAutoScaleTranslationTransform Is Nothing Then Return 1

        Dim result As Double = 1

        result = aAutoScaleTranslationTransform.MaxDimension / 600.0
        Return Math.Max(0.5, result)
    End Function
    ''' <summary>
    ''' Same ratio taken from the control's own transform but with no floor, so a MaxDimension of
    ''' 240 returns 0.4.
    ''' </summary>
    Private Function GetUnconstrainedScalingValue() As Double
        If myAutoScaleTranslationTransform Is Nothing Then Return 1

        Dim result As Double = 1

        result = myAutoScaleTranslationTransform.MaxDimension / 600.0
        Return result
    End Function


    ''' <summary>
    ''' Starts at 0 and is bound to sli_Zoom.
    ''' </summary>
    Dim myZoomValue As Double = 0

    ''' <summary>
    ''' Only stores the value and notifies; nothing here redraws or recomputes the layout.
    ''' </summary>
    Public Property ZoomValue As Double
        Get
            Return myZoomValue
        End Get
        Set(value As Double)

            If (myZoomValue = value) Then Return
            myZoomValue = value

            OnPropertyChanged(eProps.ZoomValue)
        End Set
    End Property

    ''' <summary>
    ''' Bound to chb_FocusOnCarRef. Like ZoomValue, it only stores and notifies.
    ''' </summary>
    Public Property FocusOnCarRef As Boolean
        Get
            Return myFocusOnCarRef
        End Get
        Set(value As Boolean)
            If myFocusOnCarRef = value Then Return
            myFocusOnCarRef = value
            OnPropertyChanged(eProps.FocusOnCarRef)
        End Set
    End Property

    ''' <summary>
    ''' NaN means no zoom centre has been set. Because any comparison with NaN is False, tests for
    ''' it must use Double.IsNaN.
    ''' </summary>
    Private myZoomCenterWorldX As Double = Double.NaN
    Private myZoomCenterWorldY As Double = Double.NaN


    Private myFlashFlag As Boolean = False

    ''' <summary>
    ''' The track status starts at CodeGreen until something else sets it.
    ''' </summary>
    Private myTrackStatus As Enums.eTrackStatus = Enums.eTrackStatus.CodeGreen

    Private myListOfSafetyCars As New List(Of FullTrackMapSafetyCar)
    Private mySafetyCarExpectedTimeBySector As New Dictionary(Of Integer, Double)

    ' Class-based sector statistics dictionaries
    Private myBestSectorsByClass As New Dictionary(Of String, Dictionary(Of String, Double))
    ''' <summary>
    ''' Each dictionary is keyed first by class, then by a string key, and holds Double values.
    ''' </summary>
    Private myBestLapSectorsByClass As New Dictionary(Of String, Dictionary(Of String, Double))
    Private myBestRollingSectorsByClass As New Dictionary(Of String, Dictionary(Of String, Double))
    Private myLastLapSectorsByClass As New Dictionary(Of String, Dictionary(Of String, Double))


    ''' <summary>
    ''' Exposed as 100 times the stored factor, so a slider value of 150 is stored as 1.5. An
    ''' exactly equal value is ignored; any other value notifies and rebuilds the view through
    ''' HandleResize(True).
    ''' </summary>
    Public Property XScale As Double
        Get
            Return myXScaleLog * 100
        End Get
        Set(value As Double)
            If myXScaleLog = value / 100 Then Return

            myXScaleLog = value / 100
            OnPropertyChanged(eProps.XScale)
            HandleResize(True)
        End Set
    End Property


    ''' <summary>
    ''' Works like XScale for the vertical axis: 80 is stored as 0.8.
    ''' </summary>
    Public Property YScale As Double
        Get
            Return myYScaleLog * 100
        End Get
        Set(value As Double)
            If myYScaleLog = value / 100 Then Return

            myYScaleLog = value / 100
            OnPropertyChanged(eProps.YScale)
            HandleResize(True)
        End Set
    End Property



    ''' <summary>
    ''' Derived from the radian value and rounded by CInt, so a stored angle of 0.5 rad reads back
    ''' as 29 degrees. A value equal to the current rounded reading is ignored. Setting 90 stores
    ''' π/2 through RotationAngleRadians, which already raises both notifications and rebuilds the
    ''' view.
    ''' </summary>
    Public Property RotationAngleDegrees As Integer
        Get
            Return CInt(RotationAngleRadians * 180 / Math.PI)
        End Get
        Set(value As Integer)
            If RotationAngleDegrees = value Then Return

            RotationAngleRadians = value * Math.PI / 180
            OnPropertyChanged(eProps.RotationAngleDegrees)

        End Set
    End Property

    ''' <summary>
    ''' The single stored form of the rotation. It raises the degrees notification as well, so the
    ''' degree-bound sli_TrackRotation follows, then calls HandleResize(True) to recompute the
    ''' layout at the new angle.
    ''' </summary>
    Public Property RotationAngleRadians As Double
        Get
            Return myRotationAngleRadians
        End Get
        Set(value As Double)
            If myRotationAngleRadians = value Then Return

            myRotationAngleRadians = value
            OnPropertyChanged(eProps.RotationAngleDegrees)
            OnPropertyChanged(eProps.RotationAngleRadians)
            HandleResize(True)

        End Set
    End Property

    ''' <summary>
    ''' Backing field for RotationAngleRadians; the map starts unrotated.
    ''' </summary>
    Dim myRotationAngleRadians As Double = 0

End Class
