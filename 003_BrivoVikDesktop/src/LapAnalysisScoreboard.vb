' Hosts a LapAnalysisScoreboardControl as a worksheet and project object. It routes incoming UI
' update messages to the matching handler on that control and binds the toolbar inputs two-way to
' the control's properties. It also saves and loads the control's settings as XML under a
' "Scoreboard" root element. Save/Save As and CSV/Excel export are handed to controller objects
' that call back into this class and into the control's grid. Almost all scoreboard state lives in
' the inner control, so the constructor must create it before wiring the export controller and
' bindings that reference it.
Imports DevComponents.DotNetBar
Imports System.IO
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Enumerations
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Workbook

Public Class LapAnalysisScoreboard
    Implements IWorksheetControlInternal,
        IUIUpdateControl,
        IFilterableControl,
        IReportJsonTableProvider,
        IProjectObject,
        IConfigurableScoreboardAppearance

    ''' <summary>
    ''' Owns all scoreboard data and settings. Every message handler, binding, XML call and filter
    ''' call in this class forwards to it.
    ''' </summary>
    Private myScoreboardControl As LapAnalysisScoreboardControl
    ''' <summary>
    ''' Field initializers run before the constructor body, so this controller exists before New. It
    ''' gets Save and RaiseAddObjectToProjectEvent as callbacks, and its rbn_1 ribbon is offered in
    ''' GetRibbonBar.
    ''' </summary>
    Private mySaveSaveAsController As New SaveSaveAsController(AddressOf Save, AddressOf RaiseAddObjectToProjectEvent)
#Region "Initialization of Customized Components"

    ''' <summary>
    ''' Created in the constructor rather than inline, because its callbacks need the grid of
    ''' myScoreboardControl, which does not exist yet at field initialization.
    ''' </summary>
    Private myCsvExportController As CsvExportController

    Public Sub New()

        '' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Dock = DockStyle.Fill
        ' Goes through the shadowing Name property below, so WorksheetNameChanged is raised here,
        ' before any handler can be attached.
        Me.Name = "Lap Analysis Scoreboard"

        ' Must precede everything below: the export controller, the grid placement, the bindings
        ' and the event hookup all dereference this instance.
        myScoreboardControl = New LapAnalysisScoreboardControl()

        ' DirectCast throws InvalidCastException unless the grid really is a
        ' ScoreboardDGVInternal(Of LapAnalysisScoreboardDataContainer). The name is passed as a
        ' lambda so it is read at export time and reflects later renames.
        myCsvExportController = New CsvExportController(AddressOf DirectCast(myScoreboardControl.ScoreboardDGV, ScoreboardDGVInternal(Of LapAnalysisScoreboardDataContainer)).ExportScoreboardToCsv, AddressOf DirectCast(myScoreboardControl.ScoreboardDGV, ScoreboardDGVInternal(Of LapAnalysisScoreboardDataContainer)).ExportScoreboardToExcel, Function() Me.Name)

        ' The grid itself becomes the visible child of this control, while the inner control
        ' object stays unparented and only supplies data.
        Me.Controls.Add(myScoreboardControl.ScoreboardDGV)

        'Scoreboard specific UI settings
        tb_ReferenceCar.DataBindings.Add(New System.Windows.Forms.Binding("Text", myScoreboardControl, "ReferenceCarID", False, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))

        ' OnPropertyChanged pushes each toggle to the control at once instead of waiting for
        ' validation. Binding to "CheckedBindable" rather than "Checked" means this check box type
        ' exposes its own bindable property.
        chb_ShowLastLap.DataBindings.Add(New System.Windows.Forms.Binding("CheckedBindable", myScoreboardControl, "ShowLastLap", False,
                                                                   System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))

        cb_TimeMode.DisplayMember = "Name"
        cb_TimeMode.ComboBoxEx.ValueMember = "Value"
        ' Builds one combo item per enum member, labelled with the Name of its DisplayAttribute
        ' and carrying the enum value. Because ValueMember is "Value", SelectedValue is the enum
        ' value itself. That is what the TimeMode binding reads and writes.
        cb_TimeMode.ComboBoxEx.DataSource = [Enum].GetValues(GetType(eLapAnalysisScoreboardTimeMode)).
            Cast(Of [Enum])().
            Select(Function(x) New SessionClock.ClockModeComboBoxItem() With {.Name = x.GetAttribute(Of System.ComponentModel.DataAnnotations.DisplayAttribute).Name, .Value = x}).
            ToList
        ' Added after the DataSource is set so SelectedValue has items to match against when the
        ' binding first pulls TimeMode.
        cb_TimeMode.ComboBoxEx.DataBindings.Add("SelectedValue", myScoreboardControl, "TimeMode", False, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)

        cmb_RefMode.DisplayMember = "Name"
        cmb_RefMode.ComboBoxEx.ValueMember = "Value"
        cmb_RefMode.ComboBoxEx.DataSource = [Enum].GetValues(GetType(eLapAnalysisScoreboardReferenceMode)).
            Cast(Of [Enum])().
            Select(Function(x) New SessionClock.ClockModeComboBoxItem() With {.Name = x.GetAttribute(Of System.ComponentModel.DataAnnotations.DisplayAttribute).Name, .Value = x}).
            ToList

        ' Same pattern as the time mode: the selected enum value is kept in sync with
        ' ScoreboardReferenceMode.
        cmb_RefMode.ComboBoxEx.DataBindings.Add("SelectedValue", myScoreboardControl, "ScoreboardReferenceMode", False, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)


        cmb_DisplayMode.DisplayMember = "Name"
        cmb_DisplayMode.ComboBoxEx.ValueMember = "Value"
        cmb_DisplayMode.ComboBoxEx.DataSource = [Enum].GetValues(GetType(eLapAnalysisScoreboardDisplayMode)).
            Cast(Of [Enum])().
            Select(Function(x) New SessionClock.ClockModeComboBoxItem() With {.Name = x.GetAttribute(Of System.ComponentModel.DataAnnotations.DisplayAttribute).Name, .Value = x}).
            ToList
        ' Same pattern again, bound to DisplayMode.
        cmb_DisplayMode.ComboBoxEx.DataBindings.Add("SelectedValue", myScoreboardControl, "DisplayMode", False, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged)

        ' Lets the inner control request a rebuild. The request is only recorded in
        ' ReinitializationFlag, which the update framework reads through IUIUpdateControl.
        AddHandler myScoreboardControl.SetReinitializationFlag, AddressOf SetReinitializationFlag

    End Sub

    ''' <summary>
    ''' Only ever sets the flag to True; nothing in this class clears it again.
    ''' </summary>
    Private Sub SetReinitializationFlag()
        Me.ReinitializationFlag = True
    End Sub

