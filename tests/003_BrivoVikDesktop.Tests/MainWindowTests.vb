Imports BrivoVik.Desktop
Imports DevComponents.DotNetBar
Imports Xunit

''' <summary>
''' The workbook window around its worksheets: their area follows the window's size, and Lock
''' Workbooks leaves the window as it is. With the Main the other tests of the class share.
''' </summary>
Partial Public Class MainTests

    <Fact>
    Public Sub AWorksheetFillsItsWorkbookAndFollowsItsSize()
        Dim myWorkbook As Workbook = myMain.ListOfWorkbooks(0)
        Dim myState As FormWindowState = myWorkbook.WindowState
        Dim myBounds As Drawing.Rectangle = myWorkbook.Bounds
        myMain.AddControl(New UIScoreboard() With {.ScoreboardName = "Size Board"}, myWorkbook)
        Dim myTab As DockContainerItem = WorksheetTabs(myWorkbook).Single(Function(x) TypeOf DirectCast(x.Control, Worksheet).WorksheetControl Is UIScoreboard)
        Try
            myWorkbook.WindowState = FormWindowState.Normal
            myWorkbook.Bounds = New Drawing.Rectangle(0, 0, 900, 600)
            Application.DoEvents()
            Dim mySize As Drawing.Size = myTab.Control.Size

            myWorkbook.Bounds = New Drawing.Rectangle(0, 0, 1200, 800)
            Application.DoEvents()

            Assert.Equal(mySize + New Drawing.Size(300, 200), myTab.Control.Size)
        Finally
            DirectCast(myTab.Control.Parent, Bar).CloseDockTab(myTab)
            myWorkbook.Bounds = myBounds
            myWorkbook.WindowState = myState
        End Try
    End Sub

    <Fact>
    Public Sub LockWorkbooksKeepsTheWindowsBorderAndPlace()
        Dim myWorkbook As Workbook = myMain.ListOfWorkbooks(0)
        Dim myBounds As Drawing.Rectangle = myWorkbook.Bounds

        myMain.LockAllWorkbooks()
        Try
            Assert.Equal(FormBorderStyle.Sizable, myWorkbook.FormBorderStyle)
            Assert.Equal(myBounds, myWorkbook.Bounds)

            ' Full Screen while locked, and again: the window gets back the place it had.
            myMain.MakeApplicationFullScreen()
            myMain.MakeApplicationFullScreen()
            Assert.Equal(FormBorderStyle.Sizable, myWorkbook.FormBorderStyle)
            Assert.Equal(myBounds, myWorkbook.Bounds)
        Finally
            myMain.UnlockAllWorkbooks()
        End Try
    End Sub

End Class
