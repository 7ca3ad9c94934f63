' Displays connection health on a worksheet: the software state, the seconds since the last
' car-on-track data, and the time-of-day skew measured from a datum the user can set. The update
' framework passes status messages to ReceiveUIUpdateMessage, which forwards software state to
' ConnectionStatus1. It also calls PaintControl with session status, which refreshes the labels
' and stores the raw skew. The ribbon's Set TOD Datum button copies that stored raw skew into the
' datum, so later readings show as offsets from it. Each adjusted reading feeds a one-minute
' aggregation that logs average, max and min, and that aggregation restarts whenever the datum
' changes.
Imports System.Xml
Imports DevComponents.DotNetBar
Imports BeldeVel.Core.Logging
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Workbook

Public Class ConnectionStatusWorksheet
    Implements IWorksheetControlInternal
    Implements IUIUpdateControl

    Private Shared ReadOnly logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)
    Private _id As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Subtracted from every raw skew in PaintControl. It is zero until the button is pressed, so
    ''' until then the adjusted skew equals the raw skew.
    ''' </summary>
    Private _todSkewDatum As Double = 0.0
    ''' <summary>
    ''' Double.MaxValue means no reading has arrived yet, and SetTodDatum_Click ignores clicks while
    ''' it holds. The first PaintControl replaces it with a real value.
    ''' </summary>
    Private _lastRawTodSkew As Double = Double.MaxValue
    Dim _ribbonBar() As RibbonBar

    ' Aggregation for adjusted TOD skew logging
    Dim _adjustedSkewLogPeriodStart As DateTime = DateTime.MinValue
    Dim _adjustedSkewLogSum As Double = 0.0
    ''' <summary>
    ''' Max starts at the most negative double and Min at the largest, so the first reading of a
    ''' period replaces both.
    ''' </summary>
    Dim _adjustedSkewLogMax As Double = Double.MinValue
    Dim _adjustedSkewLogMin As Double = Double.MaxValue
    Dim _adjustedSkewLogCount As Integer = 0

    Public Sub New()
        InitializeComponent()
        Me.Dock = DockStyle.Fill
        Name = "Connection Status"
        ' Built once per instance; GetRibbonBar hands out this same array on every call.
        InitializeRibbonBar()
    End Sub

