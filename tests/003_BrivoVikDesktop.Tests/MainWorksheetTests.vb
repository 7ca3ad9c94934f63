Imports System.IO
Imports BrivoVik.Desktop
Imports DevComponents.DotNetBar
Imports Xunit

''' <summary>
''' Worksheets in Main's workbooks: a saved scoreboard opened again, a layout brought back, Full
''' Screen; with the Main the other tests of the class share.
''' </summary>
Partial Public Class MainTests

    ''' <summary>
    ''' Answers the Add New Item window with the name it proposes, as a user clicking OK.
    ''' </summary>
    Private Shared Sub AnswerAddNewItemForm(sender As Object, e As EventArgs)
        For Each myForm As AddNewItemToTreeForm In Application.OpenForms.OfType(Of AddNewItemToTreeForm)().Where(Function(f) f.Visible).ToList()
            DirectCast(myForm.Controls.Find("btn_Ok", True).Single(), Button).PerformClick()
        Next
    End Sub

    Private Shared Function AllControls(aControl As Control) As IEnumerable(Of Control)
        Return aControl.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Private Shared Function WorksheetTabs(aWorkbook As Workbook) As List(Of DockContainerItem)
        Return AllControls(aWorkbook.WorkbookDockControl).OfType(Of Bar)().SelectMany(Function(b) b.Items.OfType(Of DockContainerItem)()).ToList()
    End Function

    Private Shared Function Boards(aWorkbook As Workbook) As List(Of UIScoreboard)
        Return WorksheetTabs(aWorkbook).Select(Function(x) TryCast(x.Control, Worksheet)?.WorksheetControl).OfType(Of UIScoreboard)().ToList()
    End Function

    ''' <summary>
    ''' A new project with one scoreboard tab open in the first workbook; returns the project folder.
    ''' </summary>
    Private Function NewProjectWithABoard(aProjectName As String, aBoardName As String) As String
        Dim myFolder As String = Path.Combine(Path.GetTempPath(), "BrivoVikMainTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(myFolder)
        Dim myAnswer As EventHandler = AnswerNewProjectForm(myFolder, aProjectName)
        AddHandler Application.Idle, myAnswer
        Assert.True(myMain.CreateNewProject())
        RemoveHandler Application.Idle, myAnswer
        myMain.AddControl(New UIScoreboard() With {.ScoreboardName = aBoardName}, myMain.ListOfWorkbooks(0))
        Return myFolder
    End Function

    Private Sub CloseProjectAndDelete(aFolder As String)
        RemoveHandler Application.Idle, AddressOf AnswerAddNewItemForm
        CloseProject(aFolder)
    End Sub

    <Fact>
    Public Sub ASavedScoreboardOpenedAgainAfterItsTabClosedComesBackAsANewBoard()
        Dim myFolder As String = NewProjectWithABoard("Imola", "Race Board")
        Try
            Dim myWorkbook As Workbook = myMain.ListOfWorkbooks(0)
            Dim myBoard As UIScoreboard = Boards(myWorkbook).Single(Function(x) x.ScoreboardName = "Race Board")
            ' Save to Project, the Add New Item window answered.
            AddHandler Application.Idle, AddressOf AnswerAddNewItemForm
            myBoard.RaiseAddObjectToProjectEvent()
            Dim myNode = AllNodes(TreeOf(myWorkbook).Nodes).Single(Function(x) x.Text = "Race Board")

            Dim myTab As DockContainerItem = WorksheetTabs(myWorkbook).Single(Function(x) DirectCast(x.Control, Worksheet).WorksheetControl Is myBoard)
            DirectCast(myTab.Control.Parent, Bar).CloseDockTab(myTab)
            Assert.True(myBoard.IsDisposed)
            myMain.OpenProjectNode(myNode, myWorkbook)

            Dim myReopened As UIScoreboard = Boards(myWorkbook).Single(Function(x) x.ScoreboardName = "Race Board")
            Assert.NotSame(myBoard, myReopened)
            Assert.False(myReopened.IsDisposed)
            Assert.Equal("Race Board", myReopened.ScoreboardName)
        Finally
            CloseProjectAndDelete(myFolder)
        End Try
    End Sub

    <Fact>
    Public Sub ALayoutBringsBackItsWorksheets()
        Dim myFolder As String = NewProjectWithABoard("Zandvoort", "Layout Board")
        Try
            ' A fresh account: the program's data folder, which loading a layout keeps its backup in, is not there yet.
            If Directory.Exists(BrivoVik.Desktop.Globals.APP_DATA_FOLDER) Then Directory.Delete(BrivoVik.Desktop.Globals.APP_DATA_FOLDER, True)
            ' New Layout, the Add New Item window answered: the layout is saved in the project.
            AddHandler Application.Idle, AddressOf AnswerAddNewItemForm
            myMain.AddNewLayoutToProject()
            RemoveHandler Application.Idle, AddressOf AnswerAddNewItemForm
            Dim myLayout As New LayoutProjectObject()
            Assert.True(myLayout.Load(Directory.GetFiles(myFolder, "New Layout.lay", SearchOption.AllDirectories).Single()))

            myMain.ApplyLayout(myLayout, False)

            Dim myBoard As UIScoreboard = Boards(myMain.ListOfWorkbooks(0)).Single(Function(x) x.ScoreboardName = "Layout Board")
            Assert.False(myBoard.IsDisposed)
        Finally
            CloseProjectAndDelete(myFolder)
        End Try
    End Sub

    <Fact>
    Public Sub ALayoutNodeGivesNoWorksheet()
        Dim myFolder As String = NewProjectWithABoard("Monza", "Layout Board")
        Try
            AddHandler Application.Idle, AddressOf AnswerAddNewItemForm
            myMain.AddNewLayoutToProject()
            RemoveHandler Application.Idle, AddressOf AnswerAddNewItemForm
            Dim myNode = AllNodes(TreeOf(myMain.ListOfWorkbooks(0)).Nodes).Single(Function(x) x.Text = "New Layout")

            ' Opening a layout loads it (the question whether to save the current one is closed).
            AddHandler Application.Idle, AddressOf CloseMessageBoxes
            Assert.Null(myMain.GetWorksheetForProjectNode(myNode))
        Finally
            RemoveHandler Application.Idle, AddressOf CloseMessageBoxes
            CloseProjectAndDelete(myFolder)
        End Try
    End Sub

    <Fact>
    Public Sub FullScreenFillsTheScreenWithTheWorkbookAndGivesItBack()
        Dim myWorkbook As Workbook = myMain.ListOfWorkbooks(0)
        Dim myBounds As Drawing.Rectangle = myWorkbook.Bounds

        myMain.MakeApplicationFullScreen()
        Assert.Equal(FormBorderStyle.None, myWorkbook.FormBorderStyle)
        Assert.Equal(Screen.FromControl(myWorkbook).Bounds, myWorkbook.Bounds)

        myMain.MakeApplicationFullScreen()
        Assert.Equal(FormBorderStyle.Sizable, myWorkbook.FormBorderStyle)
        Assert.Equal(myBounds, myWorkbook.Bounds)
    End Sub


End Class
