' Hosts an in/out lap scoreboard grid as a worksheet and routes host update messages into an inner
' InOutLapScoreboardControl, whose grid it places on itself. Single messages go straight to that
' control's handlers. Bulk refreshes are unpacked with per-message refresh turned off, and then
' the filter and grid are refreshed once at the end. Project persistence writes and reads an XML
' document with a "Scoreboard" root whose contents the inner control fills and reads. The save,
' CSV export and live Excel export controllers, plus the designer's own bar, supply the ribbon
' bars shown by the host.
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.ScoreboardDataSet
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Workbook
Imports DevComponents.DotNetBar
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports System.Xml

''' <summary>
''' Many interface members here return fixed values or Nothing; the real work is delegated to
''' myScoreboardControl and the two controllers.
''' </summary>
Public Class InOutLapScoreboard
    Implements IWorksheetControlInternal
    Implements IUIUpdateControl
    Implements IFilterableControl
    Implements IReportJsonTableProvider
    Implements IProjectObject
    Implements IConfigurableScoreboardAppearance

    ''' <summary>
    ''' Owns the grid, filter, appearance model and XML contents; created in the constructor and
    ''' used by nearly every member below.
    ''' </summary>
    Private myScoreboardControl As InOutLapScoreboardControl

    ''' <summary>
    ''' Field initializers run before the constructor body, so this controller exists first; it
    ''' calls back into Save and RaiseAddObjectToProjectEvent and supplies IsAddedToProject and a
    ''' ribbon bar.
    ''' </summary>
    Private mySaveSaveAsController As New SaveSaveAsController(New SaveSaveAsController.SaveDelegate(AddressOf Save), New SaveSaveAsController.RaiseAddToProjectEventDelegate(AddressOf RaiseAddObjectToProjectEvent))
    ''' <summary>
    ''' Not initialized inline because it needs myScoreboardControl.DGV, which only exists once the
    ''' constructor has created the inner control.
    ''' </summary>
    Private myCsvExportController As CsvExportController

    ''' <summary>
    ''' Generated once per instance and reported as ControlID for all three interfaces, so database
    ''' requests and messages can be matched to this worksheet.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid

    Public Sub New

        ' This call is required by the designer.
        InitializeComponent()
        Dock = DockStyle.Fill

        ' Must come before the CSV controller and the binding below, both of which reference this
        ' instance.
        myScoreboardControl = New InOutLapScoreboardControl

        ' The name is passed as a lambda, so an export uses whatever Name is at export time rather
        ' than at construction.
        myCsvExportController = New CsvExportController(AddressOf myScoreboardControl.DGV.ExportScoreboardToCsv, AddressOf myScoreboardControl.DGV.ExportScoreboardToExcel, Function() Me.Name)
        Me.Controls.Add(myScoreboardControl.ScoreboardDGV)

        ' OnPropertyChanged pushes each keystroke in the offset box straight into TimeZoneOffset
        ' instead of waiting for the box to lose focus; formatting is turned off.
        tb_Offset.DataBindings.Add(New Binding("Text", myScoreboardControl, "TimeZoneOffset", False, DataSourceUpdateMode.OnPropertyChanged))
        ' Goes through the overloaded Name setter below, so WorksheetNameChanged fires if the name
        ' differs from the designer's.
        Me.Name = "In/Out Lap Scoreboard"

    End Sub

    Public ReadOnly Property ControlID As Guid Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.ControlID, IWorksheetControl.ControlID, IConfigurableScoreboardAppearance.ControlID
        Get
            Return myControlID
        End Get
    End Property

    ''' <summary>
    ''' Asks for session and user-option data, each tagged with myControlID and with an empty
    ''' parameter array.
    ''' </summary>
    Public Function GetDatabaseRequests() As Core.Definitions.UIUpdate.Implementations.DatabaseRequest() Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.GetDatabaseRequests
        Dim myRequests As List(Of DatabaseRequest) = New List(Of DatabaseRequest)
        myRequests.Add(New DatabaseRequest(eDatabaseRequestType.SESSION, {}, myControlID))
        myRequests.Add(New DatabaseRequest(eDatabaseRequestType.USER_OPTIONS, {}, myControlID))

        Return myRequests.ToArray
    End Function

    ''' <summary>
    ''' Left empty; RequiresPaint returns False.
    ''' </summary>
    Public Sub PaintControl(ByVal aSessionUIUpdateMessage As Core.Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage, ByVal aFlashFlag As Boolean) Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.PaintControl

    End Sub

    ''' <summary>
    ''' For a bulk message, MyIsBulkImport is held True while each contained message is dispatched
    ''' with anAllowRefresh False. After that, the filter and grid are refreshed once, so a bulk of
    ''' 200 lap messages costs one grid refresh instead of up to 200. Any other message is
    ''' dispatched with refresh allowed.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(ByVal anUpdateMessage As Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.ReceiveUIUpdateMessage
        If TypeOf (anUpdateMessage) Is BulkRefreshDataUIUpdateMessage Then
            myScoreboardControl.DGV.MyIsBulkImport = True
            For Each myMessage As BaseUIUpdateMessage In CType(anUpdateMessage, BulkRefreshDataUIUpdateMessage).ListOfUIUpdateMessages
                ' Calls the two-argument overload, so a bulk message nested inside another bulk
                ' message matches none of its branches and is dropped.
                Me.ReceiveUIUpdateMessage(myMessage, False)
            Next
            myScoreboardControl.DGV.MyIsBulkImport = False
            RefreshFilter()
            myScoreboardControl.DGV.RefreshDGV()
        Else
            Me.ReceiveUIUpdateMessage(anUpdateMessage, True)
        End If

    End Sub

    ''' <summary>
    ''' Dispatches on the runtime type, and the first matching branch wins; unmatched types are
    ''' ignored. Only the stint, lap, in/out lap, pitstop and driver handlers receive
    ''' anAllowRefresh.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage, ByVal anAllowRefresh As Boolean)

        If TypeOf (anUpdateMessage) Is CarUIUpdateMessage Then
            myScoreboardControl.HandleCarUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is StintUIUpdateMessage Then
            myScoreboardControl.HandleStintUIUpdateMessage(anUpdateMessage, anAllowRefresh)
        ElseIf TypeOf (anUpdateMessage) Is ResetUIUpdateMessage Then
            myScoreboardControl.HandleResetUIUpdateMessage()
        ElseIf TypeOf (anUpdateMessage) Is UserOptionsUIUpdateMessage Then
            myScoreboardControl.HandleOptionsUIMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is DriverOverrideUIUpdateMessage Then
            ' Driver overrides are not forwarded to the inner control; they only raise
            ' ReinitializationFlag, which the interface exposes to the host.
            ReinitializationFlag = True
        ElseIf TypeOf (anUpdateMessage) Is PositionUIUpdateMessage Then
            myScoreboardControl.HandlePositionUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is LapUIUpdateMessage Then
            myScoreboardControl.HandleLapUIUpdateMessage(anUpdateMessage, anAllowRefresh)
        ElseIf TypeOf (anUpdateMessage) Is PitCommitBlendUIUpdateMessage Then
            myScoreboardControl.HandlePitCommitBlendUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is InOutLapUIUpdateMessage Then
            myScoreboardControl.HandleInOutLapUIUpdateMessage(anUpdateMessage, anAllowRefresh)
        ElseIf TypeOf (anUpdateMessage) Is CategoryUIUpdateMessage Then
            myScoreboardControl.HandleCategoryUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is DriverOptionsUIUpdateMessage Then
            myScoreboardControl.HandleDriverOptionsUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is TrackUIUpdateMessage Then
            myScoreboardControl.HandleTrackUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf (anUpdateMessage) Is PitstopUIUpdateMessage Then
            myScoreboardControl.HandlePitstopUIUpdateMessage(anUpdateMessage, anAllowRefresh)
        ElseIf TypeOf (anUpdateMessage) Is DriverUIUpdateMessage Then
            myScoreboardControl.HandleDriverUIUpdateMessage(anUpdateMessage, anAllowRefresh)
        ElseIf TypeOf (anUpdateMessage) Is SessionStatusUIUpdateMessage Then
            myScoreboardControl.HandleSessionStatusUIUpdateMessage(anUpdateMessage)
        End If
    End Sub


    Public ReadOnly Property RequiresPaint As Boolean Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True, so the handlers above touch the grid directly without marshalling.
    ''' </summary>
    Public ReadOnly Property RunsInUIThread As Boolean Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.GetInitializationMessages
        ' Supplies no initialization messages of its own.
        Return Nothing
    End Function

#Region "Project Object"

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IProjectObject.CanBeSavedInLayout, IWorksheetControl.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The order of this array is the order the host receives: save, CSV export, live Excel export,
    ''' then this control's own RibbonBar1.
    ''' </summary>
    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IProjectObject.GetRibbonBar, IWorksheetControl.GetRibbonBar
        Dim myRibbonColl As List(Of RibbonBar) = New List(Of RibbonBar)

        myRibbonColl.Add(mySaveSaveAsController.rbn_1)
        myRibbonColl.Add(myCsvExportController.rbn_1)
        myRibbonColl.Add(myScoreboardControl.DGV.LiveExcelExportConfiguration.ControllerRibbonBar)
        myRibbonColl.Add(RibbonBar1)
        Return myRibbonColl.ToArray
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IProjectObject.GetWorksheetProjectControl, IWorksheetControl.GetWorksheetProjectControl
        Return Me
    End Function

    ''' <summary>
    ''' Read from the save controller; the setter discards the value.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject, IWorksheetControl.IsAddedToProject
        Get
            Return mySaveSaveAsController.IsAddedToProject
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements IProjectObject.LoadFromXML, IWorksheetControl.LoadFromXML
        myScoreboardControl.LoadFromXML(parentXMLElement)
    End Sub

    ''' <summary>
    ''' One property serves the project name, filter name and worksheet name; the event fires only
    ''' on an actual change, so assigning the current name raises nothing.
    ''' </summary>
    Public Overloads Property Name As String Implements IProjectObject.Name, IFilterableControl.Name, IProjectObject.WorksheetName, IWorksheetControl.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            If value <> MyBase.Name Then
                MyBase.Name = value

                RaiseEvent WorksheetNameChanged(Me, value)
            End If
        End Set
    End Property

    Public Sub SaveToXML(parentXMLElement As XmlElement) Implements IProjectObject.SaveToXML, IWorksheetControl.SaveToXML
        myScoreboardControl.SaveToXML(parentXMLElement)
    End Sub

#End Region

#Region "IFilterableControl"

    Public ReadOnly Property FilterObject As FilterObject Implements IFilterableControl.FilterObject
        Get
            Return myScoreboardControl.FilterObject
        End Get
    End Property

    Public Sub RefreshFilter() Implements IFilterableControl.RefreshFilter
        myScoreboardControl.UpdateFilter
    End Sub

#End Region

    Public Function GetJSONTableItem() As JSONTableItem() Implements IReportJsonTableProvider.GetJSONTableItem
        ' Wraps the grid's table as a single item titled with the current worksheet Name.
        Return {myScoreboardControl.ScoreboardDGV.GetJSONTableItem(Name, False)}
    End Function

    Public Event AddObjectToProject(ByVal sender As Object, ByVal e As AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject
    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub

    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID

    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        ' Records the path before reading, so a later Save writes back to the same file.
        mySaveSaveAsController.SetValues(filePath)
        Dim myDocument As XmlDocument = New XmlDocument
        ' Setting the resolver to Nothing stops the document from fetching external DTDs or
        ' entities while loading.
        myDocument.XmlResolver = Nothing
        myDocument.Load(filePath)

        ' Expects the root written by Save; if there is no "Scoreboard" element, Nothing is passed
        ' to LoadFromXML. Returns True whenever no exception is thrown.
        LoadFromXML(myDocument.SelectSingleNode("Scoreboard"))

        Return True
    End Function

    ''' <summary>
    ''' Builds the document in memory with a "Scoreboard" root, the same name Load looks for, and
    ''' writes it out indented. CloseOutput makes the Using block close the file.
    ''' </summary>
    Public Overloads Sub Save(filePath As String) Implements IProjectObject.Save
        mySaveSaveAsController.SetValues(filePath)
        Dim myXMLWriterSettings As Xml.XmlWriterSettings = New Xml.XmlWriterSettings
        myXMLWriterSettings.Indent = True
        myXMLWriterSettings.CloseOutput = True

        Using myWriter As XmlWriter = XmlWriter.Create(filePath, myXMLWriterSettings)
            Dim myXMLDoc As XmlDocument = New XmlDocument
            Dim rootElement As XmlElement = myXMLDoc.CreateElement("Scoreboard")
            myXMLDoc.AppendChild(rootElement)
            SaveToXML(rootElement)
            myXMLDoc.WriteTo(myWriter)
        End Using
    End Sub

    ''' <summary>
    ''' Returning False cancels the close. When a live Excel export is running, the user must
    ''' confirm, and the export is stopped before the inner control is closed.
    ''' </summary>
    Private Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet, IProjectObject.CloseWorksheet
        If myScoreboardControl.DGV.LiveExcelExportConfiguration.IsExporting Then
            If System.Windows.Forms.MessageBox.Show("An Excel Live Export is still active. Are you sure you want to close this worksheet?", "Confirm close worksheet", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                myScoreboardControl.DGV.LiveExcelExportConfiguration.StopExporting()
            Else
                Return False
            End If
        End If

        myScoreboardControl.CloseControl()

        Return True
    End Function

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars
        ' Returns Nothing; GetRibbonBar above is where this class supplies its bars.
        Return Nothing
    End Function

    ''' <summary>
    ''' Always reports True; the setter discards the value.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed, IProjectObject.RenameAllowed
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returning True pairs with the BulkRefreshDataUIUpdateMessage branch in
    ''' ReceiveUIUpdateMessage, which batches refreshes.
    ''' </summary>
    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Set to True only by the DriverOverrideUIUpdateMessage branch; nothing in this class resets
    ''' it.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean = False Implements IUIUpdateControl.ReinitializationFlag

    ''' <summary>
    ''' Of the events declared in this class, only WorksheetNameChanged and AddObjectToProject are
    ''' raised here.
    ''' </summary>
    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged
    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        ' MemberwiseClone is a shallow copy, so the clone shares myScoreboardControl, both
        ' controllers and myControlID with this instance.
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements IWorksheetControlInternal.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            ' Taken from the project resources on each read.
            Return My.Resources.ScoreboardIcon
        End Get
    End Property

    Public ReadOnly Property ScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel Implements IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
        Get
            Return myScoreboardControl.ScoreboardAppearanceViewModel
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    Public Shadows Function BroadcastUIUpdateMessages() As System.Collections.Generic.List(Of IUIUpdateMessage) Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.BroadcastUIUpdateMessages
        ' Broadcasts no messages of its own.
        Return Nothing
    End Function

    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        ' Sends no database messages; data arrives through the requests from GetDatabaseRequests.
        Return Nothing
    End Function
End Class