#Region "IWorksheetControl Implementations"

    Public Property WorksheetName() As String Implements IWorksheetControlInternal.WorksheetName
        Set(value As String)
            MyBase.Name = value
            ' The name is set before the event is raised, so handlers that read WorksheetName see
            ' the new value.
            RaiseEvent WorksheetNameChanged(Me, value)
        End Set
        Get
            Return MyBase.Name
        End Get
    End Property

    Public ReadOnly Property RenameAllowed() As Boolean Implements IWorksheetControlInternal.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanBeSavedInLayout() As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    Private Sub InitializeRibbonBar()
        ' Define Ribbon Bars
        Dim editRB As RibbonBar
        Dim bi As ButtonItem
        Dim ic As ItemContainer
        editRB = New RibbonBar()
        editRB.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        editRB.Text = "Display Configuration"
        ic = New ItemContainer()
        ic.LayoutOrientation = eOrientation.Vertical
        bi = New ButtonItem("SetTodDatum", "Set TOD Datum")
        AddHandler bi.Click, AddressOf SetTodDatum_Click
        ic.SubItems.Add(bi)
        editRB.Items.Add(ic)
        ' The array holds just this one bar, with the single datum button.
        _ribbonBar = New RibbonBar() {editRB}
    End Sub

    Private Sub SetTodDatum_Click(sender As Object, e As EventArgs)
        ' Example: the last paint stored a raw skew of 2.5 s, and a click makes 2.5 the datum. A
        ' following paint with raw 2.6 then shows "TOD skew: 0.100 s".
        If _lastRawTodSkew <> Double.MaxValue Then
            _todSkewDatum = _lastRawTodSkew
            ' Reset aggregation so we start logging cleanly after datum change
            ResetAdjustedSkewLogAggregation()
        End If
    End Sub

    ''' <summary>
    ''' Accumulates adjusted skew values and logs min/max/avg once per minute.
    ''' </summary>
    ''' <param name="adjustedSkew">Adjusted TOD skew in seconds.</param>
    Private Sub LogAdjustedSkew(adjustedSkew As Double)
        Dim now As DateTime = DateTime.Now

        ' Initialize period start on first call
        If _adjustedSkewLogPeriodStart = DateTime.MinValue Then
            _adjustedSkewLogPeriodStart = now
        End If

        ' The period check runs before the new value is added. Example: the period starts 10:00:00
        ' and a call comes at 10:01:02. The earlier readings are logged, the period restarts at
        ' 10:01:02, and this value becomes its first sample.
        If (now - _adjustedSkewLogPeriodStart).TotalMinutes >= 1.0 Then
            ' Emit aggregated log
            If _adjustedSkewLogCount > 0 Then
                ' The count guard prevents a division by zero. The count is zero when a full
                ' minute passes after a reset with no reading added.
                Dim avgValue As Double = _adjustedSkewLogSum / _adjustedSkewLogCount
                logger.DebugExt("{ABC33EEE-2314-4C17-90D1-FA2DC8AB40B0}", "Adjusted TOD skew over last minute - Avg: " & avgValue.ToString("F3") & "s, Max: " & _adjustedSkewLogMax.ToString("F3") & "s, Min: " & _adjustedSkewLogMin.ToString("F3") & "s")
            End If

            ' Reset aggregation
            ResetAdjustedSkewLogAggregation(now)
        End If

        ' Accumulate value for current period
        _adjustedSkewLogSum += adjustedSkew
        _adjustedSkewLogCount += 1
        If adjustedSkew > _adjustedSkewLogMax Then
            _adjustedSkewLogMax = adjustedSkew
        End If
        If adjustedSkew < _adjustedSkewLogMin Then
            _adjustedSkewLogMin = adjustedSkew
        End If
    End Sub

    ''' <summary>
    ''' Resets adjusted skew aggregation for the next logging period.
    ''' </summary>
    ''' <param name="aPeriodStart">Optional start timestamp for the new period.</param>
    Private Sub ResetAdjustedSkewLogAggregation(Optional aPeriodStart As DateTime = Nothing)
        ' An omitted DateTime argument is DateTime.MinValue, so the no-argument call from
        ' SetTodDatum_Click starts the new period at the current time.
        _adjustedSkewLogPeriodStart = If(aPeriodStart = DateTime.MinValue, DateTime.Now, aPeriodStart)
        _adjustedSkewLogSum = 0.0
        _adjustedSkewLogMax = Double.MinValue
        _adjustedSkewLogMin = Double.MaxValue
        _adjustedSkewLogCount = 0
    End Sub

    ''' <summary>
    ''' A single Guid is created per instance and serves as the ID for both interfaces.
    ''' </summary>
    ReadOnly Property ControlID As Guid Implements IWorksheetControl.ControlID, IUIUpdateControl.ControlID
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' Always reports False; assigned values are discarded.
    ''' </summary>
    Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements IWorksheetControl.WorksheetIcon
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property WorksheetControl() As Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Returns True, reporting to the framework that this control runs on the UI thread.
    ''' </summary>
    ReadOnly Property RunsInUIThread() As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    ReadOnly Property UseBulkInitialization() As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    ReadOnly Property RequiresPaint() As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A plain auto-property; nothing in this class reads or changes it.
    ''' </summary>
    Property ReinitializationFlag() As Boolean = False Implements IUIUpdateControl.ReinitializationFlag

    ''' <summary>
    ''' Nothing is restored or saved, so a recreated worksheet starts with a zero datum and no
    ''' stored reading.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements IWorksheetControl.LoadFromXML

    End Sub

    Public Sub SaveToXML(parentXMLElement As XmlElement) Implements IWorksheetControl.SaveToXML

    End Sub

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged


    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet
    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl
        Return Nothing
    End Function

    Public Function CloseWorksheet() As Boolean Implements IWorksheetControlInternal.CloseWorksheet
        Return True
    End Function

    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function

    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        Return Nothing
    End Function

    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing; the ribbon is supplied only through GetRibbonBar.
    ''' </summary>
    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars
        Return Nothing
    End Function

    Public Function GetRibbonBar() As RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar
        Return _ribbonBar
    End Function


    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        ' Message types other than SoftwareStatusUIUpdateMessage are ignored.
        If TypeOf anUpdateMessage Is SoftwareStatusUIUpdateMessage Then
            Dim aSoftwareUpdateMessage As SoftwareStatusUIUpdateMessage = DirectCast(anUpdateMessage, SoftwareStatusUIUpdateMessage)
            ConnectionStatus1.UpdateSoftwareState(aSoftwareUpdateMessage.SoftwareState, aSoftwareUpdateMessage.SoftwareStatus)
        End If
    End Sub

    ''' <summary>
    ''' The update framework's paint pulse: the seconds since the last car-on-track message and the
    ''' feed's time-of-day skew less the datum go to the labels; the adjusted skew is logged.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
        lbl_LastCarOnTrackMessage.Text = "Last data: " & aSessionUIUpdateMessage.SecondsSinceLastCarOnTrackMessage.ToString("0.0") & " s"
        ' The raw value is stored before the datum is subtracted, so a later datum click captures
        ' the feed's own skew, not the displayed offset.
        _lastRawTodSkew = aSessionUIUpdateMessage.TimeOfDaySkewSeconds
        Dim lAdjustedSkew As Double = _lastRawTodSkew - _todSkewDatum
        lbl_TodSkew.Text = "TOD skew: " & lAdjustedSkew.ToString("0.000") & " s"
        ' Called on every paint, but LogAdjustedSkew writes at most one summary line per elapsed
        ' minute.
        LogAdjustedSkew(lAdjustedSkew)
    End Sub

    ''' <summary>
    ''' Returns Nothing; this control sends no messages to others.
    ''' </summary>
    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

#End Region

End Class
