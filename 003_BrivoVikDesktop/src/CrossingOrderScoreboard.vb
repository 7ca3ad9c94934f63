' Hosts a crossing-order scoreboard as a worksheet and project object by wrapping a
' CrossingOrderScoreboardControl and placing only its grid on screen. Incoming UI update messages
' are routed by their runtime type to the matching handler on the inner control. Persistence works
' through a root "Scoreboard" XML element: Save builds it and Load looks it up, and the inner
' control reads and writes the content below it. A SaveSaveAsController holds the file path and
' the added-to-project state. A CsvExportController calls the grid's own CSV and Excel export
' methods. Both controllers supply ribbon bars, which are listed together with this control's own
' bar.
Imports BeldeVel.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BeldeVel.ProjectFramework.Definitions

Public Class CrossingOrderScoreboard
    Implements IUIUpdateControl
    Implements WinFormsControls.Workbook.IWorksheetControlInternal
    Implements WinFormsControls.Scoreboards.IConfigurableScoreboardAppearance
    Implements IProjectObject

    ''' <summary>
    ''' The order matters: the inner control must exist before the export controller takes delegates
    ''' to its grid, and before the grid is added and the text box is bound to it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        Me.Dock = DockStyle.Fill
        Me.Name = "Crossing Order Scoreboard"

        myScoreboardControl = New CrossingOrderScoreboardControl()
        ' DirectCast requires ScoreboardDGV to really be a CrossingOrderScoreboardDGV, or
        ' construction throws InvalidCastException. Both AddressOf delegates are bound to the grid
        ' instance that exists now. The name is passed as a lambda, so each call reads the current
        ' Name, including any rename made later.
        myCsvExportController = New CsvExportController(AddressOf DirectCast(myScoreboardControl.ScoreboardDGV, CrossingOrderScoreboardDGV).ExportScoreboardToCsv,
                                                                       AddressOf DirectCast(myScoreboardControl.ScoreboardDGV, CrossingOrderScoreboardDGV).ExportScoreboardToExcel,
                                                                               Function() Me.Name)
        ' Only the grid is added to Controls, not the inner control object, so the grid fills this
        ' control's area while the inner control handles the logic.
        Me.Controls.Add(myScoreboardControl.ScoreboardDGV)


        ' OnPropertyChanged pushes each edit of the text box into FocusCarID as the text changes,
        ' not only when the box loses focus. Passing False turns off formatting.
        tb_ReferenceCar.DataBindings.Add(New Binding("Text", _
                                                         myScoreboardControl, "FocusCarID", False, DataSourceUpdateMode.OnPropertyChanged))

    End Sub
    Private myScoreboardControl As CrossingOrderScoreboardControl
    ''' <summary>
    ''' This field initializer runs before the constructor body. It hands over Save and
    ''' RaiseAddObjectToProjectEvent as callbacks, so save and add-to-project actions from the
    ''' ribbon come back into this class.
    ''' </summary>
    Private mySaveSaveAsController As New SaveSaveAsController(AddressOf Save, AddressOf RaiseAddObjectToProjectEvent)
    Private myCsvExportController As CsvExportController

#Region "IUIUpdateControl interface"
    ''' <summary>
    ''' A new Guid is made for each instance. It tags this control's database requests and is shared
    ''' by all three interfaces that ask for a ControlID.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid()
    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.ControlID, WinFormsControls.Scoreboards.IConfigurableScoreboardAppearance.ControlID
        Get
            Return myControlID
        End Get
    End Property
    Public Function GetDatabaseRequests() As UIUpdate.Implementations.DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests

        ' Asks for car data with an empty parameter array, tagged with this control's ID so the
        ' results can be routed back to it.
        Dim carDbRequest As New UIUpdate.Implementations.DatabaseRequest(Core.Definitions.Enums.eDatabaseRequestType.Car, {}, ControlID)

        Return {carDbRequest}.ToArray()
    End Function
    Public Sub PaintControl(ByVal aSessionUIUpdateMessage As UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl

    End Sub
    ''' <summary>
    ''' Each message type goes to its own handler on the inner control. A reset message passes no
    ''' payload, and any message type not listed is ignored without error.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(ByVal anUpdateMessage As UIUpdate.Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        If TypeOf anUpdateMessage Is UIUpdate.Implementations.Messages.CarUIUpdateMessage Then
            myScoreboardControl.HandleCarUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is UIUpdate.Implementations.Messages.LapUIUpdateMessage Then
            myScoreboardControl.HandleLapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is UIUpdate.Implementations.Messages.CategoryUIUpdateMessage Then
            myScoreboardControl.HandleCategoryUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is UIUpdate.Implementations.Messages.ResetUIUpdateMessage Then
            myScoreboardControl.HandleResetUIUpdateMessage()
        ElseIf TypeOf anUpdateMessage Is UIUpdate.Implementations.Messages.BulkRefreshDataUIUpdateMessage Then
            myScoreboardControl.HandleBulkRefreshDataUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is UIUpdate.Implementations.Messages.UserOptionsUIUpdateMessage Then
            myScoreboardControl.HandleUserOptionsUIUpdateMessage(anUpdateMessage)
        End If
    End Sub
    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property
    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of UIUpdate.Interfaces.IUIUpdateMessage) Implements UIUpdate.Interfaces.IUIUpdateControl.GetInitializationMessages
    End Function
    Public ReadOnly Property CanBeSavedInLayout() As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.CanBeSavedInLayout, IProjectObject.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Ribbon bars are returned in this order: save/save-as, export, then this control's
    ''' RibbonBar1.
    ''' </summary>
    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetRibbonBar, IProjectObject.GetRibbonBar
        Return (New List(Of DevComponents.DotNetBar.RibbonBar)(
               {mySaveSaveAsController.rbn_1,
                myCsvExportController.rbn_1,
                RibbonBar1})).ToArray
    End Function
