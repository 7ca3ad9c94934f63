''' <summary>
''' Additional options a user can control
''' </summary>
Public Class LapOverviewOptions
    Inherits WinFormsControls.SessionOverview.BaseItems.BaseOverviewOptions

#Region "Private Definitions"

    ''' <summary>
    ''' Backing fields start at False and zero, so the constructor's assignments raise change
    ''' notifications only for defaults that differ: ShowInOutLaps, ShowAttackModes and
    ''' LowerThresholdForHeatMap.
    ''' </summary>
    Private _ShowCarColours As Boolean
    Private _ShowInOutLaps As Boolean
    Private _ColourInOutLaps As Boolean
    Private _ShowPitStops As Boolean
    Private _ShowAttackModes As Boolean
    Private _IndividualBestLapColouring As Boolean
    Private _HeatMapLapsByStint As Boolean
    Private _HeatMapLapsOverall As Boolean
    Private _LowerThresholdForHeatMap As Double

#End Region

#Region "Properties"

    ''' <summary>
    ''' Every setter uses the same pattern: an unchanged value returns early, otherwise the field is
    ''' stored and OnPropertyChanged is raised with the property's name, so listeners see only real
    ''' changes.
    ''' </summary>
    Public Property ShowCarColours As Boolean
        Get
            Return _ShowCarColours
        End Get
        Set(ByVal value As Boolean)
            If _ShowCarColours = value Then
                Return
            End If
            _ShowCarColours = value
            OnPropertyChanged("ShowCarColours")
        End Set
    End Property

    Public Property ShowInOutLaps As Boolean
        Get
            Return _ShowInOutLaps
        End Get
        Set(ByVal value As Boolean)
            If _ShowInOutLaps = value Then
                Return
            End If
            _ShowInOutLaps = value
            OnPropertyChanged("ShowInOutLaps")
        End Set
    End Property

    ''' <summary>
    ''' For in and out laps this overrides every other colouring, drawing in laps red and out laps
    ''' blue regardless of the heat map or best-lap settings.
    ''' </summary>
    Public Property ColourInOutLaps As Boolean
        Get
            Return _ColourInOutLaps
        End Get
        Set(ByVal value As Boolean)
            If _ColourInOutLaps = value Then
                Return
            End If
            _ColourInOutLaps = value
            OnPropertyChanged("ColourInOutLaps")
        End Set
    End Property

    Public Property ShowPitStops As Boolean
        Get
            Return _ShowPitStops
        End Get
        Set(ByVal value As Boolean)
            If _ShowPitStops = value Then
                Return
            End If
            _ShowPitStops = value
            OnPropertyChanged("ShowPitStops")
        End Set
    End Property

    Public Property ShowAttackModes As Boolean
        Get
            Return _ShowAttackModes
        End Get
        Set(ByVal value As Boolean)
            If _ShowAttackModes = value Then
                Return
            End If
            _ShowAttackModes = value
            OnPropertyChanged("ShowAttackModes")
        End Set
    End Property

    Public Property IndividualBestLapColouring As Boolean
        Get
            Return _IndividualBestLapColouring
        End Get
        Set(ByVal value As Boolean)
            If _IndividualBestLapColouring = value Then
                Return
            End If
            _IndividualBestLapColouring = value
            OnPropertyChanged("IndividualBestLapColouring")
        End Set
    End Property

    ''' <summary>
    ''' When both heat maps are on, lap colouring uses the by-stint one, and either heat map takes
    ''' precedence over best-lap colouring.
    ''' </summary>
    Public Property HeatMapLapsByStint As Boolean
        Get
            Return _HeatMapLapsByStint
        End Get
        Set(ByVal value As Boolean)
            If _HeatMapLapsByStint = value Then
                Return
            End If
            _HeatMapLapsByStint = value
            OnPropertyChanged("HeatMapLapsByStint")
        End Set
    End Property

    Public Property HeatMapLapsOverall As Boolean
        Get
            Return _HeatMapLapsOverall
        End Get
        Set(ByVal value As Boolean)
            If _HeatMapLapsOverall = value Then
                Return
            End If
            _HeatMapLapsOverall = value
            OnPropertyChanged("HeatMapLapsOverall")
        End Set
    End Property

    ''' <summary>
    ''' Passed to the heat-map colour function together with a lap's time and the relevant best lap
    ''' time; the equality check is exact, so any different value notifies.
    ''' </summary>
    Public Property LowerThresholdForHeatMap As Double
        Get
            Return _LowerThresholdForHeatMap
        End Get
        Set(ByVal value As Double)
            If _LowerThresholdForHeatMap = value Then
                Return
            End If
            _LowerThresholdForHeatMap = value
            OnPropertyChanged("LowerThresholdForHeatMap")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Defaults: in/out laps and attack modes are shown, no car colours, no special lap colouring,
    ''' and a heat-map threshold of 1.5.
    ''' </summary>
    Public Sub New()
        ShowCarColours = False
        ShowInOutLaps = True
        ColourInOutLaps = False
        ShowPitStops = False
        ShowAttackModes = True
        IndividualBestLapColouring = False
        HeatMapLapsByStint = False
        HeatMapLapsOverall = False
        LowerThresholdForHeatMap = 1.5

        ' These are inherited layout settings; HeightForRow is the row height that laps and pit
        ' stops use for their text and for the separator lines.
        SpacingBetweenElementOwners = 10
        HeightForRow = 20
    End Sub

End Class
