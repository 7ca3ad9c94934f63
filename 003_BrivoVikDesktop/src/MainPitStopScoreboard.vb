' Wraps a pit-stop scoreboard grid as a worksheet that can be docked, filtered, exported and saved
' as a project object. The constructor builds the inner scoreboard control and adds its grid to
' this control. It binds the ribbon check boxes two-way to the inner control's display properties
' and subscribes to the appearance view model's seconds toggle. Live data arrives through
' ReceiveUIUpdateMessage, which routes each message type to a matching handler on the inner
' control. Save and Load wrap the inner control's XML in a root "Scoreboard" element, and
' CloseWorksheet releases the inner control and the event subscription.
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Workbook
Imports BeldeVel.ProjectFramework.Definitions
Imports DevComponents.DotNetBar

Public Class MainPitStopScoreboard
    Implements IWorksheetControlInternal
    Implements IUIUpdateControl
    Implements IFilterableControl
    Implements IReportJsonTableProvider
    Implements IProjectObject
    Implements IConfigurableScoreboardAppearance

    ''' <summary>
    ''' Inner control that owns the grid, its settings, filtering and XML; nearly every interface
    ''' member below delegates to it.
    ''' </summary>
    Private myScoreboardControl As MainPitStopScoreboardControl
    ''' <summary>
    ''' Calls back into Save for writing and into RaiseAddObjectToProjectEvent for project
    ''' registration. As a field initializer it exists before the constructor body runs.
    ''' </summary>
    Private mySaveSaveAsController As New SaveSaveAsController(AddressOf Save, AddressOf RaiseAddObjectToProjectEvent)
    Private myCsvExportController As CsvExportController
    ''' <summary>
    ''' Created once per instance. The same ID answers the UI-update, worksheet and appearance
    ''' interfaces and is attached to the request built in GetDatabaseRequests.
    ''' </summary>
    Dim myControlID As Guid = Guid.NewGuid
    Private _InMemoryId As Guid

    Public Sub New()

        ReinitializationFlag = False

        Me.InitializeComponent()

        Me.Dock = DockStyle.Fill
        ' This goes through the overloaded Name property below, so it raises the name-changed
        ' events. No handler can be attached yet while the constructor runs.
        Me.Name = "Pit Stop Scoreboard"


        myScoreboardControl = New MainPitStopScoreboardControl
        ' Needs myScoreboardControl to exist already. The DirectCast requires the grid to be a
        ' PitStopDGV, or construction fails with InvalidCastException. The name lambda is
        ' evaluated at export time, so a later rename is picked up.
        myCsvExportController = New CsvExportController(AddressOf myScoreboardControl.ExportScoreboardToCsv, AddressOf DirectCast(myScoreboardControl.ScoreboardDGV, PitStopDGV).ExportScoreboardToExcel, Function() Me.Name)

        Me.Controls.Add(myScoreboardControl.ScoreboardDGV)

        ' Each binding ties a check box's CheckedBindable to an inner-control property given by
        ' name. OnPropertyChanged pushes a click to the inner control at once, and a misspelled
        ' name only fails at runtime.
        Me.chb_CorrectForPitLaneTime.DataBindings.Add("CheckedBindable", myScoreboardControl, "CorrectTimesForDriveThroughTime", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.chb_UseReverseOrder.DataBindings.Add("CheckedBindable", myScoreboardControl, "UseReverseOrder", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.chb_SetPitstopUnderYellowBetweenBrackets.DataBindings.Add("CheckedBindable", myScoreboardControl, "PitstopUnderYellowBetweenBrackets", False, DataSourceUpdateMode.OnPropertyChanged)


        Me.chb_ShowInLapTime.DataBindings.Add("CheckedBindable", myScoreboardControl, "ShowInLapTime", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.chb_ShowLapNumber.DataBindings.Add("CheckedBindable", myScoreboardControl, "ShowLapNumber", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.chb_ShowOutLapTime.DataBindings.Add("CheckedBindable", myScoreboardControl, "ShowOutLapTime", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.chb_ShowPitInTime.DataBindings.Add("CheckedBindable", myScoreboardControl, "ShowPitInTime", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.chb_ShowStopTime.DataBindings.Add("CheckedBindable", myScoreboardControl, "ShowStopTime", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.chb_ShowDriverIn.DataBindings.Add("CheckedBindable", myScoreboardControl, "ShowDriverIn", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.chb_ShowDriverOut.DataBindings.Add("CheckedBindable", myScoreboardControl, "ShowDriverOut", False, DataSourceUpdateMode.OnPropertyChanged)
        ' Must be matched by the RemoveHandler in CloseWorksheet, or the view model keeps a
        ' reference to this worksheet after it closes.
        AddHandler ScoreboardAppearanceViewModel.ChangeLaptimeInSeconds, AddressOf HandleChangeLaptimeInSeconds
    End Sub

    ''' <summary>
    ''' The flag argument is not used; the inner control recomputes the displayed times from its own
    ''' state.
    ''' </summary>
    Public Sub HandleChangeLaptimeInSeconds(ByVal aLaptimeInSeconds As Boolean)
        myScoreboardControl.UpdateTimesInSecond()
    End Sub
#Region "IUIUpdateControl implementation"


    ReadOnly Property ControlID As Guid Implements UIUpdate.Interfaces.IUIUpdateControl.ControlID, IWorksheetControl.ControlID, IConfigurableScoreboardAppearance.ControlID
        Get
            Return myControlID
        End Get
    End Property

    Public Function GetDatabaseRequests() As UIUpdate.Implementations.DatabaseRequest() Implements UIUpdate.Interfaces.IUIUpdateControl.GetDatabaseRequests
        ' Builds a single GetEventTrack request with an empty parameter list, tagged with this
        ' control's ID.
        Dim aDBRequest As New UIUpdate.Implementations.DatabaseRequest(eDatabaseRequestType.GetEventTrack, (New List(Of String)()).ToArray, myControlID)
        Return (New List(Of UIUpdate.Implementations.DatabaseRequest)({aDBRequest}).ToArray)
    End Function

    ''' <summary>
    ''' Has no body; RequiresPaint returns False.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements UIUpdate.Interfaces.IUIUpdateControl.PaintControl
    End Sub

    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As UIUpdate.Interfaces.IUIUpdateMessage) Implements UIUpdate.Interfaces.IUIUpdateControl.ReceiveUIUpdateMessage
        ' Types are tested in order and the first match wins; a message of any other type is
        ' ignored.
        If TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            ' Live car updates pass True, while car updates inside a bulk message pass False (see
            ' the loop below).
            myScoreboardControl.HandleCarUIUpdateMessage(anUpdateMessage, True)
        ElseIf TypeOf (anUpdateMessage) Is PitstopUIUpdateMessage Then
            myScoreboardControl.HandlePitStopUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is InOutLapUIUpdateMessage Then
            myScoreboardControl.HandleInOutLapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is CategoryUIUpdateMessage Then
            myScoreboardControl.HandleCategoryUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is ResetUIUpdateMessage Then
            myScoreboardControl.HandleResetUIUpdateMessage()
        ElseIf TypeOf (anUpdateMessage) Is PositionUIUpdateMessage Then
            myScoreboardControl.HandlePositionUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is UserOptionsUIUpdateMessage Then
            myScoreboardControl.HandleUserOptionsUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is TrackOptionsUIUpdateMessage Then
            myScoreboardControl.HandleTrackOptionsUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is BulkRefreshDataUIUpdateMessage Then
            ' The grid's bulk flag stays set while the packed messages are applied. Every non-car
            ' item recurses through this method, and the filter is refreshed once after the loop
            ' instead of per item.
            myScoreboardControl.ScoreboardDGV.MyIsBulkImport = True
            For Each aBulkMessage As BaseUIUpdateMessage In DirectCast(anUpdateMessage, BulkRefreshDataUIUpdateMessage).ListOfUIUpdateMessages
                If TypeOf aBulkMessage Is CarUIUpdateMessage Then
                    myScoreboardControl.HandleCarUIUpdateMessage(aBulkMessage, False)
                Else
                    ReceiveUIUpdateMessage(aBulkMessage)
                End If
            Next
            myScoreboardControl.ScoreboardDGV.MyIsBulkImport = False
            RefreshFilter()
        End If
    End Sub


    ReadOnly Property RequiresPaint As Boolean Implements UIUpdate.Interfaces.IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True because the handlers touch WinForms controls, which must be updated on the UI thread.
    ''' </summary>
    ReadOnly Property RunsInUIThread As Boolean Implements UIUpdate.Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages

    End Function
#End Region
    ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout, IProjectObject.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    Public Function GetRibbonBar() As RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar, IProjectObject.GetRibbonBar
        ' The ribbon order is this worksheet's own bar, then the save bar, then the export bar.
        Return (New List(Of RibbonBar)({Me.rbn_1, mySaveSaveAsController.rbn_1, myCsvExportController.rbn_1})).ToArray
    End Function


    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl, IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function
    Public Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject, IProjectObject.IsAddedToProject
        Get
            ' The value comes from the save controller, which Save and Load feed with the file
            ' path; assignments through the setter are discarded.
            Return mySaveSaveAsController.IsAddedToProject
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControl.LoadFromXML, IProjectObject.LoadFromXML
        myScoreboardControl.LoadFromXML(parentXMLElement)
    End Sub

    ''' <summary>
    ''' Overloads shadows Control.Name, and one property serves four interface names. Both events
    ''' fire only when the value really changes, after the base name is updated, so handlers read
    ''' the new name.
    ''' </summary>
    Public Overloads Property Name() As String Implements IFilterableControl.Name, IProjectObject.Name, IWorksheetControlInternal.WorksheetName, IProjectObject.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            If value <> MyBase.Name Then
                MyBase.Name = value
                RaiseEvent WorksheetNameChanged(Me, value)
                RaiseEvent ObjectNameChanged(Me, value)
            End If
        End Set
    End Property

    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControl.SaveToXML, IProjectObject.SaveToXML
        myScoreboardControl.SaveToXML(parentXMLElement)
    End Sub

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        ' MemberwiseClone copies field references, so the clone shares the inner scoreboard
        ' control, both controllers and the control ID with the original.
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    ReadOnly Property FilterObject As FilterObject Implements IFilterableControl.FilterObject
        Get
            Return myScoreboardControl.FilterObject
        End Get
    End Property

    Public Sub RefreshFilter() Implements IFilterableControl.RefreshFilter
        myScoreboardControl.UpdateFilter()
    End Sub

    Public Function GetJSONTableItem() As JSONTableItem() Implements IReportJsonTableProvider.GetJSONTableItem
        ' The worksheet's current Name becomes the table's title.
        Dim aTableItem = myScoreboardControl.ScoreboardDGV.GetJSONTableItem(Name, False)
        Return (New List(Of JSONTableItem)({aTableItem})).ToArray
    End Function


#Region "IProjectObject implementation"
    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        ' Both the sender and the event arguments carry this instance, and the arguments also
        ' carry its current name.
        RaiseEvent AddObjectToProject(Me, New BeldeVel.ProjectFramework.Definitions.AddObjectToProjectEventArgs(Me, Me.Name))
    End Sub

    Public Event AddObjectToProject(sender As Object, e As AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID
        Get
            Return _InMemoryId
        End Get
        Set(value As Guid)
            _InMemoryId = value
        End Set
    End Property

    Public Function Load(filePath As String) As Boolean Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.Load
        ' The path is recorded before the file is read, so the controller holds it even if parsing
        ' throws. The method returns True whenever no exception escapes.
        mySaveSaveAsController.SetValues(filePath)
        Dim xmlDocument = New Xml.XmlDocument()
        xmlDocument.Load(filePath)
        ' Expects the root element written by Save. If it is missing, SelectSingleNode yields
        ' Nothing and LoadFromXML receives Nothing.
        LoadFromXML(DirectCast(xmlDocument.SelectSingleNode("Scoreboard"), Xml.XmlElement))
        Return True
    End Function


    Public Sub Save(ByVal filePath As String) Implements IProjectObject.Save
        mySaveSaveAsController.SetValues(filePath)
        ' CloseOutput makes disposing the writer at the end of the Using block also close the
        ' file; Indent makes the output readable.
        Dim aXmlWritersettings As New Xml.XmlWriterSettings() With {.Indent = True, .CloseOutput = True}
        Using xmlWriter As Xml.XmlWriter = Xml.XmlWriter.Create(filePath, aXmlWritersettings)
            Dim xmlDocument = New Xml.XmlDocument()
            ' This root name must match the one Load selects.
            Dim newElement = xmlDocument.CreateElement("Scoreboard")
            xmlDocument.AppendChild(newElement)
            SaveToXML(newElement)
            xmlDocument.WriteTo(xmlWriter)
        End Using
    End Sub


#End Region


    Public Function CloseWorksheet() As Boolean Implements IWorksheetControlInternal.CloseWorksheet, IProjectObject.CloseWorksheet
        ' The inner control is closed first, then the view-model handler added in the constructor
        ' is removed. The method returns True in every case, so closing is never vetoed.
        myScoreboardControl.CloseControl()
        RemoveHandler ScoreboardAppearanceViewModel.ChangeLaptimeInSeconds, AddressOf HandleChangeLaptimeInSeconds

        Return True
    End Function

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars

    End Function

    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            ' Always reports the worksheet as updated, and the setter ignores assignments.
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed, IProjectObject.RenameAllowed
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' False, so no bulk initialization is requested; a BulkRefreshDataUIUpdateMessage is still
    ''' unpacked in ReceiveUIUpdateMessage when one arrives.
    ''' </summary>
    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    Public Property ReinitializationFlag As Boolean Implements IUIUpdateControl.ReinitializationFlag

    ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControlInternal.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            Return My.Resources.PitStopScoreboard
        End Get
    End Property

    ReadOnly Property WorksheetControl As Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        ' This control sends no UI-update messages of its own.
        Return Nothing
    End Function

    ReadOnly Property ScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel Implements IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
        Get
            ' The constructor's AddHandler and CloseWorksheet's RemoveHandler both resolve the
            ' view model through this property. They reach the same instance only as long as the
            ' inner control keeps returning it.
            Return myScoreboardControl.ScoreboardAppearanceViewModel
        End Get
    End Property

    Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        ' No database messages are produced here; data is asked for only through
        ' GetDatabaseRequests.
        Return Nothing
    End Function
End Class
