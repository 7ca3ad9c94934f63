Imports System.IO
Imports System.Threading
Imports BrivoVik.Desktop
Imports DevComponents.DotNetBar
Imports Xunit

' WinForms under Mono (libgdiplus) takes one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Main and its workbook behind the licence check: the tests create Main as the start does once
''' the licence has passed (the never shown invoke form, the UI context, no plug-ins).
''' </summary>
Public Class MainTests
    Implements IClassFixture(Of MainTests.StartedMain)

    ''' <summary>
    ''' The program finds its data folder beside the entry assembly, which a test domain has none
    ''' of: an empty program beside the test's copy of the data is run once to be it.
    ''' </summary>
    Private Shared Sub EnsureEntryAssembly()
        ' The host is only needed where no entry assembly exists. Otherwise the real entry
        ' assembly is kept.
        If Reflection.Assembly.GetEntryAssembly() IsNot Nothing Then Exit Sub
        Dim myFolder As String = Path.GetDirectoryName(GetType(MainTests).Assembly.Location)
        Dim myPath As String = Path.Combine(myFolder, "EntryHost.exe")
        ' The host is built once and reused on later runs. Reflection.Emit with
        ' AssemblyBuilderAccess.Save writes an exe whose only method, Main, just returns.
        If Not File.Exists(myPath) Then
            Dim myAssembly = AppDomain.CurrentDomain.DefineDynamicAssembly(New Reflection.AssemblyName("EntryHost"), Reflection.Emit.AssemblyBuilderAccess.Save, myFolder)
            Dim myType = myAssembly.DefineDynamicModule("EntryHost", "EntryHost.exe").DefineType("EntryHost.Program", Reflection.TypeAttributes.Public Or Reflection.TypeAttributes.Sealed)
            Dim myMain = myType.DefineMethod("Main", Reflection.MethodAttributes.Public Or Reflection.MethodAttributes.Static, GetType(Void), {GetType(String())})
            myMain.GetILGenerator().Emit(Reflection.Emit.OpCodes.Ret)
            myType.CreateType()
            ' The entry point is set before Save so the written file is a console program that
            ' ExecuteAssembly can run.
            myAssembly.SetEntryPoint(myMain, Reflection.Emit.PEFileKinds.ConsoleApplication)
            myAssembly.Save("EntryHost.exe")
        End If
        ' Running the host with ExecuteAssembly in the current domain makes it this domain's entry
        ' assembly. GetEntryAssembly then points at the test folder.
        AppDomain.CurrentDomain.ExecuteAssembly(myPath)
    End Sub

    ''' <summary>
    ''' Main as the start creates it once the licence has passed, once for the class as once a
    ''' process in the program (its modules are set up once); its windows close with the class.
    ''' </summary>
    Public Class StartedMain
        Implements IDisposable

        Public ReadOnly Property Main As Main

        Public Sub New()
            ' This comes first, so that the entry assembly exists before any of the program's
            ' setup runs.
            EnsureEntryAssembly()
            UserOptions.Initialize(UserOptions.UserOptionsMode.Local)
            ' The program's own settings (Friend in the program): no project remembered from before.
            Dim mySettings = DirectCast(GetType(Main).Assembly.GetType("BrivoVik.Desktop.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
            ' Setting by name changes the shared Default settings object in memory, and Main reads
            ' that object when it is built.
            mySettings("MRU_ProjectPath") = ""
            mySettings("CleanShutdown") = False
            ' The invoke form is a shared module field. It is created and shown only if none
            ' exists yet, so the process has one.
            If MainModule.FORM_FOR_INVOKE Is Nothing Then
                MainModule.FORM_FOR_INVOKE = New FormForInvoke
                MainModule.FORM_FOR_INVOKE.Show()
            End If
            ' The constructing thread's current context becomes the program's UI context, and Main
            ' is built on that same thread.
            MainModule.UISyncContext = SynchronizationContext.Current
            Main = New Main(New Dictionary(Of Guid, PlugInInformation), Nothing)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' ToList copies the list because RemoveWorkbook changes ListOfWorkbooks. Each workbook
            ' leaves Main before it is disposed.
            For Each myWorkbook As Workbook In Main.ListOfWorkbooks.ToList()
                Main.RemoveWorkbook(myWorkbook)
                myWorkbook.Dispose()
            Next
            ' Visible forms left open, such as the invoke form, are closed last. The copy again
            ' guards against OpenForms changing during Close.
            For Each myForm As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToList()
                myForm.Close()
            Next
        End Sub
    End Class

    Private ReadOnly myMain As Main

    ''' <summary>
    ''' xUnit passes the class's single StartedMain to every test instance. Each test therefore
    ''' works on the same Main and must leave it with no project loaded.
    ''' </summary>
    Public Sub New(aStartedMain As StartedMain)
        myMain = aStartedMain.Main
    End Sub

    ''' <summary>
    ''' The workbook in use stays open when a project closes (the others close with it).
    ''' </summary>
    Private Shared Sub UseFirstWorkbook(aMain As Main)
        ' Activating the first workbook and focusing its tree makes it the workbook in use. The
        ' caller needs ListOfWorkbooks(0) to exist.
        aMain.ListOfWorkbooks(0).Activate()
        TreeOf(aMain.ListOfWorkbooks(0)).Focus()
    End Sub

    Private Shared Function CommandTexts(aWorkbook As Workbook) As List(Of String)
        Dim myTexts As New List(Of String)
        ' Only direct children are searched. Single throws when there is no RibbonControl1 or more
        ' than one, which fails the test at once.
        Dim myRibbon As RibbonControl = DirectCast(aWorkbook.Controls.Find("RibbonControl1", False).Single(), RibbonControl)
        For Each myTab As RibbonTabItem In myRibbon.Items.OfType(Of RibbonTabItem)()
            For Each myBar As RibbonBar In myTab.Panel.Controls.OfType(Of RibbonBar)()
                For Each myItem As BaseItem In myBar.Items
                    ' Entries read "Tab/Item", for example "File/New Project", which is the form
                    ' the assertions use.
                    myTexts.Add(myTab.Text & "/" & myItem.Text)
                Next
            Next
        Next
        Return myTexts
    End Function

    <Fact>
    Public Sub MainShowsAWorkbookWhoseRibbonHoldsTheCommands()
        ' Assert.Single also proves that Main starts with exactly one workbook.
        Dim myWorkbook As Workbook = Assert.Single(myMain.ListOfWorkbooks)
        Assert.True(myWorkbook.Visible)
        Assert.Same(myMain, myWorkbook.Main)
        Assert.Equal("Workbook 1", myWorkbook.WorkbookName)

        Dim myCommands As List(Of String) = CommandTexts(myWorkbook)
        Assert.Contains("File/New Project", myCommands)
        Assert.Contains("File/Open Project", myCommands)
        Assert.Contains("Timing/Connect", myCommands)
        Assert.Contains("Project Items/Cars", myCommands)
        Assert.Contains("Displays/Scoreboard", myCommands)
        Assert.Contains("Layouts and Reports/New Layout", myCommands)
    End Sub

    ''' <summary>
    ''' Each command of the Displays tab's More Displays bar, and the gap track map's, opens its
    ''' display as a worksheet of the workbook through Main.
    ''' </summary>
    <Fact>
    Public Sub EveryDisplayCommandOpensItsDisplayInTheWorkbook()
        Dim myWorkbook As Workbook = myMain.ListOfWorkbooks(0)
        Dim myRibbon As RibbonControl = DirectCast(myWorkbook.Controls.Find("RibbonControl1", False).Single(), RibbonControl)
        Dim myBars = myRibbon.Items.OfType(Of RibbonTabItem)().Single(Function(x) x.Text = "Displays").Panel.Controls.OfType(Of RibbonBar)()
        Dim myCommands = myBars.Single(Function(x) x.Text = "More Displays").Items.OfType(Of ButtonItem)().ToList()
        ' The gap track map comes from the New Display bar. Adding it lets the final check find
        ' its control type among the opened worksheets.
        myCommands.Add(myBars.Single(Function(x) x.Text = "New Display").Items.OfType(Of ButtonItem)().Single(Function(x) x.Text = "GapTrackMap"))
        Try
            For Each myCommand As ButtonItem In myCommands
                ' Each click must add exactly one worksheet. Except compares with the list taken
                ' before the click, and the command's text names the one that fails.
                Dim myBefore = WorksheetsOf(myWorkbook)
                myCommand.PerformClick()
                Assert.True(WorksheetsOf(myWorkbook).Except(myBefore).Count() = 1, myCommand.Text)
            Next
            ' The first child control of each worksheet is taken as its display.
            Assert.Single(WorksheetsOf(myWorkbook).Where(Function(x) TypeOf x.Controls(0) Is WinFormsControls.TrackMaps.GapTrackMap.GapTrackMapControl))
        Finally
            ' Runs even when an assertion fails, so later tests see the workbook without these
            ' worksheets.
            myWorkbook.CloseAllTabs()
        End Try
    End Sub

    ''' <summary>
    ''' The worksheets of the workbook, each holding one display.
    ''' </summary>
    Private Shared Function WorksheetsOf(aControl As Control) As List(Of Control)
        Dim myList As New List(Of Control)
        For Each myChild As Control In aControl.Controls
            ' Worksheets may sit at any depth, so other children are searched recursively. A
            ' worksheet's own children are not searched.
            If TypeOf myChild Is Worksheet Then myList.Add(myChild) Else myList.AddRange(WorksheetsOf(myChild))
        Next
        Return myList
    End Function

    ''' <summary>
    ''' Answers the new-project window the way a user does: a folder, a name, the empty project.
    ''' </summary>
    Private Shared Function AnswerNewProjectForm(aDirectory As String, aName As String) As EventHandler
        ' The handler runs on every Idle while hooked. A visible new-project window gets the
        ' folder and name filled in before Ok is clicked, which lets the blocked CreateNewProject
        ' return. Hidden windows are skipped.
        Return Sub(sender, e)
                   For Each myForm As NewProjectForm In Application.OpenForms.OfType(Of NewProjectForm)().ToList()
                       If Not myForm.Visible Then Continue For
                       myForm.ProjectDirectory = aDirectory
                       myForm.ProjectName = aName
                       DirectCast(myForm.Controls.Find("btn_Ok", True).Single(), Button).PerformClick()
                   Next
               End Sub
    End Function

    <Fact>
    Public Sub NewProjectIsSavedWithItsDatabaseAndTreeAndLoadsBack()
        Dim myFolder As String = Path.Combine(Path.GetTempPath(), "BrivoVikMainTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(myFolder)
        Dim myAnswer As EventHandler = AnswerNewProjectForm(myFolder, "Spa")
        AddHandler Application.Idle, myAnswer
        Try
            Assert.True(myMain.CreateNewProject())
            RemoveHandler Application.Idle, myAnswer

            Assert.True(myMain.ProjectLoaded)
            Dim myProjectFolder As String = Path.Combine(myFolder, "Spa")
            ' Assert.Single requires exactly one file named Spa, with any extension, in the
            ' project folder.
            Dim myProjectFile As String = Assert.Single(Directory.GetFiles(myProjectFolder, "Spa.*"))
            ' The database files may lie in subfolders, so every directory below the project
            ' folder is searched.
            Assert.NotEmpty(Directory.GetFiles(myProjectFolder, "HHDatabase*", SearchOption.AllDirectories))
            Dim myTree As DevComponents.AdvTree.AdvTree = TreeOf(myMain.ListOfWorkbooks(0))
            Dim myNodeTexts As List(Of String) = AllNodeTexts(myTree.Nodes)
            Assert.Contains("Car Configuration", myNodeTexts)
            Assert.Contains("Layouts", myNodeTexts)

            UseFirstWorkbook(myMain)
            ' An empty tree after the save and close means the later equality can only hold if the
            ' nodes are loaded back from the files.
            myMain.SaveAndCloseProject()
            Assert.False(myMain.ProjectLoaded)
            Assert.Empty(TreeOf(myMain.ListOfWorkbooks(0)).Nodes)

            Assert.True(myMain.OpenProject(myProjectFile))
            Assert.True(myMain.ProjectLoaded)
            ' Equal compares the depth-first texts in order, so the reopened tree must match in
            ' both names and order.
            Assert.Equal(myNodeTexts, AllNodeTexts(TreeOf(myMain.ListOfWorkbooks(0)).Nodes))
        Finally
            ' Removing a handler that is no longer attached has no effect, so Finally can remove
            ' it again.
            RemoveHandler Application.Idle, myAnswer
            UseFirstWorkbook(myMain)
            myMain.CloseProject()
            Directory.Delete(myFolder, True)
        End Try
    End Sub

    ''' <summary>
    ''' File/New Project in a new folder, answered as a user does; the user options ask for the wizard.
    ''' </summary>
    Private Function CreateProjectWithWizard(aFolder As String) As Boolean
        Directory.CreateDirectory(aFolder)
        ' The option is set on the shared UserOptions instance, so it stays in effect for later
        ' uses of Main in this process.
        UserOptions.GetInstance().UseNewProjectWizard = True
        Dim myAnswer As EventHandler = AnswerNewProjectForm(aFolder, "Spa")
        AddHandler Application.Idle, myAnswer
        Try
            ' Returning inside Try still runs Finally, so the handler is removed whether
            ' CreateNewProject returns or throws.
            Return myMain.CreateNewProject()
        Finally
            RemoveHandler Application.Idle, myAnswer
        End Try
    End Function

    Private Sub CloseProject(aFolder As String)
        UseFirstWorkbook(myMain)
        myMain.CloseProject()
        ' The whole folder is deleted, so the project is closed before this.
        Directory.Delete(aFolder, True)
    End Sub

    <Fact>
    Public Sub TheNewProjectWizardAdvancesWhenAChampionshipIsActivated()
        Dim myFolder As String = Path.Combine(Path.GetTempPath(), "BrivoVikMainTests_" & Guid.NewGuid().ToString("N"))
        Try
            Assert.True(CreateProjectWithWizard(myFolder))
            Dim myWizard As NewProjectWelcomeScreen = ControlsOf(myMain.ListOfWorkbooks(0)).OfType(Of NewProjectWelcomeScreen).Single()
            Dim myStates As New List(Of NewProjectWelcomeScreen.eWizardState)
            ' Only the new state of each change is recorded, so the assertion can demand exactly
            ' one change.
            AddHandler myWizard.StateChanged, Sub(anOldState, aNewState) myStates.Add(aNewState)

            ' The user adds a championship (Project Items/Championship), which activates it.
            Dim myAnswer As EventHandler = Sub(sender, e)
                                               ' Every visible add-item window is accepted with its
                                               ' defaults by clicking Ok.
                                               For Each myForm In Application.OpenForms.OfType(Of AddNewItemToTreeForm)().Where(Function(f) f.Visible).ToList()
                                                   DirectCast(myForm.Controls.Find("btn_Ok", True).Single(), Button).PerformClick()
                                               Next
                                           End Sub
            AddHandler Application.Idle, myAnswer
            myMain.AddNewChampionshipProjectItem()
            RemoveHandler Application.Idle, myAnswer

            ' Exactly one state change must happen, and it must be to Track.
            Assert.Equal(NewProjectWelcomeScreen.eWizardState.Track, Assert.Single(myStates))
        Finally
            CloseProject(myFolder)
        End Try
    End Sub

    <Fact>
    Public Sub AGhostSectorOfTheActiveTrackIsTimedFromTwoCrossings()
        Dim myFolder As String = Path.Combine(Path.GetTempPath(), "BrivoVikMainTests_" & Guid.NewGuid().ToString("N"))
        Try
            Assert.True(CreateProjectWithWizard(myFolder))
            ' The user adds a ghost sector from trap A to trap B in the active track's editor.
            myMain.GetActiveTrack().ListOfGhostSectors.Add(New Core.GhostSectorDescription("A to B", "A", "B", ""))

            ' A feed names the track's traps and, later on, car 1 crosses A at 10 s and B at 25 s.
            Dim myData = DirectCast(GetType(Main).GetProperty("DataDistribution", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(myMain), Core.DataDistribution)
            ' A private field read by reflection: the plug-in Main itself created, so the test
            ' checks what the program computes.
            Dim myPlugIn = DirectCast(GetType(Main).GetField("myGhostSectorPlugIn", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(myMain), GhostSectorPlugIn)
            ' The first batch names speed traps A (index 0) and B (index 1) on the track and adds
            ' competitor 1. The later crossings refer to that competitor.
            myData.TandSMessageReceiver.AddMessagesToQueue(New List(Of GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage) From {
                New GalveZa.Core.Definitions.Communication.Messages.AdvTrackInformationMessage(New List(Of Core.Definitions.DataContainers.SectorInfo), New List(Of Core.Definitions.DataContainers.SectorInfo), New List(Of Core.Definitions.DataContainers.SectorInfo),
                    New List(Of Core.Definitions.DataContainers.SpeedTrapInfo) From {New Core.Definitions.DataContainers.SpeedTrapInfo("A", 0), New Core.Definitions.DataContainers.SpeedTrapInfo("B", 1)}, New List(Of Core.Definitions.DataContainers.SectorInfo), "Spa", 7000.0, 0, ""),
                New GalveZa.Core.Definitions.Communication.Messages.CompetitorMessage("1", "1", 0, 0, "GT3", "Team A", "Porsche")})
            ' Crossings are sent only once the plug-in holds a track definition, so they arrive
            ' after the traps are known.
            TickUntil(myData, Function() myPlugIn.TrackDefinition IsNot Nothing)
            myData.TandSMessageReceiver.AddMessagesToQueue(New List(Of GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage) From {
                New GalveZa.Core.Definitions.Communication.Messages.SpeedTrapCrossingMessage("1", "A", 200.0, 1, 0, -1, 10.0, True),
                New GalveZa.Core.Definitions.Communication.Messages.SpeedTrapCrossingMessage("1", "B", 210.0, 1, 0, -1, 25.0, True)})
            ' Waits until the plug-in reports at least one last lap, or until the deadline passes.
            TickUntil(myData, Function() myPlugIn.GetAllLastLaps(Guid.Empty).Any())

            ' The sector runs from A at 10.0 s to B at 25.0 s, so its time is 25.0 − 10.0 = 15.0
            ' s. The value is compared to three decimal places.
            Assert.Equal(15.0, myPlugIn.GetAllLastLaps(Guid.Empty).First().SectorTime, 3)
        Finally
            CloseProject(myFolder)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the UI update tick, as the program's timer does, until the condition holds.
    ''' </summary>
    Private Shared Sub TickUntil(aData As Core.DataDistribution, aCondition As Func(Of Boolean))
        ' After 20 seconds the loop simply stops. The caller's following assertion then reports
        ' the failure.
        Dim myDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until aCondition() OrElse DateTime.Now > myDeadline
            ' Each pass runs one UI update, lets the message loop run, and pauses 50 ms before the
            ' condition is checked again.
            aData.UpdateUIControls()
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
    End Sub

    Private Shared Function ControlsOf(aControl As Control) As IEnumerable(Of Control)
        ' Lazy depth-first walk in which each control comes before its descendants.
        Return aControl.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(ControlsOf(c)))
    End Function

    Private Shared Function AllNodes(aNodes As DevComponents.AdvTree.NodeCollection) As IEnumerable(Of DevComponents.AdvTree.Node)
        ' Same walk as ControlsOf, over tree nodes: each node comes before its children.
        Return aNodes.Cast(Of DevComponents.AdvTree.Node).SelectMany(Function(n) {n}.Concat(AllNodes(n.Nodes)))
    End Function

    Private Shared Function TreeOf(aWorkbook As Workbook) As DevComponents.AdvTree.AdvTree
        ' Only the workbook's direct children are searched, and Single requires exactly one
        ' AdvTree1.
        Return DirectCast(aWorkbook.Controls.Find("AdvTree1", False).Single(), DevComponents.AdvTree.AdvTree)
    End Function

    Private Shared Function AllNodeTexts(aNodes As DevComponents.AdvTree.NodeCollection) As List(Of String)
        Dim myTexts As New List(Of String)
        For Each myNode As DevComponents.AdvTree.Node In aNodes
            myTexts.Add(myNode.Text)
            ' A node's text comes before its subtree's, so the list is a pre-order that two trees
            ' can be compared by.
            myTexts.AddRange(AllNodeTexts(myNode.Nodes))
        Next
        Return myTexts
    End Function

End Class
