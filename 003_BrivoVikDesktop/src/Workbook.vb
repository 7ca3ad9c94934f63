Imports System.ComponentModel
Imports DevComponents.DotNetBar
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.WinFormsControls.Filtering

''' <summary>
''' The main ribbon window: the ribbon across the top, the project tree (AdvTree1) on the left
''' behind a splitter, the worksheet tabs (WorkbookDockControl) in the rest and the status toolbar
''' at the bottom. Main creates one per window, puts the project's nodes into AdvTree1 and is
''' called by the ribbon commands; closing the window raises BeforeWorkbookClose first, so Main
''' can take it out of its list or cancel the close.
''' </summary>
Partial Public Class Workbook
    Inherits RibbonForm

    Friend WithEvents RibbonControl1 As RibbonControl
    Friend WithEvents AdvTree1 As DevComponents.AdvTree.AdvTree
    Friend WithEvents ExpandableSplitter1 As ExpandableSplitter
    Friend WithEvents Office2007StartButton1 As ButtonItem
    Friend WithEvents WorkbookToolbar1 As WorkbookToolbar
    Private WithEvents myWorkbookDockControl As WorkbookDockControl

    Private myWorkbookName As String = ""
    Private myWorkbookID As Guid = Guid.NewGuid()
    Private myProjectName As String = ""
    Private myProjectFilePath As String = ""
    Private myTrackStatus As eTrackStatus = eTrackStatus.Green
    Private myWorksheetRibbonTabs As New List(Of RibbonTabItem)
    Private myBoundsBeforeFullScreen As Rectangle

    ''' <summary>
    ''' Raised from FormClosing before the window closes; a handler may cancel the close.
    ''' </summary>
    Public Event BeforeWorkbookClose As FormClosingEventHandler

    Public Sub New()
        Size = New Size(1200, 800)

        AdvTree1 = New DevComponents.AdvTree.AdvTree With {.Name = "AdvTree1", .Dock = DockStyle.Left, .Width = 250}
        ExpandableSplitter1 = New ExpandableSplitter With {.Name = "ExpandableSplitter1", .Dock = DockStyle.Left, .ExpandableControl = AdvTree1}
        RibbonControl1 = New RibbonControl With {.Name = "RibbonControl1", .Dock = DockStyle.Top}
        Office2007StartButton1 = New ButtonItem("Office2007StartButton1", "File")
        WorkbookToolbar1 = New WorkbookToolbar With {.Name = "WorkbookToolbar1", .Dock = DockStyle.Bottom}

        ' Docked controls are laid out from the last added: ribbon and toolbar first, then tree,
        ' then splitter; the dock control fills what is left.
        Controls.Add(ExpandableSplitter1)
        Controls.Add(AdvTree1)
        Controls.Add(WorkbookToolbar1)
        Controls.Add(RibbonControl1)
    End Sub

#Region "Properties"

    Public Property WorkbookName As String
        Get
            Return myWorkbookName
        End Get
        Set(value As String)
            myWorkbookName = value
            UpdateTitle()
        End Set
    End Property

    Public Property WorkbookID As Guid
        Get
            Return myWorkbookID
        End Get
        Set(value As Guid)
            myWorkbookID = value
        End Set
    End Property

    Public ReadOnly Property WorkbookDockControl As WorkbookDockControl
        Get
            Return myWorkbookDockControl
        End Get
    End Property

#End Region

#Region "Ribbon"


    ''' <summary>
    ''' The ribbon tabs of the worksheets on show: one tab per selected worksheet with its own
    ''' bars, tagged with the worksheet; the tab of the worksheet just chosen is selected.
    ''' </summary>
    Private Sub RefreshWorksheetRibbonTabs(e As DockTabChangeEventArgs)
        For Each myTab As RibbonTabItem In myWorksheetRibbonTabs
            myTab.Panel.Controls.Clear()
            RibbonControl1.Controls.Remove(myTab.Panel)
            RibbonControl1.Items.Remove(myTab)
        Next
        myWorksheetRibbonTabs.Clear()

        For Each myStructure As WorksheetRibbonStructure In myWorkbookDockControl.GetRibbonBarsForAllControls(e)
            If myStructure.RibbonBarArray Is Nothing OrElse myStructure.RibbonBarArray.Length = 0 Then Continue For
            Dim myTab As RibbonTabItem = RibbonControl1.CreateRibbonTab(myStructure.TabName, myStructure.TabName)
            myTab.Tag = New RibbonTabItemTag(myStructure.WorksheetControl)
            For Each myBar As RibbonBar In myStructure.RibbonBarArray
                If myBar IsNot Nothing Then myTab.Panel.Controls.Add(myBar)
            Next
            myWorksheetRibbonTabs.Add(myTab)
            If myStructure.ShouldBeSelected Then RibbonControl1.SelectedRibbonTabItem = myTab
        Next
    End Sub

