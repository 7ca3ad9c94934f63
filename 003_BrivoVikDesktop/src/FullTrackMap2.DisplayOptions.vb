' Holds the display options of the full track map control. Most of them are properties whose
' setters share one pattern: return early when the new value equals the stored one, store it in a
' backing field declared elsewhere in the class, raise OnPropertyChanged with the property's name,
' then call Refresh so the map repaints. Because of the early return, listeners are notified and
' the map redraws only on a real change, so applying a setting that is already in effect costs
' nothing. A few setters add a step: the car position mode is logged, class highlighting is
' recomputed before the repaint, and the virtual car lap time is kept on the virtual finish car
' object rather than in a field of its own.
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports DevComponents.DotNetBar
Imports BeldeVel.Core
Imports BeldeVel.Core.WinForms
Imports BeldeVel.UnitConversion
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.JsonGeneration.ReportGenerationWifi
Imports BrivoVik.DAL
Imports BrivoVik.Definitions
Imports BrivoVik.MotorSport.Analysis
Imports BrivoVik.UI.Core
Imports BrivoVik.UI.Core.Dialogs
Imports BrivoVik.UI.Core.UserControls.AnalysisControls
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap

Partial Public Class FullTrackMap2
    Inherits BaseTrackMapControl
    Implements IReportJsonChartProvider

