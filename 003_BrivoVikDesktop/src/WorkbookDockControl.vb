' Hosts a workbook's worksheets as tabs in a DotNetBar dock manager and passes their tab lifecycle
' on to the rest of the application through events. Worksheets arrive in three ways: through
' AddNewWorksheet, through Duplicate Worksheet, or through layout deserialization. Duplicate
' Worksheet saves a control's state to XML and loads it into a fresh control from the injected
' creator. Each path wraps the control in a Worksheet, hooks its name, add and close events, and
' reattaches the tab mouse handlers. Mouse input on tabs drives closing, renaming, duplicating and
' maximising into Panel1. Ribbon bars, filter controls and scoreboard appearance views are cached
' per control ID in three dictionaries, built when ribbons are requested and disposed when a tab
' closes.
Imports NLog
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Themes
Imports System.ComponentModel
Imports System.Threading
Imports System.Xml
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BeldeVel.Core
Imports BeldeVel.Core.Logging
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Workbook

''' <summary>
''' The five events each carry the IWorksheetControl concerned, or nothing, and never the tab, so
''' listeners deal only with controls.
''' </summary>
Public Class WorkbookDockControl
#Region "Delegates"
    'Tab has been closed
    Public Delegate Sub WorksheetClosingEventHandler(ByVal aWorksheetControl As IWorksheetControl)
    'Name of tab has chnaged (Timer may need to be changed)
    Public Delegate Sub TabNameChangedEventHandler(ByVal aWorksheetControl As IWorksheetControl)
    'Name of tab has chnaged (Timer may need to be changed)
    Public Delegate Sub WorksheetRenameRequiredEventHandler(aWorksheetControl As IWorksheetControl, aNewName As String)
    'New Worksheet must be added
    Public Delegate Sub AddNewControlEventHandler(aControl As IWorksheetControl)
    'Ribbon Bar shown must be changed (Need to reset which items are shown for example)
    Public Delegate Sub ForceRefreshOfRibbonBarItemsEventHandler()
#End Region

#Region "Events"
    'A Worksheet has closed - this is passed onto the rest of the application for updates
    Public Event WorksheetClosing As WorksheetClosingEventHandler
    'Name of tab has changed (timer may need to be recognised)
    Public Event TabNameChanged As TabNameChangedEventHandler
    'A Worksheet has been renamed from its internal event
    Public Event WorksheetRenameRequired As WorksheetRenameRequiredEventHandler
    'A new control has been added from an existing sub worksheet item e.g. duplicate
    Public Event AddNewControl As AddNewControlEventHandler
    'New ribbon bar items may be chosen (e.g. tab has been closed, or data is not live.)
    Public Event ForceRefreshOfRibbonBarItems As ForceRefreshOfRibbonBarItemsEventHandler
#End Region

#Region "Member Varaibles"
    'Name of this Workbook
    Private myWorkbookName As String
    'Current workbook
    Private myWorkbook As Workbook


    'For use in quickly locating a current filter control
    Private myDictionaryOfFilterControls As Dictionary(Of Guid, FilterControl) = New Dictionary(Of Guid, FilterControl)
    ''' <summary>
    ''' Holds the converted ribbon bars of a control that does not implement
    ''' IWorksheetControlInternal, so the conversion in GetWorksheetRibbonStructureForTab runs once
    ''' per ControlID and the same bars can be disposed when its tab closes.
    ''' </summary>
    Private Class BuiltRibbonBarContainer
        ''' <summary>
        ''' List of ribbon bars built for this control
        ''' </summary>
        ''' <returns></returns>
        Public Property RibbonBars As RibbonBar()
    End Class
    'For use in quickly locating the ribbon bars built for a worksheet
    Private myDictionaryOfRibbonBars As Dictionary(Of Guid, BuiltRibbonBarContainer) = New Dictionary(Of Guid, BuiltRibbonBarContainer)

    'For use in quickly locating a current filter control
    Private myDictionaryOfScoreboardAppearanceViews As Dictionary(Of Guid, ScoreboardAppearanceView) = New Dictionary(Of Guid, ScoreboardAppearanceView)
    'Allows the workbook to add a new worksheet control when asked (Used for duplicate functionality)
    Private myWorksheetControlCreator As Func(Of Type, String, IWorksheetControl)

    Public Property IsDemoMode As Boolean = False
    Private myDemoModeStatus As eTabControlDemoState = eTabControlDemoState.ClickAndHold
    ''' <summary>
    ''' The same list reference is handed to every FilterControl built in
    ''' GetWorksheetRibbonStructureForTab, so all worksheet filter ribbons share one set of global
    ''' filters.
    ''' </summary>
    Private myListOfGlobalFilters As List(Of FilterObject)

    ''' <summary>
    ''' Shared by all instances; used to log exceptions caught while adding a worksheet or while
    ''' disposing a closed worksheet's control.
    ''' </summary>
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)

#End Region

#Region "Properties"
    ''' <summary>
    ''' Set only by the constructor; the same value is also used as this control's Name and the
    ''' bar's Name.
    ''' </summary>
    Public ReadOnly Property WorkbookName As String
        Get
            Return myWorkbookName
        End Get
    End Property
