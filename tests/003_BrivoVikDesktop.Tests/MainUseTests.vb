Imports System.Configuration
Imports System.IO
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports DevComponents.DotNetBar
Imports Xunit

''' <summary>
''' What a user meets on the way through Main: the ribbon after a new project, an import's progress
''' dialog, the settings a form saves, the template projects. With the Main the class shares.
''' </summary>
Partial Public Class MainTests

    ''' <summary>
    ''' A new project in a new folder, answered as a user does; the test's body runs with it.
    ''' </summary>
    Private Sub WithNewProject(aName As String, aBody As Action(Of String))
        Dim myFolder As String = Path.Combine(Path.GetTempPath(), "BrivoVikMainTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(myFolder)
        Dim myAnswer As EventHandler = AnswerNewProjectForm(myFolder, aName)
        AddHandler Application.Idle, myAnswer
        Try
            Assert.True(myMain.CreateNewProject())
            ' The answer is removed before the body runs, so it cannot answer new-project windows
            ' the body opens.
            RemoveHandler Application.Idle, myAnswer
            aBody(myFolder)
        Finally
            ' Runs even when the body fails, leaving Main with no project and the temp folder
            ' deleted.
            RemoveHandler Application.Idle, myAnswer
            UseFirstWorkbook(myMain)
            myMain.CloseProject()
            Directory.Delete(myFolder, True)
        End Try
    End Sub

    Private Shared Function Bars(aWorkbook As Workbook) As List(Of RibbonBar)
        Dim myRibbon As RibbonControl = DirectCast(aWorkbook.Controls.Find("RibbonControl1", False).Single(), RibbonControl)
        ' Flattens the bars of every ribbon tab into one list.
        Return myRibbon.Items.OfType(Of RibbonTabItem)().SelectMany(Function(t) t.Panel.Controls.OfType(Of RibbonBar)()).ToList()
    End Function

    <Fact>
    Public Sub ANewProjectEnablesTheWorkbooksBars()
        ' At least one bar is disabled before the project exists, so the check that follows shows
        ' a change.
        Assert.Contains(Bars(myMain.ListOfWorkbooks(0)), Function(b) Not b.Enabled)
        ' The failing bar's text is given as the message.
        WithNewProject("Imola", Sub(aFolder) Assert.All(Bars(myMain.ListOfWorkbooks(0)), Sub(b) Assert.True(b.Enabled, b.Text)))
    End Sub

    <Fact>
    Public Sub AnImportThroughMainReturnsWithTheWorkbookEnabledAgain()
        ' Importer definitions are loaded from the core assembly's types before any import is
        ' started.
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
        WithNewProject("Sebring",
                       Sub(aFolder)
                           Dim myFile As String = Path.Combine(aFolder, "Race.csv")
                           ' One header and one data row: car 3 of class GTP with one lap. The
                           ' class is what the tree check waits for.
                           File.WriteAllText(myFile, "NUMBER,CLASS,DRIVER,LAP,LAP_TIME,ELAPSED,FLAG,LOCATION,S01,S02,S03" & vbCrLf &
                                                     "3,GTP,A. Berg,1,1:40.000,1:40.000,green,,30.000,40.000,30.000" & vbCrLf)
                           ' The closing "Data import completed." box is answered.
                           AddHandler Application.Idle, AddressOf CloseMessageBoxes
                           Try
                               ' The file list is passed as a list holding one inner list that
                               ' contains the file.
                               myMain.ImportData_MultipleFiles({New List(Of String) From {myFile}}.ToList(), New Guid("DCC37CBB-FBAD-4BEF-9C1D-AB5363FAF5DB"), eSessionType.Race, False)
                           Finally
                               RemoveHandler Application.Idle, AddressOf CloseMessageBoxes
                           End Try
                           ' Once the import call returns, the workbook must be enabled again and
                           ' no progress dialog may be left open.
                           Assert.True(myMain.ListOfWorkbooks(0).Enabled)
                           Assert.Empty(Application.OpenForms.OfType(Of ProgressDialog)())
                           ' The imported car's class reaches the tree with the next UI updates.
                           Dim myEnd As DateTime = DateTime.Now.AddSeconds(10)
                           ' Pumps messages for up to 10 seconds until a GTP node appears. The
                           ' assertion after the loop fails if none does.
                           While Not AllNodeTexts(TreeOf(myMain.ListOfWorkbooks(0)).Nodes).Contains("GTP") AndAlso DateTime.Now < myEnd
                               Application.DoEvents()
                               Threading.Thread.Sleep(10)
                           End While
                           Assert.Contains("GTP", AllNodeTexts(TreeOf(myMain.ListOfWorkbooks(0)).Nodes))
                       End Sub)
    End Sub

    <Fact>
    Public Sub SettingsSavedByAFormLoadAgainWithTheirValues()
        Using myForm As New SetPitInForm()
            Dim myValue As Boolean = myForm.AddSfAndPitOut
            ' The check box's property saves the program's settings at once.
            myForm.AddSfAndPitOut = Not myValue
            Try
                ' The next start's settings, read from the saved file.
                Dim myLoaded = DirectCast(Activator.CreateInstance(GetType(Main).Assembly.GetType("BrivoVik.Desktop.My.MySettings"), True), ApplicationSettingsBase)
                Assert.Equal(Not myValue, myLoaded("ForceCarsToPitInAddSfAndPitOut"))
                ' Settings never set keep their default values (UserOptions reads this one as a number).
                Assert.Equal("60", myLoaded("ELMSGTCCustomStopTime"))
            Finally
                ' Putting the original value back through the same property saves the file again
                ' with it.
                myForm.AddSfAndPitOut = myValue
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub APickWindowsOkFollowsTheSelectedItem()
        ' The root is tagged as a folder and the child as an item. Only selecting the item must
        ' enable Ok.
        Dim myRoot As New DevComponents.AdvTree.Node("Sessions") With {.Tag = New BrivoVik.ProjectFramework.ProjectTreeFolder()}
        Dim myItem As New DevComponents.AdvTree.Node("Race") With {.Tag = New BrivoVik.ProjectFramework.ProjectTreeNodeItem()}
        myRoot.Nodes.Add(myItem)
        Using myForm As New AddNewItemToTreeForm(myRoot, "", New List(Of Integer), AddNewItemToTreeForm.FormType.OpenItem, "Open Item")
            Dim myOk As Control = myForm.Controls.Find("btn_Ok", True).Single()
            myForm.Show()
            ' DoEvents lets the shown form finish loading before the button's state is read.
            Application.DoEvents()
            Assert.False(myOk.Enabled)
            DirectCast(myForm.Controls.Find("tre_MainTree", True).Single(), DevComponents.AdvTree.AdvTree).SelectedNode = myItem
            Assert.True(myOk.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' A protocol name saved by an older version for the bulk import is not offered any more.
    ''' </summary>
    <Fact>
    Public Sub TheBulkImportWindowReplacesASavedProtocolItDoesNotOffer()
        Dim mySettings = DirectCast(GetType(Main).Assembly.GetType("BrivoVik.Desktop.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        Dim mySaved = mySettings("SelectedProtocolForBulkImport")
        ' A name the window no longer offers is saved before the window is built. The original
        ' value is put back in Finally.
        mySettings("SelectedProtocolForBulkImport") = "TSL Timing"
        Try
            Using myForm As New TimingAndScoringBulkDataImportForm()
                ' GetProtocol must return this Guid instead of the saved name.
                Assert.Equal(New Guid("335AF1CC-835F-477F-8D1A-321478172E7B"), myForm.GetProtocol())
            End Using
        Finally
            mySettings("SelectedProtocolForBulkImport") = mySaved
        End Try
    End Sub

    ''' <summary>
    ''' Timed and then Race in the bulk import window leaves only Race checked and the session a race.
    ''' </summary>
    <Fact>
    Public Sub TheBulkImportWindowKeepsRaceAndTimedInStep()
        Dim mySettings = DirectCast(GetType(Main).Assembly.GetType("BrivoVik.Desktop.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        ' The saved race flag is put back afterwards, keeping the shared settings as they were.
        Dim mySaved = mySettings("IsRaceForBulkImport")
        Try
            Using myForm As New TimingAndScoringBulkDataImportForm()
                myForm.Show()
                ' Find with True searches nested controls, and (0) takes the first match.
                Dim myRace = DirectCast(myForm.Controls.Find("btn_RaceSession", True)(0), DevComponents.DotNetBar.ButtonX)
                Dim myTimed = DirectCast(myForm.Controls.Find("btn_TimedSession", True)(0), DevComponents.DotNetBar.ButtonX)
                ' Race is clicked last, so its state must win over Timed's.
                myTimed.PerformClick()
                myRace.PerformClick()
                Assert.True(myForm.SessionIsRace)
                Assert.False(myTimed.Checked)
            End Using
        Finally
            mySettings("IsRaceForBulkImport") = mySaved
        End Try
    End Sub

    <Fact>
    Public Sub ASavedTemplateIsOfferedByTheNewProjectWindow()
        Dim myTemplate As String = "Template " & Guid.NewGuid().ToString("N")
        ' The text box and the TemplateName property of each visible naming window are both filled
        ' before OK, so the template is saved under the unique name.
        Dim myAnswer As EventHandler = Sub(sender, e)
                                           For Each myForm As TemplateProjectNameForm In Application.OpenForms.OfType(Of TemplateProjectNameForm)().Where(Function(f) f.Visible).ToList()
                                               myForm.Controls.Find("tb_TemplateName", True).Single().Text = myTemplate
                                               myForm.TemplateName = myTemplate
                                               DirectCast(myForm.Controls.Find("btn_OK", True).Single(), ButtonX).PerformClick()
                                           Next
                                       End Sub
        ' The template is expected under the user's Documents folder with the unique name. The
        ' inner Finally deletes it so later runs are not offered it.
        Dim myTemplateFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BrivoVik\Template Projects\" & myTemplate
        WithNewProject("Suzuka",
                       Sub(aFolder)
                           AddHandler Application.Idle, myAnswer
                           Try
                               myMain.SaveCurrentProjectAsTemplate()
                           Finally
                               RemoveHandler Application.Idle, myAnswer
                           End Try
                           Try
                               ' A new-project window built after the save must list the template
                               ' among its tree nodes.
                               Using myForm As New NewProjectForm(True, "")
                                   Dim myTree = DirectCast(myForm.Controls.Find("AdvTree1", True).Single(), DevComponents.AdvTree.AdvTree)
                                   Assert.Contains(myTemplate, AllNodeTexts(myTree.Nodes))
                               End Using
                           Finally
                               Directory.Delete(myTemplateFolder, True)
                           End Try
                       End Sub)
    End Sub

    <Fact>
    Public Sub AChampionshipIsActivatedFromItsNodesRightClickMenu()
        WithNewProject("Monza", Sub(aFolder)
                                    ' Two championships are added, each add window accepted with
                                    ' its defaults. The first one then is not the active one.
                                    AddHandler Application.Idle, AddressOf AnswerAddNewItemForm
                                    myMain.AddNewChampionshipProjectItem()
                                    myMain.AddNewChampionshipProjectItem()
                                    RemoveHandler Application.Idle, AddressOf AnswerAddNewItemForm
                                    Dim myTree = TreeOf(myMain.ListOfWorkbooks(0))
                                    ' Expanding every node puts the championship rows on screen so
                                    ' GetNodeAt can hit them.
                                    myTree.ExpandAll()
                                    ' Picks, in depth-first order, the first node whose tagged
                                    ' item is of type ChampionshipProjectItem.
                                    Dim myFirst = AllNodes(myTree.Nodes).First(Function(n) TypeOf n.Tag Is BrivoVik.ProjectFramework.ProjectTreeNodeItem AndAlso DirectCast(n.Tag, BrivoVik.ProjectFramework.ProjectTreeNodeItem).ObjectType Is GetType(ChampionshipProjectItem))
                                    ' The first championship must start inactive, so the final
                                    ' assertion proves that the menu changed it.
                                    Assert.NotSame(myFirst, BrivoVik.ProjectFramework.ProjectUtilities.GetActiveChildNode(myFirst.Parent, "ActiveChampionship"))

                                    ' A right-click on the first championship's row, then its menu's Activate.
                                    Dim myPoint As New Drawing.Point(5, Enumerable.Range(0, 500).Select(Function(y) y * 4).First(Function(y) myTree.GetNodeAt(5, y) Is myFirst))
                                    ' Control's protected OnMouseDown and OnMouseUp are invoked by
                                    ' reflection with the right button at that point, as a real
                                    ' right-click would deliver them.
                                    For Each myName In {"OnMouseDown", "OnMouseUp"}
                                        GetType(Control).GetMethod(myName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(myTree, {New MouseEventArgs(MouseButtons.Right, 1, myPoint.X, myPoint.Y, 0)})
                                    Next
                                    ' After the right-click the node holds a context menu, cast
                                    ' here to a ContextMenuStrip.
                                    Dim myMenu = DirectCast(myFirst.ContextMenu, ContextMenuStrip)
                                    myMenu.Items.OfType(Of ToolStripMenuItem)().Single(Function(x) x.Text = "&Activate Championship").PerformClick()
                                    ' The menu is closed after use so it is not left open for
                                    ' later tests.
                                    myMenu.Close()

                                    Assert.Same(myFirst, BrivoVik.ProjectFramework.ProjectUtilities.GetActiveChildNode(myFirst.Parent, "ActiveChampionship"))
                                End Sub)
    End Sub

End Class
