' Wraps a YellowFlagScoreboardControl as a docked worksheet that the desktop's UI update pipeline
' can feed. The constructor builds the scoreboard and adds its grid to this control. It binds the
' offset text box to the scoreboard's TimeZoneOffset and gives the grid's CSV and Excel export
' methods to a CsvExportController. ReceiveUIUpdateMessage passes yellow-flag, reset and
' session-status messages on to the scoreboard. Layout save and load, appearance settings and
' closing are also handed to it, and a close asks the user first while a live Excel export runs.
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Data
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Workbook

Public Class YellowflagScoreboardUI
    Implements IWorksheetControlInternal
    Implements IUIUpdateControl
    Implements IConfigurableScoreboardAppearance


    ''' <summary>
    ''' Holds the grid and the scoreboard state; the message handlers, XML load and save, the close
    ''' path and the appearance view model all go through this one instance.
    ''' </summary>
    Private myScoreboardControl As YellowFlagScoreboardControl
    Private myCsvExportController As CsvExportController


    Public Sub New()
        MyBase.New()

        InitializeComponent()

        Me.Dock = DockStyle.Fill
        ' The control's Name is also the worksheet title: WorksheetName reads and writes it, and
        ' the lambda passed to the export controller reads it each time it is called, so it sees
        ' later renames.
        MyBase.Name = "Yellow Flag Periods"

        myScoreboardControl = New YellowFlagScoreboardControl

        ' The scoreboard must be created first, because these method references are bound to its
        ' DGV when this line runs.
        Me.myCsvExportController = New CsvExportController(AddressOf myScoreboardControl.DGV.ExportScoreboardToCsv, AddressOf myScoreboardControl.DGV.ExportScoreboardToExcel, Function() MyBase.Name)

        ' Only the scoreboard's grid is placed in this control's Controls; the
        ' YellowFlagScoreboardControl object itself is not added.
        Call Me.Controls.Add(myScoreboardControl.ScoreboardDGV)

        ' With OnPropertyChanged, each edit of the text box is written to TimeZoneOffset as the
        ' user types, not when the box loses focus; formatting is turned off for the binding.
        Call Me.tb_Offset.DataBindings.Add(New Binding("Text", myScoreboardControl, "TimeZoneOffset", False, DataSourceUpdateMode.OnPropertyChanged))

    End Sub


    ''' <summary>
    ''' A new Guid per instance; this one value answers ControlID for all three interfaces and tags
    ''' the database request.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid

    Public ReadOnly Property ControlID As Guid Implements Interfaces.IUIUpdateControl.ControlID, IWorksheetControlInternal.ControlID, IConfigurableScoreboardAppearance.ControlID
        Get
            Return myControlID
        End Get
    End Property

    Public Function GetDatabaseRequests() As Implementations.DatabaseRequest() Implements Interfaces.IUIUpdateControl.GetDatabaseRequests
        ' A single EmptyRequest with no parameter strings, tagged with this control's ID.
        Return New Implementations.DatabaseRequest() {
            New Implementations.DatabaseRequest(Enums.eDatabaseRequestType.EmptyRequest, New String() {}, Me.ControlID)}
    End Function

    Public Sub PaintControl(aSessionUIUpdateMessage As Implementations.Messages.SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements Interfaces.IUIUpdateControl.PaintControl

    End Sub


    ''' <summary>
    ''' Dispatches on the message's runtime type, and the first matching branch wins. Any other
    ''' message type falls through every branch and is ignored.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.ReceiveUIUpdateMessage

        If TypeOf (anUpdateMessage) Is Implementations.Messages.YellowFlagSegmentUIUpdateMessage Then
            myScoreboardControl.HandleYellowFlagUIUpdateMessage(CType(anUpdateMessage, Implementations.Messages.YellowFlagSegmentUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is Implementations.Messages.ResetUIUpdateMessage Then
            myScoreboardControl.HandleResetUIUpdateMessage()
        ElseIf TypeOf anUpdateMessage Is Implementations.Messages.SessionStatusUIUpdateMessage Then
            myScoreboardControl.HandleSessionStatusUIUpdateMessage(CType(anUpdateMessage, Implementations.Messages.SessionStatusUIUpdateMessage))
        End If

    End Sub

    Public ReadOnly Property RequiresPaint As Boolean Implements Interfaces.IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property RunsInUIThread As Boolean Implements Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    Public Function GetInitializationMessages(aTargetControlID As Guid) As System.Collections.Generic.List(Of Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.GetInitializationMessages

    End Function

    Public ReadOnly Property UseBulkInitialization As Boolean Implements Interfaces.IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    Public Property ReinitializationFlag As Boolean = False Implements Interfaces.IUIUpdateControl.ReinitializationFlag

    Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements IWorksheetControlInternal.WorksheetIcon
        Get
            Return My.Resources.YellowFlag_161
        End Get
    End Property

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar
        ' The array order is the ribbon order: the CSV export bar, then the live Excel export
        ' controller's bar, then this control's own RibbonBar1.
        Return New List(Of DevComponents.DotNetBar.RibbonBar) From {myCsvExportController.rbn_1, myScoreboardControl.DGV.LiveExcelExportConfiguration.ControllerRibbonBar, RibbonBar1}.ToArray
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl
        Return Nothing
    End Function

    Public Property IsAddedToProject As Boolean Implements IWorksheetControlInternal.IsAddedToProject
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControlInternal.LoadFromXML
        ' Only the scoreboard reads the element; this wrapper restores nothing of its own, such as
        ' the worksheet name.
        Call myScoreboardControl.LoadFromXML(parentXMLElement)
    End Sub

    Public Event RequestCloseWorksheet As Definitions.Worksheet.RequestCloseWorksheetEventHandler Implements IWorksheetControlInternal.RequestCloseWorksheet

    Public Event WorksheetNameChanged As Definitions.Worksheet.WorksheetNameChangedEventHandler Implements IWorksheetControlInternal.WorksheetNameChanged

    Public Event AddNewWorksheet As Definitions.Worksheet.AddNewWorksheetEventHandler Implements IWorksheetControlInternal.AddNewWorksheet

    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControlInternal.SaveToXML
        ' Only the scoreboard writes to the element, so the worksheet name is not stored here.
        Call myScoreboardControl.SaveToXML(parentXMLElement)
    End Sub

    ''' <summary>
    ''' Returning False vetoes the close. During a live Excel export, Yes stops the export and goes
    ''' on to close, and No returns at once with the export still running. When no export is active,
    ''' the method skips straight to CloseControl and returns True.
    ''' </summary>
    Public Function CloseWorksheet() As Boolean Implements IWorksheetControlInternal.CloseWorksheet
        If myScoreboardControl.DGV.LiveExcelExportConfiguration.IsExporting Then
            If MessageBox.Show("An Excel Live Export is still active. Are you sure you want to close this worksheet?", "Confirm close worksheet", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                myScoreboardControl.DGV.LiveExcelExportConfiguration.StopExporting()
            Else
                Return False
            End If
        End If

        Call myScoreboardControl.CloseControl()
        Return True
    End Function

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars

    End Function

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public Property WorksheetName As String Implements IWorksheetControlInternal.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            ' Setting the name to its current value raises nothing. For example, assigning "Yellow
            ' Flag Periods" to a fresh sheet leaves the event silent, and any other string raises
            ' WorksheetNameChanged with the new name.
            If value <> MyBase.Name Then
                MyBase.Name = value
                RaiseEvent WorksheetNameChanged(Me, value)
            End If
        End Set
    End Property

    Public ReadOnly Property WorksheetControl As System.Windows.Forms.Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel Implements IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
        Get
            ' Returns the scoreboard's own view model, so appearance settings apply to it
            ' directly.
            Return myScoreboardControl.ScoreboardAppearanceViewModel
        End Get
    End Property

    Public Function BroadcastUIUpdateMessages() As System.Collections.Generic.List(Of Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements Interfaces.IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function
End Class