#End Region

#Region "Worksheets"

    Public Sub AddNewWorksheet(aControl As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl)
        myWorkbookDockControl.AddNewWorksheet(aControl, Me)
        RefreshWorksheetRibbonTabs(Nothing)
    End Sub

    Public Sub AddNewProjectWizard(aWizard As NewProjectWelcomeScreen)
        AddNewWorksheet(aWizard)
    End Sub

    ''' <summary>
    ''' The tabs of this workbook with the worksheet control each shows.
    ''' </summary>
    Private Iterator Function GetWorksheetTabs() As IEnumerable(Of KeyValuePair(Of DockContainerItem, Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl))
        For Each myBar As Bar In myWorkbookDockControl.DotNetBarManager1.Bars
            For Each myItem As BaseItem In myBar.Items
                Dim myDockItem As DockContainerItem = TryCast(myItem, DockContainerItem)
                If myDockItem Is Nothing Then Continue For
                Dim myWorksheet As Worksheet = TryCast(myDockItem.Control, Worksheet)
                If myWorksheet Is Nothing OrElse myWorksheet.WorksheetControl Is Nothing Then Continue For
                Yield New KeyValuePair(Of DockContainerItem, Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl)(myDockItem, myWorksheet.WorksheetControl)
            Next
        Next
    End Function

    Public Function WorkbookContainsTab(aWorksheetControl As Object) As Boolean
        Return GetWorksheetTabs().Any(Function(t) ReferenceEquals(t.Value, aWorksheetControl))
    End Function

    Public Function WorkbookContainsName(aName As String) As Boolean
        Return GetWorksheetTabs().Any(Function(t) t.Value.WorksheetName = aName)
    End Function

    ''' <summary>
    ''' The position of the tab that shows the project object (the worksheet itself or the
    ''' worksheet of that object) among this workbook's tabs; -1 when none shows it.
    ''' </summary>
    Public Function GetProjectObjectTabIndex(aProjectObject As Object) As Integer
        Dim myIndex As Integer = 0
        For Each myTab In GetWorksheetTabs()
            If IsTabOf(myTab.Value, aProjectObject) Then Return myIndex
            myIndex += 1
        Next
        Return -1
    End Function

    Private Shared Function IsTabOf(aWorksheetControl As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl, anObject As Object) As Boolean
        Return ReferenceEquals(aWorksheetControl, anObject) OrElse (anObject IsNot Nothing AndAlso ReferenceEquals(aWorksheetControl.GetWorksheetProjectControl(), anObject))
    End Function

    Public Sub BringTabToFront(aWorksheetControl As Object)
        For Each myBar As Bar In myWorkbookDockControl.DotNetBarManager1.Bars
            For Each myItem As BaseItem In myBar.Items
                Dim myWorksheet As Worksheet = TryCast(TryCast(myItem, DockContainerItem)?.Control, Worksheet)
                If myWorksheet IsNot Nothing AndAlso myWorksheet.WorksheetControl IsNot Nothing AndAlso IsTabOf(myWorksheet.WorksheetControl, aWorksheetControl) Then
                    myBar.SelectedDockContainerItem = DirectCast(myItem, DockContainerItem)
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Closes the tab showing the project object; nothing when no tab shows it.
    ''' </summary>
    Public Sub CloseWorksheetProjectObject(aProjectObject As IProjectObject)
        CloseWorksheetObject(aProjectObject)
    End Sub

    ''' <summary>
    ''' True when a tab showed the object and it closed.
    ''' </summary>
    Public Function CloseWorksheetObject(anObject As Object) As Boolean
        For Each myBar As Bar In myWorkbookDockControl.DotNetBarManager1.Bars
            For Each myItem As BaseItem In myBar.Items
                Dim myDockItem As DockContainerItem = TryCast(myItem, DockContainerItem)
                Dim myWorksheet As Worksheet = TryCast(myDockItem?.Control, Worksheet)
                If myWorksheet IsNot Nothing AndAlso myWorksheet.WorksheetControl IsNot Nothing AndAlso IsTabOf(myWorksheet.WorksheetControl, anObject) Then
                    myBar.CloseDockTab(myDockItem)
                    Return Not myBar.Items.Contains(myDockItem)
                End If
            Next
        Next
        Return False
    End Function

    Public Sub CloseAllTabs()
        myWorkbookDockControl.CloseAllTabs()
        RefreshWorksheetRibbonTabs(Nothing)
    End Sub

    Public Sub LockWorkbook()
        myWorkbookDockControl.LockWorkbook()
    End Sub

    Public Sub UnlockWorkbook()
        myWorkbookDockControl.UnlockWorkbook()
    End Sub

    ''' <summary>
    ''' Main's Full Screen: the window covers its whole screen without its border; turned off, it
    ''' gets its border and its place back. A window already in (or out of) full screen stays so,
    ''' keeping the place it had before.
    ''' </summary>
    Public Sub SetFullScreen(aFullScreen As Boolean)
        If aFullScreen = (FormBorderStyle = FormBorderStyle.None) Then Exit Sub
        If aFullScreen Then
            myBoundsBeforeFullScreen = Bounds
            FormBorderStyle = FormBorderStyle.None
            Bounds = Screen.FromControl(Me).Bounds
        Else
            FormBorderStyle = FormBorderStyle.Sizable
            Bounds = myBoundsBeforeFullScreen
        End If
    End Sub

    Private Sub HandleDockTabChange(sender As Object, e As DockTabChangeEventArgs)
        RefreshWorksheetRibbonTabs(e)
    End Sub

    Private Sub HandleForceRefreshOfRibbonBarItems() Handles myWorkbookDockControl.ForceRefreshOfRibbonBarItems
        RefreshWorksheetRibbonTabs(Nothing)
    End Sub

