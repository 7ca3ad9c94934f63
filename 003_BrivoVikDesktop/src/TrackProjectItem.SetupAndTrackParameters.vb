' Track-setup worksheet control that lets the user edit pit-stop, driving-time, pit-lane and
' lap-ratio options, ghost sectors and the track contour, keeping them in step with its text boxes
' and check boxes through WinForms data binding. Each option setter stores a value only when it
' changes and raises PropertyChanged so bound controls refresh. It then raises
' TrackOptionsUIMessageBroadcastRequired with a fresh TrackOptionsUIUpdateMessage built from all
' current options. Ghost sectors live in a BindingList shown in a grid; the add button validates
' the inputs, and the list's ListChanged handler turns each addition into a GhostSectorAdded
' event. The constructor wires up the bindings and handlers, Initialize can later replace the time
' lines offered in the sector combo boxes, and incoming track-path messages update the stored
' contour file name.
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.SuperGrid
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.WinForms
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Extensions
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Workbook
Imports NLog
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Partial Public Class TrackProjectItem
    Inherits System.Windows.Forms.UserControl
    Implements WinFormsControls.Workbook.IWorksheetControlInternal
    Implements IProjectObject
    Implements INotifyPropertyChanged

    Private ReadOnly logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    Private _ListOfGhostSectors As New BindingList(Of GhostSectorDescription)
    Public Property ListOfGhostSectors As BindingList(Of GhostSectorDescription)
        Get
            Return _ListOfGhostSectors
        End Get
        Set(value As BindingList(Of GhostSectorDescription))
            If Object.Equals(_ListOfGhostSectors, value) Then Exit Property
            ' Unsubscribing from the outgoing list stops its later additions from raising
            ' GhostSectorAdded, while the incoming list gets the handler and becomes the grid
            ' source. Assigning the same instance again exits above and changes nothing.
            If _ListOfGhostSectors IsNot Nothing Then RemoveHandler _ListOfGhostSectors.ListChanged, AddressOf HandleGhostSectorListChanged
            _ListOfGhostSectors = value
            If _ListOfGhostSectors IsNot Nothing Then AddHandler _ListOfGhostSectors.ListChanged, AddressOf HandleGhostSectorListChanged
            Me.dgv_ListOfGhostSectors.DataSource = _ListOfGhostSectors
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ListOfGhostSectors"))
        End Set
    End Property

    Private _ListOfPitTimeThresholds As New BindingList(Of PitThresholdItemDescription)
    Public Property ListOfPitTimeThresholds As BindingList(Of PitThresholdItemDescription)
        Get
            Return _ListOfPitTimeThresholds
        End Get
        Set(value As BindingList(Of PitThresholdItemDescription))
            If Object.Equals(_ListOfPitTimeThresholds, value) Then Exit Property
            _ListOfPitTimeThresholds = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ListOfPitTimeThresholds"))
        End Set
    End Property

    Private myStrategyParametersUpdateEnabled As Boolean = True

    ''' <summary>
    ''' Builds the child editors, sets up all data bindings and event hooks, and fills the start and
    ''' end time-line combo boxes. aListOfTimeLines must not be Nothing, because ToList is called on
    ''' it; isPluginParameter is stored and decides which inputs remain editable.
    ''' </summary>
    Public Sub New(aListOfTimeLines As List(Of String), Optional isPluginParameter As Boolean = False)
        InitializeComponent()

        myIsPluginParameter = isPluginParameter

        ' The strategy editor gets a back reference to this control before it is docked into the
        ' strategy group box.
        ManualValuesForStrategyPrediction1 = New ManualValuesForStrategyPrediction()
        ManualValuesForStrategyPrediction1.TrackProjectItem = Me

        ManualValuesForStrategyPrediction1.Dock = DockStyle.Fill
        grp_StrategyParameters.Controls.Add(ManualValuesForStrategyPrediction1)
        CustomGhostsEntryForm = New CustomGhostsEntryControl
        GroupPanelGhosts.Controls.Add(CustomGhostsEntryForm)

        TechnicalPitStopsEntryForm = New TechnicalPitStopsEntryControl
        GroupPanelTechnicalPitStops.Controls.Add(TechnicalPitStopsEntryForm)

        TableLayoutPanel1.RowStyles(3).Height = 800

        ' Add any initialization after the InitializeComponent() call.

        Dock = DockStyle.Fill


        ' The formatted binding (True) converts between the text and the Double property.
        ' OnValidation writes back only when the text box validates, for example on leaving it, so
        ' text that is still being typed never reaches the setter or its broadcast.
        tb_FuelOnlyCutoffTime.DataBindings.Add(
                New System.Windows.Forms.Binding("Text", Me, "TyreChangePitTimeThreshold",
                                                 True, DataSourceUpdateMode.OnValidation))

        ' The cutoff text box and its label take their Enabled state from the check box. The check
        ' box is in turn bound to TyreChangePitTimeThresholdEnabled, so toggling it greys out the
        ' input and also triggers a broadcast through that property's setter.
        tb_FuelOnlyCutoffTime.DataBindings.Add(
                New System.Windows.Forms.Binding("Enabled", chb_FuelOnlyCutoffTimeEnabled,
                                                 "Checked",
                                                 True, DataSourceUpdateMode.OnPropertyChanged))
        lbl_FuelOnlyCutoffTime.DataBindings.Add(
                New System.Windows.Forms.Binding("Enabled", chb_FuelOnlyCutoffTimeEnabled, "Checked",
                                                 True, DataSourceUpdateMode.OnPropertyChanged))
        chb_FuelOnlyCutoffTimeEnabled.DataBindings.Add(
                New System.Windows.Forms.Binding("Checked", Me, "TyreChangePitTimeThresholdEnabled",
                                                 True, DataSourceUpdateMode.OnPropertyChanged))
        chb_PitstopDetection.DataBindings.Add(
                New System.Windows.Forms.Binding("Checked", Me, "PitStopThresholdTimesEnabled",
                                                 True, DataSourceUpdateMode.OnPropertyChanged))


        ' Both driving-time limits use OnValidation like the cutoff field, so each committed edit
        ' reaches its setter once rather than on every keystroke.
        tb_TotalDrivingTime.DataBindings.Add(
                        New System.Windows.Forms.Binding("Text", Me, "MaxTotalDrivingTime",
                                                         True, DataSourceUpdateMode.OnValidation))
        tb_ContinuousDrivingTime.DataBindings.Add(
                        New System.Windows.Forms.Binding("Text", Me, "MaxContinuousDrivingTime",
                                                         True, DataSourceUpdateMode.OnValidation))


        TableLayoutPanel1.RowStyles(2).Height = 0
        TableLayoutPanel1.RowStyles(5).Height = 0

        ' Pit-lane values use OnPropertyChanged, so each text change that parses is pushed into
        ' the property at once and broadcast through its setter, unlike the OnValidation fields
        ' above.
        tb_PitLaneDriveThroughTimeLoss.DataBindings.Add(
                        New System.Windows.Forms.Binding("Text", Me, "PitLaneDriveThroughTimeLoss",
                                                         True, DataSourceUpdateMode.OnPropertyChanged))

        tb_PitLaneTime.DataBindings.Add(
                        New System.Windows.Forms.Binding("Text", Me, "PitLaneTime",
                                                         True, DataSourceUpdateMode.OnPropertyChanged))


        ' For plugin parameters these three inputs are locked against user edits. Their bindings
        ' remain in place, so values set in code still show up in the boxes.
        If isPluginParameter Then
            tb_PitLaneTime.Enabled = False
            tb_InLapRatio.Enabled = False
            tb_OutLapRatio.Enabled = False
        End If


        ' Edits made in the three child editors are routed back to this control's handlers so they
        ' take part in its change handling.
        AddHandler ManualValuesForStrategyPrediction1.ManualStrategyParametersChanged, AddressOf HandleParameterCollectionChanged
        AddHandler CustomGhostsEntryForm.CustomGhostsChanged, AddressOf HandleCustomGhostChanged
        AddHandler TechnicalPitStopsEntryForm.TechnicalPitStopsChanged, AddressOf HandleTechnicalPitStopsChanged
        Me.dgv_ListOfGhostSectors.DataSource = ListOfGhostSectors
        Me.dgv_PitTimeThreshold.DataSource = ListOfPitTimeThresholds
        Me.myListOfTimeLines = aListOfTimeLines
        ' Each combo box gets its own copy from ToList. WinForms keeps one shared selection
        ' position per data source, so sharing a single list would make choosing a start line also
        ' move the end line.
        Me.cmb_EndTimeLine.DataSource = myListOfTimeLines.ToList
        Me.cmb_StartTimeLine.DataSource = myListOfTimeLines.ToList

        chb_PitNotAtStartFinish.DataBindings.Add("Checked", Me, "PitlaneNotAtStartFinish", True, DataSourceUpdateMode.OnPropertyChanged)

        chb_AllowFirstLapAsBest.DataBindings.Add("Checked", Me, "AllowFirstLapAsBest", True, DataSourceUpdateMode.OnPropertyChanged)

        chb_UseDefaultMapAverageForExtrapolation.DataBindings.Add("Checked", Me, "UseDefaultMapAverageForExtrapolation", True, DataSourceUpdateMode.OnPropertyChanged)

        ' The lap ratios bind with OnValidation, so a ratio is committed and broadcast only when
        ' its text box validates.
        tb_InLapRatio.DataBindings.Add("Text", Me, "InLapRatio", True, DataSourceUpdateMode.OnValidation)
        tb_OutLapRatio.DataBindings.Add("Text", Me, "OutLapRatio", True, DataSourceUpdateMode.OnValidation)

        ' The initial list comes from the field initializer, which bypasses the ListOfGhostSectors
        ' setter, so its ListChanged handler has to be attached here by hand.
        AddHandler ListOfGhostSectors.ListChanged, AddressOf HandleGhostSectorListChanged

        RegisterTrackContourSelectionTree(tre_TrackSelection)

    End Sub

    ''' <summary>
    ''' Only additions are forwarded; removals, edits and resets raise nothing here. e.NewIndex
    ''' points at the new item, so after Add on a list holding two sectors, the item at index 2 is
    ''' passed on with GhostSectorAdded.
    ''' </summary>
    Private Sub HandleGhostSectorListChanged(sender As Object, e As ListChangedEventArgs)
        Select Case e.ListChangedType
            Case ListChangedType.ItemAdded
                RaiseEvent GhostSectorAdded(ListOfGhostSectors(e.NewIndex))
        End Select
    End Sub


    ''' <summary>
    ''' Replaces the time-line source after construction. Unlike the constructor, it also fills the
    ''' reconstruction sector combo box, again giving each combo box its own copy, and a Nothing
    ''' argument fails at ToList.
    ''' </summary>
    Public Sub Initialize(aListOfTimeLines As List(Of String))

        myListOfTimeLines = aListOfTimeLines
        Me.cmb_EndTimeLine.DataSource = myListOfTimeLines.ToList
        Me.cmb_StartTimeLine.DataSource = myListOfTimeLines.ToList
        Me.cmb_ReconstructionSector.DataSource = myListOfTimeLines.ToList
    End Sub


    ''' <summary>
    ''' Shadows the control's Name, so renaming through IProjectObject raises WorksheetNameChanged
    ''' and PropertyChanged for both WorksheetName and Name. Setting the current name again raises
    ''' nothing.
    ''' </summary>
    Public Shadows Property Name As String Implements IProjectObject.Name
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            If Not String.Equals(Name, value, StringComparison.Ordinal) Then
                If (value <> MyBase.Name) Then
                    MyBase.Name = value
                    RaiseEvent WorksheetNameChanged(Me, value)
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WorksheetName"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Folds the enabled flag and the threshold into one number. Enabled with a threshold of 25
    ''' returns 25; disabled returns Double.MaxValue, a cutoff that no finite time can exceed.
    ''' </summary>
    Private Function GetFuelOnlyCutoffTime() As Double

        If TyreChangePitTimeThresholdEnabled Then
            Return TyreChangePitTimeThreshold
        End If
        Return System.Double.MaxValue
    End Function

    ''' <summary>
    ''' This option property and the ones below follow the same pattern: an unchanged value exits
    ''' early, otherwise the field is stored, PropertyChanged is raised for the bindings, and the
    ''' full option set is broadcast. A binding that writes back an unchanged value therefore causes
    ''' no events.
    ''' </summary>
    Public Property TyreChangePitTimeThreshold() As Double
        Get
            Return myTyreChangePitTimeThreshold
        End Get
        Set(ByVal Value As Double)
            If myTyreChangePitTimeThreshold = Value Then Exit Property
            myTyreChangePitTimeThreshold = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TyreChangePitTimeThreshold"))
            DispatchTrackOptionsUIUpdateMessage()
        End Set
    End Property

    Public Property TyreChangePitTimeThresholdEnabled As Boolean
        Get
            Return myTyreChangePitTimeThresholdEnabled
        End Get
        Set(value As Boolean)
            If value <> myTyreChangePitTimeThresholdEnabled Then
                myTyreChangePitTimeThresholdEnabled = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TyreChangePitTimeThresholdEnabled"))
                DispatchTrackOptionsUIUpdateMessage()
            End If

        End Set

    End Property

    Public Property MaxTotalDrivingTime() As Double
        Get
            Return myMaxTotalDrivingTime
        End Get
        Set(ByVal Value As Double)
            If myMaxTotalDrivingTime = Value Then Exit Property
            myMaxTotalDrivingTime = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MaxTotalDrivingTime"))
            DispatchTrackOptionsUIUpdateMessage()
        End Set
    End Property

    Public Property MaxContinuousDrivingTime() As Double
        Get
            Return myMaxContinuousDrivingTime
        End Get
        Set(ByVal Value As Double)
            If myMaxContinuousDrivingTime = Value Then Exit Property
            myMaxContinuousDrivingTime = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MaxContinuousDrivingTime"))
            DispatchTrackOptionsUIUpdateMessage()

        End Set
    End Property



    ''' <summary>
    ''' Builds the broadcast through GetTrackOptionsUIUpdateMessage, so listeners receive every
    ''' option in one snapshot rather than only the one that changed.
    ''' </summary>
    Private Sub DispatchTrackOptionsUIUpdateMessage()
        RaiseEvent TrackOptionsUIMessageBroadcastRequired(Me, GetTrackOptionsUIUpdateMessage(Guid.Empty, Guid.Empty))
    End Sub

    ''' <summary>
    ''' Packs the current options into one message in the constructor's parameter order. The
    ''' fuel-only cutoff goes through GetFuelOnlyCutoffTime, so a disabled threshold arrives as
    ''' Double.MaxValue while the enabled flag is sent alongside it.
    ''' </summary>
    Public Function GetTrackOptionsUIUpdateMessage(aSenderID As Guid, aTargetcontrolID As Guid) As TrackOptionsUIUpdateMessage
        Return New TrackOptionsUIUpdateMessage(aSenderID, aTargetcontrolID,
                                               GetFuelOnlyCutoffTime(),
                                               TyreChangePitTimeThresholdEnabled,
                                               GetListOfPitThresholdItems,
                                               myMaxTotalDrivingTime,
                                               myMaxContinuousDrivingTime,
                                               myPitLaneDriveThroughTimeLoss,
                                               myPitLaneTime,
                                               myPitlaneNotAtStartFinish,
                                               myAllowFirstLapAsBest,
                                               myInLapRatio,
                                               myOutLapRatio,
                                               myUseDefaultMapAverageForExtrapolation,
                                               myIsPluginParameter)
    End Function

    Public Property PitLaneDriveThroughTimeLoss() As Double
        Get
            Return myPitLaneDriveThroughTimeLoss
        End Get
        Set(ByVal Value As Double)
            If myPitLaneDriveThroughTimeLoss = Value Then Exit Property
            myPitLaneDriveThroughTimeLoss = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PitLaneDriveThroughTimeLoss"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PitLaneDriveThroughTimeLoss"))
            DispatchTrackOptionsUIUpdateMessage()

        End Set
    End Property

    Public Property PitLaneTime() As Double
        Get
            Return myPitLaneTime
        End Get
        Set(ByVal Value As Double)
            If myPitLaneTime = Value Then Exit Property
            myPitLaneTime = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PitLaneTime"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PitLaneTime"))
            DispatchTrackOptionsUIUpdateMessage()
            ' Pit-lane time also feeds the strategy-parameter path. After the broadcast, it calls
            ' the same handler that the strategy editor's ManualStrategyParametersChanged event is
            ' wired to.
            HandleParameterCollectionChanged(Me, GetParameterContainerChangedEventArgs)
        End Set
    End Property

    Public Property PitlaneNotAtStartFinish() As Boolean
        Get
            Return myPitlaneNotAtStartFinish
        End Get
        Set(ByVal Value As Boolean)
            If myPitlaneNotAtStartFinish = Value Then Exit Property
            myPitlaneNotAtStartFinish = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PitlaneNotAtStartFinish"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PitlaneNotAtStartFinish"))

            DispatchTrackOptionsUIUpdateMessage()
        End Set
    End Property

    Public Property AllowFirstLapAsBest() As Boolean
        Get
            Return myAllowFirstLapAsBest
        End Get
        Set(ByVal Value As Boolean)
            If myAllowFirstLapAsBest = Value Then Exit Property
            myAllowFirstLapAsBest = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AllowFirstLapAsBest"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AllowFirstLapAsBest"))
            DispatchTrackOptionsUIUpdateMessage()
        End Set
    End Property



    Public Property InLapRatio() As Double
        Get
            Return myInLapRatio
        End Get
        Set(ByVal Value As Double)
            If myInLapRatio = Value Then Exit Property
            myInLapRatio = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("InLapRatio"))
            Me.DispatchTrackOptionsUIUpdateMessage()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("InLapRatio"))
        End Set
    End Property

    Public Property OutLapRatio() As Double
        Get
            Return myOutLapRatio
        End Get
        Set(ByVal Value As Double)
            If myOutLapRatio = Value Then Exit Property
            myOutLapRatio = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OutLapRatio"))
            Me.DispatchTrackOptionsUIUpdateMessage()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OutLapRatio"))
        End Set
    End Property

    Public Property UseDefaultMapAverageForExtrapolation() As Boolean
        Get
            Return myUseDefaultMapAverageForExtrapolation
        End Get
        Set(ByVal Value As Boolean)
            If myUseDefaultMapAverageForExtrapolation = Value Then Exit Property
            myUseDefaultMapAverageForExtrapolation = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UseDefaultMapAverageForExtrapolation"))
            Me.DispatchTrackOptionsUIUpdateMessage()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UseDefaultMapAverageForExtrapolation"))
        End Set
    End Property

    ''' <summary>
    ''' Adds a ghost sector only when the name is non-empty, no existing sector already uses it, and
    ''' both start and end time lines are chosen; the reconstruction sector may stay blank. For
    ''' example, with sector S1 already listed, entering S1 shows the uniqueness message and adds
    ''' nothing.
    ''' </summary>
    Private Sub btn_AddGhostSector_Click(sender As System.Object, e As System.EventArgs) Handles btn_AddGhostSector.Click

        Dim newItemName As String = Me.tb_NewGhostSectorName.Text

        If newItemName.Length < 1 Then
            MessageBox.Show("Sector needs to have a name")
            Exit Sub

        End If
        For Each item As GhostSectorDescription In ListOfGhostSectors
            If item.GhostSectorName = newItemName Then
                MessageBox.Show("Sector needs to have a unique name")
                Exit Sub
            End If

        Next

        If Me.cmb_EndTimeLine.Text = "" Or Me.cmb_StartTimeLine.Text = "" Then
            MessageBox.Show("You need to select two time lines")
            Exit Sub
        End If
        ' Adding to the BindingList raises ListChanged synchronously, so
        ' HandleGhostSectorListChanged raises GhostSectorAdded before the input fields below are
        ' cleared.
        ListOfGhostSectors.Add(New GhostSectorDescription(newItemName, Me.cmb_StartTimeLine.Text, Me.cmb_EndTimeLine.Text, Me.cmb_ReconstructionSector.Text))
        tb_NewGhostSectorName.Text = ""
        Me.cmb_StartTimeLine.Text = ""
        Me.cmb_EndTimeLine.Text = ""
        cmb_ReconstructionSector.Text = ""
    End Sub


    ''' <summary>
    ''' Takes a track-path message and ignores Nothing.
    ''' </summary>
    Public Sub SetTrackProfile(parameters As TrackPathUIUpdateMessage)

        If parameters Is Nothing Then
            Exit Sub
        End If

        If parameters.IsPluginParameter = myIsPluginParameter Then
            Return
        End If

        Dim aPath = parameters.Path
        ' The contour is reloaded and TrackContourChanged is raised only when the path differs
        ' from the stored file name, so receiving the same path twice does nothing the second
        ' time.
        If myTrackContourFileName <> aPath Then
            myTrackContourFileName = aPath
            UpdateSelectedTrackContour()
            RaiseEvent TrackContourChanged(Me)
        End If
    End Sub

End Class
