' Hosts a lap chart scoreboard as a WinForms worksheet and project object, leaving the scoring and
' display work to an inner LapChartScoreboardControl. Incoming UI update messages are sorted by
' runtime type and handed to that control, and XML save/load and CSV/Excel export also pass
' straight through to it. The control publishes grid swaps and rotate changes back to this host,
' which re-parents the new grid and keeps the rotate checkbox in step. The constructor must create
' the inner control, subscribe to it and place its first grid before anything else runs, because
' nearly every other member dereferences myScoreboardControl.
Imports System.Xml
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.WinFormsControls.Workbook
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports Microsoft.VisualBasic.ApplicationServices
Imports BeldeVel.ProjectFramework.Definitions

Public Class LapChartScoreboard
    Implements IWorksheetControlInternal
    Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl
    Implements IProjectObject
    Implements IConfigurableScoreboardAppearance

    Private myScoreboardControl As LapChartScoreboardControl
    ''' <summary>
    ''' Built by a field initializer, so it exists before the constructor body runs. Its callbacks
    ''' point back at Save and RaiseAddObjectToProjectEvent, and it supplies both IsAddedToProject
    ''' and the first ribbon bar.
    ''' </summary>
    Private mySaveSaveAsController As New SaveSaveAsController(AddressOf Save, AddressOf RaiseAddObjectToProjectEvent)
    ''' <summary>
    ''' Assigned in the constructor rather than inline because its callbacks include a lambda over
    ''' Me.Name. That lambda reads the name each time it is invoked, so an export after a rename
    ''' sees the new name.
    ''' </summary>
    Private myCsvExportController As CsvExportController

    ''' <summary>
    ''' Generated once per instance and exposed through three interfaces. The database request below
    ''' carries it so that replies can be routed back to this control.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid()
    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID, IConfigurableScoreboardAppearance.ControlID
        Get
            Return myControlID
        End Get
    End Property

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged
    Public Event AddNewWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Function GetDatabaseRequests() As Core.Definitions.UIUpdate.Implementations.DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        ' Asks for one request of type Name with an empty argument array, tagged with this
        ' instance's ControlID.
        Dim newRequest As New Core.Definitions.UIUpdate.Implementations.DatabaseRequest(Core.Definitions.Enums.eDatabaseRequestType.Name, {}, ControlID)
        Return {newRequest}
    End Function

    Public Sub PaintControl(aSessionUIUpdateMessage As Core.Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl

    End Sub

    ''' <summary>
    ''' Checks the message against each type in turn and acts on the first match. A message of any
    ''' type not listed falls through and is dropped without effect. The reset message carries no
    ''' payload into the inner control.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        If TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.CarUIUpdateMessage Then
            myScoreboardControl.HandleCarUIUpdateMessage(DirectCast(anUpdateMessage, Core.Definitions.UIUpdate.Implementations.Messages.CarUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.LapUIUpdateMessage Then
            myScoreboardControl.HandleLapUIUpdateMessage(DirectCast(anUpdateMessage, Core.Definitions.UIUpdate.Implementations.Messages.LapUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.CategoryUIUpdateMessage Then
            myScoreboardControl.HandleCategoryUIUpdateMessage(DirectCast(anUpdateMessage, Core.Definitions.UIUpdate.Implementations.Messages.CategoryUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.PitstopUIUpdateMessage Then
            myScoreboardControl.HandlePitstopUIUpdateMessage(DirectCast(anUpdateMessage, Core.Definitions.UIUpdate.Implementations.Messages.PitstopUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.GapUIUpdateMessage Then
            myScoreboardControl.HandleGapUIUpdateMessage(DirectCast(anUpdateMessage, Core.Definitions.UIUpdate.Implementations.Messages.GapUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.StintTyresUIUpdateMessage Then
            myScoreboardControl.HandleStintTyresUIUpdateMessage(DirectCast(anUpdateMessage, Core.Definitions.UIUpdate.Implementations.Messages.StintTyresUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.ResetUIUpdateMessage Then
            myScoreboardControl.HandleResetUIUpdateMessage()
        ElseIf TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.BulkRefreshDataUIUpdateMessage Then
            myScoreboardControl.HandleBulkRefreshDataUIUpdateMessage(DirectCast(anUpdateMessage, Core.Definitions.UIUpdate.Implementations.Messages.BulkRefreshDataUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.UserOptionsUIUpdateMessage Then
            myScoreboardControl.HandleUserOptionsUIUpdateMessage(DirectCast(anUpdateMessage, Core.Definitions.UIUpdate.Implementations.Messages.UserOptionsUIUpdateMessage))
        End If
    End Sub

    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True because the message handlers reach into WinForms controls, and those must be touched on
    ''' the thread that created them.
    ''' </summary>
    Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    Public Function GetInitializationMessages(aTargetControlID As Guid) As System.Collections.Generic.List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages

    End Function

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout, IProjectObject.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Any rename or close still works through the inner control created here, so it must be
    ''' assigned before any other member is called.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Dock = DockStyle.Fill
        ' Assigning through the shadowed Name raises WorksheetNameChanged when the value differs,
        ' but no handler can be attached yet inside the constructor.
        Me.Name = "Lap Chart Scoreboard"
        myScoreboardControl = New LapChartScoreboardControl()

        ' Subscribing before the first HandleActiveGridChanged call means every later grid swap
        ' made by the inner control is mirrored here as well.
        AddHandler myScoreboardControl.ActiveGridChanged, AddressOf HandleActiveGridChanged
        AddHandler myScoreboardControl.RotateScoreboardChanged, AddressOf HandleRotateChanged

        myCsvExportController = New CsvExportController(
            AddressOf ExportActiveScoreboardToCsv,
            AddressOf Me.ExportActiveScoreboardToExcel,
            Function() Me.Name)

        'Add main control to tab
        HandleActiveGridChanged(myScoreboardControl.ActiveGrid)

        ' Binds two-way without formatting. With OnPropertyChanged, each edit to the textbox text
        ' is pushed into FocusCarID as it happens, not only when focus leaves.
        tb_ReferenceCar.DataBindings.Add(New Binding("Text", myScoreboardControl, "FocusCarID", False, DataSourceUpdateMode.OnPropertyChanged))

        ' Seeds the checkbox from the inner control. The CheckedChanged handler then finds both
        ' values equal and writes nothing back.
        chk_RotateScoreboard.Checked = myScoreboardControl.RotateScoreboard
    End Sub

    ''' <summary>
    ''' Swaps the grid shown in this worksheet. It finds the first child that is a
    ''' LapChartScoreboardDGV, keeps its Dock and Bounds, removes it and gives the new grid the same
    ''' Dock. Bounds are copied only for an undocked grid with non-empty bounds. On the first call
    ''' there is no old grid, so the new grid gets Fill. A Nothing argument changes nothing.
    ''' </summary>
    Private Sub HandleActiveGridChanged(newGrid As Control)
        If newGrid IsNot Nothing Then
            Dim oldGridDock = DockStyle.Fill
            Dim oldGridSize As New Rectangle()
            Dim oldGrid As Control = Nothing
            For Each lControl As Control In Me.Controls
                If TypeOf lControl Is LapChartScoreboardDGV Then
                    oldGrid = lControl
                    oldGridDock = lControl.Dock
                    oldGridSize = lControl.Bounds
                    Exit For
                End If
            Next
            If oldGrid IsNot Nothing Then
                Me.Controls.Remove(oldGrid)
            End If
            newGrid.Dock = oldGridDock
            If oldGridDock = DockStyle.None AndAlso oldGridSize <> Rectangle.Empty Then
                newGrid.Bounds = oldGridSize
            End If
            Me.Controls.Add(newGrid)
            newGrid.BringToFront()
            ' Brought forward after the grid so the ribbon bar stays above it in z-order.
            Me.RibbonBar1.BringToFront()
        End If
    End Sub

    Private Sub HandleRotateChanged(newValue As Boolean)
        ' The equality check ends the round trip: setting Checked fires CheckedChanged, which
        ' finds the inner control already matching and stops.
        If chk_RotateScoreboard.Checked <> newValue Then
            chk_RotateScoreboard.Checked = newValue
        End If
    End Sub
    Private Sub chk_RotateScoreboard_CheckedChanged(sender As Object, e As DevComponents.DotNetBar.CheckBoxChangeEventArgs) Handles chk_RotateScoreboard.CheckedChanged
        ' The null check is needed because CheckedChanged can fire inside InitializeComponent,
        ' which runs before myScoreboardControl is assigned.
        If myScoreboardControl IsNot Nothing AndAlso myScoreboardControl.RotateScoreboard <> chk_RotateScoreboard.Checked Then
            myScoreboardControl.RotateScoreboard = chk_RotateScoreboard.Checked
        End If

    End Sub

    Private Sub ExportActiveScoreboardToCsv(path As String)
        ' If the active grid is not the expected generic DGV type, TryCast yields Nothing and no
        ' file is written.
        Dim lDgv = TryCast(myScoreboardControl.ScoreboardDGV, ScoreboardDGVInternal(Of LapChartScoreboardDataContainer))
        If lDgv IsNot Nothing Then
            lDgv.ExportScoreboardToCsv(path)
        End If
    End Sub
    Private Sub ExportActiveScoreboardToExcel(path As String)
        Dim lDgv = TryCast(myScoreboardControl.ScoreboardDGV, ScoreboardDGVInternal(Of LapChartScoreboardDataContainer))
        If lDgv IsNot Nothing Then
            lDgv.ExportScoreboardToExcel(path)
        End If
    End Sub

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar, IProjectObject.GetRibbonBar
        ' The order here sets the order of the bars: Save/Save As first, then export, then this
        ' control's own ribbon.
        Return (New List(Of DevComponents.DotNetBar.RibbonBar) From {mySaveSaveAsController.rbn_1, myCsvExportController.rbn_1, RibbonBar1}).ToArray()
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl, IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function

    ''' <summary>
    ''' The value always comes from the save controller, and assignments are discarded.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject, IWorksheetControl.IsAddedToProject
        Get
            Return mySaveSaveAsController.IsAddedToProject
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Passes the element unchanged to the inner control, which owns the XML layout below it.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements IProjectObject.LoadFromXML, IWorksheetControl.LoadFromXML
        myScoreboardControl.LoadFromXML(parentXMLElement)
    End Sub

    Public Shadows Property Name As String Implements IProjectObject.Name, IProjectObject.WorksheetName, IWorksheetControl.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            ' Only a real change updates the base name and raises WorksheetNameChanged, so
            ' assigning the same name twice raises nothing.
            If value <> MyBase.Name Then
                MyBase.Name = value
                RaiseEvent WorksheetNameChanged(Me, value)
            End If
        End Set
    End Property

    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements IProjectObject.SaveToXML, IWorksheetControl.SaveToXML
        myScoreboardControl.SaveToXML(parentXMLElement)
    End Sub

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed, IProjectObject.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements IWorksheetControl.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            Return My.Resources.Resources.ScoreboardIcon
        End Get
    End Property

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Me.Name))
    End Sub

    ''' <summary>
    ''' The in memory object's ID.
    ''' Used when a in-memory object is being requested to be opened (only one Open call will ever be made per unique ID)
    ''' </summary>
    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID

    ''' <summary>
    ''' Loads the file content.
    ''' </summary>
    ''' <param name="filePath">The full file path.</param>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        ' Records the path with the save controller before reading the file. The root element must
        ' be named Scoreboard to match what Save writes. The method returns True whenever it
        ' returns; a missing or malformed file throws from XmlDocument.Load instead.
        mySaveSaveAsController.SetValues(filePath)
        Dim lXMLDoc As New Xml.XmlDocument
        lXMLDoc.Load(filePath)
        LoadFromXML(lXMLDoc.SelectSingleNode("Scoreboard"))
        Return True
    End Function

    ''' <summary>
    ''' Saves the file content.
    ''' </summary>
    ''' <param name="filePath">The full file path.</param>
    Public Sub Save(filePath As String) Implements IProjectObject.Save
        ' Builds the whole document in memory under a Scoreboard root and lets the inner control
        ' fill it, then writes it out as indented XML. CloseOutput means the file handle is
        ' released when the Using block disposes the writer.
        mySaveSaveAsController.SetValues(filePath)
        Dim lWriterSettings As New XmlWriterSettings
        lWriterSettings.Indent = True
        lWriterSettings.CloseOutput = True
        Using lWriter As XmlWriter = XmlWriter.Create(filePath, lWriterSettings)
            Dim lXMLDoc As New Xml.XmlDocument
            Dim lXMLElement As Xml.XmlElement = lXMLDoc.CreateElement("Scoreboard")
            lXMLDoc.AppendChild(lXMLElement)
            SaveToXML(lXMLElement)
            lXMLDoc.WriteTo(lWriter)
        End Using
    End Sub

    Public Function CloseWorksheet() As Boolean Implements IProjectObject.CloseWorksheet, IWorksheetControl.CloseWorksheet
        ' The inner control is told to close, and the worksheet never vetoes closing because True
        ' is always returned.
        myScoreboardControl.CloseControl()
        Return True
    End Function

    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        ' MemberwiseClone is shallow, so the copy shares the inner control, both controllers and
        ' the same ControlID with the original.
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars

    End Function

    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            ' Always reports True and ignores assignments.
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

    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Auto-property holding whatever the update framework assigns, starting False. This class
    ''' never reads it.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean = False Implements IUIUpdateControl.ReinitializationFlag

    Public ReadOnly Property WorksheetControl As System.Windows.Forms.Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property
    Public Function BroadcastUIUpdateMessages() As System.Collections.Generic.List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        ' Returns Nothing, so this control contributes no messages to a broadcast.
        Return Nothing
    End Function

    Public ReadOnly Property ScoreboardAppearanceViewModel As WinFormsControls.Scoreboards.ScoreboardAppearanceViewModel Implements WinFormsControls.Scoreboards.IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
        Get
            ' Hands out the inner control's view model itself, so appearance edits made through it
            ' act on the live scoreboard.
            Return myScoreboardControl.ScoreboardAppearanceViewModel
        End Get
    End Property

    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        ' Returns Nothing, so this control supplies no database messages.
        Return Nothing
    End Function
End Class
