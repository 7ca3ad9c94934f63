' Shows each car's laps on a race timeline and keeps it current from a stream of UI update
' messages. ProcessMessage sorts each message by type. Car messages create or update
' LapOverviewCar entries, and lap, best-lap, pit-stop, kilowatt, tag and option messages are
' passed to the matching car. The display switches write straight into the shared
' RaceVisualiserOptions object that every car is given, and the UI checkboxes bind to them. After
' a new best lap arrives, DegradeAllBests walks every car so that older laps lose best markings
' that the new lap now outranks.
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.SessionOverview.BaseItems

''' <summary>
''' View control whose ElementOwners are LapOverviewCar instances, each holding that car's drawable
''' laps.
''' </summary>
Public Class LapOverview

#Region " Properties "

    ''' <summary>
    ''' Each option property follows the same pattern: the value lives in RaceVisualiserOptions, a
    ''' redraw happens only on a real change, and the change notice is raised every time so bound
    ''' checkboxes resync.
    ''' </summary>
    Public Property ShowCarColours() As Boolean
        Get
            Return RaceVisualiserOptions.ShowCarColours
        End Get
        Set(value As Boolean)
            If (value <> RaceVisualiserOptions.ShowCarColours) Then
                RaceVisualiserOptions.ShowCarColours = value
                Refresh()
            End If
            OnPropertyChanged("ShowCarColours")
        End Set
    End Property

    Public Property ColourInOutLaps() As Boolean
        Get
            Return RaceVisualiserOptions.ColourInOutLaps
        End Get
        Set(value As Boolean)
            If (value <> RaceVisualiserOptions.ColourInOutLaps) Then
                RaceVisualiserOptions.ColourInOutLaps = value
                Refresh()
            End If
            OnPropertyChanged("ColourInOutLaps")
        End Set
    End Property

    Public Property ShowInOutLaps() As Boolean
        Get
            Return RaceVisualiserOptions.ShowInOutLaps
        End Get
        Set(value As Boolean)
            If (value <> RaceVisualiserOptions.ShowInOutLaps) Then
                RaceVisualiserOptions.ShowInOutLaps = value
                Refresh()
            End If
            OnPropertyChanged("ShowInOutLaps")
        End Set
    End Property

    Public Property ShowPitStops() As Boolean
        Get
            Return RaceVisualiserOptions.ShowPitStops
        End Get
        Set(value As Boolean)
            If (value <> RaceVisualiserOptions.ShowPitStops) Then
                RaceVisualiserOptions.ShowPitStops = value
                Refresh()
            End If
            OnPropertyChanged("ShowPitStops")
        End Set
    End Property

    Public Property IndividualBestLapColouring() As Boolean
        Get
            Return RaceVisualiserOptions.IndividualBestLapColouring
        End Get
        Set(value As Boolean)
            If (value <> RaceVisualiserOptions.IndividualBestLapColouring) Then
                RaceVisualiserOptions.IndividualBestLapColouring = value
                Refresh()
            End If
            OnPropertyChanged("IndividualBestLapColouring")
        End Set
    End Property

    Public Property HeatMapLapsByStint() As Boolean
        Get
            Return RaceVisualiserOptions.HeatMapLapsByStint
        End Get
        Set(value As Boolean)
            If (value <> RaceVisualiserOptions.HeatMapLapsByStint) Then
                RaceVisualiserOptions.HeatMapLapsByStint = value
                ' The two heat-map modes exclude each other: turning this one on clears
                ' HeatMapLapsOverall and announces that change so its checkbox unticks too.
                If (RaceVisualiserOptions.HeatMapLapsByStint) Then
                    RaceVisualiserOptions.HeatMapLapsOverall = False
                    OnPropertyChanged("HeatMapLapsOverall")
                End If
                Refresh()
            End If
            OnPropertyChanged("HeatMapLapsByStint")
        End Set
    End Property

    ''' <summary>
    ''' Mirrors HeatMapLapsByStint; turning this on clears the by-stint mode and notifies its
    ''' binding.
    ''' </summary>
    Public Property HeatMapLapsOverall() As Boolean
        Get
            Return RaceVisualiserOptions.HeatMapLapsOverall
        End Get
        Set(value As Boolean)
            If (value <> RaceVisualiserOptions.HeatMapLapsOverall) Then
                RaceVisualiserOptions.HeatMapLapsOverall = value
                If (RaceVisualiserOptions.HeatMapLapsOverall) Then
                    RaceVisualiserOptions.HeatMapLapsByStint = False
                    OnPropertyChanged("HeatMapLapsByStint")
                End If
                Refresh()
            End If
            OnPropertyChanged("HeatMapLapsOverall")
        End Set
    End Property

    Public Property LowerThresholdForHeatMap() As Double
        Get
            Return RaceVisualiserOptions.LowerThresholdForHeatMap
        End Get
        Set(value As Double)
            ' Returning here skips the notice when a re-read of the same value is written back
            ' through the binding.
            If (LowerThresholdForHeatMap = value) Then
                Return
            End If

            ' A zero or negative value is rejected with a message box and is not stored. The
            ' notice below still fires, so the text box can read back the last valid threshold.
            If (value <= 0) Then
                MessageBox.Show("Invalid value for lower threshold.  It must be greater than 0.")
            ElseIf (value <> RaceVisualiserOptions.LowerThresholdForHeatMap) Then
                RaceVisualiserOptions.LowerThresholdForHeatMap = value
                Refresh()
            End If
            OnPropertyChanged("LowerThresholdForHeatMap")
        End Set
    End Property

#End Region

#Region " Construction "

    ''' <summary>
    ''' Binding to Me means every checkbox change goes through the property setters above, so their
    ''' side effects such as redraws and heat-map exclusion also apply to UI edits.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' CheckedBindable with OnPropertyChanged writes back at the moment a box is ticked;
        ' formatting is on for every binding.
        chb_ShowCarColours.DataBindings.Add("CheckedBindable", Me, "ShowCarColours", True, DataSourceUpdateMode.OnPropertyChanged)
        chb_ColourInOutLaps.DataBindings.Add("CheckedBindable", Me, "ColourInOutLaps", True, DataSourceUpdateMode.OnPropertyChanged)
        chb_ShowInOutLaps.DataBindings.Add("CheckedBindable", Me, "ShowInOutLaps", True, DataSourceUpdateMode.OnPropertyChanged)
        chb_ShowPitStops.DataBindings.Add("CheckedBindable", Me, "ShowPitStops", True, DataSourceUpdateMode.OnPropertyChanged)
        chb_IndividualBestLapColouring.DataBindings.Add("CheckedBindable", Me, "IndividualBestLapColouring", True, DataSourceUpdateMode.OnPropertyChanged)
        chb_HeatMapOverall.DataBindings.Add("CheckedBindable", Me, "HeatMapLapsOverall", True, DataSourceUpdateMode.OnPropertyChanged)
        chb_ColourLapsAsHeatMap.DataBindings.Add("CheckedBindable", Me, "HeatMapLapsByStint", True, DataSourceUpdateMode.OnPropertyChanged)
        ' The threshold text box commits only on validation, for example when focus leaves it, so
        ' partial typing does not trigger redraws or the invalid-value message.
        tb_LowerThresholdForRedInHeatMap.DataBindings.Add("Text", Me, "LowerThresholdForHeatMap", True, DataSourceUpdateMode.OnValidation)

        ' The view scales itself horizontally by display time from construction onwards.
        Me.AutoHorizontalScale = True
        Me.RaceAutoScaleMode = eAutoScaleMode.DisplayTime
        Me.AutoScaleWindowSize = 0.5
    End Sub