#End Region

#Region "IUIUpdateControl Implementation"
    ''' <summary>
    ''' Fixed at False: this control does not take part in bulk initialization.
    ''' </summary>
    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Starts False and is changed here only by SetReinitializationFlag.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean = False Implements IUIUpdateControl.ReinitializationFlag

    ''' <summary>
    ''' Generated once per instance and exposed under three interfaces, so update routing, the
    ''' worksheet host and appearance configuration all identify this control by the same value.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid()
    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID, IConfigurableScoreboardAppearance.ControlID
        Get
            Return myControlID
        End Get
    End Property

    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests

    End Function

    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl

    End Sub

    ''' <summary>
    ''' Dispatch is by runtime type, checked top to bottom, and the first matching branch wins. If
    ''' one message class derives from another, the earlier branch takes it. Message types not
    ''' listed are silently ignored.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        If TypeOf anUpdateMessage Is CarUIUpdateMessage Then

            myScoreboardControl.HandleCarUIUpdateMessage(anUpdateMessage)

        ElseIf TypeOf anUpdateMessage Is BulkRefreshDataUIUpdateMessage Then

            For Each lUpdateMessage As BaseUIUpdateMessage In CType(anUpdateMessage, BulkRefreshDataUIUpdateMessage).ListOfUIUpdateMessages
                If TypeOf lUpdateMessage Is DriverUIUpdateMessage Then

                End If

            Next

            ' After a bulk refresh the filter is reapplied once, so rows that arrived in the batch
            ' are shown or hidden by the current filter.
            RefreshFilter()

        ElseIf TypeOf anUpdateMessage Is DriverUIUpdateMessage Then

            myScoreboardControl.HandleDriverUIUpdateMessage(anUpdateMessage)

        ElseIf TypeOf anUpdateMessage Is BestLapUIUpdateMessage Then
            myScoreboardControl.HandleBestLapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is TrackUIUpdateMessage Then
            myScoreboardControl.HandleTrackUIUpdateMessage(anUpdateMessage)

        ElseIf TypeOf anUpdateMessage Is BestSectorUIUpdateMessage Then
            myScoreboardControl.HandleBestSectorUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is SectorUIUpdateMessage Then
            myScoreboardControl.HandleSectorUIUpdateMessage(anUpdateMessage)

        ElseIf TypeOf anUpdateMessage Is CategoryUIUpdateMessage Then
            myScoreboardControl.HandleCategoryUIUpdateMessage(anUpdateMessage)

        ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            ' A reset message carries no data to pass on; the handler only needs to be told.
            myScoreboardControl.HandleResetUIUpdateMessage()

        ElseIf TypeOf anUpdateMessage Is UserOptionsUIUpdateMessage Then
            myScoreboardControl.HandleOptionsUIMessage(anUpdateMessage)

        ElseIf TypeOf anUpdateMessage Is LapUIUpdateMessage Then
            myScoreboardControl.HandleLapUIUpdateMessage(anUpdateMessage)

        ElseIf TypeOf anUpdateMessage Is XBestAverageUIUpdateMessage Then
            myScoreboardControl.HandleBestXUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is PositionUIUpdateMessage Then
            myScoreboardControl.PositionUIUpdateMessage(anUpdateMessage)

        End If
    End Sub

    ''' <summary>
    ''' Fixed at False: this control never asks for PaintControl calls.
    ''' </summary>
    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property

    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages

    End Function

    ''' <summary>
    ''' True because every handler above ends up touching WinForms controls, which must happen on
    ''' the UI thread.
    ''' </summary>
    Public ReadOnly Property RunsInUIThread As Boolean Implements Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

#End Region

#Region "IWorksheetControlInternal Implementation"

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed, IProjectObject.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout, IProjectObject.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    Public Function GetRibbonBar() As RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar, IProjectObject.GetRibbonBar

        ' Ribbons appear in this order: save/save-as, export, then this control's own settings
        ' bar.
        Return New List(Of RibbonBar) From {mySaveSaveAsController.rbn_1, myCsvExportController.rbn_1, RibbonBar1}.ToArray
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl, IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function

    ''' <summary>
    ''' The getter reports the save controller's state; the setter discards its value, so only
    ''' saving through the controller changes it.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements IWorksheetControlInternal.IsAddedToProject, IProjectObject.IsAddedToProject
        Get
            Return mySaveSaveAsController.IsAddedToProject
        End Get
        Set(ByVal value As Boolean)
            '''nothing needs to happen
        End Set
    End Property

    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControlInternal.LoadFromXML, IProjectObject.LoadFromXML
        myScoreboardControl.LoadFromXML(parentXMLElement)

    End Sub

    ''' <summary>
    ''' Shadows Control.Name so that one property serves the filter, project and worksheet
    ''' interfaces. The change event fires only when the value actually differs, so setting the same
    ''' name twice raises it once.
    ''' </summary>
    Public Shadows Property Name As String Implements IFilterableControl.Name, IProjectObject.Name, IWorksheetControlInternal.WorksheetName, IProjectObject.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(ByVal EventValue As String)
            If EventValue <> MyBase.Name Then
                MyBase.Name = EventValue
                RaiseEvent WorksheetNameChanged(Me, EventValue)
            End If

        End Set
    End Property


    ''' <summary>
    ''' The caller supplies the parent element; the inner control decides everything written beneath
    ''' it, and LoadFromXML expects the same layout back.
    ''' </summary>
    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControlInternal.SaveToXML, IProjectObject.SaveToXML
        myScoreboardControl.SaveToXML(parentXMLElement)
    End Sub


    ''' <summary>
    ''' Always reports success once the inner control has been closed.
    ''' </summary>
    Public Function CloseWorksheet() As Boolean Implements IWorksheetControlInternal.CloseWorksheet, IProjectObject.CloseWorksheet
        myScoreboardControl.CloseControl()
        Return True
    End Function

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars

    End Function

    Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements IWorksheetControlInternal.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            Return My.Resources.ScoreboardIcon
        End Get
    End Property

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControlInternal.RequestCloseWorksheet

    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControlInternal.WorksheetNameChanged

    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControlInternal.AddNewWorksheet

    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' MemberwiseClone is shallow: the clone shares myScoreboardControl, both controllers and the
    ''' same ControlID and InMemoryID values as the original.
    ''' </summary>
    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

#End Region

#Region "IScoreboardAppearanceControl Implementation"

    Public ReadOnly Property FilterObject As FilterObject Implements IFilterableControl.FilterObject
        Get
            Return myScoreboardControl.FilterObject
        End Get
    End Property

    Public Sub RefreshFilter() Implements IFilterableControl.RefreshFilter
        myScoreboardControl.UpdateFilter()
    End Sub

    Public Function GetJSONTableItem() As JSONTableItem() Implements IReportJsonTableProvider.GetJSONTableItem
        ' Returns a single table, titled with the current Name.
        Return {myScoreboardControl.ScoreboardDGV.GetJSONTableItem(Me.Name, False)}
    End Function

#End Region


#Region "IProjectObject Implementation"
    Public Event AddObjectToProject(sender As Object, e As AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        ' The event arguments carry this instance and its current name. Save/Save As triggers this
        ' through the callback given at construction.
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Me.Name))
    End Sub

    Private _InMemoryId As System.Guid
    Public Property InMemoryID As System.Guid Implements IProjectObject.InMemoryID
        Get
            Return _InMemoryId
        End Get
        Set(value As System.Guid)
            _InMemoryId = value
        End Set
    End Property

    ''' <summary>
    ''' The path is stored in the controller before parsing, so it is recorded even if the file
    ''' fails to load. "Scoreboard" matches the root element written by Save. Any exception from
    ''' XmlDocument.Load propagates, so True means the load completed.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        mySaveSaveAsController.SetValues(filePath)
        Dim doc As New Xml.XmlDocument()
        doc.Load(filePath)

        LoadFromXML(doc.SelectSingleNode("Scoreboard"))
        Return True
    End Function

    ''' <summary>
    ''' Records the path first so later plain saves target the same file.
    ''' </summary>
    Public Sub Save(filePath As String) Implements IProjectObject.Save
        mySaveSaveAsController.SetValues(filePath)
        Dim xmlWriteSettings As New Xml.XmlWriterSettings()
        xmlWriteSettings.Indent = True
        ' CloseOutput makes disposing the writer at End Using also close the underlying file
        ' stream.
        xmlWriteSettings.CloseOutput = True

        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(filePath, xmlWriteSettings)
            Dim xmlDoc As New Xml.XmlDocument
            ' Creates the same root that Load looks for; the inner control then fills it through
            ' SaveToXML before the document is written out.
            Dim scoreboardXMLElement As Xml.XmlElement = xmlDoc.CreateElement("Scoreboard")
            xmlDoc.AppendChild(scoreboardXMLElement)
            SaveToXML(scoreboardXMLElement)
            xmlDoc.WriteTo(writer)
        End Using
    End Sub
    ''' <summary>
    ''' Always reports True and ignores writes.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(value As Boolean)
            'do nothing
        End Set
    End Property
#End Region

#Region "IConfigurableScoreboardAppearance Implementation"
    ''' <summary>
    ''' Fixed at False for this object.
    ''' </summary>
    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property ScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel Implements IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
        Get
            Return myScoreboardControl.ScoreboardAppearanceViewModel
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns Nothing rather than an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Also returns Nothing, meaning no database messages are produced here.
    ''' </summary>
    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function

End Class
