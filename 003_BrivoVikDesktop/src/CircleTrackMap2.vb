' Draws a race track as a circle, with cars, ghost cars, safety cars and labels placed by angle,
' and can show a gap overlay for one reference car in the middle of the circle. Update messages
' arrive through ReceiveUIUpdateMessage. It feeds the gap lists first, then rebuilds sector lists,
' moves cars on sector messages and tracks safety cars, and always passes the message on to the
' base control. PaintControl then recomputes the circle geometry, sector angles, overlay text and
' every car's point, and calls Refresh, so OnPaint only draws what those steps prepared. The
' active sector list is one of two lists, built from the track message or from the track contour,
' and UseSectorLengthFromActiveTrackMap chooses which.
Imports System.ComponentModel
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.WinForms
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.WinFormsControls

Public Class CircleTrackMap2
    Inherits BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap.BaseTrackMapControl


    ''' <summary>
    ''' Active sector list used by cars, renderer and sector handlers. It is not a separate list but
    ''' refers to one of the two lists below, so clearing that list in a message handler also
    ''' empties the active list until it is refilled.
    ''' </summary>
    Private myListOfSectors As New List(Of CircleTrackMapSector)
    ''' <summary>
    ''' Sectors built from TrackUIUpdateMessage, with angles proportional to each sector's length
    ''' over the track length.
    ''' </summary>
    Private myListOfTrackMessageSectors As New List(Of CircleTrackMapSector)
    ''' <summary>
    ''' Sectors built from TrackContourUIUpdateMessage2, with angles proportional to each sector's
    ''' length over the sum of all contour sector lengths.
    ''' </summary>
    Private myListOfTrackContourMessageSectors As New List(Of CircleTrackMapSector)
    ''' <summary>
    ''' Backing field that chooses the contour sectors (True) or the track-message sectors (False)
    ''' as the active list.
    ''' </summary>
    Private myUseSectorLengthFromActiveTrackMap As Boolean


    ''' <summary>
    ''' Settings for the label resolver; the constructor sets RadiusLevels before the resolver is
    ''' created from them.
    ''' </summary>
    Private myLabelResolverSettings As New AlternatingRadiusLabelResolverSettings
    ''' <summary>
    ''' Picks the label for each drawn car so labels do not overlap; its result is indexed by CarID
    ''' in DrawAllLabels.
    ''' </summary>
    Private myLabelResolver As ICircleTrackMapLabelResolver
    ''' <summary>
    ''' Cars that the renderer actually drew in the last paint. OnPaint clears it first, so labels
    ''' are only drawn for cars from the current paint.
    ''' </summary>
    Private myAllCarsDrawn As New List(Of CircleTrackMapCar)
    ''' <summary>
    ''' Track renderer built from the active sector list and the direction. It is replaced whenever
    ''' the sector list or the direction may have changed.
    ''' </summary>
    Private myTrackRenderer As ICircleTrackRenderer
    ''' <summary>
    ''' Car renderer created in the constructor with callbacks for fetching ghost cars and deciding
    ''' on fuel-car drawing.
    ''' </summary>
    Private myCarRenderer As ICircleTrackMapCarRendered

    ''' <summary>
    ''' Passed to CalculatePoint and to the rendering context as the arrow size for every car, ghost
    ''' and safety car.
    ''' </summary>
    Private Const ArrowSize As Double = 90
    Private Const FontSize As Double = 10 'NOTE: no longer used !!!
    Private Const TrackWidth As Double = 10
    Private Const CarMarkerSize As Double = 5
    Private Const CircleSize As Double = 70
    Private Const RadiusLevels As Integer = 2

    ''' <summary>
    ''' Shared logger; OnPaint uses it to record exceptions instead of letting them escape the paint
    ''' handler.
    ''' </summary>
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)

    ''' <summary>
    ''' Bound two-way to chb_UseSectorLengthFromActiveTrackMap in the constructor.
    ''' </summary>
    Public Property UseSectorLengthFromActiveTrackMap As Boolean
        Get
            Return myUseSectorLengthFromActiveTrackMap
        End Get
        Set(value As Boolean)
            ' Only a real change raises PropertyChanged and rebuilds the sector list, which keeps
            ' the checkbox binding from looping.
            If myUseSectorLengthFromActiveTrackMap <> value Then
                myUseSectorLengthFromActiveTrackMap = value
                OnPropertyChanged(NameOf(UseSectorLengthFromActiveTrackMap))

                ' Switches the active list at once, so the next paint uses the other set of sector
                ' angles.
                UpdateListOfSectors()
            End If

        End Set
    End Property


    '----- Gap properties -----
    Private myGapCars As New List(Of Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar)
    ''' <summary>
    ''' Cars from myGapCars that are neither in the pits nor stopped on track, sorted into on-track
    ''' order by SortGapCars; each one's index becomes its CrossingOrder.
    ''' </summary>
    Private myGapCombinedList As New List(Of Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar)
    ''' <summary>
    ''' Orders gap cars from sector and lap messages; its comparer sorts myGapCombinedList.
    ''' </summary>
    Private myGapOnTrackOrderManager As Global.BrivoVik.WinFormsControls.LiveCrossingOrder.OnTrackOrderManager(Of Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar)
    ''' <summary>
    ''' Adds and updates myGapCars from car messages, creating a LiveCrossingOrderCar for each new
    ''' car.
    ''' </summary>
    Private myGapUICarManager As ElementConfiguration.UICarManager(Of Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar)
    ''' <summary>
    ''' ID of the car whose neighbours and gaps the overlay shows; it must match a CarID in
    ''' myGapCars to produce values.
    ''' </summary>
    Private myGapReferenceCar As String = WinFormsControlsUserOptions.DefaultReferenceCar

    ''' <summary>
    ''' Bound to tb_GapReferenceCar. The overlay reads it on the next PaintControl, not at once.
    ''' </summary>
    Public Property GapReferenceCar As String
        Get
            Return myGapReferenceCar
        End Get
        Set(value As String)
            ' Ordinal comparison, so car IDs differing only in case count as different cars.
            If Not String.Equals(myGapReferenceCar, value, StringComparison.Ordinal) Then
                myGapReferenceCar = value
                OnPropertyChanged(NameOf(GapReferenceCar))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backing field for overlay visibility. It can be set before the overlay labels exist, because
    ''' bindings are added before InitOverlayLabels runs.
    ''' </summary>
    Private myShowGapOverlay As Boolean = False
    Private myOverlayLblCarAhead As Controls.LabelWithAutoSizeText
    Private myOverlayLblGapAhead As Controls.LabelWithAutoSizeText
    Private myOverlayLblReferenceCar As Controls.LabelWithAutoSizeText
    Private myOverlayLblCarBehind As Controls.LabelWithAutoSizeText
    Private myOverlayLblGapBehind As Controls.LabelWithAutoSizeText


    ''' <summary>
    ''' Bound to chb_ShowGapOverlay. Turning it on makes the five labels visible; their text is
    ''' filled by UpdateGapOverlayLabels during PaintControl.
    ''' </summary>
    Public Property ShowGapOverlay As Boolean
        Get
            Return myShowGapOverlay
        End Get
        Set(value As Boolean)
            If myShowGapOverlay <> value Then
                myShowGapOverlay = value
                OnPropertyChanged(NameOf(ShowGapOverlay))
                ' The labels are created at the end of the constructor, after the bindings, so
                ' this guard skips the visibility change when the property is set earlier.
                If myOverlayLblCarAhead IsNot Nothing Then
                    myOverlayLblCarAhead.Visible = value
                    myOverlayLblGapAhead.Visible = value
                    myOverlayLblReferenceCar.Visible = value
                    myOverlayLblCarBehind.Visible = value
                    myOverlayLblGapBehind.Visible = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' When True, the "NL " lap prefix is left out of both gap strings, and only the time gap is
    ''' shown.
    ''' </summary>
    Private _GapHideLapDown As Boolean = False
    Public Property GapHideLapDown As Boolean
        Get
            Return _GapHideLapDown
        End Get
        Set(value As Boolean)
            If _GapHideLapDown <> value Then
                _GapHideLapDown = value
                OnPropertyChanged(NameOf(GapHideLapDown))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Chooses how the overlay picks neighbours: Track uses on-track crossing order and wraps
    ''' around; Overall and Category use position order without wrapping.
    ''' </summary>
    Private myGapType As eGapType = eGapType.Track

    Public Property GapType As eGapType
        Get
            Return myGapType
        End Get
        Set(value As eGapType)
            If myGapType <> value Then
                myGapType = value
                OnPropertyChanged(NameOf(GapType))
                ' Pushes the value to the combo box too, so setting GapType from LoadFromXML also
                ' updates the UI.
                cmb_GapType.ComboBoxEx.SelectedValue = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Circle centre and radius in pixels. It stays Nothing until SetCircleDiameter runs from
    ''' OnSizeChanged or PaintControl, and painting of cars and labels is skipped while it is
    ''' Nothing.
    ''' </summary>
    Private myCircleGeometry As CircleGeometry

    ''' <summary>
    ''' Last track status from session messages. Display is never stored, and a reset message sets
    ''' it back to Green.
    ''' </summary>
    Private myTrackStatus As Core.Definitions.Enums.eTrackStatus = Core.Definitions.Enums.eTrackStatus.Green

    ''' <summary>
    ''' Safety cars created on demand from safety car messages; they are drawn only while the track
    ''' status is SafetyCar.
    ''' </summary>
    Private myListOfSafetyCars As New List(Of CircleTrackMapSafetyCar)
    ''' <summary>
    ''' Last positive expected sector time from the safety car, keyed by sector index. During
    ''' yellow, HandleSectorMessage uses it instead of the message's yellow average for that sector.
    ''' </summary>
    Private mySafetyCarExpectedTimeBySector As New Dictionary(Of Integer, Double)

    ''' <summary>
    ''' Sets up bindings, renderers and the gap managers, and creates the overlay labels last.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.Name = "Circle Track Map"
        ' True enables formatting, and OnPropertyChanged makes each checkbox change write to the
        ' property at once.
        chb_UseSectorLengthFromActiveTrackMap.DataBindings.Add(New Binding("CheckedBindable", Me,
               "UseSectorLengthFromActiveTrackMap", True, DataSourceUpdateMode.OnPropertyChanged))

        chb_UseComputerTime.Visible = True

        'Car renderer
        myCarRenderer = New CircleTrackMapCarRenderer(
            AddressOf GetGhostCar,
            AddressOf DrawFuelCarsOnMap
        )

        'Remove label overlap settings
        myLabelResolverSettings.RadiusLevels = RadiusLevels
        ' The resolver takes the settings object when it is created, so RadiusLevels must be set
        ' before this line.
        myLabelResolver = New AlternatingRadiusLabelResolver(myLabelResolverSettings)

        'Init code that will handle the gap car list
        myGapUICarManager = New ElementConfiguration.UICarManager(Of Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar)(
            Color.White,
            myGapCars,
            Function(x) New Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar(x.ItemID, x.CarColor, x.CategoryString, x.TyreManufacturer)
        )
        ' Shares the same myGapCars list as the UI car manager, so cars added by one are ordered
        ' by the other.
        myGapOnTrackOrderManager = New Global.BrivoVik.WinFormsControls.LiveCrossingOrder.OnTrackOrderManager(Of Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar)(myGapCars)

        ' The bindings below depend on PropertyChanged from each setter to refresh the controls
        ' when code changes a property.
        tb_GapReferenceCar.DataBindings.Add(New Binding("Text", Me, "GapReferenceCar", True, DataSourceUpdateMode.OnPropertyChanged))
        chb_ShowGapOverlay.DataBindings.Add("CheckedBindable", Me, "ShowGapOverlay", False, DataSourceUpdateMode.OnPropertyChanged)
        chb_GapHideLapDown.DataBindings.Add("CheckedBindable", Me, "GapHideLapDown", False, DataSourceUpdateMode.OnPropertyChanged)

        cmb_GapType.DisplayMember = "Name"
        cmb_GapType.ComboBoxEx.ValueMember = "Value"
        ' One item per eGapType value. Its display name comes from the value's DisplayAttribute,
        ' so every enum value needs that attribute with a Name, or building the list fails.
        cmb_GapType.ComboBoxEx.DataSource = [Enum].GetValues(GetType(eGapType)).Cast(Of [Enum]).Select(Function(x) As GapTypeComboBoxItem
                                                                                                            Dim gapAttributeDescription = x.GetAttribute(Of ComponentModel.DataAnnotations.DisplayAttribute)
                                                                                                            Return New GapTypeComboBoxItem() With {
                                                                                                                .Name = gapAttributeDescription.Name,
                                                                                                                .Value = x
                                                                                                            }
                                                                                                        End Function).ToList
        ' The combo box binds SelectedValue to GapType after its DataSource is set, so the saved
        ' value is selected from the ready items.
        cmb_GapType.ComboBoxEx.DataBindings.Add(New Binding("SelectedValue", Me, "GapType", True, DataSourceUpdateMode.OnPropertyChanged))

        'Init RadarScreen show control
        InitOverlayLabels()
    End Sub

    'This is the list of sectors used by the Circle Track map.
    'It can either be the list of on-track sectors from the track message (initialized in OnTrackDefinitionChanged handler)
    'or the list of sectors from the active track map - initialized by user-defined shapes
    Private Sub UpdateListOfSectors()
        ' With the contour option on, the active list becomes the contour list; if that list were
        ' Nothing, the previous active list would be kept.
        If Me.UseSectorLengthFromActiveTrackMap Then
            If myListOfTrackContourMessageSectors IsNot Nothing Then
                myListOfSectors = myListOfTrackContourMessageSectors
            End If
        Else
            myListOfSectors = myListOfTrackMessageSectors
        End If

        ' Rebuilds the renderer with the current direction so the track drawing matches the newly
        ' chosen sectors.
        If myListOfSectors IsNot Nothing Then
            myTrackRenderer = New CircleTrackRenderer(myListOfSectors, IsClockwise)
        End If
    End Sub

    ''' <summary>
    ''' Creates CircleTrackMapCar for every real car, which the casts to CircleTrackMapCar in this
    ''' class rely on.
    ''' </summary>
    Protected Overrides Function GetNewCar(aCarMessage As CarUIUpdateMessage) As ElementConfiguration.BaseUICar
        Return New CircleTrackMapCar(aCarMessage.ItemID, aCarMessage.CarColor, aCarMessage.CategoryString,
                                     aCarMessage.TyreManufacturer)
    End Function

    ''' <summary>
    ''' Ghost IDs have the form "&lt;car ID&gt;-&lt;suffix&gt;", for example "7-F". The colour comes
    ''' from the real car whose CarID is the part before the first hyphen, or white if no such car
    ''' exists.
    ''' </summary>
    Protected Overrides Function GetNewCarForGhost(anID As String, aSuffix As String) As ElementConfiguration.BaseUICar
        ' Requires anID to contain a hyphen; without one IndexOf returns -1 and Substring throws.
        Dim carName = anID.Substring(0, anID.IndexOf("-"))
        Dim carColour = myListOfCars.FirstOrDefault(Function(c) c.CarID = carName)?.CarColor
        If carColour Is Nothing Then carColour = Color.White
        Return New CircleTrackMapCar(anID, carColour, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Copies each real car's current colour to its default and custom ghosts on every paint, so
    ''' ghosts follow colour changes made after they were created.
    ''' </summary>
    Private Sub UpdateGhostCarColors()
        For Each car As CircleTrackMapCar In Me.myListOfDefaultGhostCars
            Dim _carId = car.CarID
            Dim _indexOfHyphen = _carId.IndexOf("-")

            ' A hyphen at index 0 or none at all leaves the ghost's colour as it is.
            If _indexOfHyphen > 0 Then
                Dim carName = _carId.Substring(0, _indexOfHyphen)
                Dim carReference = myListOfCars.FirstOrDefault(Function(c) c.CarID = carName)
                If carReference IsNot Nothing Then
                    car.CarColor = carReference.CarColor
                End If
            End If
        Next


        For Each car As CircleTrackMapCar In myListOfCustomGhostCars
            Dim _carId = car.CarID
            Dim _indexOfHyphen = _carId.IndexOf("-")

            If _indexOfHyphen > 0 Then
                Dim carName = _carId.Substring(0, _indexOfHyphen)
                Dim carReference = myListOfCars.FirstOrDefault(Function(c) c.CarID = carName)
                If carReference IsNot Nothing Then
                    car.CarColor = carReference.CarColor
                End If
            End If
        Next 'Car

    End Sub

    ''' <summary>
    ''' Calculate the circle radius and centre (in actual pixels) from the size of the control
    ''' </summary>
    Private Sub SetCircleDiameter()

        'First calculate the radius for 70% of the width and height of the control
        Dim _pct As Double = 0.7
        ' Radius is 70% of the smaller side: for an 800 x 500 control, 560 and 350 give a radius
        ' of 350, with the centre at (400, 250).
        Dim _radiusH = (Me.Size.Width * _pct)
        Dim _radiusV = (Me.Size.Height * _pct)

        'Select the smallest one
        Dim aRadius As Double
        ' Picking the smaller value keeps the circle proportional when the control is wide or
        ' tall.
        If _radiusH > _radiusV Then
            aRadius = _radiusV
        Else
            aRadius = _radiusH
        End If

        ' The centre is always the middle of the control, so the circle and the overlay labels
        ' stay centred after a resize.
        Dim circleCenterX As Double = Me.Width / 2
        Dim circleCenterY As Double = Me.Height / 2
        myCircleGeometry = New CircleGeometry(
            circleCenterX,
            circleCenterY,
            aRadius)

    End Sub

    ''' <summary>
    ''' Draws in a fixed order: track, cars and ghosts, base-class cars, labels, then safety cars on
    ''' top. Any exception is logged and the paint ends early.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Try
            Dim g = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

            'Get colors for the current color scheme (black back ground or not)
            Dim _penColor As Color
            Dim _brush As Brush
            ' The colour scheme also sets BackColor, so a change of BlackBackground takes effect
            ' on the next paint.
            SetupColorScheme(_penColor, _brush)

            'Draw track
            If myTrackRenderer IsNot Nothing Then
                myTrackRenderer.RenderTrack(
                    g,
                    myCircleGeometry,
                    _penColor,
                    _brush,
                    TrackWidth)
            End If

            'Draw cars
            UpdateGhostCarColors()
            ' Cleared before rendering so that, without a renderer or geometry, DrawAllLabels
            ' finds no cars and draws nothing.
            Me.myAllCarsDrawn.Clear()
            If Me.myCarRenderer IsNot Nothing AndAlso Me.myCircleGeometry IsNot Nothing Then
                Dim myRenderingParameters = BuildRenderingContext()
                ' Copies the base lists into typed lists so the renderer works on snapshots rather
                ' than the live lists.
                Dim aListOfCarsToDraw As List(Of CircleTrackMapCar) = myListOfCars.Cast(Of CircleTrackMapCar).ToList
                Dim aDefaultGhostsList As List(Of CircleTrackMapCar) = myListOfDefaultGhostCars.Cast(Of CircleTrackMapCar).ToList
                myAllCarsDrawn = myCarRenderer.RenderAllCars(
                                                            g,
                                                            myCircleGeometry,
                                                            aListOfCarsToDraw,
                                                            aDefaultGhostsList,
                                                            myRenderingParameters)
            End If

            ' Lets the base control draw with scale 1. The overrides of DrawNormalCars and
            ' DrawClassLeaderCars are empty, so for those parts the renderer above does the
            ' drawing.
            DrawCars(g, 1, 1, False)

            'Labels
            DrawAllLabels(g)

            'Safety cars
            DrawSafetyCars(g)

        Catch ex As Exception
            ' Logs with a fixed tag so a failing paint can be found in the log without stopping
            ' later paints.
            logger.Error(ex, "{83565561-B339-4791-840E-1C0CE7DF0FE9}", "Error painting circle track map")
        End Try

    End Sub

    ''' <summary>
    ''' Returns through ByRef a pen colour and brush that contrast with the background it sets:
    ''' black on white, or white on black.
    ''' </summary>
    Private Sub SetupColorScheme(ByRef penColor As Color, ByRef brush As Brush)
        If Not BlackBackground Then
            'Standard black on white
            penColor = Color.Black
            Me.BackColor = Color.White
            brush = Brushes.Black
        Else
            'White on black
            penColor = Color.White
            Me.BackColor = Color.Black
            brush = Brushes.White
        End If
    End Sub

    ''' <summary>
    ''' Safety cars are only drawn while the stored status is SafetyCar, even if they are still
    ''' flagged as deployed.
    ''' </summary>
    Private Sub DrawSafetyCars(aGraphics As Graphics)
        'Safety cars
        If myTrackStatus = Core.Definitions.Enums.eTrackStatus.SafetyCar Then
            For Each aSafetyCar As CircleTrackMapSafetyCar In myListOfSafetyCars
                aSafetyCar.Draw(aGraphics,
                                Color.Yellow,
                                GetBorderColour(aSafetyCar),
                                Color.Empty,
                                BlackBackground,
                                False,
                                False,
                                1,
                        False
                        )
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses the renderer's output list so only cars drawn this paint get labels.
    ''' </summary>
    Private Sub DrawAllLabels(aGraphics As Graphics)
        'Remove all labels that will overlap when drawn

        If myAllCarsDrawn.Count = 0 Then
            Return
        End If

        ' Resolves every label at once so overlap between neighbours can be considered; the result
        ' is read by CarID below.
        Dim _labelsToDraw = Me.myLabelResolver.GetAllLabels(
            aGraphics,
            Me.myAllCarsDrawn,
            Me.myCircleGeometry,
            Me.IsClockwise,
            TrackWidth)

        'Draw all the labels
        For Each _each_car As CircleTrackMapCar In Me.myAllCarsDrawn

            ' A car counts as followed if following is on and it is in the primary or the
            ' secondary follow list, and its label is then drawn as followed.
            Dim _isCarFollowed As Boolean = Me.myFollowCarsEnabled AndAlso
                                            (Me.myListOfCarsToFollow.Contains(_each_car.CarID) OrElse
                                             Me.myListOfSecondaryCarsToFollow.Contains(_each_car.CarID))

            Dim aCarColour As Color = GetCarColour(_each_car)

            _each_car.DrawLabel(
                aGraphics,
                BlackBackground,
                _isCarFollowed,
                _labelsToDraw(_each_car.CarID),
                aCarColour
                )
        Next
    End Sub

    ''' <summary>
    ''' Bundles the options that are the same for all cars in one paint. The follow lists are copied
    ''' with ToList so the renderer sees a fixed snapshot; "F" and "F&amp;T" are the same ghost
    ''' suffixes used when ghost positions are updated.
    ''' </summary>
    Private Function BuildRenderingContext() As CarRenderingContext
        Return New CarRenderingContext(
            Me.BlackBackground,
            Me.IsClockwise,
            ArrowSize,
            Me.myFollowCarsEnabled,
            Me.myListOfCarsToFollow.ToList,
            Me.myListOfSecondaryCarsToFollow.ToList,
            Me.myTimeLostEnabled,
            Me.myTimeLostForFuelOnly,
            Me.myTimeLostForFuelAndTyres,
            _refuelCompensatedPitTimesEnabled,
            Me._timeForTyreAndDriverChange,
            Me._customGhosts,
            AddressOf Me.GetCarColour,
            AddressOf Me.IsCarAllowedToBeDrawnDueToPitCommit,
            FontSize,
            TrackWidth,
            CarMarkerSize,
            "F",
            "F&T"
        )
    End Function

    ''' <summary>
    ''' Empty, because OnPaint draws all cars through myCarRenderer.
    ''' </summary>
    Protected Overrides Sub DrawNormalCars(aGraphics As Graphics, aTrackMapScaleValue As Double,
                                           listIsSorted As Boolean)
        'Nothing to do
    End Sub
    ''' <summary>
    ''' Empty for the same reason; class leaders are drawn by the renderer.
    ''' </summary>
    Protected Overrides Sub DrawClassLeaderCars(aGraphics As Graphics, aTrackMapScaleValue As Double)
        'Nothing to do
    End Sub

    ''' <summary>
    ''' Appends one car's wave-by segment to the text built so far. A car crossing the line under
    ''' the safety car adds "&lt;id&gt;: Wave By ALLOWED" or "NO Wave By", plus the cars to pit
    ''' wrapped in braces if there are any. A car not crossing but allowed adds "Wave By LIKELY".
    ''' Any other car leaves the text unchanged.
    ''' </summary>
    Private Function BuildWaveByStringForCar(car As CircleTrackMapCar, currentWaveByString As String) As String
        ' A positive crossing order means the car is crossing start/finish behind the safety car.
        If car.SafetyCarCrossingOrder > 0 Then
            ' if car is actually crossing the s/f we build the string with info needw
            Dim isWaveAllowed = If(car.SafetyCarWaveByAllowed, "Wave By ALLOWED", "NO Wave By")
            Dim str As String
            If car.CarsToPitForWaveBy.Length > 0 Then
                str = $"{currentWaveByString}{car.CarID}: {isWaveAllowed}; {{{car.CarsToPitForWaveBy}}} | "
            Else
                str = $"{currentWaveByString}{car.CarID}: {isWaveAllowed} | "
            End If
            Return str
        ElseIf car.SafetyCarWaveByAllowed Then
            Return $"{currentWaveByString}{car.CarID}: Wave By LIKELY |"
        Else
            Return currentWaveByString
        End If
    End Function
    ''' <summary>
    ''' A car qualifies only if it is visible, following is on, it is in either follow list, it is
    ''' not in the pits, and the pit-commit rule allows it.
    ''' </summary>
    Private Function ShouldDrawFollowedCar(car As CircleTrackMapCar) As Boolean
        Return car.IsVisible AndAlso myFollowCarsEnabled AndAlso
        (myListOfCarsToFollow.Contains(car.CarID) OrElse myListOfSecondaryCarsToFollow.Contains(car.CarID)) AndAlso
        Not car.IsInPits AndAlso IsCarAllowedToBeDrawnDueToPitCommit(car)
    End Function
    ''' <summary>
    ''' Draws nothing; it only builds the wave-by text for visible primary followed cars and returns
    ''' it.
    ''' </summary>
    Protected Overrides Function DrawFollowedCars(aGraphics As Graphics, aRefTrackMapScaleValue As Double, stringForWaveBy As String) As String
        For Each car As CircleTrackMapCar In myListOfCars
            ' The extra Contains limits the text to the primary follow list, even though
            ' ShouldDrawFollowedCar also accepts secondary cars.
            If ShouldDrawFollowedCar(car) AndAlso myListOfCarsToFollow.Contains(car.CarID) Then
                stringForWaveBy = BuildWaveByStringForCar(car, stringForWaveBy)
            End If
        Next

        Return stringForWaveBy
    End Function

    ''' <summary>
    ''' Runs once per session update. It must prepare geometry, sectors, overlay text and every
    ''' car's point before Refresh, because OnPaint only draws.
    ''' </summary>
    Public Overrides Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean)
        ' Display status is ignored, so it never replaces the last racing status used for safety
        ' car drawing and sector timing.
        If aSessionUIUpdateMessage.TrackStatus <> Core.Definitions.Enums.eTrackStatus.Display Then
            myTrackStatus = aSessionUIUpdateMessage.TrackStatus
        End If

        ' Alternates safety cars between yellow on flash frames and the contrast colour otherwise,
        ' which makes them blink between updates.
        UpdateSafetyCarColors(aFlashFlag)
        UpdateGeometryAndSectors()
        UpdateGapOverlayLabels()

        ' Get the track status to be used for delay calculations
        Dim trackStatusForDelayCalculation As Core.Definitions.Enums.eTrackStatus = GetTrackStatusForDelayCalculation(myTrackStatus)

        UpdateCarPositions(aSessionUIUpdateMessage, trackStatusForDelayCalculation)
        UpdateSafetyCarPositions(aSessionUIUpdateMessage)

        ' Refresh paints at once, so the points computed above are drawn in this same call.
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' The non-flash colour follows the background: white on black, black on white.
    ''' </summary>
    Private Sub UpdateSafetyCarColors(flashFlag As Boolean)
        For Each safetyCar As CircleTrackMapSafetyCar In myListOfSafetyCars
            If flashFlag Then
                safetyCar.CarColor = Color.Yellow
            Else
                safetyCar.CarColor = If(BlackBackground, Color.White, Color.Black)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Geometry is recomputed first because sector dimensions and car points depend on the current
    ''' radius and centre.
    ''' </summary>
    Private Sub UpdateGeometryAndSectors()
        SetCircleDiameter()

        If myListOfSectors IsNot Nothing Then
            ' The renderer places the sectors in its own direction on every paint, so it is made
            ' again here to follow a change of IsClockwise.
            myTrackRenderer = New CircleTrackRenderer(myListOfSectors, IsClockwise)
            ' Each sector caches dimensions for the current circle and direction, so this runs on
            ' every update after the geometry changes.
            For Each sector As CircleTrackMapSector In myListOfSectors
                sector.UpdateSectorDimensions(myCircleGeometry, IsClockwise)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gives each car the active sector list, moves it along its current sector by elapsed time,
    ''' turns that into a point on the circle, then moves its ghosts from the same state.
    ''' </summary>
    Private Sub UpdateCarPositions(sessionMessage As SessionStatusUIUpdateMessage, trackStatusForDelayCalculation As Core.Definitions.Enums.eTrackStatus)
        For Each Car As CircleTrackMapCar In Me.myListOfCars
            Car.SectorList = myListOfSectors

            ' Uses the car's local computer time of its last sector crossing when that option is
            ' on or when the session time is zero or negative; otherwise it uses the session time
            ' from the message.
            If UseComputerTimeToDrawTrackMap OrElse sessionMessage.SessionTime <= 0 Then
                Car.CalculateCurrentSectorRatio(Car.LastComputerTimeOfSectorCrossingLocal, Me.myTrackStatus, Nothing)
            Else
                Car.CalculateCurrentSectorRatio(sessionMessage.SessionTime, Me.myTrackStatus, Nothing)
            End If

            Car.CalculatePoint(myCircleGeometry, Me.IsClockwise, False, ArrowSize)

            ' Consolidated handling of follow car ghosts
            UpdateFollowedCarGhostPositions(Car, trackStatusForDelayCalculation)
        Next
    End Sub

    ''' <summary>
    ''' Same timing rule as for cars, but safety cars have no ghosts.
    ''' </summary>
    Private Sub UpdateSafetyCarPositions(sessionMessage As SessionStatusUIUpdateMessage)
        For Each safetyCar As CircleTrackMapSafetyCar In myListOfSafetyCars
            safetyCar.SectorList = myListOfSectors

            If UseComputerTimeToDrawTrackMap OrElse sessionMessage.SessionTime <= 0 Then
                safetyCar.CalculateCurrentSectorRatio(safetyCar.LastComputerTimeOfSectorCrossingLocal, Me.myTrackStatus, Nothing)
            Else
                safetyCar.CalculateCurrentSectorRatio(sessionMessage.SessionTime, Me.myTrackStatus, Nothing)
            End If

            safetyCar.CalculatePoint(myCircleGeometry, Me.IsClockwise, False, ArrowSize)
        Next
    End Sub

    ''' <summary>
    ''' Places one ghost at the position the car would have after losing timeLost seconds. The ghost
    ''' ID is "&lt;CarID&gt;-&lt;suffix&gt;", for example "7-F" for the fuel-only ghost.
    ''' </summary>
    Private Sub UpdateGhostCarPosition(car As CircleTrackMapCar, timeLost As Double, ghostCarSuffix As String, trackStatusForDelayCalculation As Core.Definitions.Enums.eTrackStatus)
        Dim delayedCarParameters = car.CalculateDelayedCarCircleTrackMapParameters(
            timeLost,
            trackStatusForDelayCalculation,
            myListOfSectors)

        If delayedCarParameters IsNot Nothing Then
            ' False asks for a default ghost; custom ghosts pass True. No ghost or no delayed
            ' parameters leaves the ghost where it was.
            Dim ghost = CType(GetGhostCar($"{car.CarID}-{ghostCarSuffix}", False), CircleTrackMapCar)
            If ghost IsNot Nothing Then
                ghost.ApplyParameters(delayedCarParameters)
                ghost.CalculatePoint(myCircleGeometry, Me.IsClockwise, False, ArrowSize)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ghosts are positioned only for primary followed cars; secondary followed cars have none.
    ''' </summary>
    Private Sub UpdateFollowedCarGhostPositions(car As CircleTrackMapCar, trackStatusForDelayCalculation As Core.Definitions.Enums.eTrackStatus)
        ' Refuel-compensated times are used only when time loss is on, compensation is on and
        ' refuel rates are loaded; otherwise the fixed times are used.
        If myListOfCarsToFollow.Contains(car.CarID) Then
            ' Handle refuel-compensated pit times
            If myTimeLostEnabled AndAlso _refuelCompensatedPitTimesEnabled AndAlso _refuelRates IsNot Nothing Then
                UpdateCompensatedPitTimeGhosts(car, trackStatusForDelayCalculation)
            Else
                UpdateFixedTimeGhosts(car, trackStatusForDelayCalculation)
            End If
            CalculateCustomGhostCars(car, trackStatusForDelayCalculation)
        End If
    End Sub

    ''' <summary>
    ''' Derives both ghost delays from the car's refuel time. With a drive-through loss of 20, a
    ''' refuel time of 30 and a tyre and driver change of 25: fuel only is 50; in parallel fuel and
    ''' tyres is 20 + max(25, 30) = 50; in sequence it is 20 + 25 + 30 = 75.
    ''' </summary>
    Private Sub UpdateCompensatedPitTimeGhosts(car As CircleTrackMapCar, trackStatusForDelayCalculation As Core.Definitions.Enums.eTrackStatus)
        Dim refuelRate = GetRefuelRateForCar(car.CarID)
        ' Double.MaxValue marks a car without a usable refuel rate, and then neither ghost is
        ' moved.
        If refuelRate = Double.MaxValue Then Exit Sub

        Dim fuelOnlyTime = _pitLaneDriveThroughTimeLoss + refuelRate
        Dim fuelAndTyresTime As Double
        If _canRefuelAndChangeTyresInParallel = True Then
            ' In parallel, the longer of the two stops decides the time lost.
            fuelAndTyresTime = _pitLaneDriveThroughTimeLoss + Math.Max(_timeForTyreAndDriverChange, refuelRate)
        Else
            fuelAndTyresTime = _pitLaneDriveThroughTimeLoss + _timeForTyreAndDriverChange + refuelRate
        End If

        UpdateGhostCarPosition(car, fuelOnlyTime, "F", trackStatusForDelayCalculation)
        UpdateGhostCarPosition(car, fuelAndTyresTime, "F&T", trackStatusForDelayCalculation)
    End Sub

    ''' <summary>
    ''' Each ghost is moved only when its configured time is positive, so a zero time leaves that
    ''' ghost where it was.
    ''' </summary>
    Private Sub UpdateFixedTimeGhosts(car As CircleTrackMapCar, trackStatusForDelayCalculation As Core.Definitions.Enums.eTrackStatus)
        If myTimeLostEnabled AndAlso myTimeLostForFuelOnly > 0 Then
            UpdateGhostCarPosition(car, myTimeLostForFuelOnly, "F", trackStatusForDelayCalculation)
        End If

        If myTimeLostEnabled AndAlso myTimeLostForFuelAndTyres > 0 Then
            UpdateGhostCarPosition(car, myTimeLostForFuelAndTyres, "F&T", trackStatusForDelayCalculation)
        End If
    End Sub

    ''' <summary>
    ''' For each enabled custom ghost, computes a delay from the pit-lane loss, a fuel time and the
    ''' car's energy refill time, and places that car's "&lt;CarID&gt;-&lt;DisplayName&gt;" ghost.
    ''' </summary>
    Private Sub CalculateCustomGhostCars(car As CircleTrackMapCar, trackStatusForDelayCalculation As Core.Definitions.Enums.eTrackStatus)
        For Each ghost In _customGhosts
            If ghost.IsEnabled Then
                ' True asks for a custom ghost; a missing ghost is skipped.
                Dim docCustomGhost = CType(GetGhostCar($"{car.CarID}-{ghost.DisplayName}", True), CircleTrackMapCar)
                If docCustomGhost IsNot Nothing Then
                    Dim fuelTime = Core.Definitions.Helpers.TrackGhostsHelpers.GetFuelTimeForCustomGhost(
                        _refuelCompensatedPitTimesEnabled,
                        _refuelRates IsNot Nothing,
                        GetRefuelRateForCar(car.CarID),
                        myTimeLostEnabled,
                        myTimeLostForFuelOnly)
                    ' The car's energy refill time is passed to the helper as the tyre time.
                    Dim tyresTime = car.EnergyRefillTime
                    Dim time = Core.Definitions.Helpers.TrackGhostsHelpers.GetGhostTime(
                        ghost,
                        GetCarStintLapNumber(car.CarID),
                        _pitLaneDriveThroughTimeLoss,
                        fuelTime,
                        tyresTime)
                    Dim ghostParameters As CircleTrackMapCarParameters = car.CalculateDelayedCarCircleTrackMapParameters(
                        time,
                        trackStatusForDelayCalculation,
                        myListOfSectors)
                    If ghostParameters IsNot Nothing Then
                        docCustomGhost.ApplyParameters(ghostParameters)
                        docCustomGhost.CalculatePoint(myCircleGeometry, Me.IsClockwise, False, ArrowSize)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps the stored status to the one used for ghost delay calculations.
    ''' </summary>
    Private Function GetTrackStatusForDelayCalculation(trackStatus As Core.Definitions.Enums.eTrackStatus) As Core.Definitions.Enums.eTrackStatus
        Select Case trackStatus
            Case Core.Definitions.Enums.eTrackStatus.VirtualBxSlowZone,
                 Core.Definitions.Enums.eTrackStatus.VirtualBxChaos,
                 Core.Definitions.Enums.eTrackStatus.Green
                ' The two virtual statuses and Green all become the enum value zero, so delay
                ' calculations treat them alike; any other status passes through unchanged.
                Return 0
            Case Else
                Return trackStatus
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the track-message sectors and, if they are the active choice, makes them active and
    ''' rebuilds the renderer.
    ''' </summary>
    Private Sub HandleTrackMessage(aMessage As TrackUIUpdateMessage)

        Dim SectorOffset As Double = 0

        ' Cleared even when the message has no definition, leaving an empty list. Because the
        ' active list may refer to this same list, it can be empty until the loop refills it.
        myListOfTrackMessageSectors.Clear()
        If aMessage.TrackDefinition IsNot Nothing Then
            For Each aSector As Core.Definitions.DataContainers.SectorInfo In aMessage.TrackDefinition.ListOfOnTrackSectors
                ' The running offset is added before the sector is created, so each offset is the
                ' angle at the sector's end. For a 4000 m track with sectors of 1000, 1000 and
                ' 2000, the angle lengths are pi/2, pi/2 and pi, and the offsets are pi/2, pi and
                ' 2*pi.
                SectorOffset += (2 * Math.PI) * aSector.SectorLength / aMessage.TrackDefinition.TrackLength
                myListOfTrackMessageSectors.Add(
                    New CircleTrackMapSector(
                        aSector.SectorName,
                        aSector.SectorLength,
                        SectorOffset,
                        ((2 * Math.PI) * aSector.SectorLength) / aMessage.TrackDefinition.TrackLength))
            Next
        End If

        'Set the active list of sectors to be the one from the track message, unless we are using the track map
        If Not UseSectorLengthFromActiveTrackMap Then
            ' The active list now refers to the track-message list itself, not a copy.
            myListOfSectors = myListOfTrackMessageSectors
            If myListOfSectors IsNot Nothing Then
                myTrackRenderer = New CircleTrackRenderer(myListOfSectors, Me.IsClockwise)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the contour sectors only when the message has a definition; otherwise the previous
    ''' contour sectors stay.
    ''' </summary>
    Private Sub HandleTrackContourMessage(aMessage As TrackContourUIUpdateMessage2)

        If aMessage.Definition IsNot Nothing Then

            Dim SectorOffset As Double = 0

            ' Cleared before refilling; if this list is active, the active list is briefly empty
            ' too.
            myListOfTrackContourMessageSectors.Clear()

            'Get total sector length
            Dim totalSectorLength As Double = 0
            ' Sums the contour lengths so the sector angles add up to a full circle whatever unit
            ' or scale the lengths use.
            For Each aSector As Core.Definitions.DataContainers.TrackMapSector In aMessage.Definition.Sectors
                totalSectorLength = aSector.Length + totalSectorLength
            Next

            For Each aSector As Core.Definitions.DataContainers.TrackMapSector In aMessage.Definition.Sectors
                ' Same rule as for track-message sectors: with contour lengths 1 and 3, the angles
                ' are pi/2 and 3*pi/2, and the end offsets are pi/2 and 2*pi.
                SectorOffset += (2 * Math.PI) * aSector.Length / totalSectorLength
                myListOfTrackContourMessageSectors.Add(
                    New CircleTrackMapSector(
                        aSector.Name,
                        aSector.Length,
                        SectorOffset,
                        ((2 * Math.PI) * aSector.Length) / totalSectorLength
                        ))
            Next

        End If

        'Set the active list of sectors to be the one from the track map, when we are using the track map
        If Me.UseSectorLengthFromActiveTrackMap Then
            myListOfSectors = myListOfTrackContourMessageSectors
            If myListOfSectors IsNot Nothing Then
                myTrackRenderer = New CircleTrackRenderer(myListOfSectors, Me.IsClockwise)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only on-track sector messages move a car. The car starts the next sector at that sector's
    ''' angle, with the expected time to cross it.
    ''' </summary>
    Private Sub HandleSectorMessage(aMessage As SectorUIUpdateMessage)
        If aMessage.SectorMode = Core.Definitions.Enums.eSectorTypes.OnTrack Then
            Dim car = CType(GetCar(aMessage.ItemID), CircleTrackMapCar)
            If car IsNot Nothing Then

                ' Handle the sector information
                Dim sectorIndex = aMessage.NextSectorIndex
                ' An index outside the active list is ignored, for example when no sectors have
                ' arrived yet.
                If sectorIndex >= 0 AndAlso sectorIndex < myListOfSectors.Count Then
                    Dim sector = myListOfSectors(sectorIndex)

                    If Core.Definitions.TrackStatusHelpers.IsTrackStatusYellow(myTrackStatus) Then
                        'If Yellow => always use by sector
                        Dim sectorAverageTime As Double
                        ' Under yellow, a time cached from the safety car for that sector takes
                        ' priority, and the message's yellow average is only a fallback.
                        If Not mySafetyCarExpectedTimeBySector.TryGetValue(sectorIndex, sectorAverageTime) Then
                            sectorAverageTime = aMessage.NextSectorAverageYellow
                        End If
                        car.HandleSectorMessage(sector.SectorAngleOffset, sector.SectorAngleLength, aMessage.SectorExitTime, sectorAverageTime, aMessage.NextSectorIndex, aMessage.TrackStatus)
                    Else
                        car.HandleSectorMessage(sector.SectorAngleOffset, sector.SectorAngleLength, aMessage.SectorExitTime, aMessage.NextSectorAverageGreen, aMessage.NextSectorIndex, aMessage.TrackStatus)
                    End If
                End If


            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the safety car with the message's SafetyCarID and updates its deployment and sector.
    ''' If none is found, a new safety car with the message's ItemID is created and added.
    ''' </summary>
    Private Sub HandleSafetyCarMessage(aMessage As SafetyCarUIUpdateMessage)
        ' Try to find existing safety car
        For Each aSafetyCar As CircleTrackMapSafetyCar In myListOfSafetyCars
            ' After the first match, Exit Sub returns at once, so only one safety car per message
            ' is updated.
            If aSafetyCar.CarID = aMessage.SafetyCarID Then
                aSafetyCar.IsDeployed = aMessage.SafetyCarDeployed

                ' Both times must be valid and the index must be in the active list before the car
                ' is moved.
                If aMessage.CurrentSectorIndex >= 0 AndAlso
                    aMessage.CurrentSectorIndex < myListOfSectors.Count AndAlso
                    aMessage.CurrentSectorEntryTime.IsValid() AndAlso
                    aMessage.CurrentSectorExpectedTimeToComplete.IsValid Then

                    Dim sector = myListOfSectors(aMessage.CurrentSectorIndex)
                    aSafetyCar.HandleSectorMessage(
                        sector.SectorAngleOffset,
                        sector.SectorAngleLength,
                        aMessage.CurrentSectorEntryTime,
                        aMessage.CurrentSectorExpectedTimeToComplete,
                        aMessage.CurrentSectorIndex,
                        Core.Definitions.Enums.eTrackStatus.SafetyCar)

                    ' Only positive expected times are cached, so zero never replaces a useful
                    ' earlier time for that sector.
                    If aMessage.CurrentSectorExpectedTimeToComplete > 0 Then
                        mySafetyCarExpectedTimeBySector(aMessage.CurrentSectorIndex) = aMessage.CurrentSectorExpectedTimeToComplete
                    End If
                Else
                    ' A message without a usable sector withdraws an existing safety car even if
                    ' the message says it is deployed.
                    aSafetyCar.IsDeployed = False
                End If

                Exit Sub
            End If
        Next

        ' If we get here, the safety car was not found - create it!
        Dim aNewSafetyCar As New CircleTrackMapSafetyCar(aMessage.ItemID)
        ' Unlike an existing car, a new safety car with no usable sector keeps the deployment flag
        ' from the message and gets no cached sector time.
        myListOfSafetyCars.Add(aNewSafetyCar)

        aNewSafetyCar.IsDeployed = aMessage.SafetyCarDeployed

        If aMessage.CurrentSectorIndex >= 0 AndAlso
            aMessage.CurrentSectorIndex < myListOfSectors.Count AndAlso
                aMessage.CurrentSectorEntryTime.IsValid() AndAlso
                aMessage.CurrentSectorExpectedTimeToComplete.IsValid Then

            Dim sector = myListOfSectors(aMessage.CurrentSectorIndex)
            aNewSafetyCar.HandleSectorMessage(
                sector.SectorAngleOffset,
                sector.SectorAngleLength,
                aMessage.CurrentSectorEntryTime,
                aMessage.CurrentSectorExpectedTimeToComplete,
                aMessage.CurrentSectorIndex,
                Core.Definitions.Enums.eTrackStatus.SafetyCar)
        End If

    End Sub

    ''' <summary>
    ''' Every message goes through gap tracking first, then at most one of the branches below, and
    ''' finally the base control.
    ''' </summary>
    Public Overrides Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage)
        ' Runs first so gap lists already reflect this message when the base control handles it.
        HandleGapTrackingMessage(anUpdateMessage)
        If TypeOf anUpdateMessage Is TrackUIUpdateMessage Then
            HandleTrackMessage(CType(anUpdateMessage, TrackUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is TrackContourUIUpdateMessage2 Then
            HandleTrackContourMessage(CType(anUpdateMessage, TrackContourUIUpdateMessage2))
        ElseIf TypeOf anUpdateMessage Is SectorUIUpdateMessage Then
            'Handle car sector messages
            HandleSectorMessage(CType(anUpdateMessage, SectorUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is SafetyCarUIUpdateMessage Then
            'Handle safety car messages
            HandleSafetyCarMessage(CType(anUpdateMessage, SafetyCarUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            ' Reset clears the safety cars and their cached sector times, and returns the status to
            ' Green. The gap lists are reset separately in HandleGapTrackingMessage.
            myListOfSafetyCars.Clear()
            mySafetyCarExpectedTimeBySector.Clear()
            myTrackStatus = Core.Definitions.Enums.eTrackStatus.Green
        End If
        ' The base control always sees the message, including ones handled above.
        MyBase.ReceiveUIUpdateMessage(anUpdateMessage)
    End Sub

    ''' <summary>
    ''' Keeps myGapCars and myGapCombinedList up to date from the messages. Each message type is
    ''' handled on its own and then returns, so at most one branch runs per message.
    ''' </summary>
    Private Sub HandleGapTrackingMessage(anUpdateMessage As IUIUpdateMessage)
        '----- Handle messages -----
        If TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            myGapUICarManager.Reset()
            myGapCombinedList.Clear()
            Return
        End If
        If TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            myGapUICarManager.HandleCarUIUpdateMessage(CType(anUpdateMessage, CarUIUpdateMessage))
            Return
        End If
        If TypeOf anUpdateMessage Is SectorUIUpdateMessage Then
            ' The order manager returns True only when some car changed position, and the combined
            ' list is re-sorted only then.
            If myGapOnTrackOrderManager.HandleSectorUIUpdateMessage(CType(anUpdateMessage, SectorUIUpdateMessage)) Then
                ' At least one car has changed position.  We need to order the list manually
                SortGapCars()
            End If
            Return
        End If
        If TypeOf anUpdateMessage Is TrackGapUIUpdateMessage Then
            HandleTrackGapMessage(CType(anUpdateMessage, TrackGapUIUpdateMessage))
            Return
        End If

        '----- Handle Car message to flag cars as IsInPits -----
        If TypeOf anUpdateMessage Is CarStatusUIUpdateMessage Then
            ' Pit in sets IsInPits and pit out clears it; any other status leaves it unchanged.
            Dim carStatusMessage = CType(anUpdateMessage, CarStatusUIUpdateMessage), _
                car = myGapCars.FirstOrDefault(Function(x) x.CarID = carStatusMessage.ItemID)
            If car IsNot Nothing Then
                If carStatusMessage.CarStatus = Core.Definitions.Enums.eCarStatus.In Then
                    car.IsInPits = True
                ElseIf carStatusMessage.CarStatus = Core.Definitions.Enums.eCarStatus.Out Then
                    car.IsInPits = False
                End If
            End If
            Return
        End If
        If TypeOf anUpdateMessage Is LapUIUpdateMessage Then
            Dim lapMessage = CType(anUpdateMessage, LapUIUpdateMessage), _
                car = myGapCars.FirstOrDefault(Function(x) x.CarID = lapMessage.ItemID)
            If car IsNot Nothing Then
                car.NumberOfLaps = lapMessage.LapNumber
            End If
            ' The order manager gets the lap message even when the car is not yet in myGapCars.
            myGapOnTrackOrderManager.HandleLapUIUpdateMessage(lapMessage)
            Return
        End If

        '----- Position messages are used to set the current position in the track session -----
        If TypeOf anUpdateMessage Is PositionUIUpdateMessage Then
            Dim positionMessage = CType(anUpdateMessage, PositionUIUpdateMessage), _
                car = myGapCars.FirstOrDefault(Function(x) x.CarID = positionMessage.ItemID)
            If car IsNot Nothing Then
                ' Overall positions feed the Overall gap type and class positions feed the
                ' Category gap type.
                If positionMessage.PosType = PositionUIUpdateMessage.PositionType.Overall Then
                    car.OverallPosition = positionMessage.Position
                Else
                    car.ClassPosition = positionMessage.Position
                End If
            End If
        End If
    End Sub


    ''' <summary>Handles TrackGapUIUpdateMessage messages</summary>
    ''' <param name="trackGapMessage"></param>
    Private Sub HandleTrackGapMessage(trackGapMessage As TrackGapUIUpdateMessage)
        ' Messages for cars not yet in myGapCars are ignored.
        Dim car = myGapCars.FirstOrDefault(Function(x) x.CarID = trackGapMessage.ItemID)

        If car IsNot Nothing Then
            ' Header code update this info every second
            ' We want to have this info immediately
            For Each _gapToCarAhead As GapInformationItem In trackGapMessage.ListOfGapsBehind
                ' Each entry of the message's ListOfGapsBehind is stored in this car's
                ' GapsToCarsAhead under the other car's ID, adding or overwriting.
                If car.GapsToCarsAhead.ContainsKey(_gapToCarAhead.CarID) Then
                    car.GapsToCarsAhead(_gapToCarAhead.CarID) = _gapToCarAhead.Gap
                Else
                    car.GapsToCarsAhead.Add(_gapToCarAhead.CarID, _gapToCarAhead.Gap)
                End If

                ' Also set gap to local car for json reporting snapshot to work!!
                Dim otherCar = myGapCars.FirstOrDefault(Function(x) x.CarID = _gapToCarAhead.CarID)
                ' The other car gets the same gap negated in GapsToCarsBehind: a gap of 1.2 stored
                ' on car 7 for car 3 gives car 3 a value of -1.2 for car 7.
                If otherCar IsNot Nothing Then
                    If otherCar.GapsToCarsBehind.ContainsKey(trackGapMessage.ItemID) Then
                        otherCar.GapsToCarsBehind(trackGapMessage.ItemID) = _gapToCarAhead.Gap * -1
                    Else
                        otherCar.GapsToCarsBehind.Add(trackGapMessage.ItemID, _gapToCarAhead.Gap * -1)
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Marks cars stopped on track, then rebuilds the combined list from running cars only and
    ''' numbers them 0, 1, 2 in on-track order through CrossingOrder.
    ''' </summary>
    Private Sub SortGapCars()
        'Create the combined list used for the gap screen(note not all cars might be there)
        Dim lastCarCrossing = myGapCars.OrderByDescending(Function(x) x.SFCrossing1 + x.SFCrossing2).FirstOrDefault()
        If lastCarCrossing IsNot Nothing Then

            ' Check is any cars have stopped on track
            For Each gapCar In myGapCars
                If gapCar.IsInPits Then
                    ' The car is in the pits, its position in btm list will be sent to the back
                    gapCar.IsStoppedOnTrack = False
                Else
                    ' A running car whose last sector crossing is earlier than that threshold is
                    ' treated as stopped on track.
                    If gapCar.LastSectorTimeCrossing < lastCarCrossing.SFCrossing2 Then
                        ' The car has not crossed S/F for at least one whole lap; it must be standing on track somewhere
                        gapCar.IsStoppedOnTrack = True
                    Else
                        gapCar.IsStoppedOnTrack = False
                    End If
                End If
            Next
        Else
            For Each gapCar In myGapCars
                gapCar.IsStoppedOnTrack = False
            Next
        End If

        ' Cars in the pits or stopped are left out, and they keep their previous CrossingOrder.
        myGapCombinedList = myGapCars _
            .Where(Function(x) Not x.IsInPits AndAlso Not x.IsStoppedOnTrack) _
            .ToList
        ' Sorts in place with the order manager's comparer, so the combined list follows the same
        ' order that manager keeps.
        myGapCombinedList.Sort(myGapOnTrackOrderManager.CompareCarsForOnTrackOrder)
        ' And make sure the crossing order fits the sort (if parts of the list is sorted by an earlier stage motorsport - which has a class settion)
        For idxCars = 0 To myGapCombinedList.Count - 1
            ' Numbering after the sort keeps CrossingOrder the same as the list index, which
            ' GetGapCarAheadAndBehind compares.
            myGapCombinedList(idxCars).CrossingOrder = idxCars
        Next
    End Sub

    ''' <summary>
    ''' Finds the nearest running cars ahead and behind by CrossingOrder among cars the reference
    ''' has a gap for. It wraps around the circle: with orders 0 to 4 and the reference at 0, no
    ''' lower order exists, so the car ahead is the one at order 4.
    ''' </summary>
    Private Function GetGapCarAheadAndBehind(referenceCar As Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar) As (CarAhead As Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar,
                                                                                                         CarBehind As Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar
    )
        ' Candidates for the car ahead must be running and have an entry in the reference car's
        ' GapsToCarsAhead.
        Dim possibleCars = myGapCars.Where(
            Function(x) x.IsInPits = False AndAlso x.IsStoppedOnTrack = False AndAlso
                           referenceCar.GapsToCarsAhead.ContainsKey(x.CarID))

        Dim carAhead = possibleCars _
                        .Where(Function(x) x.CrossingOrder < referenceCar.CrossingOrder) _
                        .OrderByDescending(Function(x) x.CrossingOrder).FirstOrDefault()
        ' Wraps to the highest order when no candidate is ahead of the reference.
        If carAhead Is Nothing Then
            carAhead = possibleCars.OrderByDescending(Function(x) x.CrossingOrder).FirstOrDefault()
        End If

        ' Candidates for the car behind come from GapsToCarsBehind instead.
        possibleCars = myGapCars.Where(
            Function(x) x.IsInPits = False AndAlso x.IsStoppedOnTrack = False AndAlso
                            referenceCar.GapsToCarsBehind.ContainsKey(x.CarID))

        Dim carBehind = possibleCars _
                        .Where(Function(x) x.CrossingOrder > referenceCar.CrossingOrder) _
                        .OrderBy(Function(x) x.CrossingOrder).FirstOrDefault()

        ' Wraps to the lowest order when no candidate is behind the reference.
        If carBehind Is Nothing Then
            carBehind = possibleCars.OrderBy(Function(x) x.CrossingOrder).FirstOrDefault()
        End If

        Return (carAhead, carBehind)
    End Function
    ''' <summary>
    ''' Returns a new list each call, so callers can filter it without touching myGapCars.
    ''' </summary>
    Private Function GetGapOrderedCars() As List(Of Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar)

        ' The order does not have to be the same every times a message is received, so we sort it when painting
        Dim carsToOrder = myGapCars.ToList
        Dim orderedCars As List(Of Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar)
        ' Overall sorts by overall position, Category keeps the reference car's category sorted by
        ' class position, and any other type returns the cars unsorted.
        Select Case GapType
            Case eGapType.Overall
                orderedCars = carsToOrder.OrderBy(Function(c) c.OverallPosition).ToList
            Case eGapType.Category
                ' In Category mode, an unknown reference car gives an empty list, so the overlay
                ' shows "-" for both neighbours.
                Dim referenceCarFromList = carsToOrder.FirstOrDefault(Function(c) c.CarID = GapReferenceCar)
                If referenceCarFromList Is Nothing Then
                    orderedCars = New List(Of Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar)
                Else
                    orderedCars = carsToOrder.Where(Function(c) c.CategoryID = referenceCarFromList.CategoryID) _
                        .OrderBy(Function(c) c.ClassPosition) _
                        .ToList
                End If
            Case Else
                orderedCars = myGapCars.ToList
        End Select

        Return orderedCars
    End Function

    ' Define a constant font for overlay labels.
    Private Shared ReadOnly OverlayFont As New Font("Arial", 8, FontStyle.Bold)

    ''' <summary>
    ''' Creates the five overlay labels hidden and adds them to this control. The ShowGapOverlay
    ''' setter needs them to exist before it can change their visibility.
    ''' </summary>
    Private Sub InitOverlayLabels()
        myOverlayLblCarAhead = New Controls.LabelWithAutoSizeText() With {
            .TextAlign = Drawing.ContentAlignment.MiddleCenter,
            .BackColor = Color.Transparent,
            .Font = OverlayFont,
            .Visible = False
            }

        ' The reference text has the same shape as the gap strings built for the overlay, a lap
        ' count and a signed time with three decimals.
        myOverlayLblGapAhead = New Controls.LabelWithAutoSizeText() With {
               .TextAlign = Drawing.ContentAlignment.MiddleCenter,
               .BackColor = Color.Transparent,
               .Font = OverlayFont,
               .Visible = False,
               .ReferenceText = "9L -99.999"
            }

        myOverlayLblReferenceCar = New Controls.LabelWithAutoSizeText() With {
               .TextAlign = Drawing.ContentAlignment.MiddleCenter,
               .BackColor = Color.Transparent,
               .Font = OverlayFont,
               .Visible = False
            }

        myOverlayLblCarBehind = New Controls.LabelWithAutoSizeText() With {
               .TextAlign = Drawing.ContentAlignment.MiddleCenter,
               .BackColor = Color.Transparent,
               .Font = OverlayFont,
               .Visible = False
            }

        myOverlayLblGapBehind = New Controls.LabelWithAutoSizeText() With {
               .TextAlign = Drawing.ContentAlignment.MiddleCenter,
               .BackColor = Color.Transparent,
               .Font = OverlayFont,
               .Visible = False,
               .ReferenceText = "9L -99.999"
            }

        ' Added as child controls, so they are drawn over the circle.
        Controls.AddRange({myOverlayLblCarAhead, myOverlayLblGapAhead, myOverlayLblReferenceCar, myOverlayLblCarBehind, myOverlayLblGapBehind})
    End Sub

    ''' <summary>
    ''' Recalculates the positions and sizes for the gap overlay labels 
    ''' based on the current circle geometry.
    ''' </summary>
    Private Sub UpdateGapOverlayLabelBounds()
        ' Needs both the geometry and the labels; either may be missing early in construction or
        ' before the first resize.
        If myCircleGeometry Is Nothing OrElse myOverlayLblCarAhead Is Nothing Then Exit Sub

        ' The block is sized from the radius: with a radius of 200, it is 180 wide and 110 high,
        ' each row is 36 high using integer division, and the top-left corner is 90 left and 55
        ' above the centre.
        Dim diameter As Double = myCircleGeometry.Radius
        Dim overlayWidth As Integer = CInt(diameter * 0.9)
        Dim overlayHeight As Integer = CInt(diameter * 0.55)
        ' Three rows: car ahead and gap ahead on top, the reference car across the whole middle
        ' row, and car behind and gap behind at the bottom.
        Dim singleHeight = overlayHeight \ 3
        Dim topLeftX As Integer = CInt(myCircleGeometry.CenterX) - overlayWidth \ 2
        Dim topLeftY As Integer = CInt(myCircleGeometry.CenterY) - overlayHeight \ 2

        myOverlayLblCarAhead.Bounds = New Rectangle(topLeftX, topLeftY, overlayWidth \ 2, singleHeight)
        myOverlayLblGapAhead.Bounds = New Rectangle(topLeftX + overlayWidth \ 2, topLeftY, overlayWidth \ 2, singleHeight)
        myOverlayLblReferenceCar.Bounds = New Rectangle(topLeftX, topLeftY + singleHeight, overlayWidth, singleHeight)
        myOverlayLblCarBehind.Bounds = New Rectangle(topLeftX, topLeftY + 2 * singleHeight, overlayWidth \ 2, singleHeight)
        myOverlayLblGapBehind.Bounds = New Rectangle(topLeftX + overlayWidth \ 2, topLeftY + 2 * singleHeight, overlayWidth \ 2, singleHeight)
    End Sub

    ''' <summary>
    ''' The base handles the resize first; then the circle and overlay bounds follow the new size
    ''' without waiting for the next PaintControl.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)

        ' Recalculate and update geometry based on new size
        SetCircleDiameter()
        UpdateGapOverlayLabelBounds()
    End Sub

    ''' <summary>
    ''' Fills the overlay texts from the gap lists. Nothing happens while the overlay is hidden or
    ''' before the geometry exists.
    ''' </summary>
    Private Sub UpdateGapOverlayLabels()

        ' When the reference car is not in myGapCars, every field shows "-" except the typed
        ' reference ID.
        If ShowGapOverlay AndAlso myCircleGeometry IsNot Nothing Then
            ' Retrieve the car as before.
            Dim gapReferenceCar = myGapCars.FirstOrDefault(Function(x) x.CarID = Me.GapReferenceCar)
            If gapReferenceCar Is Nothing Then
                ' Nothing is set currently so we display the overlay with missing values
                myOverlayLblCarAhead.Text = "-"
                myOverlayLblGapAhead.Text = "-"
                myOverlayLblReferenceCar.Text = Me.GapReferenceCar
                myOverlayLblCarBehind.Text = "-"
                myOverlayLblGapBehind.Text = "-"
            Else
                ' Declare variables for gap car ahead and behind
                Dim carAhead As Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar = Nothing
                Dim carBehind As Global.BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderCar = Nothing
                ' Initialize gap strings (default to "-")
                Dim gapAheadString As String = "-"
                Dim gapBehindString As String = "-"

                ' Non-track types take neighbours from the ordered list, without wrapping: the
                ' first running car has no car ahead and the last has no car behind.
                If GapType <> eGapType.Track Then
                    Dim orderedCars = GetGapOrderedCars()
                    ' For the non-track case, orderedCars contains the cars to be considered
                    ' Create a list with cars that are not in pit lane and not stopped on track.
                    Dim availableCars =
                        orderedCars.Where(Function(c) c.IsInPits = False AndAlso c.IsStoppedOnTrack = False).ToList()
                    ' Find the index of the reference car based on the current selected gap car ID.
                    Dim referenceIndex As Integer = availableCars.FindIndex(Function(c) c.CarID = Me.GapReferenceCar)
                    ' Determine car ahead and behind if the reference car is found
                    If referenceIndex >= 0 Then
                        ' Neighbours are the adjacent entries in the filtered list, so cars in the
                        ' pits or stopped are skipped.
                        carAhead = If(referenceIndex > 0, availableCars(referenceIndex - 1), Nothing)
                        carBehind = If(referenceIndex < availableCars.Count - 1, availableCars(referenceIndex + 1), Nothing)
                    End If

                    ' When handling the non-track case, ensure gaps dictionaries are keyed by car ID.
                    If carAhead IsNot Nothing AndAlso
                        gapReferenceCar.GapsToCarsAhead.ContainsKey(carAhead.CarID) Then
                        ' A gap text is shown only if the reference car has a stored gap for that
                        ' neighbour; otherwise it stays "-".
                        Dim numberOfLapsDiff = carAhead.NumberOfLaps - gapReferenceCar.NumberOfLaps
                        ' Same lap count but an earlier sector index for the car ahead gives -1,
                        ' which is shown as "1L" through Math.Abs.
                        If numberOfLapsDiff = 0 AndAlso carAhead.LastSectorIndexCrossing < gapReferenceCar.LastSectorIndexCrossing Then
                            numberOfLapsDiff = -1 'Must reduce number of laps +1 since last crossing from leading car was before following car
                        End If

                        ' For example, a car ahead on 12 laps against 11 with a gap of 3.456 gives
                        ' "1L -3.456"; with GapHideLapDown on, only the time part is shown.
                        gapAheadString = $"{If(numberOfLapsDiff <> 0 AndAlso Not GapHideLapDown, $"{Math.Abs(numberOfLapsDiff)}L ", String.Empty)}{gapReferenceCar.GapsToCarsAhead(carAhead.CarID).ToString("-0.000")}"
                    End If
                    If carBehind IsNot Nothing AndAlso
                        gapReferenceCar.GapsToCarsBehind.ContainsKey(carBehind.CarID) Then
                        Dim numberOfLapsDiff = gapReferenceCar.NumberOfLaps - carBehind.NumberOfLaps
                        If numberOfLapsDiff = 0 AndAlso gapReferenceCar.LastSectorIndexCrossing < carBehind.LastSectorIndexCrossing Then
                            numberOfLapsDiff = -1 'Must reduce number of laps +1 since last crossing from leading car was before following car
                        End If

                        ' The behind gap is stored negated by HandleTrackGapMessage, so its
                        ' absolute value is shown with no sign.
                        gapBehindString = $"{If(numberOfLapsDiff <> 0 AndAlso Not GapHideLapDown, $"{Math.Abs(numberOfLapsDiff)}L ", String.Empty)}{Math.Abs(gapReferenceCar.GapsToCarsBehind(carBehind.CarID)).ToString("0.000")}"
                    End If
                Else
                    ' For the "track" case, preserve your original logic
                    Dim cars = GetGapCarAheadAndBehind(gapReferenceCar)
                    ' Track mode uses the wrap-around neighbours from GetGapCarAheadAndBehind.
                    carAhead = cars.CarAhead
                    carBehind = cars.CarBehind

                    If carAhead IsNot Nothing AndAlso
                        gapReferenceCar.GapsToCarsAhead.ContainsKey(carAhead.CarID) Then
                        Dim numberOfLapsDiff = carAhead.NumberOfLaps - gapReferenceCar.NumberOfLaps
                        If numberOfLapsDiff = 0 AndAlso carAhead.LastSectorIndexCrossing < gapReferenceCar.LastSectorIndexCrossing Then
                            numberOfLapsDiff = -1 'Must reduce number of laps +1 since last crossing from leading car was before following car
                        End If

                        Dim numberOfLapsString = $"{If(numberOfLapsDiff <> 0 AndAlso Not GapHideLapDown, $"{Math.Abs(numberOfLapsDiff)}L ", String.Empty)}"
                        Dim directGapString = gapReferenceCar.GapsToCarsAhead(carAhead.CarID).ToString("-0.000")
                        ' The track branch joins the lap part and the time with a separating
                        ' space, and shows the time alone when the lap part is empty.
                        gapAheadString = $"{(If(String.IsNullOrEmpty(numberOfLapsString), $"{directGapString}", $"{numberOfLapsString} {directGapString}"))}"
                    End If
                    If carBehind IsNot Nothing AndAlso
                        gapReferenceCar.GapsToCarsBehind.ContainsKey(carBehind.CarID) Then
                        Dim numberOfLapsDiff = gapReferenceCar.NumberOfLaps - carBehind.NumberOfLaps
                        If numberOfLapsDiff = 0 AndAlso gapReferenceCar.LastSectorIndexCrossing < carBehind.LastSectorIndexCrossing Then
                            numberOfLapsDiff = -1 'Must reduce number of laps +1 since last crossing from leading car was before following car
                        End If

                        Dim numberOfLapsString = $"{If(numberOfLapsDiff <> 0 AndAlso Not GapHideLapDown, $"{Math.Abs(numberOfLapsDiff)}L ", String.Empty)}"
                        Dim directGapString = Math.Abs(gapReferenceCar.GapsToCarsBehind(carBehind.CarID)).ToString("0.000")
                        gapBehindString = $"{(If(String.IsNullOrEmpty(numberOfLapsString), $"{directGapString}", $"{numberOfLapsString} {directGapString}"))}"

                    End If

                End If
                ' The bounds are refreshed each update, so the labels follow geometry changes that
                ' happen without a resize.
                UpdateGapOverlayLabelBounds()
                ' Assign gap texts
                Dim overlayFontColor = If(BlackBackground, Color.White, Color.Black)
                ' The text colour follows the background on each update, so switching
                ' BlackBackground keeps the overlay readable.
                myOverlayLblCarAhead.ForeColor = overlayFontColor
                myOverlayLblGapAhead.ForeColor = overlayFontColor
                myOverlayLblReferenceCar.ForeColor = overlayFontColor
                myOverlayLblCarBehind.ForeColor = overlayFontColor
                myOverlayLblGapBehind.ForeColor = overlayFontColor
                myOverlayLblCarAhead.Text = If(carAhead IsNot Nothing, carAhead.CarID, "-")
                myOverlayLblGapAhead.Text = gapAheadString
                myOverlayLblReferenceCar.Text = Me.GapReferenceCar
                myOverlayLblCarBehind.Text = If(carBehind IsNot Nothing, carBehind.CarID, "-")
                myOverlayLblGapBehind.Text = gapBehindString

            End If
        End If
    End Sub

    ''' <summary>
    ''' Icon shown for this control in the worksheet.
    ''' </summary>
    Public Overrides ReadOnly Property WorksheetIcon As Icon
        Get
            Return My.Resources.CircleTrackMap
        End Get
    End Property

    ''' <summary>
    ''' Saves the base settings first, then this control's own settings as child elements named
    ''' after the properties.
    ''' </summary>
    Public Overrides Sub SaveToXML(parentXMLElement As Xml.XmlElement)
        MyBase.SaveToXML(parentXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("UseSectorLengthFromActiveTrackMap", Me.UseSectorLengthFromActiveTrackMap.ToString, parentXMLElement)

        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("GapReferenceCar", GapReferenceCar, parentXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("ShowGapOverlay", ShowGapOverlay.ToString, parentXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("GapHideLapDown", GapHideLapDown.ToString, parentXMLElement)
        ' GapType is saved as its integer value, which LoadFromXML casts back to eGapType.
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("GapType", CInt(GapType).ToString, parentXMLElement)
    End Sub
    ''' <summary>
    ''' Reads each child element by name and ignores unknown names. Each value is parsed separately,
    ''' so one bad value does not stop the others.
    ''' </summary>
    Public Overrides Sub LoadFromXML(parentXMLElement As Xml.XmlElement)
        MyBase.LoadFromXML(parentXMLElement)
        ' Setting properties here runs their setters, so loading UseSectorLengthFromActiveTrackMap
        ' also rebuilds the active sector list and loading GapType updates the combo box.
        For aCounter As Integer = 0 To parentXMLElement.ChildNodes.Count - 1
            Try
                Select Case parentXMLElement.ChildNodes(aCounter).Name
                    Case "UseSectorLengthFromActiveTrackMap"
                        ' Boolean.Parse accepts only "True" or "False" in any case. Any other text
                        ' throws and is swallowed, so the setting keeps its current value.
                        Me.UseSectorLengthFromActiveTrackMap = Boolean.Parse(parentXMLElement.ChildNodes(aCounter).InnerText)
                    Case NameOf(GapReferenceCar)
                        GapReferenceCar = parentXMLElement.ChildNodes(aCounter).InnerText
                    Case NameOf(ShowGapOverlay)
                        ShowGapOverlay = Boolean.Parse(parentXMLElement.ChildNodes(aCounter).InnerText)
                    Case NameOf(GapHideLapDown)
                        GapHideLapDown = Boolean.Parse(parentXMLElement.ChildNodes(aCounter).InnerText)
                    Case "GapType"
                        ' The integer is cast straight to eGapType without checking that it is a
                        ' defined value.
                        GapType = CType(CInt(parentXMLElement.ChildNodes(aCounter).InnerText), eGapType)
                End Select

            Catch ex As Exception
                'ignore
            End Try
        Next aCounter
    End Sub

End Class