#Region "Designer Variables"
    ''' <summary>
    ''' Declared WithEvents so that handlers elsewhere in the partial class can attach to these
    ''' ribbon items with Handles clauses. Being public, they can also be reached from outside the
    ''' control.
    ''' </summary>
    Public WithEvents chb_ShowHeatMapValuesAsPercent As CheckBoxItem
    Public WithEvents ItemContainer30 As ItemContainer
    Public WithEvents ItemContainer8 As ItemContainer
    Public WithEvents chb_ShowHeatMapValuesOnTrack As CheckBoxItem
    Public WithEvents ItemContainer13 As ItemContainer
    Public WithEvents ItemContainer31 As ItemContainer
    Public WithEvents ItemContainer333 As ItemContainer
    Public WithEvents ItemContainer334 As ItemContainer
    Public WithEvents ItemContainer335 As ItemContainer
    Public WithEvents ItemContainer336 As ItemContainer
    Public WithEvents ItemContainer337 As ItemContainer
    Public WithEvents sli_Zoom As SliderItem
    Public WithEvents chb_FocusOnCarRef As CheckBoxItem
    Public WithEvents tb_ReferenceCar As TextBoxItem
    Public WithEvents chb_HighlightLeadersUnderYellow As CheckBoxItem
    Public WithEvents chb_ShowDeployAndRegenValues As CheckBoxItem
    Public WithEvents chb_ShowVirtualCar As CheckBoxItem
    Public WithEvents chb_ShowVirtualCarLapOnDot As CheckBoxItem
    Public WithEvents chb_ShowVirtualCarLapTopLeft As CheckBoxItem
#End Region
#Region "Properties"
    ''' <summary>
    ''' Plain auto-properties: setting these raises no change notification and triggers no repaint
    ''' by itself. Both car scaling values start at 100, and the other three start at zero, the
    ''' Double default.
    ''' </summary>
    Public Property CarScalingValue As Double = 100
    Public Property RefCarScalingValue As Double = 100
    Public Property ArrowSize As Double
    Public Property CornerScaling As Double
    Public Property SectorLabelSize As Double


    Public Property CarPositionMode() As eFullTrackMapCarPositionMode
        Get
            Return myCarPositionMode
        End Get
        Set
            ' Enum comparison. An equal value leaves the mode untouched and skips notification,
            ' logging and redraw alike.
            If Value = myCarPositionMode Then Exit Property
            myCarPositionMode = Value
            OnPropertyChanged(NameOf(CarPositionMode))
            ' The log entry is written after listeners have been notified and before the map
            ' redraws.
            logger.InfoExt("{771D23AF-C1C5-4A44-983E-159108EDA3E1}", "Car Position Mode " & CStr(myCarPositionMode))
            Refresh()
        End Set
    End Property
    ''' <summary>
    ''' This property determines whether or not the sector
    ''' labels are drawn on the map.
    ''' </summary>
    Public Property ShowSectorLabels() As Boolean
        Get
            Return myShowSectorLabels
        End Get
        Set(ByVal value As Boolean)
            ' Order matters in every setter here: the field is stored before OnPropertyChanged, so
            ' a listener that reads the property back gets the new value, and Refresh runs last.
            If value = myShowSectorLabels Then Exit Property
            myShowSectorLabels = value
            OnPropertyChanged(NameOf(ShowSectorLabels))
            Refresh()
        End Set
    End Property
    ''' <summary>
    ''' This property determines whether or not the Corner
    ''' labels are drawn on the map.
    ''' </summary>
    Public Property ShowCornerLabels() As Boolean
        Get
            Return myShowCornerLabels
        End Get
        Set(ByVal value As Boolean)
            If value = myShowCornerLabels Then Exit Property
            myShowCornerLabels = value
            OnPropertyChanged(NameOf(ShowCornerLabels))
            Refresh()
        End Set
    End Property

    Public Property FullTrackMapSectorColourMode As eFullTrackMapSectorColourMode
        Get
            Return myFullTrackMapSectorColourMode
        End Get
        Set(value As eFullTrackMapSectorColourMode)
            If (value = myFullTrackMapSectorColourMode) Then Exit Property
            myFullTrackMapSectorColourMode = value
            OnPropertyChanged(NameOf(FullTrackMapSectorColourMode))
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' The reference and delta heat map types are separate values of the same enum, each with its
    ''' own backing field, so changing one leaves the other as it is.
    ''' </summary>
    Public Property HeatMapModeReference As eFullTrackMapHeatMapType
        Get
            Return myHeatMapModeReference
        End Get
        Set(value As eFullTrackMapHeatMapType)
            If value = myHeatMapModeReference Then Exit Property
            myHeatMapModeReference = value
            OnPropertyChanged(NameOf(HeatMapModeReference))
            Refresh()
        End Set
    End Property

    Public Property HeatMapModeDelta As eFullTrackMapHeatMapType
        Get
            Return myHeatMapModeDelta
        End Get
        Set(value As eFullTrackMapHeatMapType)
            If value = myHeatMapModeDelta Then Exit Property
            myHeatMapModeDelta = value
            OnPropertyChanged(NameOf(HeatMapModeDelta))
            Refresh()
        End Set
    End Property

    Public Property HeatMapReferenceCar As String
        Get
            Return myHeatMapReferenceCar
        End Get
        Set(value As String)
            ' Two checks guard the string setters. The ordinal test catches identical strings.
            ' VB's = operator treats Nothing and an empty string as equal, so it also catches a
            ' switch between the two. For example, going from Nothing to "" fails the ordinal test
            ' but passes the = test, so no event fires, no repaint happens and Nothing stays
            ' stored.
            If String.Equals(myHeatMapReferenceCar, value, StringComparison.Ordinal) Then Exit Property
            If (myHeatMapReferenceCar = value) Then
                Exit Property
            End If
            myHeatMapReferenceCar = value
            OnPropertyChanged(NameOf(HeatMapReferenceCar))
            Refresh()
        End Set
    End Property

    Public Property ReferenceCar As String
        Get
            Return myReferenceCar
        End Get
        Set(value As String)
            ' Same two-step guard as HeatMapReferenceCar, so a reference car set to "" when it was
            ' Nothing keeps Nothing stored and raises nothing.
            If String.Equals(myReferenceCar, value, StringComparison.Ordinal) Then Exit Property
            If (myReferenceCar = value) Then
                Exit Property
            End If
            myReferenceCar = value
            OnPropertyChanged(NameOf(ReferenceCar))
            Refresh()
        End Set
    End Property

    Public Property HeatMapDeltaCar As String
        Get
            Return myHeatMapDeltaCar
        End Get
        Set(value As String)
            ' The delta car is stored independently of the heat map reference car, so both may
            ' name the same car. The setter neither checks nor prevents this.
            If String.Equals(myHeatMapDeltaCar, value, StringComparison.Ordinal) Then Exit Property
            If (myHeatMapDeltaCar = value) Then
                Exit Property
            End If
            myHeatMapDeltaCar = value
            OnPropertyChanged(NameOf(HeatMapDeltaCar))
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' The three heat map text flags are independent, and each change repaints on its own. Toggling
    ''' all three in a row therefore raises three notifications and three redraws.
    ''' </summary>
    Public Property ShowHeatMapText As Boolean
        Get
            Return myShowHeatMapText
        End Get
        Set(value As Boolean)
            If myShowHeatMapText = value Then Exit Property
            myShowHeatMapText = value
            OnPropertyChanged(NameOf(ShowHeatMapText))
            Refresh()
        End Set
    End Property

    Public Property ShowHeatMapValuesAsPercent As Boolean
        Get
            Return myShowHeatMapValuesAsPercent
        End Get
        Set(value As Boolean)
            If myShowHeatMapValuesAsPercent = value Then Exit Property
            myShowHeatMapValuesAsPercent = value
            OnPropertyChanged(NameOf(ShowHeatMapValuesAsPercent))
            Refresh()
        End Set
    End Property

    Public Property ShowHeatMapValuesOnTrack As Boolean
        Get
            Return myShowHeatMapValuesOnTrack
        End Get
        Set(value As Boolean)
            If myShowHeatMapValuesOnTrack = value Then Exit Property
            myShowHeatMapValuesOnTrack = value
            OnPropertyChanged(NameOf(ShowHeatMapValuesOnTrack))
            Refresh()
        End Set
    End Property

    Public Property ShowMarshalSectors() As Boolean
        Get
            ' The notification carries the property name from NameOf, not the backing field's
            ' name, so listeners must watch ShowMarshalSectors and ShowMarshalSectorLabels.
            Return myShowMarshallSectors
        End Get
        Set(value As Boolean)
            If value = myShowMarshallSectors Then
                Exit Property
            End If
            myShowMarshallSectors = value
            OnPropertyChanged(NameOf(ShowMarshalSectors))
            Refresh()
        End Set
    End Property

    Public Property ShowMarshalSectorLabels() As Boolean
        Get
            Return myShowMarshallSectorLabels
        End Get
        Set(value As Boolean)
            If value = myShowMarshallSectorLabels Then
                Exit Property
            End If
            myShowMarshallSectorLabels = value
            OnPropertyChanged(NameOf(ShowMarshalSectorLabels))
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' The flag for the sectors and the flag for their labels are separate, for slow zones as for
    ''' marshal sectors. Turning one on does not change the other.
    ''' </summary>
    Public Property ShowSlowZoneSectors() As Boolean
        Get
            Return myShowSlowZoneSectors
        End Get
        Set(value As Boolean)
            If value = myShowSlowZoneSectors Then
                Exit Property
            End If
            myShowSlowZoneSectors = value
            OnPropertyChanged(NameOf(ShowSlowZoneSectors))
            Refresh()
        End Set
    End Property

    Public Property ShowSlowZoneSectorLabels() As Boolean
        Get
            Return myShowSlowZoneSectorLabels
        End Get
        Set(value As Boolean)
            If value = myShowSlowZoneSectorLabels Then
                Exit Property
            End If
            myShowSlowZoneSectorLabels = value
            OnPropertyChanged(NameOf(ShowSlowZoneSectorLabels))
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' If checked we will paint selected Classes in a different
    ''' Color to indicate that they are selected
    ''' </summary>
    Public Property HighlightMyClasses() As Boolean
        Get
            Return myHighlightMyClasses
        End Get
        Set(value As Boolean)
            If value = myHighlightMyClasses Then
                Exit Property
            End If
            myHighlightMyClasses = value
            OnPropertyChanged(NameOf(HighlightMyClasses))
            ' UpdateClassHighlight runs after the field is stored and before Refresh, so it sees
            ' the new flag, and the repaint follows whatever it updates.
            UpdateClassHighlight()
            Refresh()
        End Set
    End Property

    Public Property ShowStoppedCarsArrow As Boolean
        Get
            Return myShowStoppedCarsArrow
        End Get
        Set(value As Boolean)
            ' Like the other Boolean setters, an assignment that repeats the current value returns
            ' here without notifying or redrawing.
            If myShowStoppedCarsArrow = value Then Exit Property
            myShowStoppedCarsArrow = value
            OnPropertyChanged(NameOf(ShowStoppedCarsArrow))
            Refresh()
        End Set
    End Property

    Public Property ShowDeployAndRegen As Boolean
        Get
            Return myShowDeployAndRegen
        End Get
        Set(value As Boolean)
            If myShowDeployAndRegen = value Then Exit Property
            myShowDeployAndRegen = value
            OnPropertyChanged(NameOf(ShowDeployAndRegen))
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' The virtual finish car flags are independent: neither lap number setter changes
    ''' ShowVirtualFinishCar, and both lap placements can be on at once.
    ''' </summary>
    Public Property ShowVirtualFinishCar As Boolean
        Get
            Return myShowVirtualFinishCar
        End Get
        Set(value As Boolean)
            If myShowVirtualFinishCar = value Then Exit Property
            myShowVirtualFinishCar = value
            OnPropertyChanged(NameOf(ShowVirtualFinishCar))
            Refresh()
        End Set
    End Property

    Public Property ShowVirtualCarLapOnDot As Boolean
        Get
            Return myShowVirtualCarLapOnDot
        End Get
        Set(value As Boolean)
            If myShowVirtualCarLapOnDot = value Then Exit Property
            myShowVirtualCarLapOnDot = value
            OnPropertyChanged(NameOf(ShowVirtualCarLapOnDot))
            Refresh()
        End Set
    End Property

    Public Property ShowVirtualCarLapTopLeft As Boolean
        Get
            Return myShowVirtualCarLapTopLeft
        End Get
        Set(value As Boolean)
            If myShowVirtualCarLapTopLeft = value Then Exit Property
            myShowVirtualCarLapTopLeft = value
            OnPropertyChanged(NameOf(ShowVirtualCarLapTopLeft))
            Refresh()
        End Set
    End Property

    Public Property VirtualCarAverageLapTime As Double
        Get
            ' Both accessors go straight to myVirtualFinishCar, so this property has no backing
            ' field of its own. That object must be non-Nothing before either accessor runs, or a
            ' NullReferenceException follows.
            Return myVirtualFinishCar.AverageLapTime
        End Get
        Set(value As Double)
            ' Unlike the other setters, only the store and the repaint depend on a change, judged
            ' by exact Double inequality. OnPropertyChanged below fires on every assignment,
            ' including one that repeats the current lap time. For example, setting 92.5 twice
            ' redraws once but notifies twice.
            If myVirtualFinishCar.AverageLapTime <> value Then
                myVirtualFinishCar.AverageLapTime = value
                Refresh()
            End If
            OnPropertyChanged(NameOf(VirtualCarAverageLapTime))
        End Set
    End Property

#End Region
End Class