#End Region


    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetWorksheetProjectControl, IProjectObject.GetWorksheetProjectControl

        Return Me
    End Function
    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject, Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.IsAddedToProject
        Get
            Return mySaveSaveAsController.IsAddedToProject
        End Get
        Set(value As Boolean)

        End Set
    End Property
    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.LoadFromXML, IProjectObject.LoadFromXML
        myScoreboardControl.LoadFromXML(parentXMLElement)
    End Sub
#Region "IProjectObject"
    ''' <summary>
    ''' The getter and setter go to the base control's Name. WorksheetNameChanged is raised only
    ''' when the value really changes, so assigning the same name raises nothing. The assignment in
    ''' the constructor also goes through this setter, before any handler can be attached.
    ''' </summary>
    Public Property Name As String Implements IProjectObject.Name, IProjectObject.WorksheetName, Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetName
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
    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.SaveToXML, IProjectObject.SaveToXML
        myScoreboardControl.SaveToXML(parentXMLElement)
    End Sub
    Public ReadOnly Property RenameAllowed As Boolean Implements IProjectObject.RenameAllowed, Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.RenameAllowed
        Get
            Return True
        End Get
    End Property
    Public Event RequestCloseWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.RequestCloseWorksheetEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As Global.BrivoVik.Desktop.Definitions.Worksheet.WorksheetNameChangedEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetNameChanged
    Public Event AddNewWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.AddNewWorksheet
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub
    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject
    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID
    ''' <summary>
    ''' The path is recorded before reading, so it is stored even if XmlDocument.Load then throws on
    ''' a missing or malformed file. The method returns True whenever no exception occurs. The
    ''' "Scoreboard" lookup matches the root element that Save writes.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        mySaveSaveAsController.SetValues(filePath)
        Dim xmlDoc As New Xml.XmlDocument
        xmlDoc.Load(filePath)
        LoadFromXML(xmlDoc.SelectSingleNode("Scoreboard"))
        Return True
    End Function
    Public Sub Save(filePath As String) Implements IProjectObject.Save
        mySaveSaveAsController.SetValues(filePath)
        ' CloseOutput = True means disposing the writer at End Using also closes the file stream.
        ' Indent makes the saved XML readable by hand.
        Dim Options As New Xml.XmlWriterSettings
        Options.Indent = True
        Options.CloseOutput = True
        Using Writer As Xml.XmlWriter = Xml.XmlWriter.Create(filePath, Options)
            Dim xmlDoc As New Xml.XmlDocument
            Dim xmlRootElement As Xml.XmlElement = xmlDoc.CreateElement("Scoreboard")
            xmlDoc.AppendChild(xmlRootElement)
            ' The root element must be attached to the document before SaveToXML runs, because the
            ' inner control adds its content beneath it.
            SaveToXML(xmlRootElement)
            xmlDoc.WriteTo(Writer)
        End Using
    End Sub
#End Region
    ''' <summary>
    ''' Closing is never refused: the inner control is shut down and True is always returned.
    ''' </summary>
    Public Function CloseWorksheet() As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.CloseWorksheet, IProjectObject.CloseWorksheet
        myScoreboardControl.CloseControl()
        Return True
    End Function
    Public Function GetRibbonBars() As Desktop.Definitions.PlugInFramework.HHRibbonBar() Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetRibbonBars
    End Function
    ''' <summary>
    ''' MemberwiseClone copies field references. The clone therefore shares the same inner
    ''' scoreboard control, both controllers and the same ControlID with the original.
    ''' </summary>
    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function
    ''' <summary>
    ''' The getter always returns True, whatever value was assigned before.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property
    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return True
        End Get
    End Property
    Public Property ReinitializationFlag As Boolean = False Implements IUIUpdateControl.ReinitializationFlag
    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property WorksheetIcon As Drawing.Icon Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            Return My.Resources.ScoreboardIcon
        End Get
    End Property
    Public ReadOnly Property WorksheetControl As Windows.Forms.Control Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property
    Public Function BroadcastUIUpdateMessages() As List(Of UIUpdate.Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages

    End Function
    ''' <summary>
    ''' Appearance settings act directly on the inner control's view model, so changes made through
    ''' this interface affect the displayed grid.
    ''' </summary>
    Public ReadOnly Property ScoreboardAppearanceViewModel As WinFormsControls.Scoreboards.ScoreboardAppearanceViewModel Implements WinFormsControls.Scoreboards.IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
        Get
            Return myScoreboardControl.ScoreboardAppearanceViewModel
        End Get
    End Property
    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages

    End Function
End Class