#End Region

    ''' <summary>
    ''' Supplies the options type that this view uses.
    ''' </summary>
    Protected Overrides Function GetNewOptionsInstance() As LapOverviewOptions
        Return New LapOverviewOptions()

    End Function

#Region " Message Handling "

    Private Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage)
        HandleCarUIUpdateMessage(aMessage, True)
    End Sub

    ''' <summary>
    ''' anAllowRefresh is false during bulk loading, so no refresh is flagged for each message in a
    ''' batch.
    ''' </summary>
    Private Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage, anAllowRefresh As Boolean)

        ' Cars are matched on ItemID against the OriginalList collection of ElementOwners.
        For Each lCar In ElementOwners.OriginalList
            If (lCar.ItemID = aMessage.ItemID) Then
                If (lCar.HandleCarMessage(aMessage)) Then
                    SetRefreshFlag()
                End If
                ' Return after the first match, so a repeated Add for an existing car goes to
                ' HandleCarMessage and never creates a duplicate.
                Return
            End If
        Next

        'Add car
        If (aMessage.CarMessageType = CarUIUpdateMessage.MessageType.Add) Then
            ' With no track definition the car is built with a track length of 0.0.
            Dim lLength = 0.0

            If Me._trackDefinition IsNot Nothing Then
                lLength = _trackDefinition.TrackLength
            End If

            ' The car holds the shared RaceVisualiserOptions reference, so later option changes
            ' reach it without a further message.
            Dim lCar As New LapOverviewCar(aMessage.ItemID, aMessage.CategoryString, aMessage.CarColor, Me.RaceVisualiserOptions, lLength)
            ElementOwners.Add(lCar)
            ' The filter refresh is flagged only here, because only adding a car changes the set
            ' of owners; in bulk mode neither flag is set.
            If (anAllowRefresh) Then
                'Allow refresh of filter
                SetRefreshFilterFlag()
                SetRefreshFlag()
            End If
        End If

    End Sub

    Private Sub HandleLapUIUpdateMessage(aMessage As LapUIUpdateMessage)
        HandleLapUIUpdateMessage(aMessage, True)
    End Sub

    ''' <summary>
    ''' Lap messages for an ItemID with no car are dropped without effect.
    ''' </summary>
    Private Sub HandleLapUIUpdateMessage(aMessage As LapUIUpdateMessage, anAllowRefresh As Boolean)

        For Each lCar In ElementOwners.OriginalList
            If (lCar.ItemID = aMessage.ItemID) Then
                'Add lap
                lCar.HandleLapMessage(aMessage, Me.RaceVisualiserOptions, Me.TimeInSeconds, GetYCoordinateOfElementOwner(lCar))

                ' A positive LapBestType means this lap set some best level, so older bests in
                ' every car have to be demoted.
                If (aMessage.LapBestType > 0) Then
                    DegradeAllBests(aMessage.LapBestType, lCar.CategoryID, lCar.CarID, aMessage.DriverName, aMessage.LapID, aMessage.StintID)
                End If

                'Refresh
                If (anAllowRefresh) Then
                    SetRefreshFlag()
                End If
                Return
            End If
        Next

    End Sub

    Private Sub HandleBestLapUIUpdateMessages(aMessage As BestLapUIUpdateMessage)
        HandleBestLapUIUpdateMessages(aMessage, True)
    End Sub

    Private Sub HandleBestLapUIUpdateMessages(aMessage As BestLapUIUpdateMessage, anAllowRefresh As Boolean)

        For Each lCar In ElementOwners.OriginalList
            ' Unlike the car and lap handlers, best-lap messages are matched on CarID.
            If (lCar.CarID = aMessage.CarID) Then
                'Add best lap
                lCar.HandleBestLapMessage(aMessage, Me.TimeInSeconds)
                ' This relies on eBestType ordering: any level above none starts the demotion
                ' pass.
                If (aMessage.BestType > Core.Definitions.Enums.eBestType.none) Then
                    DegradeAllBests(aMessage.BestType, lCar.CategoryID, lCar.CarID, aMessage.BestDriver, aMessage.BestLapID, aMessage.StintID)
                End If

                'Refresh
                If (anAllowRefresh) Then
                    SetRefreshFlag()
                End If
                Return
            End If
        Next

    End Sub

    ''' <summary>
    ''' Visits every car, the source car included, and works out for each one whether it shares the
    ''' category and the car of the lap that set the best.
    ''' </summary>
    Private Sub DegradeAllBests(aBestType As Enums.eBestType, aCategoryID As String, aCarID As String, aDriverID As String, aLapID As Guid, aStintID As Guid)

        For Each lTestCar In ElementOwners.OriginalList
            DegradeAllBests_Inner(aBestType, (aCategoryID = lTestCar.CategoryID), (aCarID = lTestCar.CarID), aDriverID, lTestCar, aLapID, aStintID)
        Next

    End Sub

    ''' <summary>
    ''' Demotes older bests in one car, recursing to lower levels. Example for a new category best
    ''' in car A of category X: car A passes through car and driver into stint; a car B in X is not
    ''' an equal car, so its laps other than the new one drop to driver level; a car C in another
    ''' category drops to car level.
    ''' </summary>
    Private Sub DegradeAllBests_Inner(ByVal aBestType As Enums.eBestType, _
                             ByVal anEqualCategory As Boolean, _
                             ByVal anEqualCar As Boolean, _
                             ByVal aDriverID As String, _
                             ByVal anItem As LapOverviewCar, _
                             ByVal aLapID As Guid, _
                             ByVal aStintID As Guid)

        Select Case aBestType
            Case Enums.eBestType.category
                'If it is an equal category, then lets degrade the cars
                If (anEqualCategory) Then
                    ' Same category: drop down and handle this car as for a car-level best.
                    DegradeAllBests_Inner(Enums.eBestType.car, anEqualCategory, anEqualCar, aDriverID, anItem, aLapID, aStintID)
                Else
                    'For all laps in an item, degrade bests that are greater than the car level
                    For Each lLap In anItem.DrawableElements
                        If (lLap.ID <> aLapID) Then
                            lLap.DegradeBestToMaxLevel(Enums.eBestType.car)
                        End If
                    Next
                End If
            ' A car best in another category leaves this car unchanged, because the outer If has
            ' no Else.
            Case Enums.eBestType.car
                'If it is an equal car, then lets degrade the drivers
                If (anEqualCategory) Then
                    If (anEqualCar) Then
                        DegradeAllBests_Inner(Enums.eBestType.driver, anEqualCategory, anEqualCar, aDriverID, anItem, aLapID, aStintID)
                    Else
                        For Each lLap In anItem.DrawableElements
                            'If the LapIDs are different, then degrade the lap to the driver level
                            If (lLap.ID <> aLapID) Then
                                ' Another car in the same category keeps only driver-level bests
                                ' and below.
                                lLap.DegradeBestToMaxLevel(Enums.eBestType.driver)
                            End If
                        Next
                    End If
                End If
            Case Enums.eBestType.driver
                'First of all, the car must be equal
                If (anEqualCar) Then
                    For Each lLap In anItem.DrawableElements
                        ' In the same car the new lap's driver keeps driver level, so for each of
                        ' that driver's other laps the stint-level pass runs over the whole car
                        ' again; that pass changes nothing for other drivers after the first run.
                        If (aDriverID = lLap.DriverID) Then
                            If (lLap.ID <> aLapID) Then
                                'Same driver (NOT THE SAME LapID), degrade at the stint level
                                DegradeAllBests_Inner(Enums.eBestType.stint, anEqualCategory, anEqualCar, aDriverID, anItem, aLapID, aStintID)
                            End If
                        Else
                            If (lLap.ID <> aLapID) Then
                                'Other driver's laps are degraded to the stint level
                                lLap.DegradeBestToMaxLevel(Enums.eBestType.stint)
                            End If
                        End If
                    Next
                End If
            ' Stint level: in the same car, the same driver's laps in other stints drop to lap
            ' level and other drivers' laps drop to stint level.
            Case Enums.eBestType.stint
                'First of all, the car must be equal
                If (anEqualCar) Then
                    For Each lLap In anItem.DrawableElements
                        If (aDriverID = lLap.DriverID) Then
                            If (lLap.StintID <> aStintID) Then
                                'Laps of the same driver in other stints are degraded to the lap level
                                lLap.DegradeBestToMaxLevel(Enums.eBestType.lap)
                            ElseIf (lLap.ID <> aLapID) Then
                                ' Other laps in the same stint as the new lap go on to the
                                ' lap-level pass, which strips their best.
                                DegradeAllBests_Inner(Enums.eBestType.lap, anEqualCategory, anEqualCar, aDriverID, anItem, aLapID, aStintID)
                            End If
                        Else
                            If (lLap.ID <> aLapID) Then
                                'Other driver's laps are degraded to the stint level
                                lLap.DegradeBestToMaxLevel(Enums.eBestType.stint)
                            End If
                        End If
                    Next
                End If
            ' Lap level checks only the stint ID, not the driver, and clears the best from every
            ' other lap in that stint.
            Case Enums.eBestType.lap
                If (anEqualCar) Then
                    For Each lLap In anItem.DrawableElements
                        If (lLap.StintID = aStintID) Then
                            If (lLap.ID <> aLapID) Then
                                'Other laps of the same stint lose their best
                                lLap.DegradeBestToMaxLevel(Enums.eBestType.none)
                            End If
                        End If
                    Next
                End If
        End Select

    End Sub

    ''' <summary>
    ''' The base class updates its own state first, then each car gets the new time value.
    ''' </summary>
    Protected Overrides Sub HandleLapTimeInSecondsChanged()
        MyBase.HandleLapTimeInSecondsChanged()


        ' These handlers loop over ElementOwners, not the ElementOwners.OriginalList that the car,
        ' lap and best-lap handlers use.
        For Each lCar In ElementOwners
            lCar.UpdateLapTimeInSeconds(Me.TimeInSeconds)
        Next

    End Sub

    ''' <summary>
    ''' There is no early return, so every car with a matching CarID is updated. The refresh flag is
    ''' set even during bulk loading.
    ''' </summary>
    Private Sub HandleKilowattUIUpdateMessage(aMessage As KilowattUIUpdateMessage)
        For Each lCar In ElementOwners
            If (lCar.CarID = aMessage.ItemID) Then
                lCar.HandleKiloWattMessage(aMessage, Me.RaceVisualiserOptions, GetYCoordinateOfElementOwner(lCar))

                'Refresh
                SetRefreshFlag()
            End If
        Next
    End Sub
    Private Sub HandleLapNumericTagUIUpdateMessage(aMessage As LapNumericTagUIUpdateMessage)
        For Each lCar In ElementOwners
            'Need to handle AMTime here
            If ((lCar.CarID = aMessage.ItemID) OrElse (aMessage.ItemID.Equals("AMTime"))) Then
                lCar.HandleLapNumericTagUIUpdateMessage(aMessage, Me.RaceVisualiserOptions, GetYCoordinateOfElementOwner(lCar))
            End If
        Next
    End Sub
    ''' <summary>
    ''' User options are sent to every car with no ID check and no refresh flag.
    ''' </summary>
    Private Sub HandleUserOptionsUIUpdateMessage(ByVal aMessage As UserOptionsUIUpdateMessage)
        For Each lCar In ElementOwners
            lCar.HandleUserOptionsUIUpdateMessage(aMessage)
        Next
    End Sub

    Private Sub HandleDriverOptionsUIUpdateMessage(ByVal aMessage As DriverOptionsUIUpdateMessage)
        ' A message carrying this fixed marker report name is ignored.
        If aMessage.ReportName = "%^&*&^%" Then
            Return
        End If

        ' Only the first car with a matching CarID receives the driver options.
        For Each lCar In ElementOwners
            If (lCar.CarID = aMessage.ItemID) Then
                lCar.HandleDriverOptionsUIUpdateMessage(aMessage)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' As with kilowatt messages, every matching car is updated and a refresh is flagged whatever
    ''' the bulk state.
    ''' </summary>
    Private Sub HandlePitStopUIUpdateMessage(ByVal aMessage As PitstopUIUpdateMessage)
        'Car timing
        For Each lCar In ElementOwners
            If (lCar.CarID = aMessage.ItemID) Then
                lCar.HandlePitStopMessage(aMessage, Me.RaceVisualiserOptions, GetYCoordinateOfElementOwner(lCar))

                'Refresh
                SetRefreshFlag()
            End If
        Next

    End Sub

    ''' <summary>
    ''' The base class sees every message first. This dispatch then relies on implicit narrowing
    ''' from IUIUpdateMessage to each handler's concrete type, with the TypeOf test before each call
    ''' ensuring it matches.
    ''' </summary>
    Protected Overrides Sub ProcessMessage(ByVal anUpdateMessage As IUIUpdateMessage, ByVal isBulk As Boolean)
        MyBase.ProcessMessage(anUpdateMessage, isBulk)

        ' Only car, lap and best-lap handling takes the bulk flag; the other message types flag a
        ' refresh themselves or not at all.
        If (TypeOf anUpdateMessage Is CarUIUpdateMessage) Then
            HandleCarUIUpdateMessage(anUpdateMessage, Not isBulk)
        ElseIf (TypeOf anUpdateMessage Is LapUIUpdateMessage) Then
            HandleLapUIUpdateMessage(anUpdateMessage, Not isBulk)
        ElseIf (TypeOf anUpdateMessage Is BestLapUIUpdateMessage) Then
            HandleBestLapUIUpdateMessages(anUpdateMessage, Not isBulk)
        ElseIf (TypeOf anUpdateMessage Is PitstopUIUpdateMessage) Then
            HandlePitStopUIUpdateMessage(anUpdateMessage)
        ElseIf (TypeOf anUpdateMessage Is KilowattUIUpdateMessage) Then
            HandleKilowattUIUpdateMessage(anUpdateMessage)
        ElseIf (TypeOf anUpdateMessage Is LapNumericTagUIUpdateMessage) Then
            HandleLapNumericTagUIUpdateMessage(anUpdateMessage)
        ElseIf (TypeOf anUpdateMessage Is DriverOptionsUIUpdateMessage) Then
            HandleDriverOptionsUIUpdateMessage(anUpdateMessage)
        ElseIf (TypeOf anUpdateMessage Is UserOptionsUIUpdateMessage) Then
            HandleUserOptionsUIUpdateMessage(anUpdateMessage)
        End If

    End Sub

#End Region

End Class
