Imports System.IO
Imports System.Reflection
Imports BrivoVik.Core
Imports BrivoVik.Desktop
Imports Xunit

''' <summary>
''' Main's report path, with the Main the other tests of the class share (Main once a process).
''' </summary>
Partial Public Class MainTests

    ''' <summary>
    ''' Titles of the message boxes closed by CloseMessageBoxes. The field is Shared because the
    ''' Idle handler is Shared. A test clears it before hooking the handler, so an empty list
    ''' afterwards means no box appeared during that call.
    ''' </summary>
    Private Shared ReadOnly myShownBoxes As New List(Of String)

    ''' <summary>
    ''' An error box Main shows is noted and answered.
    ''' </summary>
    Private Shared Sub CloseMessageBoxes(sender As Object, e As EventArgs)
        ' Runs on every Application.Idle while hooked and matches forms whose type name contains
        ' "MessageBox". ToList takes a copy first because Close changes Application.OpenForms
        ' during the loop.
        For Each myForm As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible AndAlso f.GetType().Name.Contains("MessageBox")).ToList()
            myShownBoxes.Add(myForm.Text)
            myForm.Close()
        Next
    End Sub

    <Fact>
    Public Sub AReportProfileGeneratesItsHtmlAndPdfReportThroughMainsReportPath()
        Dim myFolder As String = Path.Combine(Path.GetTempPath(), "BrivoVikMainTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(myFolder)
        ' The test reads the report from the user's Documents folder, so both expected paths are
        ' built there. The unique title keeps runs from meeting each other's files.
        Dim myReportFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "BrivoVik", "Reporting")
        Directory.CreateDirectory(myReportFolder)
        Dim myTitle As String = "Profile Report " & Guid.NewGuid().ToString("N")
        Dim myReportFile As String = Path.Combine(myReportFolder, myTitle & ".html")
        Dim myPdfFile As String = Path.ChangeExtension(myReportFile, ".pdf")
        ' Installed before any report is made, because the end of the test asks the opener which
        ' files it was handed.
        DesktopOpener.Install()
        Dim myAnswer As EventHandler = AnswerNewProjectForm(myFolder, "Monza")
        AddHandler Application.Idle, myAnswer
        Try
            ' CreateNewProject blocks while the new-project window is open, and the Idle handler
            ' answers it. The handler is removed right after the call and again in Finally in case
            ' the call throws.
            Assert.True(myMain.CreateNewProject())
            RemoveHandler Application.Idle, myAnswer

            ' The control the project tree's report profile node is made with.
            Dim myControl As ReportProfileControl = DirectCast(GetType(Main).GetMethod("GetReportProfileControl", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(myMain, Nothing), ReportProfileControl)
            Assert.NotNull(myControl)
            Dim myDataDistribution As DataDistribution = DirectCast(GetType(Main).GetProperty("DataDistribution", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(myMain), DataDistribution)

            Dim myProfile As ReportProfile = myControl.ReportProfile
            myProfile.ReportTitle = myTitle
            myProfile.IncludeTitlePage = True
            myProfile.EventName = "Monza 6 Hours"
            myProfile.SessionName = "Race 1"
            myProfile.ReportFormat = BeldeVel.ReportGeneration.Globals.eReportFormat.HTML_Format Or BeldeVel.ReportGeneration.Globals.eReportFormat.PDF_Format
            Dim myChapter As New ReportChapter With {.ChapterName = "Race"}
            ' The chapter points at the new project's current session, so the report has session
            ' data to draw on.
            myChapter.Sessions.Add(New ReportChapterSessionItem With {.SessionID = myDataDistribution.CurrentSessionID, .IsSelected = True})
            myProfile.ListOfChapters.Add(myChapter)

            myShownBoxes.Clear()
            AddHandler Application.Idle, AddressOf CloseMessageBoxes
            myMain.GenerateReportFromProfile(myControl)
            RemoveHandler Application.Idle, AddressOf CloseMessageBoxes

            Dim myHtml As String = File.ReadAllText(myReportFile)
            Assert.DoesNotContain("/* HH DATA */", myHtml)
            Assert.Contains("<title>" & myTitle & "</title>", myHtml)
            ' The names are looked for only from the first "report-wrapper" onwards, which keeps a
            ' match in the head from counting. If the marker is missing, IndexOf gives -1 and
            ' Substring throws, failing the test.
            Dim myPages As String = myHtml.Substring(myHtml.IndexOf("report-wrapper"))
            Assert.Contains("Race 1", myPages)
            Assert.Contains("Monza 6 Hours", myPages)
            Assert.Contains("window.hhData=", myHtml)
            ' Both files are made and handed to the desktop's opener, and no error is shown.
            Assert.True(File.Exists(myPdfFile))
            Assert.True(DesktopOpener.WasOpened(myReportFile))
            Assert.True(DesktopOpener.WasOpened(myPdfFile))
            Assert.Empty(myShownBoxes)
        Finally
            RemoveHandler Application.Idle, myAnswer
            RemoveHandler Application.Idle, AddressOf CloseMessageBoxes
            ' The workbook in use stays open when a project closes, so the first workbook is made
            ' current before CloseProject. The shared Main then holds no project for the next
            ' test.
            UseFirstWorkbook(myMain)
            myMain.CloseProject()
            Directory.Delete(myFolder, True)
            File.Delete(myReportFile)
            File.Delete(myPdfFile)
        End Try
    End Sub

End Class