#End Region

    ''' <summary>
    ''' aWorksheetControlCreator is called with a type and a name whenever a control must be made
    ''' from saved state, that is, for duplication and layout restore. aWorkbook goes to the
    ''' Worksheets built on those paths, while AddNewWorksheet takes its workbook as an argument.
    ''' </summary>
    Public Sub New(aWorkbookName As String, aListOfGlobalFilters As List(Of FilterObject), aWorksheetControlCreator As Func(Of Type, String, IWorksheetControl), aWorkbook As Workbook)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myWorkbookName = aWorkbookName
        myWorkbook = aWorkbook
        myListOfGlobalFilters = aListOfGlobalFilters
        myWorksheetControlCreator = aWorksheetControlCreator

        Me.Name = myWorkbookName
        Bar1.Name = myWorkbookName
        'Ensure bar collection is cleared
        Bar1.Items.Clear()
        ' Makes the manager's Definition include the document bars, so the worksheet tabs, which
        ' live in a document bar, are part of a saved layout.
        DotNetBarManager1.IncludeDockDocumentsInDefinition = True

        ' Closing is the stage where a worksheet can veto the close or be torn down; Closed only
        ' reattaches the tab mouse handlers.
        AddHandler DotNetBarManager1.DockTabClosing, AddressOf HandleDockTabClosing
        AddHandler DotNetBarManager1.DockTabClosed, AddressOf HandleDockTabClosed
        ' A layout (the manager's Definition) keeps each worksheet's type and saved state with its
        ' tab, so that its worksheets come back.
        AddHandler DotNetBarManager1.SerializeItem, AddressOf HandleSerializeItem
        AddHandler DotNetBarManager1.DeserializeItem, AddressOf HandleDeserializeItem

        ' Puts a maximised worksheet back into its tab when the maximise panel is closed.
        AddHandler Panel1.ClosePanel, AddressOf HandleCloseMaximizePanel
    End Sub

    ''' <summary>
    ''' Undoes MaximizeTab. It does nothing unless the panel is maximised. Clearing ContainedControl
    ''' makes GetRibbonBarsForAllControls stop reporting only the maximised worksheet, and the
    ''' refresh event then lets the ribbon follow the tabs again.
    ''' </summary>
    Private Sub HandleCloseMaximizePanel()
        If Panel1.IsMaximised Then
            Panel1.SendToBack()
            ' The control goes back into OldContainer before that reference is cleared, since it
            ' is the destination.
            Panel1.OldContainer.Controls.Add(Panel1.ContainedControl.WorksheetControl)
            Panel1.OldContainer = Nothing
            Panel1.ContainedControl = Nothing
            RaiseEvent ForceRefreshOfRibbonBarItems()
        End If
    End Sub

    ''' <summary>
    ''' Removing the handler before adding it leaves each tab with exactly one subscription however
    ''' often this runs, so new tabs gain the handler and older tabs don't fire it twice.
    ''' </summary>
    Public Sub AddMouseDownHandlersToAllTabs()
        For Each aBar As Bar In DotNetBarManager1.Bars
            If aBar.DockTabControl IsNot Nothing Then
                For Each aTab As TabItem In aBar.DockTabControl.Tabs
                    RemoveHandler aTab.MouseDown, AddressOf HandleTabMouseDown
                    AddHandler aTab.MouseDown, AddressOf HandleTabMouseDown
                Next
            End If
            ' Runs for every bar, including bars that have no dock tab control.
            aBar.DockTabCloseButtonVisible = True
        Next
    End Sub

    Private Sub HandleDockTabClosed()
        'Adds mouse down handler to any unhandled tabs (to catch duplicates)
        AddMouseDownHandlersToAllTabs()
    End Sub

    ''' <summary>
    ''' Writes a tab's worksheet into the layout as Duplicate Worksheet copies it: its type and its
    ''' SaveToXML state. Worksheets that cannot be saved in a layout are left out.
    ''' </summary>
    Private Sub HandleSerializeItem(sender As Object, e As SerializeItemEventArgs)
        If Not TypeOf e.Item Is DockContainerItem OrElse Not TypeOf CType(e.Item, DockContainerItem).Control Is Worksheet Then Exit Sub
        Dim aWorksheetControl As IWorksheetControl = CType(CType(e.Item, DockContainerItem).Control, Worksheet).WorksheetControl
        ' Worksheets without a control, or whose control refuses layout saving, get no custom data
        ' and so are not restored by HandleDeserializeItem.
        If aWorksheetControl Is Nothing OrElse Not aWorksheetControl.CanBeSavedInLayout Then Exit Sub
        ' The assembly-qualified name lets Type.GetType resolve the type on load even when it
        ' lives in another assembly; a plain type name would be searched only in the calling
        ' assembly and the core library.
        e.CustomXmlElement.SetAttribute("WorksheetType", aWorksheetControl.GetType().AssemblyQualifiedName)
        aWorksheetControl.SaveToXML(e.CustomXmlElement)
    End Sub

    ''' <summary>
    ''' Brings a layout's worksheet back into its tab: a new control of the stored type with the
    ''' stored state. A tab whose worksheet can't be made stays empty (ApplyLayout closes it).
    ''' </summary>
    Private Sub HandleDeserializeItem(sender As Object, e As SerializeItemEventArgs)
        ' Items saved without the custom element, and items that are not dock container items, are
        ' left as the layout made them.
        If e.CustomXmlElement Is Nothing OrElse Not TypeOf e.Item Is DockContainerItem Then Exit Sub
        ' Type.GetType with only a name returns Nothing for a type it cannot resolve, so an
        ' unknown worksheet type leaves the tab without a Worksheet.
        Dim aType As Type = Type.GetType(e.CustomXmlElement.GetAttribute("WorksheetType"))
        If aType Is Nothing Then Exit Sub
        Dim aDockContainerItemTab As DockContainerItem = CType(e.Item, DockContainerItem)
        ' The tab text from the layout doubles as the new control's name.
        Dim aControl As IWorksheetControl = myWorksheetControlCreator.Invoke(aType, aDockContainerItemTab.Text)
        If aControl Is Nothing Then Exit Sub
        ' State is loaded before the name is set, so the tab text wins over any name kept in the
        ' saved state.
        aControl.LoadFromXML(e.CustomXmlElement)
        aControl.WorksheetName = aDockContainerItemTab.Text
        aDockContainerItemTab.Icon = aControl.WorksheetIcon
        Dim aNewWorksheet As Worksheet = New Worksheet(aDockContainerItemTab, myWorkbook)
        ' Events are hooked before the control is added, as in AddNewWorksheet, so a name change
        ' raised during AddControl still reaches the tab.
        AddNameChangedHandlerToControl(aControl)
        aNewWorksheet.AddControl(aControl)
        aDockContainerItemTab.Control = aNewWorksheet
        ' Tabs restored from a layout are new TabItems and need the mouse handler attached.
        AddMouseDownHandlersToAllTabs()
    End Sub
    ''' <summary>
    ''' Creates a new dock container item and associated worksheet
    ''' </summary>
    ''' <param name="aControl"></param>
    Public Sub AddNewWorksheet(aControl As IWorksheetControl, aCurrentWorkbook As Workbook)
        ' Any failure is logged and swallowed, so the caller gets no sign that the tab was not
        ' added.
        Try
            ' The item's internal name is a random non-negative integer in text form, such as
            ' "1804289383"; the tab shows only the second argument, the worksheet name.
            Dim aRandom As New Random()
            'The Dock Container Item Tab doesn't like short names - more checks may be required.
            Dim aDockContainerItemTab As DockContainerItem = New DockContainerItem(aRandom.Next().ToString(), aControl.WorksheetName)
            aDockContainerItemTab.Icon = aControl.WorksheetIcon
            Dim aNewWorksheet As Worksheet = New Worksheet(aDockContainerItemTab, aCurrentWorkbook)
            AddNameChangedHandlerToControl(aControl)
            aNewWorksheet.AddControl(aControl)
            aDockContainerItemTab.Control = aNewWorksheet
            ' With no bars, GetDefaultBar loads a definition holding one empty document bar. Every
            ' new tab goes into the first bar, whichever bar the user last worked in.
            If DotNetBarManager1.Bars.Count < 1 Then GetDefaultBar()

            DotNetBarManager1.Bars.Item(0).Items.Add(aDockContainerItemTab)
            'Set new tab as the active tab
            DotNetBarManager1.Bars.Item(0).SelectedDockTab = DotNetBarManager1.Bars.Item(0).Items.Count - 1
            ' A hidden first bar is shown again so the new tab is visible.
            If DotNetBarManager1.Bars.Item(0).Visible = False Then DotNetBarManager1.Bars.Item(0).Visible = True

            'If the workbook is locked then it needs to be unlocked to allow more tabs
            UnlockWorkbook()
            ' Recalculates the bar layout after the new tab and the strip height change from
            ' UnlockWorkbook.
            DotNetBarManager1.Bars.Item(0).RecalcLayout()
            ' The new tab's TabItem gets its mouse handler here.
            AddMouseDownHandlersToAllTabs()
        Catch ex As Exception
            logger.Error(ex, "{5F09DFE5-F269-4C0C-AA03-74BCBFD477E1}", "Error adding new Worksheet Control")
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches tab clicks by button. Middle-click closes the tab. Right-click opens a context
    ''' menu handled by HandleContextMenuClick. A left double-click outside the close button
    ''' maximises the tab. Public so AddMouseDownHandlersToAllTabs can attach it; sender must be a
    ''' TabItem for any action to happen.
    ''' </summary>
    Public Sub HandleTabMouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Middle Then
            If TypeOf sender Is TabItem Then
                Dim aTabFound As Boolean = False
                ' The bars are searched for the one that owns the tab, because CloseDockTab must
                ' be called on that bar.
                For Each aBar As Bar In DotNetBarManager1.Bars

                    For Each aTab As TabItem In aBar.DockTabControl.Tabs
                        If ReferenceEquals(sender, aTab) Then aTabFound = True
                        If aTabFound Then Exit For
                    Next

                    If aTabFound Then
                        ' If the user declines, the method returns before CloseDockTab and the tab
                        ' stays open.
                        If My.Settings.ConfirmBeforeClosingWorksheet Then
                            Using aConfirmForm As ConfirmCloseForm = New ConfirmCloseForm
                                If aConfirmForm.ShowDialog(Me.ParentForm) <> DialogResult.Yes Then Exit Sub
                            End Using
                        End If
                        aBar.CloseDockTab(CType(CType(sender, TabItem).AttachedItem, DockContainerItem))
                        Exit Sub

                    End If
                Next
            End If
        ElseIf e.Button = MouseButtons.Right Then
            If TypeOf sender Is TabItem Then
                For Each aBar As Bar In DotNetBarManager1.Bars

                    For Each aTab As TabItem In aBar.DockTabControl.Tabs
                        If ReferenceEquals(sender, aTab) Then

                            ' A new menu is built on every right-click. Its Tag carries the
                            ' clicked tab, which HandleContextMenuClick reads back from
                            ' sender.Tag.
                            Dim aMenu As ContextMenuStrip = New ContextMenuStrip
                            aMenu.Tag = aTab
                            AddHandler aMenu.ItemClicked, AddressOf HandleContextMenuClick
                            ' The menu is released after it closes, deferred so the click handling runs first.
                            AddHandler aMenu.Closed, Sub(aMenuSender As Object, aClosedArgs As ToolStripDropDownClosedEventArgs) Me.BeginInvoke(New MethodInvoker(AddressOf aMenu.Dispose))
                            ' These four items always appear. Their text is matched literally by
                            ' the Select Case in HandleContextMenuClick, so renaming an item here
                            ' needs the matching Case changed too.
                            aMenu.Items.Add("Close Tab")
                            aMenu.Items.Add("Close All But This")
                            aMenu.Items.Add("Close All Tabs")
                            aMenu.Items.Add("Maximise Display")

                            ' Rename and Duplicate appear only when the tab holds a Worksheet with
                            ' a control. Duplication uses the same CanBeSavedInLayout test as
                            ' layout saving, because both depend on SaveToXML and LoadFromXML.
                            Dim aCanBeRenamed As Boolean = False
                            Dim aCanBeDuplicated As Boolean = False
                            If aTab.AttachedItem IsNot Nothing AndAlso
                                TypeOf aTab.AttachedItem Is DockContainerItem AndAlso
                                DirectCast(aTab.AttachedItem, DockContainerItem).Control IsNot Nothing AndAlso
                                TypeOf DirectCast(aTab.AttachedItem, DockContainerItem).Control Is Worksheet AndAlso
                                CType(DirectCast(aTab.AttachedItem, DockContainerItem).Control, Worksheet).WorksheetControl IsNot Nothing Then

                                Dim aWorksheetControl As IWorksheetControl = CType(DirectCast(aTab.AttachedItem, DockContainerItem).Control, Worksheet).WorksheetControl
                                aCanBeRenamed = aWorksheetControl.RenameAllowed
                                aCanBeDuplicated = aWorksheetControl.CanBeSavedInLayout
                            End If

                            If aCanBeRenamed Then
                                aMenu.Items.Add("Rename")
                            End If

                            If aCanBeDuplicated Then
                                aMenu.Items.Add("Duplicate Worksheet")
                            End If

                            ' Shown at the click point relative to the bar's tab control. Exit For
                            ' ends only the tab scan; the loop over bars carries on.
                            aMenu.Show(aBar.DockTabControl, e.Location)
                            Exit For
                        End If
                    Next
                Next
            End If
        ElseIf e.Button = MouseButtons.Left Then
            ' Clicks = 2 marks the second press of a double-click; single left clicks do nothing
            ' here.
            If e.Clicks = 2 Then
                'Double click
                If TypeOf sender Is TabItem Then
                    ' A double-click that lands on the close button does not maximise the tab.
                    If Not CType(sender, TabItem).CloseButtonBounds.Contains(e.Location) Then
                        MaximizeTab(CType(sender, TabItem))
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' sender is the ContextMenuStrip built in HandleTabMouseDown, and its Tag, read late-bound, is
    ''' the clicked TabItem. Each Case matches a menu item's text exactly.
    ''' </summary>
    Private Sub HandleContextMenuClick(sender As Object, e As ToolStripItemClickedEventArgs)
        Dim aObjectClicked As String = e.ClickedItem.Text
        Select Case (aObjectClicked)
            Case "Close Tab"
                'Locate Tab that has been selected
                Dim aTab As TabItem = sender.Tag
                ' The tab is closed only if some bar still holds it, and only after the optional
                ' confirmation; declining exits without closing.
                Dim aTabFound As Boolean = False
                For Each aBar As Bar In DotNetBarManager1.Bars
                    For Each a As TabItem In aBar.DockTabControl.Tabs
                        If ReferenceEquals(aTab, a) Then aTabFound = True
                    Next
                    If aTabFound Then
                        If My.Settings.ConfirmBeforeClosingWorksheet Then
                            Using aConfirmForm As ConfirmCloseForm = New ConfirmCloseForm
                                If aConfirmForm.ShowDialog(Me.ParentForm) <> DialogResult.Yes Then Exit Sub
                            End Using
                        End If
                        aBar.CloseDockTab(CType(aTab.AttachedItem, DockContainerItem))
                        Exit Sub
                    End If
                Next
            Case "Close All But This"
                'Locate Tab that has been selected
                Dim aTabToKeepOpen As TabItem = sender.Tag
                For Each aBar As Bar In DotNetBarManager1.Bars
                    ' Tabs are gathered first and closed afterwards, because closing inside the
                    ' For Each would change the collection being walked. Every bar is processed,
                    ' so tabs in other bars close too, and the kept tab is skipped wherever it is.
                    Dim aTabtoClose As New List(Of TabItem)
                    For Each a As TabItem In aBar.DockTabControl.Tabs
                        If Not ReferenceEquals(aTabToKeepOpen, a) Then
                            'Close all of these.
                            aTabtoClose.Add(a)
                        End If

                    Next
                    'Close tabs
                    For Each aCloseTab As TabItem In aTabtoClose
                        aBar.CloseDockTab(CType(aCloseTab.AttachedItem, DockContainerItem))
                    Next
                Next

            Case "Close All Tabs"
                ' No confirmation is asked here beyond what HandleDockTabClosing does for each
                ' tab.
                CloseAllTabs()
            Case "Rename"
                Dim aTab As TabItem = sender.Tag

                ' An empty answer, which is also what Cancel returns, or an unchanged name ends
                ' the case with nothing raised.
                Dim aNewValue As String = InputBox("Please enter a new name for the item", "BrivoVik", aTab.Text)
                If aNewValue = "" Then Exit Select
                If aNewValue = aTab.Text Then Exit Select
                If aTab.AttachedItem Is Nothing Then Exit Select
                If TypeOf aTab.AttachedItem IsNot DockContainerItem Then Exit Select
                If CType(aTab.AttachedItem, DockContainerItem).Control Is Nothing Then Exit Select
                If TypeOf CType(aTab.AttachedItem, DockContainerItem).Control IsNot Worksheet Then Exit Select
                If CType(CType(aTab.AttachedItem, DockContainerItem).Control, Worksheet).WorksheetControl Is Nothing Then Exit Select
                Dim aWorksheetControl As IWorksheetControl = CType(CType(aTab.AttachedItem, DockContainerItem).Control, Worksheet).WorksheetControl
                ' The rename is handed to WorksheetRenameRequired listeners; in this class the tab
                ' text changes only through ControlNameChanged.
                RaiseEvent WorksheetRenameRequired(aWorksheetControl, aNewValue)
            Case "Maximise Display"
                Dim aTab As TabItem = sender.Tag
                MaximizeTab(aTab)
            Case "Duplicate Worksheet"
                Dim aTab As TabItem = sender.Tag
                If aTab.AttachedItem IsNot Nothing AndAlso
                    TypeOf aTab.AttachedItem Is DockContainerItem AndAlso
                    DirectCast(aTab.AttachedItem, DockContainerItem).Control IsNot Nothing AndAlso
                    TypeOf DirectCast(aTab.AttachedItem, DockContainerItem).Control Is Worksheet AndAlso
                    CType(DirectCast(aTab.AttachedItem, DockContainerItem).Control, Worksheet).WorksheetControl IsNot Nothing Then

                    Dim aWorksheetControl As IWorksheetControl = CType(DirectCast(aTab.AttachedItem, DockContainerItem).Control, Worksheet).WorksheetControl
                    'The tab selected can be duplicated - create a new instance and save the current state

                    Dim aSavedState As XmlDocument = New XmlDocument
                    ' A detached "root" element of a throwaway document holds the saved state just
                    ' long enough to load it into the copy.
                    Dim aXMLParentElement As XmlElement = aSavedState.CreateElement("root")


                    aWorksheetControl.SaveToXML(aXMLParentElement)

                    Dim aTypeToCreate As Type = aWorksheetControl.GetType()
                    ' For example, "Sales" becomes "Sales - Copy", and duplicating that copy gives
                    ' "Sales - Copy - Copy".
                    Dim aDuplicateWorksheetName As String = aWorksheetControl.WorksheetName & " - Copy"
                    ' The copy is made through the same creator used for layout restore, with the
                    ' original's concrete type.
                    Dim aNewControl As IWorksheetControl = myWorksheetControlCreator.Invoke(aTypeToCreate, aDuplicateWorksheetName)
                    'Load  state
                    aNewControl.LoadFromXML(aXMLParentElement)
                    'Ensure name is correct
                    aNewControl.WorksheetName = aDuplicateWorksheetName
                    ' The copy joins myWorkbook and, through AddNewWorksheet, becomes the selected
                    ' tab of the first bar, whichever bar held the original.
                    AddNewWorksheet(aNewControl, myWorkbook)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Selects the tab in the bar that holds it, then moves its worksheet control into Panel1 and
    ''' brings the panel to the front. The Worksheet is passed along, and HandleCloseMaximizePanel
    ''' later returns the control to Panel1.OldContainer. The ribbon refresh is raised even when
    ''' nothing was moved.
    ''' </summary>
    Private Sub MaximizeTab(aTabToMaximize As TabItem)
        If aTabToMaximize.AttachedItem Is Nothing Then Exit Sub
        If TypeOf aTabToMaximize.AttachedItem Is DockContainerItem Then

            Dim aTabFound As Boolean = False
            For Each aBar As Bar In DotNetBarManager1.Bars
                For Each a As TabItem In aBar.DockTabControl.Tabs
                    If ReferenceEquals(aTabToMaximize, a) Then
                        aTabFound = True
                        Exit For
                    End If
                Next
                If aTabFound Then
                    aBar.SelectedDockContainerItem = CType(aTabToMaximize.AttachedItem, DockContainerItem)
                    Exit For
                End If
            Next

            ' Only a tab holding a Worksheet with a control is moved; otherwise only the selection
            ' changes.
            If CType(aTabToMaximize.AttachedItem, DockContainerItem).Control IsNot Nothing AndAlso
                TypeOf CType(aTabToMaximize.AttachedItem, DockContainerItem).Control Is Worksheet AndAlso
                CType(CType(aTabToMaximize.AttachedItem, DockContainerItem).Control, Worksheet).WorksheetControl IsNot Nothing Then

                Dim aWorksheetControl As IWorksheetControl = CType(CType(aTabToMaximize.AttachedItem, DockContainerItem).Control, Worksheet).WorksheetControl
                Panel1.BringToFront()
                Panel1.AddControl(aWorksheetControl, aWorksheetControl.WorksheetName, CType(CType(aTabToMaximize.AttachedItem, DockContainerItem).Control, Worksheet))
            End If
        End If

        RaiseEvent ForceRefreshOfRibbonBarItems()
    End Sub

    ''' <summary>
    ''' Closes every tab in every bar, each through CloseDockTab, so HandleDockTabClosing can still
    ''' veto or tear down each worksheet. The tabs of a bar are listed before any is closed, so the
    ''' collection is not changed while it is being walked.
    ''' </summary>
    Public Sub CloseAllTabs()
        For Each aBar As Bar In DotNetBarManager1.Bars
            Dim aTabtoClose As New List(Of TabItem)
            For Each a As TabItem In aBar.DockTabControl.Tabs
                aTabtoClose.Add(a)
            Next
            'Close tabs
            For Each aCloseTab As TabItem In aTabtoClose
                aBar.CloseDockTab(CType(aCloseTab.AttachedItem, DockContainerItem))

            Next

        Next

    End Sub
    ''' <summary>
    ''' Adds a name changed sub used to update tabs with the controls name
    ''' in the case that it is changed from within.
    ''' </summary>
    ''' <param name="aControl"></param>
    Public Sub AddNameChangedHandlerToControl(aControl As IWorksheetControl)
        ' Subscribes to three of the control's events. Each call adds another subscription, so
        ' calling this twice for one control would run each handler twice.
        AddHandler aControl.WorksheetNameChanged, AddressOf ControlNameChanged
        AddHandler aControl.AddNewWorksheet, AddressOf HandleNewControlFromWorksheetItem
        AddHandler aControl.RequestCloseWorksheet, AddressOf HandeRequestCloseWorksheet
    End Sub

    ''' <summary>
    ''' Forwards a worksheet's own close request to the same tab lookup used for programmatic
    ''' closes.
    ''' </summary>
    Private Sub HandeRequestCloseWorksheet(sender As IWorksheetControl)
        HandleCloseWorksheet(sender)
    End Sub

    ''' <summary>
    ''' Closes the tab for the specified worksheet
    ''' </summary>
    ''' <param name="sender"></param>
    Private Sub HandleCloseWorksheet(sender As IWorksheetControl)
        ' Finds the tab whose Worksheet wraps this exact control, compared by reference, and
        ' closes it through its bar, which runs HandleDockTabClosing. The search stops at the
        ' first match, and nothing happens if no tab matches.
        For Each aBar As Bar In DotNetBarManager1.Bars
            For Each a As DockContainerItem In aBar.Items
                If ReferenceEquals(sender, CType(a.Control, Worksheet).WorksheetControl) Then
                    aBar.CloseDockTab(a)
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Updates the name of the tab to match that of the control
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="aNewName"></param>
    Public Sub ControlNameChanged(sender As Object, aNewName As String)
        ' Matches the control by reference across all bars, sets that tab's text, and then raises
        ' TabNameChanged. Only the first match is updated; if no tab holds the control, no event
        ' is raised.
        For Each aBar As Bar In DotNetBarManager1.Bars
            For Each a As DockContainerItem In aBar.Items
                If ReferenceEquals(sender, CType(a.Control, Worksheet).WorksheetControl) Then
                    a.Text = aNewName
                    RaiseEvent TabNameChanged(sender)
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Re-raises a worksheet's request for a new control as AddNewControl. The sender is not passed
    ''' on, and no tab is created here.
    ''' </summary>
    Private Sub HandleNewControlFromWorksheetItem(sender As IWorksheetControl, aControl As IWorksheetControl)
        RaiseEvent AddNewControl(aControl)
    End Sub

    ''' <summary>
    ''' Tears down a closing Worksheet tab in a fixed order. First comes the optional confirmation,
    ''' then the control's own CloseWorksheet veto, then the WorksheetClosing event. After that, its
    ''' ribbon bars, filter and scoreboard ribbons, underlying control and the Worksheet are
    ''' disposed. Any cancel exits before RemoveDockTab is set, so the tab stays open.
    ''' </summary>
    Public Sub HandleDockTabClosing(sender As Object, e As DockTabClosingEventArgs)
        If TypeOf (e.DockContainerItem.Control) Is Worksheet Then
            ' Confirmation here is limited to closes whose source is the mouse.
            If e.Source = eEventSource.Mouse Then
                If My.Settings.ConfirmBeforeClosingWorksheet Then
                    Using aConfirmForm As ConfirmCloseForm = New ConfirmCloseForm
                        If aConfirmForm.ShowDialog(Me.ParentForm) <> DialogResult.Yes Then
                            e.Cancel = True
                            Exit Sub
                        End If
                    End Using
                End If
            End If
            Dim aXtraTab As Worksheet = CType(e.DockContainerItem.Control, Worksheet)


            If aXtraTab.WorksheetControl IsNot Nothing Then
                ' False from CloseWorksheet cancels the close, so a control can keep its tab open.
                If aXtraTab.WorksheetControl.CloseWorksheet() = False Then
                    e.Cancel = True
                    Exit Sub
                Else
                    ' Listeners hear of the close before any disposal, while the control is still
                    ' whole.
                    RaiseEvent WorksheetClosing(aXtraTab.WorksheetControl)
                    'Raised already if cancel.
                    If aXtraTab.WorksheetControl Is Nothing Then Exit Sub

                    ' Controls implementing IWorksheetControlInternal supply their own bars; other
                    ' controls use the bars cached by GetWorksheetRibbonStructureForTab, the same
                    ' way each kind was obtained there.
                    If GetType(IWorksheetControlInternal).IsAssignableFrom(aXtraTab.WorksheetControl.GetType()) Then
                        Dim aWorksheetControlInternal As IWorksheetControlInternal = CType(aXtraTab.WorksheetControl, IWorksheetControlInternal)
                        Dim aBuiltRibbonBars As RibbonBar() = aWorksheetControlInternal.GetRibbonBar()
                        If aBuiltRibbonBars IsNot Nothing Then
                            For Each aRibbonBar In aBuiltRibbonBars
                                aRibbonBar.Dispose()
                            Next
                        End If
                    ElseIf myDictionaryOfRibbonBars.ContainsKey(aXtraTab.WorksheetControl.ControlID) Then
                        Dim aBuiltRibbonBars As RibbonBar() = myDictionaryOfRibbonBars(aXtraTab.WorksheetControl.ControlID).RibbonBars
                        If aBuiltRibbonBars IsNot Nothing Then
                            For Each aRibbonBar In aBuiltRibbonBars
                                aRibbonBar.Dispose()
                            Next
                        End If
                    End If

                    'See if new filter control on stack should be displayed.
                    If GetType(IFilterableControl).IsAssignableFrom(aXtraTab.WorksheetControl.GetType()) Then
                        ' The filter control is looked up by the filter object's ControlID, the
                        ' key it was cached under when ribbons were built.
                        Dim aFilterObject As FilterObject = CType(aXtraTab.WorksheetControl, IFilterableControl).FilterObject
                        If aFilterObject IsNot Nothing Then
                            Dim aID As Guid = aFilterObject.ControlID

                            Dim aFilterControl As FilterControl = Nothing
                            'See if dictionary contains type for this filter control
                            If myDictionaryOfFilterControls.TryGetValue(aID, aFilterControl) Then
                                aFilterControl.RibbonBar1.Dispose()
                            End If
                        End If
                    End If

                    If GetType(IConfigurableScoreboardAppearance).IsAssignableFrom(aXtraTab.WorksheetControl.GetType()) Then
                        Dim aConfigurableScoreboardAppearance As IConfigurableScoreboardAppearance = CType(aXtraTab.WorksheetControl, IConfigurableScoreboardAppearance)
                        If aConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel IsNot Nothing Then
                            ' This uses the control's own ControlID, the key the view was cached
                            ' under.
                            Dim aControlID As Guid = aConfigurableScoreboardAppearance.ControlID
                            Dim aScoreboardAppearanceView As ScoreboardAppearanceView = Nothing
                            If myDictionaryOfScoreboardAppearanceViews.TryGetValue(aControlID, aScoreboardAppearanceView) Then
                                aScoreboardAppearanceView.RibbonBar.Dispose()
                            End If
                        End If
                    End If

                    ' The underlying WinForms control is disposed inside Try, so a failure is
                    ' logged and the Worksheet below is still disposed.
                    Try
                        aXtraTab.WorksheetControl.WorksheetControl.Dispose()
                    Catch ex As Exception
                        logger.Error(ex, "{C9FB80CB-B065-48B0-8B04-F3A7D34FEDE9}", "Error disposing control")
                    End Try
                End If
                ' The Worksheet is disposed even when it had no control.
                aXtraTab.Dispose()
            End If
        End If

        ' Reached for every close not cancelled above, including tabs whose control is not a
        ' Worksheet.
        e.RemoveDockTab = True
    End Sub

    ''' <summary>
    ''' Hides the tab strip by setting its height to zero in every bar on DockSite9, and locks each
    ''' Worksheet. UnlockWorkbook reverses both with a 25-pixel strip, and AddNewWorksheet always
    ''' calls it, so adding a tab unlocks the whole workbook.
    ''' </summary>
    Public Sub LockWorkbook()
        For Each a As Control In DockSite9.Controls
            If TypeOf a Is Bar Then
                CType(a, Bar).DockTabStripHeight = 0
                For Each aDockContainerItem As DockContainerItem In CType(a, Bar).Items
                    If TypeOf aDockContainerItem.Control Is Worksheet Then CType(aDockContainerItem.Control, Worksheet).LockWorksheet()
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlocks every Worksheet in every bar on DockSite9, not only the newest one.
    ''' </summary>
    Public Sub UnlockWorkbook()
        For Each a As Control In DockSite9.Controls
            If TypeOf a Is Bar Then
                CType(a, Bar).DockTabStripHeight = 25
                For Each aDockContainerItem As DockContainerItem In CType(a, Bar).Items
                    If TypeOf aDockContainerItem.Control Is Worksheet Then CType(aDockContainerItem.Control, Worksheet).UnlockWorksheet()
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects a control's ribbon bars in a fixed order. First come its own or converted plug-in
    ''' bars, then the filter ribbon if it is filterable with a filter object, then the scoreboard
    ''' appearance ribbon if it has a view model. For example, a plug-in with two bars and both
    ''' extras gives four bars in that order. With none of these, the array stays Nothing.
    ''' </summary>
    Private Function GetWorksheetRibbonStructureForTab(aWorksheetControl As IWorksheetControl, aShouldSelect As Boolean) As WorksheetRibbonStructure
        'See if this control has ribbon bars - save lookup time
        Dim aRibbonBars As RibbonBar() = Nothing


        If GetType(IWorksheetControlInternal).IsAssignableFrom(aWorksheetControl.GetType()) Then
            Dim aWorksheetControlInternal As IWorksheetControlInternal = CType(aWorksheetControl, IWorksheetControlInternal)
            aRibbonBars = aWorksheetControlInternal.GetRibbonBar()
        ElseIf myDictionaryOfRibbonBars.ContainsKey(aWorksheetControl.ControlID) = False Then
            ' The plug-in bars are converted once; the array is cached under ControlID, reused on
            ' later calls, and disposed in HandleDockTabClosing.
            aRibbonBars = PlugInRibbonBarHelpers.ConvertHHRibbonBarsToRibbonBars(aWorksheetControl.GetRibbonBars(), Nothing)
            myDictionaryOfRibbonBars.Add(aWorksheetControl.ControlID, New BuiltRibbonBarContainer With {.RibbonBars = aRibbonBars})
        Else
            aRibbonBars = myDictionaryOfRibbonBars(aWorksheetControl.ControlID).RibbonBars
        End If

        'See if new filter control on stack should be displayed.
        If GetType(IFilterableControl).IsAssignableFrom(aWorksheetControl.GetType()) Then
            Dim aFilterObject As FilterObject = CType(aWorksheetControl, IFilterableControl).FilterObject
            If aFilterObject IsNot Nothing Then
                Dim aID As Guid = aFilterObject.ControlID


                'See if dictionary contains type for this filter control
                Dim aFilterControl As FilterControl = Nothing
                ' A FilterControl is created on the first request, with the shared global filters
                ' and an empty list of filterable controls, and is reused for the same filter ID
                ' afterwards.
                If myDictionaryOfFilterControls.TryGetValue(aID, aFilterControl) = False Then
                    aFilterControl = New FilterControl(New FilterTree(aFilterObject), myListOfGlobalFilters, New List(Of IFilterableControl))
                    myDictionaryOfFilterControls.Add(aID, aFilterControl)
                End If

                If aRibbonBars Is Nothing Then
                    aRibbonBars = {aFilterControl.RibbonBar1}
                Else
                    ' A new array is built, so the cached plug-in array never gains the filter bar
                    ' and repeated calls don't add it again.
                    aRibbonBars = New List(Of RibbonBar)(aRibbonBars) From {aFilterControl.RibbonBar1}.ToArray()
                End If
            End If
        End If


        'See if scoreboard appearance changing may be available
        If GetType(IConfigurableScoreboardAppearance).IsAssignableFrom(aWorksheetControl.GetType()) Then
            Dim aScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel = CType(aWorksheetControl, IConfigurableScoreboardAppearance).ScoreboardAppearanceViewModel
            If aScoreboardAppearanceViewModel IsNot Nothing Then
                Dim aID As Guid = CType(aWorksheetControl, IConfigurableScoreboardAppearance).ControlID
                Dim aScoreboardAppearanceView As ScoreboardAppearanceView = Nothing

                'See if dictionary contains a view for this control
                If myDictionaryOfScoreboardAppearanceViews.TryGetValue(aID, aScoreboardAppearanceView) = False Then
                    ' One view is created per control ID and reused, so its RibbonBar is the one
                    ' HandleDockTabClosing disposes.
                    aScoreboardAppearanceView = New ScoreboardAppearanceView(aScoreboardAppearanceViewModel)
                    myDictionaryOfScoreboardAppearanceViews.Add(aID, aScoreboardAppearanceView)
                End If

                If aRibbonBars Is Nothing Then
                    aRibbonBars = {aScoreboardAppearanceView.RibbonBar}
                Else
                    aRibbonBars = New List(Of RibbonBar)(aRibbonBars) From {aScoreboardAppearanceView.RibbonBar}.ToArray()
                End If
            End If
        End If

        ' aShouldSelect passes through unchanged, telling the caller whether this worksheet's
        ' ribbon should be selected.
        Return New WorksheetRibbonStructure(aWorksheetControl.WorksheetName, aRibbonBars, aShouldSelect, aWorksheetControl)
    End Function

    ''' <summary>
    ''' Gets all the ribbon bars for the active tab.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetRibbonBarsForAllControls(e As DockTabChangeEventArgs) As List(Of WorksheetRibbonStructure)
        'Array to store which should be selected'
        Dim aList As List(Of WorksheetRibbonStructure) = New List(Of WorksheetRibbonStructure)

        ' When a worksheet is maximised, only it is reported, and it is marked to be selected.
        If Panel1.IsMaximised AndAlso Panel1.ContainedControl IsNot Nothing Then
            aList.Add(GetWorksheetRibbonStructureForTab(Panel1.ContainedControl, True))
        Else

            ' Otherwise there is at most one entry per bar, for its selected tab, since the item
            ' loop exits at the bar's first Worksheet item. While the bar still reports the change
            ' event's old tab as selected, the event's new tab is reported and marked to select.
            ' Example: with no event and one bar with tab B selected, the result is one entry for
            ' B with aShouldSelect False.
            For Each aBar As Bar In DotNetBarManager1.Bars
                For Each a As DockContainerItem In aBar.Items
                    If TypeOf a.Control Is Worksheet Then
                        If e IsNot Nothing AndAlso ReferenceEquals(e.OldTab, aBar.SelectedDockContainerItem) Then
                            aList.Add(GetWorksheetRibbonStructureForTab(CType(e.NewTab.Control, Worksheet).WorksheetControl, True))
                            Exit For
                        End If
                        ' A bar with no selection, no control or no worksheet control contributes
                        ' nothing.
                        If aBar.SelectedDockContainerItem Is Nothing Then Exit For
                        If aBar.SelectedDockContainerItem.Control Is Nothing Then Exit For
                        If CType(aBar.SelectedDockContainerItem.Control, Worksheet).WorksheetControl Is Nothing Then Exit For
                        aList.Add(GetWorksheetRibbonStructureForTab(CType(aBar.SelectedDockContainerItem.Control, Worksheet).WorksheetControl, False))
                        Exit For

                    End If
                Next
            Next
        End If


        ' The list is empty when no bar holds a Worksheet.
        Return aList
    End Function