#End Region

#Region "Project and status"

    ''' <summary>
    ''' Called once a project is loaded and its tree is in this workbook: the project's node opens.
    ''' </summary>
    Public Sub InitializeWorkbook()
        If AdvTree1.Nodes.Count > 0 Then AdvTree1.Nodes(0).Expand()
    End Sub

    ''' <summary>
    ''' The project is going: its tree leaves this workbook and the title loses its name.
    ''' </summary>
    Public Sub CloseProject()
        AdvTree1.Nodes.Clear()
        SetWorkbookName("", "")
    End Sub

    Public Sub SetWorkbookName(aProjectName As String, aProjectFilePath As String)
        myProjectName = aProjectName
        myProjectFilePath = aProjectFilePath
        UpdateTitle()
    End Sub

    Private Sub UpdateTitle()
        Text = If(myProjectName = "", "BrivoVik - " & myWorkbookName, "BrivoVik - " & myProjectName & " - " & myWorkbookName)
    End Sub

    Public Sub UpdateSoftwareState(aMessage As SoftwareStatusUIUpdateMessage)
        WorkbookToolbar1.UpdateSoftwareState(aMessage)
    End Sub

    Public Sub HandleRaceStatusChange(aTrackStatus As eTrackStatus)
        myTrackStatus = aTrackStatus
        WorkbookToolbar1.UpdateTrackStatusString(BrivoVik.Core.Definitions.TrackStatusHelpers.GetTrackStatusAsString(aTrackStatus))
    End Sub

    Public Sub UpdateSessionInfo(aSessionInfo As String)
        WorkbookToolbar1.UpdateSessionStatusString(aSessionInfo)
    End Sub

    ''' <summary>
    ''' Under any status but green the track status blinks with Main's flash timer.
    ''' </summary>
    Public Sub HandleFlashTimerTick(aFlashFlag As Boolean)
        WorkbookToolbar1.lbl_TrackStatus.Visible = aFlashFlag OrElse myTrackStatus = eTrackStatus.Green
    End Sub

    Public Sub HandleReportCreationStart()
        WorkbookToolbar1.HandleReportCreationStart()
    End Sub

    Public Sub HandleReportCreationFinished()
        WorkbookToolbar1.HandleReportCreationFinished()
    End Sub

    Private Sub HandleKeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        myWorkbookDockControl?.PassOnKeyboardShortcutsToFocussedWorksheet(e)
    End Sub

#End Region

    Private Sub Workbook_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RaiseEvent BeforeWorkbookClose(Me, e)
    End Sub

End Class
