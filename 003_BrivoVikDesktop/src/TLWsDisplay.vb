' Hosts a TLWsDisplayControl grid of track limits warnings as a worksheet, and connects it to UI
' updates, project save and load, filtering, CSV and Excel export, and ribbon bars. It asks the
' database for all teams' data for the session and routes each incoming message to the inner
' control by its type. A bulk refresh is unpacked with refresh disallowed per message, then the
' filter and grid are refreshed once. Paint calls pass the feed's UTC offset and the flash flag
' down. Save and Load use an XML file with a "Scoreboard" root, and the inner control reads and
' writes everything beneath it.
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Team
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports DevComponents.DotNetBar
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Workbook
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Filtering

Imports System.ComponentModel.DataAnnotations
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.ProjectFramework.Definitions

''' <summary>
''' User control to display track limits warnings in a scoreboard worksheet.
''' </summary>
''' <remarks></remarks>
Public Class TLWsDisplay
    Implements IWorksheetControlInternal, BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl, IFilterableControl, IReportJsonTableProvider, IProjectObject, IConfigurableScoreboardAppearance

    ''' <summary>
    ''' Holds the grid, bindings, filter and appearance settings; most members here only delegate to
    ''' it.
    ''' </summary>
    Private myScoreboardControl As TLWsDisplayControl
    ''' <summary>
    ''' Built in the field initializer with callbacks to Save and RaiseAddObjectToProjectEvent, so
    ''' the controller can save this worksheet and add it to the project.
    ''' </summary>
    Private mySaveSaveAsController As New SaveSaveAsController(AddressOf Save, AddressOf RaiseAddObjectToProjectEvent)
    Private myCsvExportController As CsvExportController
    ''' <summary>
    ''' Created once per instance and never changed; the same value serves as ControlID and is
    ''' stamped on every database request.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid
    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID
    Public Property ReinitializationFlag As Boolean = False Implements IUIUpdateControl.ReinitializationFlag

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet

    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged

    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet


    ''' <summary>
    ''' Order matters: the inner control must exist before the export controller takes addresses of
    ''' its grid methods and before the text boxes and combo box bind to it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.Dock = DockStyle.Fill

        myScoreboardControl = New TLWsDisplayControl

        ' The name is passed as a lambda, so exports use the worksheet name current at export
        ' time, not the name at construction.
        myCsvExportController = New CsvExportController(AddressOf myScoreboardControl.DGV.ExportScoreboardToCsv, AddressOf myScoreboardControl.DGV.ExportScoreboardToExcel, Function() Me.Name)

        ' Only the grid is placed in this control; the TLWsDisplayControl instance itself is not
        ' added to Controls.
        Me.Controls.Add(myScoreboardControl.ScoreboardDGV)

        ' Both text boxes use OnPropertyChanged, so each edit is written to the inner control
        ' immediately instead of on validation.
        Me.tb_ReferenceCar.DataBindings.Add(New Binding("Text", myScoreboardControl, "ReferenceCar", False, DataSourceUpdateMode.OnPropertyChanged))
        Me.tb_Delta.DataBindings.Add(New Binding("Text", myScoreboardControl, "DeltaTime", False, DataSourceUpdateMode.OnPropertyChanged))

        '' set up flash mode dropdown
        '' set up display and value members
        Me.cmb_RefMode.DisplayMember = "Name"
        ' The combo box displays each item's Name and stores its Value.
        Me.cmb_RefMode.ComboBoxEx.ValueMember = "Value"
        ' One item is built per eTLWFlashType value, labelled by its DisplayAttribute name. Every
        ' enum value needs that attribute; otherwise d is Nothing and reading d.Name fails.
        Me.cmb_RefMode.ComboBoxEx.DataSource = System.Enum.GetValues(GetType(eTLWFlashType)) _
                                                 .Cast(Of [Enum])() _
                                                 .Select(Function(x As [Enum]) As SessionClock.ClockModeComboBoxItem
                                                             Dim d = x.GetAttribute(Of DisplayAttribute)()
                                                             Return New SessionClock.ClockModeComboBoxItem With {.Name = d.Name, .Value = x}
                                                         End Function _
                                                   ).ToList
        ' Binds SelectedValue two-way to ScoreboardFlashMode, so choosing an item changes the
        ' inner control's flash mode at once.
        Me.cmb_RefMode.ComboBoxEx.DataBindings.Add("SelectedValue", myScoreboardControl, "ScoreboardFlashMode", False, DataSourceUpdateMode.OnPropertyChanged)

        ' Assigns through the shadowing Name property, so WorksheetNameChanged is raised here when
        ' this differs from the current base Name.
        Me.Name = "TLW Scoreboard"
        ' Hides both the highlight-all and unhighlight-all row options in this scoreboard's
        ' appearance settings.
        Me.myScoreboardControl.ScoreboardAppearanceViewModel.UnhighlightAllRowsVisible = False
        Me.myScoreboardControl.ScoreboardAppearanceViewModel.HighlightAllRowsVisible = False
    End Sub

    Public ReadOnly Property ControlID As Guid Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.ControlID, IWorksheetControl.ControlID, IConfigurableScoreboardAppearance.ControlID
        Get
            Return myControlID
        End Get
    End Property

    ''' <summary>
    ''' Issues a single AllTeamsAllDataForSession request with no parameters, tagged with this
    ''' control's ID.
    ''' </summary>
    Public Function GetDatabaseRequests() As Implementations.DatabaseRequest() Implements Interfaces.IUIUpdateControl.GetDatabaseRequests
        Dim myRequests As New List(Of Implementations.DatabaseRequest)

        myRequests.Add(New DatabaseRequest(eDatabaseRequestType.AllTeamsAllDataForSession, New String() {}, myControlID))

        Return myRequests.ToArray
    End Function

    Public Sub PaintControl(ByVal aSessionUIUpdateMessage As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage, ByVal aFlashFlag As Boolean) Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.PaintControl
        ' Double.MaxValue means no offset in the message. Skipping it keeps the last known delta
        ' instead of overwriting it.
        If aSessionUIUpdateMessage.UTCOffset <> Double.MaxValue Then
            Me.DeltaTimeFromFeed = aSessionUIUpdateMessage.UTCOffset
        End If

        ' Called on every paint, because RequiresPaint returns True, so the grid's flash state
        ' follows the flag.
        Me.myScoreboardControl.Flash(aFlashFlag)

    End Sub

    Public Sub ReceiveUIUpdateMessage(ByVal anUpdateMessage As Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.ReceiveUIUpdateMessage

        ' The flag is set before unpacking and cleared before the refreshes, so the grid leaves
        ' bulk mode before redrawing. Each inner message passes False, so the filter and grid
        ' refresh only once at the end rather than per message.
        If TypeOf anUpdateMessage Is BulkRefreshDataUIUpdateMessage Then
            myScoreboardControl.DGV.MyIsBulkImport = True
            ' Inner messages go straight to the two-argument overload. A bulk message nested in
            ' the list matches none of its branches and is dropped.
            For Each lMessagesMessage As BaseUIUpdateMessage In CType(anUpdateMessage, BulkRefreshDataUIUpdateMessage).ListOfUIUpdateMessages
                Me.ReceiveUIUpdateMessage(lMessagesMessage, False)
            Next

            myScoreboardControl.DGV.MyIsBulkImport = False
            Me.RefreshFilter()
            myScoreboardControl.DGV.RefreshDGV()
        Else
            ' A single message may refresh the grid itself, so it passes True.
            Me.ReceiveUIUpdateMessage(anUpdateMessage, True)
        End If


    End Sub

    ''' <summary>
    ''' Checks types in order and stops at the first match. Only track limits warnings use
    ''' anAllowRefresh; car and reset messages ignore it, and any other type is ignored.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(ByVal anUpdateMessage As Interfaces.IUIUpdateMessage, ByVal anAllowRefresh As Boolean)

        If TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            myScoreboardControl.HandleCarUIUpdateMessage(CType(anUpdateMessage, CarUIUpdateMessage))
            Return
        End If

        If TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            myScoreboardControl.HandleResetUIUpdateMessage()
            Return
        End If

        If TypeOf anUpdateMessage Is TrackLimitsWarningUIUpdateMessage Then
            myScoreboardControl.HandleTrackLimitsWarningUIUpdateMessage(CType(anUpdateMessage, Implementations.Messages.TrackLimitsWarningUIUpdateMessage), anAllowRefresh)
        End If
    End Sub


    Public ReadOnly Property RequiresPaint As Boolean Implements Interfaces.IUIUpdateControl.RequiresPaint
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Tells the update framework to call this control on the UI thread; the methods above touch
    ''' WinForms controls directly.
    ''' </summary>
    Public ReadOnly Property RunsInUIThread As Boolean Implements Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, not an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function GetInitializationMessages(ByVal aTargetControlID As System.Guid) As List(Of Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.GetInitializationMessages
        Return Nothing
    End Function

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout, IProjectObject.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Ribbon order is save, CSV export, live Excel export, then this control's own ribbon.
    ''' </summary>
    Public Function GetRibbonBar() As RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar, IProjectObject.GetRibbonBar
        Return New List(Of RibbonBar) From {mySaveSaveAsController.rbn_1,
            Me.myCsvExportController.rbn_1,
            Me.myScoreboardControl.DGV.LiveExcelExportConfiguration.ControllerRibbonBar,
            Me.RibbonBar1
            }.ToArray
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl, IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function

    ''' <summary>
    ''' Reads the state from the save controller; the setter ignores assigned values.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements IWorksheetControlInternal.IsAddedToProject, IProjectObject.IsAddedToProject
        Get
            Return mySaveSaveAsController.IsAddedToProject
        End Get
        Set(ByVal value As Boolean)
            '' nothing
        End Set
    End Property

    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControlInternal.LoadFromXML, IProjectObject.LoadFromXML
        myScoreboardControl.LoadFromXML(parentXMLElement)
    End Sub

    ''' <summary>
    ''' One property serves as the control name, filter name and worksheet name for several
    ''' interfaces. The setter raises WorksheetNameChanged only when the value actually changes.
    ''' </summary>
    Public Shadows Property Name As String Implements IFilterableControl.Name, IProjectObject.Name, IProjectObject.WorksheetName, IWorksheetControl.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            If value <> MyBase.Name Then
                MyBase.Name = value
                RaiseEvent WorksheetNameChanged(Me, value)
            End If
        End Set
    End Property

    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControlInternal.SaveToXML, IProjectObject.SaveToXML
        myScoreboardControl.SaveToXML(parentXMLElement)
    End Sub

    Public ReadOnly Property FilterObject() As FilterObject Implements IFilterableControl.FilterObject
        Get
            Return Me.myScoreboardControl.FilterObject
        End Get
    End Property

    Public Sub RefreshFilter() Implements IFilterableControl.RefreshFilter
        Me.myScoreboardControl.UpdateFilter()
    End Sub


    ''' <summary>
    ''' Returns a one-element array: the grid's table, labelled with the current worksheet name.
    ''' </summary>
    Public Function GetJSONTableItem() As JSONTableItem() Implements IReportJsonTableProvider.GetJSONTableItem

        Return {myScoreboardControl.ScoreboardDGV.GetJSONTableItem(Name, False)}

    End Function

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Me.Name))
    End Sub


    ''' <summary>
    ''' Records the path before reading, so later saves go to the same file. It expects the
    ''' "Scoreboard" root that Save writes; a file without it passes Nothing to LoadFromXML. It
    ''' returns True on every path that ends normally; exceptions from XmlDocument.Load propagate.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        mySaveSaveAsController.SetValues(filePath)

        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.Load(filePath)
        Me.LoadFromXML(DirectCast(xmlDoc.SelectSingleNode("Scoreboard"), System.Xml.XmlElement))
        Return True
    End Function

    Public Sub Save(filePath As String) Implements IProjectObject.Save

        mySaveSaveAsController.SetValues(filePath)

        ' CloseOutput lets the Using block close the file stream that XmlWriter.Create opened for
        ' the path.
        Dim settings As New System.Xml.XmlWriterSettings()
        settings.Indent = True
        settings.CloseOutput = True
        Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(filePath, settings)
            Dim xmlDoc As New System.Xml.XmlDocument
            Dim parentXMLElement As System.Xml.XmlElement = xmlDoc.CreateElement("Scoreboard")
            xmlDoc.AppendChild(parentXMLElement)
            ' The inner control fills the root element before the document is written out.
            Me.SaveToXML(parentXMLElement)

            xmlDoc.WriteTo(writer)
        End Using
    End Sub


    ''' <summary>
    ''' If a live Excel export is running, the user must confirm. Answering No returns False and
    ''' keeps the worksheet open; Yes stops the export before the inner control is closed.
    ''' </summary>
    Private Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet, IProjectObject.CloseWorksheet

        If Me.myScoreboardControl.DGV.LiveExcelExportConfiguration.IsExporting Then
            If MessageBox.Show("An Excel Live Export is still active. Are you sure you want to close this worksheet?", "Confirm close worksheet", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                Me.myScoreboardControl.DGV.LiveExcelExportConfiguration.StopExporting()
            Else
                Return False
            End If
        End If

        Me.myScoreboardControl.CloseControl()

        Return True
    End Function

    ''' <summary>
    ''' MemberwiseClone is shallow: the clone shares the inner control, both controllers and the
    ''' same ControlID with this instance.
    ''' </summary>
    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars
        Return Nothing
    End Function

    ''' <summary>
    ''' Always reports True, so the project treats this worksheet as changed; assigned values are
    ''' ignored.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed, IProjectObject.RenameAllowed
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Asks for bulk initialization, which arrives as the BulkRefreshDataUIUpdateMessage handled in
    ''' ReceiveUIUpdateMessage.
    ''' </summary>
    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property WorksheetIcon As Drawing.Icon Implements IWorksheetControl.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            Return My.Resources.ScoreboardIcon
        End Get
    End Property

    Public ReadOnly Property ScoreboardAppearanceViewModel As WinFormsControls.Scoreboards.ScoreboardAppearanceViewModel Implements IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
        Get
            Return Me.myScoreboardControl.ScoreboardAppearanceViewModel
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' The backing field is an Object that starts as the integer 0, and comparisons and the getter
    ''' convert late-bound. For example, a feed offset of 3600 is stored and pushed to the inner
    ''' control; a second 3600 exits early. A first value of 0.0 equals the initial 0, so nothing is
    ''' pushed.
    ''' </summary>
    Private myDeltaTimeFromFeed As Object = 0
    Public Property DeltaTimeFromFeed As Double
        Get
            Return myDeltaTimeFromFeed
        End Get
        Set(ByVal value As Double)
            If myDeltaTimeFromFeed = value Then
                Exit Property
            End If

            myDeltaTimeFromFeed = value

            Me.myScoreboardControl.DeltaTimeFromFeed = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing: this control broadcasts no messages.
    ''' </summary>
    Public Function BroadcastUIUpdateMessages() As List(Of Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing: this control sends no database messages.
    ''' </summary>
    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function
End Class