#Region "Passes keyboard events to current screen"

    ''' <summary>
    ''' Forwards a key press to each bar's selected worksheet whose underlying control is a
    ''' UIScoreboard; other worksheets don't receive it.
    ''' </summary>
    Public Sub PassOnKeyboardShortcutsToFocussedWorksheet(e As KeyEventArgs)
        For Each aBar As Bar In DotNetBarManager1.Bars
            If aBar.SelectedDockContainerItem IsNot Nothing AndAlso
                TypeOf (aBar.SelectedDockContainerItem.Control) Is Worksheet AndAlso
                TypeOf (CType(aBar.SelectedDockContainerItem.Control, Worksheet).WorksheetControl.WorksheetControl) Is UIScoreboard Then
                CType(CType(aBar.SelectedDockContainerItem.Control, Worksheet).WorksheetControl.WorksheetControl, UIScoreboard).UIScoreboard_KeyDown(e)
            End If
        Next
    End Sub

#End Region

#Region "Style and Design"
    Private Enum eTabControlDemoState
        ClickAndHold
        DragAndPlace
    End Enum


    Public Sub SetBlackBackground()
    End Sub

    Public Sub SetWhiteBackground()
    End Sub

#End Region

#Region "Setup Bars"
    ''' <summary>
    ''' Creates a default bar to add items to if none exists
    ''' </summary>
    Public Sub GetDefaultBar()
        'Set one DotNetBarManager definition for everything - much less messy.
        DotNetBarManager1.Definition = "<dotnetbar version=""6"" fullmenus=""false"" fullmenushover=""true"" tooltips=""true"" scintooltip=""false"" animation=""6""><items /><bars /><docksite size=""0"" dockingside=""Top"" /><docksite size=""0"" dockingside=""Bottom"" />" &
                                       "<docksite size=""0"" dockingside=""Left"" /><docksite size=""0"" dockingside=""Right"" /><documents>" &
                                       "<dockcontainer orientation=""0"" w=""0"" h=""0""><barcontainer w=""868"" h=""330"">" &
                                       "<bar name=""Workbook 2"" candockleft=""false"" candockright=""false"" candocktop=""false"" candockbottom=""false"" candockdoc=""true"" candocktab=""true"" text="""" " &
                                       "dockline=""0"" grabhandle=""0"" menubar=""false"" stretch=""true"" style=""9"" wrapdock=""false"" wrapfloat=""true"" canundock=""false"" state=""2"" dockside=""5"" visible=""true"" custom=""false"" canhide=""true"" imagesize=""0"" itemsp=""0"" themes=""false"" cancust=""false"" fontname=""Microsoft Sans Serif"" fontemsize=""8.25"" fontstyle=""0"" layout=""2"" eqbutton=""false"" showtab=""true"" tabalign=""2"">" &
                                       "<items />" &
                                       "</bar></barcontainer></dockcontainer></documents><popups /></dotnetbar>"
    End Sub
#End Region


End Class
