' Assembles a paged report from chart, table and scoreboard items and writes it as a single HTML
' file, a PDF, or both. Add methods put each item into a JSON data model and an ordered layout
' list, and LayoutPages packs that list into ReportPage objects. WriteHTML drives a run: it lays
' out pages, builds the title and comments pages, serializes the model and splices it into an HTML
' template. For PDF it renders every page to its own file with EO.Pdf, then merges them and adds
' bookmarks. State set during WriteHTML, such as myHasTitlePage and myTitlePageTable, is read
' later by the PDF builders.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading
Imports EO.Pdf
Imports BeldeVel.Core.NETCore.Helpers
Imports BeldeVel.Core.NETFramework.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.WinForms.Helpers
Imports HtmlAgilityPack
Imports Newtonsoft.Json
Imports NLog

Public Class Report

    ''' <summary>
    ''' Data model that gets serialized for the whole report. The typed Add methods put items here,
    ''' and its report section collects images, comments, page count and tracking info before it is
    ''' written out.
    ''' </summary>
    Private myJsonData As New JSONReportData
    ''' <summary>
    ''' Filled by LayoutPages in report order. A page's position in this list sets HTML output
    ''' order, PDF file numbering and PDFPageNumber.
    ''' </summary>
    Private myListOfPages As New List(Of ReportPage)
    ''' <summary>
    ''' Every item in insertion order, including items added only for layout through
    ''' AddGenericContentItem. LayoutPages reads this list.
    ''' </summary>
    Private myListOfContentItems As New List(Of IReportContent)
    Private myReportName As String
    Private myCarProfileManager As BaseCarProfileManager
    ''' <summary>
    ''' Read only when the title-page car table is built for a report that is not an auto report, to
    ''' choose which session's drivers to list.
    ''' </summary>
    Private myCurrentSessionID As Guid
    ''' <summary>
    ''' Set by WriteHTML when the profile asks for a title page. BuildPDF_EO_v3 reads it to decide
    ''' whether portrait-0 is a title page to merge first.
    ''' </summary>
    Private myHasTitlePage As Boolean = False
    ''' <summary>
    ''' Created by BuildTitlePageCarTable and reused by WriteHTMLForTitlePage and by the title-page
    ''' PDF render, which serializes only this table.
    ''' </summary>
    Private myTitlePageTable As JSONTableItem

    Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' Leaves myCurrentSessionID at its default value. Use the three-argument form when a non-auto
    ''' title page needs the drivers of one session.
    ''' </summary>
    Public Sub New(aReportName As String, aCarProfileManager As BaseCarProfileManager)
        myReportName = aReportName
        myCarProfileManager = aCarProfileManager
    End Sub

    ''' <summary>
    ''' Supplies the session whose active drivers fill the title-page car table when the profile is
    ''' not an auto report.
    ''' </summary>
    Public Sub New(aReportName As String, aCarProfileManager As BaseCarProfileManager, aCurrentSessionID As Guid)
        myReportName = aReportName
        myCarProfileManager = aCarProfileManager
        myCurrentSessionID = aCurrentSessionID
    End Sub

    ''' <summary>
    ''' Queues the item for page layout only. It is not added to the JSON model, so it takes up room
    ''' on a page but adds no chart or table data to the serialized output.
    ''' </summary>
    Public Sub AddGenericContentItem(anItem As IReportContent)
        myListOfContentItems.Add(anItem)
    End Sub

    ''' <summary>
    ''' Each typed Add method does two things: it registers the item in the JSON model so its data
    ''' is serialized, and it queues the item for layout. The order of the calls is the order in
    ''' which items appear in the report.
    ''' </summary>
    Public Sub AddStrategyOverview(aChart As JSONStrategyOverview)
        myJsonData.AddStrategyOverview(aChart)
        myListOfContentItems.Add(aChart)
    End Sub

    Public Sub AddTrackMap(aChart As JSONTrackMap)
        myJsonData.AddTrackMap(aChart)
        myListOfContentItems.Add(aChart)
    End Sub

    Public Sub AddChart(aChart As JSONLineChartItem)
        myJsonData.AddChart(aChart)
        myListOfContentItems.Add(aChart)
    End Sub

    Public Sub AddChart(aChart As JSONParallelCoordinatesChartItem)
        myJsonData.AddChart(aChart)
        myListOfContentItems.Add(aChart)
    End Sub

    Public Sub AddTable(aTable As JSONTableItem)
        myJsonData.AddTable(aTable)
        myListOfContentItems.Add(aTable)
    End Sub

    Public Sub AddBestSectorScoreboard(aBSS As JSONBestSectorScoreboard)
        myJsonData.AddBestSectorScoreboard(aBSS)
        myListOfContentItems.Add(aBSS)
    End Sub

    ''' <summary>
    ''' Replaces the table-of-contents list in the JSON model. The list is serialized as given and
    ''' plays no part in layout.
    ''' </summary>
    Public Sub SetTableOfContentsList(aList As List(Of JSONReportTableOfContentsItem))
        myJsonData.report.tableOfContents = aList
    End Sub

    ''' <summary>
    ''' Packs content items into pages in order. An item goes on the last page if that page accepts
    ''' it; otherwise it starts a new page and is forced onto it. A break is also taken when the
    ''' previous item asked for one after itself, or when the current item asks for one before
    ''' itself and the last page already has items. Each page keeps the latest section divider title
    ''' as its chapter title.
    ''' </summary>
    Public Sub LayoutPages()

        ' Seeds page 1 with the first item's orientation so the loop always has a Last page. With
        ' no items, no page is created and the loop body never runs.
        If myListOfPages.Count = 0 AndAlso myListOfContentItems.Count > 0 Then
            myListOfPages.Add(New ReportPage(1, myReportName, myListOfContentItems(0).PageOrientation))
        End If

        Dim lStartPageBreak As Boolean = False
        Dim lCurrentSectionTitle = ""
        For Each iContentItem In myListOfContentItems
            ' A divider updates the running section title before it is placed, so the page that
            ' holds the divider already carries its title.
            If TypeOf (iContentItem) Is ReportSectionDivider Then
                lCurrentSectionTitle = CType(iContentItem, ReportSectionDivider).TextToShow
            End If
            ' Called before the page checks the item, so TryAddItem sees the item as it is after
            ' PreLayout.
            iContentItem.PreLayout()

            ' PageBreakBefore is ignored while the last page is empty, so a first item with this
            ' flag does not leave page 1 blank. Example: item A has no flags and item B has
            ' PageBreakBefore. A goes on page 1, page 1 then holds one item, so B starts page 2.
            If myListOfPages.Last.NumberOfItemsOnPage > 0 AndAlso iContentItem.PageBreakBefore Then
                lStartPageBreak = True
            End If
            ' lStartPageBreak can also still be True from the previous item's PageBreakAfter.
            If lStartPageBreak Then
                ' New pages are numbered Count + 1, so page numbers are one-based and match each
                ' page's position in myListOfPages.
                Dim lNewPage As New ReportPage(myListOfPages.Count + 1, myReportName, iContentItem.PageOrientation)
                ' ForceAddItem is used because a fresh page must take the item even if the item
                ' would not pass TryAddItem.
                lNewPage.ForceAddItem(iContentItem)
                lNewPage.PageChapterTitle = lCurrentSectionTitle
                myListOfPages.Add(lNewPage)
            Else
                If myListOfPages.Last.TryAddItem(iContentItem) = False Then
                    Dim lNewPage As New ReportPage(myListOfPages.Count + 1, myReportName, iContentItem.PageOrientation)
                    lNewPage.ForceAddItem(iContentItem)
                    lNewPage.PageChapterTitle = lCurrentSectionTitle
                    myListOfPages.Add(lNewPage)
                Else
                    ' Overwrites the page's chapter title with the current one. A page holding
                    ' items from two sections therefore ends up with the later section's title.
                    myListOfPages.Last.PageChapterTitle = lCurrentSectionTitle
                End If
            End If
            ' Carries this item's PageBreakAfter into the next pass, which forces the following
            ' item onto a new page.
            lStartPageBreak = iContentItem.PageBreakAfter
        Next

    End Sub

    ''' <summary>
    ''' Overload for reports without a profile. Tracking then records no title page, and the page
    ''' count is the laid-out count alone.
    ''' </summary>
    Private Sub PrepareJsonDataForWriting(aReportSource As ReportTrackingData.eReportSource, aReportId As String, aCreationID As String)
        PrepareJsonDataForWriting(Nothing, aReportSource, aReportId, aCreationID)
    End Sub

    ''' <summary>
    ''' Must run after LayoutPages and after the title-page table has been added, because it reads
    ''' the page count and the line chart, table and scoreboard counts from the JSON model. Example:
    ''' 6 laid-out pages plus a title page give pages = 7. The comments page is not counted.
    ''' </summary>
    Private Sub PrepareJsonDataForWriting(aReportProfile As ReportProfile, aReportSource As ReportTrackingData.eReportSource, aReportID As String, aCreationID As String)

        myJsonData.report.pages = myListOfPages.Count

        If aReportProfile Is Nothing Then
            Dim lTrackingData As New ReportTrackingData(myJsonData.lineCharts.Count, myJsonData.tables.Count, myJsonData.bestSectorScoreboards.Count, aReportSource, False)
            Dim lTrackingInfo As New ReportTrackingInfo(aReportID, myReportName, aCreationID, lTrackingData)
            myJsonData.report.tracking = lTrackingInfo
        Else
            Dim lTrackingData As New ReportTrackingData(myJsonData.lineCharts.Count, myJsonData.tables.Count, myJsonData.bestSectorScoreboards.Count, aReportSource, aReportProfile.IncludeTitlePage)
            Dim lTrackingInfo As New ReportTrackingInfo(aReportID, myReportName, aCreationID, lTrackingData)
            myJsonData.report.tracking = lTrackingInfo
        End If

        ' The title page is not in myListOfPages, so it is added to the count here.
        If Not aReportProfile Is Nothing AndAlso aReportProfile.IncludeTitlePage Then
            myJsonData.report.pages += 1
        End If

    End Sub

    ''' <summary>
    ''' Makes a report name usable as a file name. Each invalid file-name character becomes '-'. A
    ''' name equal to a reserved device name, in any letter case, gets 'A' appended. Examples: 'Race
    ''' 1/2' becomes 'Race 1-2', and 'com1' becomes 'com1A'. Only whole-name matches are changed.
    ''' </summary>
    Public Shared Function CleanupFileName(aReportName As String) As String
        Dim lResult As String = aReportName
        For Each iChar In System.IO.Path.GetInvalidFileNameChars()
            lResult = lResult.Replace(iChar, "-")
        Next
        ' Compared in upper case so 'Con' and 'con' are both caught. The result keeps the original
        ' casing.
        Dim lUpperCase As String = lResult.ToUpper
        If lUpperCase = "CON" OrElse lUpperCase = "PRN" OrElse lUpperCase = "AUX" OrElse lUpperCase = "NUL" _
        OrElse lUpperCase = "COM1" OrElse lUpperCase = "COM2" OrElse lUpperCase = "COM3" _
        OrElse lUpperCase = "COM4" OrElse lUpperCase = "COM5" OrElse lUpperCase = "COM6" OrElse lUpperCase = "COM7" OrElse lUpperCase = "COM8" _
        OrElse lUpperCase = "COM9" OrElse lUpperCase = "LPT1" OrElse lUpperCase = "LPT2" OrElse lUpperCase = "LPT3" OrElse lUpperCase = "LPT4" _
        OrElse lUpperCase = "LPT5" OrElse lUpperCase = "LPT6" OrElse lUpperCase = "LPT7" OrElse lUpperCase = "LPT8" OrElse lUpperCase = "LPT9" Then
            lResult &= "A"
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Lays out the pages and builds the title, comments and content pages into the template.
    ''' It then writes the data to a .jstmp file and produces HTML and/or PDF as the profile
    ''' asks, opening each result. The Reporting folder under My Documents is created first,
    ''' because File.CreateText does not create folders.
    ''' </summary>
    Public Sub WriteHTML(aReportName As String,
                         aReportID As String,
                         aReportProfile As ReportProfile,
                         aCategory As String,
                         aDrivers As String(),
                         aReportSource As ReportTrackingData.eReportSource,
                         aCreationID As String)
        logger.Trace("Building HTML markup.")
        Dim lStartTime As DateTime = DateTime.Now
        Dim lEndTime As DateTime

        ' The cleaned-up name is used only in file paths. The original aReportName still goes into
        ' the HTML title and the PDF.
        Dim lSafeReportName As String = CleanupFileName(aReportName)
        ' Layout must come first, because the page list feeds the HTML, the PDF numbering and the
        ' page count in PrepareJsonDataForWriting.
        LayoutPages()
        Dim lAddCustomLogo As Boolean = False

        'Check if we have a logo. If so, add it as an embedded image.
        If Not aReportProfile Is Nothing Then
            ' The logo is registered under the name 'customLogo', which pages reference through
            ' img data-name attributes. lAddCustomLogo tells each page writer to emit those img
            ' tags.
            If aReportProfile.CustomLogo <> "" Then
                myJsonData.report.embeddedImages.Add(New EmbeddedImage("customLogo", "data:image/png;base64," & aReportProfile.CustomLogo))
                lAddCustomLogo = True
            End If
            'Also deal with the comments at this point.
            If aReportProfile.Comments <> "" Then
                ' We handle the basic \n -> <br/>.
                myJsonData.report.comments = aReportProfile.Comments.Replace("<", "&lt;").Replace(">", "&gt;").Replace(vbLf, " <br/> ")
            End If
            ' Comment images are stored with their width and height. Each one gets the PNG data
            ' URI prefix.
            For Each iImage In aReportProfile.ListOfCommentsImages
                Dim lSizedImage = New SizedEmbeddedImage(iImage.name, "data:image/png;base64," & iImage.imageData, iImage.width, iImage.height)
                myJsonData.report.commentsImages.Add(lSizedImage)
            Next
        End If

        Dim lHHHeaderLogo As String
        ' Both built-in logos are saved as PNG, base64 encoded and embedded under the names
        ' 'hhHeaderLogo' and 'hhLogo_200'. Because they travel as data URIs, the output needs no
        ' separate image files.
        Using lMemoryStream As New MemoryStream()
            My.Resources.HH_Timing_113px.Save(lMemoryStream, ImageFormat.Png)
            lHHHeaderLogo = Convert.ToBase64String(lMemoryStream.ToArray())
            myJsonData.report.embeddedImages.Add(New EmbeddedImage("hhHeaderLogo", "data:image/png;base64," & lHHHeaderLogo))
        End Using
        Dim lHHLogo_200 As String
        Using lMemoryStream As New MemoryStream()
            My.Resources.HH_Timing_250px.Save(lMemoryStream, ImageFormat.Png)
            lHHLogo_200 = Convert.ToBase64String(lMemoryStream.ToArray())
            myJsonData.report.embeddedImages.Add(New EmbeddedImage("hhLogo_200", "data:image/png;base64," & lHHLogo_200))
        End Using

        ' CreateDirectory also succeeds when the folder already exists, so repeated runs do not
        ' fail at this step.
        Dim lReportFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BrivoVik\Reporting\"
        System.IO.Directory.CreateDirectory(lReportFolder)
        Dim lHTMLFilePath As String
        Dim lJSFilePath As String

        Dim lHTMLDoc = New HtmlDocument()

        ' The template is read from the application folder, and Load throws if the file is
        ' missing. The template must contain an element with id 'report-wrapper' and the marker
        ' that CreateFinalHTML looks for.
        lHTMLDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\Data\ReportingTemplate.html")

        Dim lTitleNode = lHTMLDoc.DocumentNode.SelectSingleNode("/html/head/title")
        If Not lTitleNode Is Nothing Then
            ' InnerHtml is used, so any markup in the report name is parsed as HTML.
            lTitleNode.InnerHtml = aReportName
        End If

        Dim lReportWrapper As HtmlNode = lHTMLDoc.GetElementbyId("report-wrapper")

        'Build the HTML 
        If Not aReportProfile Is Nothing AndAlso aReportProfile.IncludeTitlePage Then
            ' The car table must be built before the title page HTML, which appends
            ' myTitlePageTable. Building it also adds the table to the JSON model, so
            ' PrepareJsonDataForWriting counts it.
            BuildTitlePageCarTable(aReportProfile)
            WriteHTMLForTitlePage(lReportWrapper, aReportProfile, lAddCustomLogo)
            ' Recorded for BuildPDF_EO_v3, which needs it to merge the title page file first.
            myHasTitlePage = True
        End If
        ' Writes nothing when there is no profile or no comments.
        WriteHTMLForCommentsPage(lReportWrapper, aReportProfile, lAddCustomLogo)

        ' Report pages follow the title and comments pages, in layout order.
        For Each iPage In myListOfPages
            iPage.WriteHTML(lReportWrapper, lAddCustomLogo)
        Next


        ' Runs after the title table exists, so that table is in the tracking counts, and before
        ' serialization, so the counts are written out.
        PrepareJsonDataForWriting(aReportProfile, aReportSource, aReportID, aCreationID)

        lHTMLFilePath = lReportFolder & lSafeReportName & ".html"
        lJSFilePath = lReportFolder & lSafeReportName & ".jstmp"
        Dim lHTMLTempFilePath = lReportFolder & lSafeReportName & ".htmltmp"

        ' Clean up previous versions
        System.IO.File.Delete(lJSFilePath)
        ' File.Delete does not throw for a missing file. These calls clear leftovers from an
        ' earlier run with the same report name without failing on a first run.
        System.IO.File.Delete(lHTMLTempFilePath)

        ' The file holds one JavaScript assignment: 'window.hhData=' followed by the JSON model.
        ' It is streamed straight to disk, and CreateFinalHTML later copies it into the page.
        Using lStreamWriter As StreamWriter = System.IO.File.CreateText(lJSFilePath)
            lStreamWriter.Write("window.hhData=")
            Dim lSerializer As JsonSerializer = New JsonSerializer
            lSerializer.Serialize(lStreamWriter, myJsonData)
        End Using

        lEndTime = DateTime.Now
        logger.Trace("HTML markup generated: " & (lEndTime - lStartTime).TotalSeconds & ".  Creating files.")

        ' With no profile, the output is always HTML only.
        If aReportProfile Is Nothing Then
            lHTMLDoc.Save(lHTMLTempFilePath, System.Text.Encoding.UTF8)
            CreateFinalHTML(lHTMLTempFilePath, lJSFilePath, lHTMLFilePath)
            ProcessHelpers.StartProcessWithShell(lHTMLFilePath)
        Else
            ' ReportFormat is a set of flags. Each bit is tested on its own, so one run can
            ' produce both HTML and PDF.
            If (aReportProfile.ReportFormat And BeldeVel.ReportGeneration.Globals.eReportFormat.HTML_Format) = BeldeVel.ReportGeneration.Globals.eReportFormat.HTML_Format Then
                logger.Trace("Creating HTML file.")
                lStartTime = DateTime.Now
                lHTMLDoc.Save(lHTMLTempFilePath, System.Text.Encoding.UTF8)
                CreateFinalHTML(lHTMLTempFilePath, lJSFilePath, lHTMLFilePath)
                lEndTime = DateTime.Now
                logger.Trace("HTML file completed: " & (lEndTime - lStartTime).TotalSeconds & ".")
                ProcessHelpers.StartProcessWithShell(lHTMLFilePath)
            End If
            If (aReportProfile.ReportFormat And BeldeVel.ReportGeneration.Globals.eReportFormat.PDF_Format) = BeldeVel.ReportGeneration.Globals.eReportFormat.PDF_Format Then
                logger.Trace("Creating PDF file.")
                lStartTime = DateTime.Now
                ' The PDF path renders from the JSON model and the page list directly. It does not
                ' use the .jstmp file or the HTML document saved above.
                BuildPDF_EO_v3(myJsonData, aReportProfile, aReportName, lReportFolder & lSafeReportName & ".pdf")
                lEndTime = DateTime.Now
                logger.Trace("PDF file completed: " & (lEndTime - lStartTime).TotalSeconds & ".")
                ProcessHelpers.StartProcessWithShell(lReportFolder & lSafeReportName & ".pdf")
            End If
        End If

        Try
            ' Temporary files are removed after all outputs are written. A failure here is
            ' ignored, because the final files already exist.
            System.IO.File.Delete(lHTMLTempFilePath)
            System.IO.File.Delete(lJSFilePath)
        Catch ex As Exception
            'Ignore if this is not working.
        End Try
    End Sub

    Private Sub CreateFinalHTML(HTMLTempFilePath As String, JSTempFilePath As String, HTMLFinalFilePath As String)
        Using lWriter As StreamWriter = System.IO.File.CreateText(HTMLFinalFilePath)

            Dim lHTMLContents As String
            Dim lJSPositionIndex As Integer
            Using lReader As StreamReader = System.IO.File.OpenText(HTMLTempFilePath)
                lHTMLContents = lReader.ReadToEnd()
            End Using
            'Find the marker file in the HTML text and split the html string there.
            '/* HH DATA */
            lJSPositionIndex = lHTMLContents.IndexOf("/* HH DATA */")
            lWriter.Write(lHTMLContents.Substring(0, lJSPositionIndex))

            'Write the JS temp file's contents where the marker in the html was found.
            Dim lCharBuffer(10000) As Char
            ' VB array bounds are inclusive, so the buffer holds 10001 characters. The JS file is
            ' copied in chunks of that size until Read returns 0.
            Using lReader As StreamReader = System.IO.File.OpenText(JSTempFilePath)
                Dim lLength As Integer = lReader.Read(lCharBuffer, 0, lCharBuffer.Length)
                While lLength > 0
                    lWriter.Write(lCharBuffer, 0, lLength)
                    lLength = lReader.Read(lCharBuffer, 0, lCharBuffer.Length)
                End While
            End Using

            'Write the rest of the HTML
            lWriter.Write(lHTMLContents.Substring(lJSPositionIndex + "/* HH DATA */".Length + 1))
        End Using
    End Sub

    ''' <summary>
    ''' Builds one HTML document holding every page of one orientation, and puts aSerializedData
    ''' into the script that contains the marker. The title page is included only in the portrait
    ''' document. GetPDFWithPortraitPages_EO and GetPDFWithLandscapePages_EO render the result in a
    ''' single conversion.
    ''' </summary>
    Private Function GetOrientationHTMLFile(aSerializedData As String, aReportProfile As ReportProfile, aReportName As String, anOrientation As ReportingGlobals.PageOrientation) As String
        Dim lAddCustomLogo As Boolean = False

        If Not aReportProfile Is Nothing Then
            If aReportProfile.CustomLogo <> "" Then
                lAddCustomLogo = True
            End If
        End If


        Dim lHTMLDoc = New HtmlDocument()

        ' Unlike the HTML path, the PDF template gets its data by replacing the body of a script
        ' element, not by text splicing.
        lHTMLDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\Data\ReportingTemplate_PDF.html")

        Dim lTitleNode = lHTMLDoc.DocumentNode.SelectSingleNode("/html/head/title")
        If Not lTitleNode Is Nothing Then
            lTitleNode.InnerHtml = aReportName
        End If

        Dim lReportWrapper As HtmlNode = lHTMLDoc.GetElementbyId("report-wrapper")

        'Build the HTML 
        If Not aReportProfile Is Nothing AndAlso
           aReportProfile.IncludeTitlePage AndAlso
           anOrientation = ReportingGlobals.PageOrientation.Portrait Then
            WriteHTMLForTitlePage(lReportWrapper, aReportProfile, lAddCustomLogo)
        End If

        For Each lPage In myListOfPages
            If lPage.Orientation = anOrientation Then
                lPage.WriteHTML(lReportWrapper, lAddCustomLogo)
            End If
        Next

        ' NOTE: We need to use the HAP methods since collection operations do NOT work.

        For Each iNode In lHTMLDoc.DocumentNode.SelectNodes("//script")
            ' The whole script body is replaced, marker included, so the document carries only the
            ' data passed in.
            If iNode.InnerText.Contains("/* HH DATA */") Then
                iNode.InnerHtml = aSerializedData
            End If
        Next

        Return lHTMLDoc.DocumentNode.InnerHtml
    End Function

    ''' <summary>
    ''' Returns one HTML string per page of the given orientation, so each page can be converted on
    ''' its own. The data is injected once before copies are made, so every page shares the same
    ''' serialized data. When a portrait title page is requested, it comes first in the array.
    ''' </summary>
    Private Function GetSinglePageOrientationFiles(aSerializedData As String, aReportProfile As ReportProfile, aReportName As String, anOrientation As ReportingGlobals.PageOrientation) As String()

        Dim lListOfFiles As New List(Of String)


        Dim lAddCustomLogo As Boolean = False

        If Not aReportProfile Is Nothing Then
            If aReportProfile.CustomLogo <> "" Then
                lAddCustomLogo = True
            End If
        End If


        Dim lHTMLDoc = New HtmlDocument()
        lHTMLDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\Data\ReportingTemplate_PDF.html")

        Dim lTitleNode = lHTMLDoc.DocumentNode.SelectSingleNode("/html/head/title")
        If Not lTitleNode Is Nothing Then
            lTitleNode.InnerHtml = aReportName
        End If

        ' NOTE: We need to use the HAP methods since collection operations do NOT work.
        For Each iNode In lHTMLDoc.DocumentNode.SelectNodes("//script")
            If iNode.InnerText.Contains("/* HH DATA */") Then
                iNode.InnerHtml = aSerializedData
            End If
        Next

        ' Snapshot taken after data injection but before any page markup. Reloading it for each
        ' page gives every page a clean report-wrapper.
        Dim lStartHTMLFile As String = lHTMLDoc.DocumentNode.InnerHtml

        If Not aReportProfile Is Nothing AndAlso
           aReportProfile.IncludeTitlePage AndAlso
           anOrientation = ReportingGlobals.PageOrientation.Portrait Then
            Dim lTitlePageWrapper = New HtmlDocument()
            lTitlePageWrapper.LoadHtml(lStartHTMLFile)
            Dim lReportWrapper As HtmlNode = lTitlePageWrapper.GetElementbyId("report-wrapper")
            WriteHTMLForTitlePage(lReportWrapper, aReportProfile, lAddCustomLogo)
            lListOfFiles.Add(lTitlePageWrapper.DocumentNode.InnerHtml)
        End If

        For Each lPage In myListOfPages
            If lPage.Orientation = anOrientation Then
                Dim lPageDocument = New HtmlDocument()
                lPageDocument.LoadHtml(lStartHTMLFile)
                Dim lReportWrapper As HtmlNode = lPageDocument.GetElementbyId("report-wrapper")
                lPage.WriteHTML(lReportWrapper, lAddCustomLogo)
                lListOfFiles.Add(lPageDocument.DocumentNode.InnerHtml)
            End If
        Next

        Return lListOfFiles.ToArray
    End Function

    ''' <summary>
    ''' Builds the PDF in three steps. First it renders the title and comments pages, then every
    ''' report page, each into numbered files in a temporary folder. Then it merges them in report
    ''' order and adds bookmarks by each page's PDFPageNumber. Portrait report files are numbered
    ''' from the count of title and comments files, so portrait-0 and portrait-1 can be front
    ''' matter. Landscape files start at 0.
    ''' </summary>
    Private Sub BuildPDF_EO_v3(aJSONData As JSONReportData, aReportProfile As ReportProfile, aReportName As String, aPDFFilepath As String)

        Dim lNumLandscapeFiles As Integer = 0
        Dim lNumPortraitFiles As Integer = 0

        Dim lBaseDir As String = WindowsFileHelpers.GetTemporaryDirectory("BrivoVik")

        ' Runs before the parallel step because its file count sets where portrait numbering
        ' starts, and its comments page count shifts the printed page numbers.
        Dim lTitlePageAndCommentsCount = SaveTitlePageAndCommentsFromHTML(aJSONData, aReportProfile, aReportName, "portrait", lBaseDir)

        ' The two orientations render concurrently and never write the same file name, because
        ' their prefixes differ. Example: a title page plus a 2-page comments file give
        ' NumberOfFiles = 2, so the first portrait report page is portrait-2 while the first
        ' landscape page is landscape-0.
        Parallel.Invoke(Sub() SaveSingleFilePagesFromHTML(aJSONData, aReportProfile, aReportName, "portrait", lBaseDir, ReportingGlobals.PageOrientation.Portrait, lTitlePageAndCommentsCount.NumberOfFiles, lTitlePageAndCommentsCount.NumbeOfPagesForComments),
                        Sub() SaveSingleFilePagesFromHTML(aJSONData, aReportProfile, aReportName, "landscape", lBaseDir, ReportingGlobals.PageOrientation.Landscape, 0, lTitlePageAndCommentsCount.NumbeOfPagesForComments))

        ' Stitch single file together - page by page

        Dim lChapterBookmark As PdfBookmark = Nothing

        Dim lFinalOutput = New PdfDocument

        ' Sneak in the title pages first.
        If myHasTitlePage Then
            ' The merge order must match the order in which SaveTitlePageAndCommentsFromHTML wrote
            ' the files: title first, then comments. Both are counted in lNumPortraitFiles, so
            ' report pages pick up at the right portrait index.
            lFinalOutput = PdfDocument.Merge(lFinalOutput,
            New PdfDocument(lBaseDir.TrimEnd("\"c) & "\portrait-" & lNumPortraitFiles & ".pdf"))
            lNumPortraitFiles += 1
        End If
        ' The comments file can hold several pages. It is merged whole.
        If aJSONData.report.comments <> "" Then
            lFinalOutput = PdfDocument.Merge(lFinalOutput,
            New PdfDocument(lBaseDir.TrimEnd("\"c) & "\portrait-" & lNumPortraitFiles & ".pdf"))
            lNumPortraitFiles += 1
        End If
        ' The front matter is saved to the final path now and reloaded later, so it becomes the
        ' first part of the merged file.
        lFinalOutput.Save(aPDFFilepath)

        ' Starts one below the front-matter page count, so the first report page gets index
        ' Pages.Count, its zero-based position in the final file. Example: 1 title page and 2
        ' comments pages give 3, minus 1 is 2, and the first report page becomes index 3. This
        ' numbering holds when each report page renders to exactly one PDF page.
        Dim lPDFPageCounter As Integer = lFinalOutput.Pages.Count - 1
        Dim lTempFileCounter As Integer = 0
        Dim lTempFilePath As String = lBaseDir.TrimEnd("\"c) & "\temp-" & lTempFileCounter & ".pdf"
        lFinalOutput = New PdfDocument

        For Each iPage In myListOfPages
            lPDFPageCounter += 1
            iPage.PDFPageNumber = lPDFPageCounter
            ' Each time the counter reaches a multiple of 128, the current batch is saved to
            ' temp-N and a fresh document is started, so no batch holds more than 128 pages. The
            ' check runs before the page is merged, so the page with index 128 opens the second
            ' batch.
            If lPDFPageCounter Mod 128 = 0 Then
                lFinalOutput.Save(lTempFilePath)
                lTempFileCounter += 1
                lTempFilePath = lBaseDir.TrimEnd("\"c) & "\temp-" & lTempFileCounter & ".pdf"
                lFinalOutput = New PdfDocument
            End If
            ' Each orientation keeps its own running counter. This matches
            ' SaveSingleFilePagesFromHTML, which numbers the pages of one orientation in layout
            ' order.
            If iPage.Orientation = ReportingGlobals.PageOrientation.Portrait Then
                lFinalOutput = PdfDocument.Merge(lFinalOutput,
                        New PdfDocument(lBaseDir.TrimEnd("\"c) & "\portrait-" & lNumPortraitFiles & ".pdf"))
                lNumPortraitFiles += 1
            Else
                lFinalOutput = PdfDocument.Merge(lFinalOutput,
                        New PdfDocument(lBaseDir.TrimEnd("\"c) & "\landscape-" & lNumLandscapeFiles & ".pdf"))
                lNumLandscapeFiles += 1
            End If
        Next
        ' Saves the last batch, which may be partial. Its index is lTempFileCounter, so the loop
        ' below covers temp-0 through temp-lTempFileCounter.
        lFinalOutput.Save(lTempFilePath)

        ' Reloads the front matter from disk and appends every batch after it, in order.
        lFinalOutput = New PdfDocument(aPDFFilepath)
        For z = 0 To lTempFileCounter
            lTempFilePath = lBaseDir.TrimEnd("\"c) & "\temp-" & z & ".pdf"
            lFinalOutput = PdfDocument.Merge(lFinalOutput, New PdfDocument(lTempFilePath))
        Next
        lFinalOutput.Save(aPDFFilepath)

        ' A portrait chapter page adds a top-level bookmark. Element bookmarks on other pages
        ' become children of the last top-level bookmark once any chapter exists, and are
        ' top-level before that. Landscape pages never open a chapter.
        For Each iPage In myListOfPages
            If iPage.Orientation = ReportingGlobals.PageOrientation.Portrait Then

                If iPage.IsChapterPage Then
                    lChapterBookmark = New PdfBookmark(iPage.GetChapterName)
                    ' PDFPageNumber was set during merging and is used here as a zero-based index
                    ' into Pages.
                    lChapterBookmark.Destination = New PdfDestination(lFinalOutput.Pages(iPage.PDFPageNumber), PdfDestFitMode.Fit)
                    lFinalOutput.Bookmarks.Add(lChapterBookmark)
                Else
                    Dim lBookMarks = iPage.GetAllElemBookmarkInfo
                    For Each iBookmark In lBookMarks
                        ' Elements with blank bookmark text get no bookmark.
                        If iBookmark.Text <> "" Then
                            Dim lNewBookmark = New PdfBookmark(iBookmark.Text)
                            lNewBookmark.Destination = New PdfDestination(lFinalOutput.Pages(iPage.PDFPageNumber), PdfDestFitMode.Fit)
                            If Not lChapterBookmark Is Nothing Then
                                lFinalOutput.Bookmarks.Last.ChildNodes.Add(lNewBookmark)
                            Else
                                lFinalOutput.Bookmarks.Add(lNewBookmark)
                            End If
                        End If

                    Next
                End If
            Else
                Dim lBookMarks = iPage.GetAllElemBookmarkInfo
                For Each iBookmark In lBookMarks
                    If iBookmark.Text <> "" Then
                        Dim lNewBookmark = New PdfBookmark(iBookmark.Text)
                        lNewBookmark.Destination = New PdfDestination(lFinalOutput.Pages(iPage.PDFPageNumber), PdfDestFitMode.Fit)
                        If Not lChapterBookmark Is Nothing Then
                            lFinalOutput.Bookmarks.Last.ChildNodes.Add(lNewBookmark)
                        Else
                            lFinalOutput.Bookmarks.Add(lNewBookmark)
                        End If
                    End If
                Next

            End If


        Next


        ' OpenOutlines makes PDF viewers show the bookmark panel when the file opens.
        lFinalOutput.PageMode = PdfPageMode.OpenOutlines
        lFinalOutput.Save(aPDFFilepath)

        ' Delete the temporary files
        Try
            ' Deletes the whole temporary folder, including every portrait-, landscape- and temp-
            ' file. Failures are ignored.
            Directory.Delete(lBaseDir, True)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Renders all portrait pages and all landscape pages as two documents, and splits both into
    ''' single-page files in parallel. It then merges the files one page at a time in layout order.
    ''' Each bookmark points to the last page merged so far, not to a stored page number.
    ''' </summary>
    Private Sub BuildPDF_EO_v2(aSerializedData As String, aReportProfile As ReportProfile, aReportName As String, aPDFFilepath As String)
        Dim lDocPortrait As PdfDocument = GetPDFWithPortraitPages_EO(aSerializedData, aReportProfile, aReportName)
        Dim lDocLandscape As PdfDocument = GetPDFWithLandscapePages_EO(aSerializedData, aReportProfile, aReportName)

        Dim lNumLandscapeFiles As Integer = 0
        Dim lNumPortraitFiles As Integer = 0

        Dim lBaseDir As String = WindowsFileHelpers.GetTemporaryDirectory("BrivoVik")

        Parallel.Invoke(Sub() SaveSingleFilePages(lDocPortrait, "portrait", lBaseDir),
                        Sub() SaveSingleFilePages(lDocLandscape, "landscape", lBaseDir))

        ' Stitch single file together - page by page

        Dim lChapterBookmark As PdfBookmark

        Dim lFinalOutput = New PdfDocument

        ' Sneak in the title pages first.
        If myHasTitlePage Then
            lFinalOutput = PdfDocument.Merge(lFinalOutput,
            New PdfDocument(lBaseDir.TrimEnd("\"c) & "\portrait-" & lNumPortraitFiles & ".pdf"))
            lNumPortraitFiles += 1
        End If

        For Each iPage In myListOfPages
            If iPage.Orientation = ReportingGlobals.PageOrientation.Portrait Then

                lFinalOutput = PdfDocument.Merge(lFinalOutput,
                        New PdfDocument(lBaseDir.TrimEnd("\"c) & "\portrait-" & lNumPortraitFiles & ".pdf"))
                lNumPortraitFiles += 1

                If iPage.IsChapterPage Then
                    lChapterBookmark = New PdfBookmark(iPage.GetChapterName)
                    ' The page just merged is the last one, so Count - 1 is its index.
                    lChapterBookmark.Destination = New PdfDestination(lFinalOutput.Pages(lFinalOutput.Pages.Count - 1), PdfDestFitMode.Fit)
                    lFinalOutput.Bookmarks.Add(lChapterBookmark)
                Else
                    Dim lBookMarks = iPage.GetAllElemBookmarkInfo
                    For Each iBookmark In lBookMarks
                        If iBookmark.Text <> "" Then
                            Dim lNewBookmark = New PdfBookmark(iBookmark.Text)
                            lNewBookmark.Destination = New PdfDestination(lFinalOutput.Pages(lFinalOutput.Pages.Count - 1), PdfDestFitMode.Fit)
                            If Not lChapterBookmark Is Nothing Then
                                lFinalOutput.Bookmarks.Last.ChildNodes.Add(lNewBookmark)
                            Else
                                lFinalOutput.Bookmarks.Add(lNewBookmark)
                            End If
                        End If

                    Next
                End If
            Else
                lFinalOutput = PdfDocument.Merge(lFinalOutput,
                        New PdfDocument(lBaseDir.TrimEnd("\"c) & "\landscape-" & lNumLandscapeFiles & ".pdf"))
                lNumLandscapeFiles += 1

                Dim lBookMarks = iPage.GetAllElemBookmarkInfo
                For Each iBookmark In lBookMarks
                    If iBookmark.Text <> "" Then
                        Dim lNewBookmark = New PdfBookmark(iBookmark.Text)
                        lNewBookmark.Destination = New PdfDestination(lFinalOutput.Pages(lFinalOutput.Pages.Count - 1), PdfDestFitMode.Fit)
                        If Not lChapterBookmark Is Nothing Then
                            lFinalOutput.Bookmarks.Last.ChildNodes.Add(lNewBookmark)
                        Else
                            lFinalOutput.Bookmarks.Add(lNewBookmark)
                        End If
                    End If
                Next

            End If

        Next

        lFinalOutput.PageMode = PdfPageMode.OpenOutlines
        lFinalOutput.Save(aPDFFilepath)

        ' Delete the temporary files
        Try
            Directory.Delete(lBaseDir, True)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Splits a document into one file per page, named prefix-0, prefix-1 and so on in page order.
    ''' It first cuts the document into five-page chunks, then splits each chunk into single pages.
    ''' An empty document writes nothing.
    ''' </summary>
    Private Sub SaveSingleFilePages(aDoc As PdfDocument, aFileNamePrefix As String, aBaseDir As String)
        If aDoc.Pages.Count = 0 Then
            Exit Sub
        End If
        ' Example: 12 pages give Int(12/5) = 2, so the split points are {5, 10} and the chunks
        ' hold 5, 5 and 2 pages. 10 pages give 2, reduced to 1 by the check below, so the only
        ' split point is {5}. 4 pages give 0 split points, and the document is used whole.
        Dim lNumOfFiles As Integer = CInt(Int(aDoc.Pages.Count / 5))
        'Check if the output would leave an empty last file
        If aDoc.Pages.Count Mod 5 = 0 Then lNumOfFiles -= 1
        ' With lNumOfFiles = 0 this declares an array with upper bound -1, which is an empty
        ' array, not an error.
        Dim lSplitArray(lNumOfFiles - 1) As Integer
        For z = 0 To lNumOfFiles - 1
            lSplitArray(z) = (z + 1) * 5
        Next

        Dim lSplitDocs As PdfDocument()
        'Check if there is a split needed. If not aDoc is the only item in the array. If yes, then we get one document for each segment delimited by the numbers in the Split Array.
        If lSplitArray.Count = 0 Then
            lSplitDocs = {aDoc}
        Else
            lSplitDocs = aDoc.Split(lSplitArray)
        End If

        Dim lPdfOffset As Integer = 0
        For z = 0 To lSplitDocs.Count - 1
            ' We now need to cycle through the pages of the document and create a new document for each.
            Dim lDoc As PdfDocument = lSplitDocs(z)
            If lDoc.Pages.Count = 1 Then
                ' A one-page chunk is saved directly, because there is nothing to split.
                lDoc.Save(aBaseDir.TrimEnd("\"c) & "\" & aFileNamePrefix & "-" & lPdfOffset.ToString() & ".pdf")
                lPdfOffset += 1
            Else
                ' For a chunk of n pages, split points 1 to n-1 yield n single-page documents.
                ' Example: a 5-page chunk uses {1, 2, 3, 4}.
                Dim lPageSplits(lDoc.Pages.Count - 2) As Integer
                For y = 0 To lDoc.Pages.Count - 2
                    lPageSplits(y) = y + 1
                Next
                Dim lDocPagesSplit As PdfDocument() = lDoc.Split(lPageSplits)
                For x = 0 To lDocPagesSplit.Count - 1
                    lDocPagesSplit(x).Save(aBaseDir.TrimEnd("\"c) & "\" & aFileNamePrefix & "-" & lPdfOffset.ToString() & ".pdf")
                    lPdfOffset += 1
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Renders the two orientation documents once, then builds the output by cloning one page at a
    ''' time from the render that matches each page's orientation. Each render has its own running
    ''' index. With a title page, page 0 of the portrait render is taken first and the portrait
    ''' index starts at 1.
    ''' </summary>
    Private Sub BuildPDF_EO(aSerializedData As String, aReportProfile As ReportProfile, aReportName As String, aPDFFilepath As String)
        Dim lDocLandscape As PdfDocument = GetPDFWithPortraitPages_EO(aSerializedData, aReportProfile, aReportName)
        Dim lDocPortrait As PdfDocument = GetPDFWithLandscapePages_EO(aSerializedData, aReportProfile, aReportName)

        Dim lOutputDoc = New PdfDocument
        If myHasTitlePage Then
            lOutputDoc = PdfDocument.Merge(
                    lOutputDoc,
                    lDocLandscape.Clone(0, 1))
        End If
        Dim lPageNumLandscape As Integer = 0
        Dim lPageNumPortrait As Integer = 0
        If myHasTitlePage Then
            lPageNumPortrait += 1
        End If
        Dim lPageIsPortrait As Boolean
        Dim lChapterBookmark As PdfBookmark
        For Each lPage In myListOfPages


            lPageIsPortrait = lPage.Orientation = ReportingGlobals.PageOrientation.Portrait
            If lPageIsPortrait Then
                lOutputDoc = PdfDocument.Merge(
                        lOutputDoc,
                        lDocLandscape.Clone(lPageNumPortrait, 1))
                lPageNumPortrait += 1
                If lPage.IsChapterPage Then
                    lChapterBookmark = New PdfBookmark(lPage.GetChapterName)
                    lChapterBookmark.Destination = New PdfDestination(lOutputDoc.Pages(lOutputDoc.Pages.Count - 1), PdfDestFitMode.Fit)
                    lOutputDoc.Bookmarks.Add(lChapterBookmark)
                Else
                    Dim lBookMarks = lPage.GetAllElemBookmarkInfo
                    For Each iBookmark In lBookMarks
                        If iBookmark.Text <> "" Then
                            Dim lNewBookmark = New PdfBookmark(iBookmark.Text)
                            lNewBookmark.Destination = New PdfDestination(lOutputDoc.Pages(lOutputDoc.Pages.Count - 1), PdfDestFitMode.Fit)
                            If Not lChapterBookmark Is Nothing Then
                                lOutputDoc.Bookmarks.Last.ChildNodes.Add(lNewBookmark)
                            Else
                                lOutputDoc.Bookmarks.Add(lNewBookmark)
                            End If
                        End If
                    Next
                End If
            Else
                lOutputDoc = PdfDocument.Merge(
                        lOutputDoc,
                        lDocPortrait.Clone(lPageNumLandscape, 1))
                lPageNumLandscape += 1
                Dim lBookMarks = lPage.GetAllElemBookmarkInfo
                For Each iBookmark In lBookMarks
                    If iBookmark.Text <> "" Then
                        Dim lNewBookmark = New PdfBookmark(iBookmark.Text)
                        lNewBookmark.Destination = New PdfDestination(lOutputDoc.Pages(lOutputDoc.Pages.Count - 1), PdfDestFitMode.Fit)
                        If Not lChapterBookmark Is Nothing Then
                            lOutputDoc.Bookmarks.Last.ChildNodes.Add(lNewBookmark)
                        Else
                            lOutputDoc.Bookmarks.Add(lNewBookmark)
                        End If
                    End If
                Next
            End If
        Next

        ' Any existing file at the target path is removed before saving.
        If File.Exists(aPDFFilepath) Then
            File.Delete(aPDFFilepath)
        End If
        lOutputDoc.PageMode = PdfPageMode.OpenOutlines
        lOutputDoc.Save(aPDFFilepath)

    End Sub

    ''' <summary>
    ''' Renders every landscape page in one conversion and returns the in-memory document.
    ''' </summary>
    Private Function GetPDFWithLandscapePages_EO(aSerializedData As String, aReportProfile As ReportProfile, aReportName As String) As PdfDocument
        Dim lStartHTMLFile As String = GetOrientationHTMLFile(aSerializedData, aReportProfile, aReportName, ReportingGlobals.PageOrientation.Landscape)
        Dim lOptions As New HtmlToPdfOptions()
        lOptions.PageSize = New SizeF(11, 8.5)
        ' The output area starts 0.125 from the left edge and is 10.75 wide, leaving 11 - 10.875 =
        ' 0.125 on the right.
        lOptions.OutputArea = New RectangleF(0.125, 0, 10.75, 8.5)
        ' MinLoadWaitTime makes the converter wait at least 2000 ms after load before capturing
        ' the page.
        lOptions.MinLoadWaitTime = 2000

        Dim lDocument = New PdfDocument
        HtmlToPdf.ConvertHtml(lStartHTMLFile, lDocument, lOptions)
        ' Cleanup helper temporary files
        HtmlToPdf.ClearResult()
        Return lDocument
    End Function

    ''' <summary>
    ''' Works like the landscape version, but with a portrait page size and an output area that
    ''' covers the whole page. It includes the title page when the profile asks for one.
    ''' </summary>
    Private Function GetPDFWithPortraitPages_EO(aSerializedData As String, aReportProfile As ReportProfile, aReportName As String) As PdfDocument
        Dim lStartHTMLFile As String = GetOrientationHTMLFile(aSerializedData, aReportProfile, aReportName, ReportingGlobals.PageOrientation.Portrait)
        Dim lOptions As New HtmlToPdfOptions()
        lOptions.PageSize = New SizeF(8.5, 11)
        lOptions.OutputArea = New RectangleF(0, 0, 8.5, 11)
        lOptions.MinLoadWaitTime = 2000

        Dim lDocument = New PdfDocument
        HtmlToPdf.ConvertHtml(lStartHTMLFile, lDocument, lOptions)
        ' Cleanup helper temporary files
        HtmlToPdf.ClearResult()
        Return lDocument
    End Function

    ' Save title page and comment file using portrait.
    ' Returns the number of files that were written and the number of pages of the comments.

    Private Function SaveTitlePageAndCommentsFromHTML(aJSONData As JSONReportData, aReportProfile As ReportProfile, aReportName As String, aFileNamePrefix As String, aBaseDir As String) As TitlePageAndCommentsCounter
        Dim lOptions As New HtmlToPdfOptions()
        lOptions.PageSize = New SizeF(8.5, 11)
        lOptions.OutputArea = New RectangleF(0, 0, 8.5, 11)
        ' Letter portrait, 8.5 by 11, with the output area covering the full page at zoom level 1.
        lOptions.ZoomLevel = 1
        Dim lAddCustomLogo As Boolean = False

        If Not aReportProfile Is Nothing Then
            If aReportProfile.CustomLogo <> "" Then
                lAddCustomLogo = True
            End If
        End If

        Dim lStartHTMLFile As String
        Dim lStartHTMLDoc = New HtmlDocument()
        lStartHTMLDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\Data\ReportingTemplate_PDF.html")

        Dim lTitleNode = lStartHTMLDoc.DocumentNode.SelectSingleNode("/html/head/title")
        If Not lTitleNode Is Nothing Then
            lTitleNode.InnerHtml = aReportName
        End If

        ' The template text is captured once and reloaded for each page, so markup added to one
        ' page never carries into the next.
        lStartHTMLFile = lStartHTMLDoc.DocumentNode.InnerHtml

        Dim lNumOfPdfFiles As Integer = 0

        If Not aReportProfile Is Nothing AndAlso aReportProfile.IncludeTitlePage Then

            Dim lTitlePageWrapper = New HtmlDocument()
            lTitlePageWrapper.LoadHtml(lStartHTMLFile)

            ' Cut-down JSON data to only hold the table data for the title page
            Dim lTitlePageJSonData As JSONReportData = aJSONData.Clone()
            ' Works on a clone, so the shared model keeps all its items. After clearing, only the
            ' title table is added back.
            lTitlePageJSonData.ClearAllItems()
            If Not myTitlePageTable Is Nothing Then
                lTitlePageJSonData.AddItem(myTitlePageTable)
            End If

            ' Serialize JSON file and save final HTML file
            Dim lTitlePageSerializedData As String = JsonConvert.SerializeObject(lTitlePageJSonData, Formatting.None)
            ' The JSON becomes a script assignment wrapped in a commented CDATA block, so it stays
            ' valid script whether the page is parsed as HTML or XHTML.
            lTitlePageSerializedData = "//<![CDATA[" & vbCrLf & _
                            "window.hhData = " & lTitlePageSerializedData & ";" & vbCrLf & "//]]>"

            ' NOTE: We need to use the HAP methods since collection operations do NOT work.
            For Each iNode In lTitlePageWrapper.DocumentNode.SelectNodes("//script")
                If iNode.InnerText.Contains("/* HH DATA */") Then
                    iNode.InnerHtml = lTitlePageSerializedData
                End If
            Next
            Dim lReportWrapper As HtmlNode = lTitlePageWrapper.GetElementbyId("report-wrapper")

            WriteHTMLForTitlePage(lReportWrapper, aReportProfile, lAddCustomLogo)
            'Write the title page in portrait
            WriteHTMLtoPDF(lOptions, lTitlePageWrapper.DocumentNode.InnerHtml, aBaseDir.TrimEnd("\"c) & "\" & aFileNamePrefix & "-" & lNumOfPdfFiles.ToString() & ".pdf")
            lNumOfPdfFiles += 1
        End If

        Dim lNumOfCommentsPages As Integer = 0
        'Write Comments Page(s)
        If Not aReportProfile Is Nothing AndAlso aJSONData.report.comments <> "" Then

            ' The comments page renders from report-level data only, so the clone is cleared and
            ' nothing is added back.
            Dim lCommentsPageWrapper = New HtmlDocument()
            lCommentsPageWrapper.LoadHtml(lStartHTMLFile)

            Dim lCommentsPageJSonData As JSONReportData = aJSONData.Clone()
            lCommentsPageJSonData.ClearAllItems()
            Dim lCommentsPageSerializedData As String = JsonConvert.SerializeObject(lCommentsPageJSonData, Formatting.None)
            lCommentsPageSerializedData = "//<![CDATA[" & vbCrLf &
                            "window.hhData = " & lCommentsPageSerializedData & ";" & vbCrLf & "//]]>"
            ' NOTE: We need to use the HAP methods since collection operations do NOT work.
            For Each iNode In lCommentsPageWrapper.DocumentNode.SelectNodes("//script")
                If iNode.InnerText.Contains("/* HH DATA */") Then
                    iNode.InnerHtml = lCommentsPageSerializedData
                End If
            Next
            Dim lReportWrapper As HtmlNode = lCommentsPageWrapper.GetElementbyId("report-wrapper")
            WriteHTMLForCommentsPage(lReportWrapper, aReportProfile, lAddCustomLogo)
            ' Keeps the page count of the comments file. Report pages use it to shift their
            ' printed page numbers. The title page is not part of that shift.
            lNumOfCommentsPages = WriteHTMLtoPDF(lOptions, lCommentsPageWrapper.DocumentNode.InnerHtml, aBaseDir.TrimEnd("\"c) & "\" & aFileNamePrefix & "-" & lNumOfPdfFiles.ToString() & ".pdf")
            lNumOfPdfFiles += 1
        End If

        ' NumberOfFiles (0, 1 or 2) tells the caller where portrait report files start.
        Return New TitlePageAndCommentsCounter() With {.NumbeOfPagesForComments = lNumOfCommentsPages, .NumberOfFiles = lNumOfPdfFiles}
    End Function

    ''' <summary>
    ''' Carries two counts out of SaveTitlePageAndCommentsFromHTML: the number of files written and
    ''' the number of pages in the comments file.
    ''' </summary>
    Private Class TitlePageAndCommentsCounter
        Public Property NumberOfFiles As Integer = 0
        Public Property NumbeOfPagesForComments As Integer = 0
    End Class

    ''' <summary>
    ''' Renders each report page of one orientation to its own PDF file, prefix-N. Each page uses a
    ''' fresh template copy and a JSON clone holding only that page's items. File numbers are
    ''' assigned up front in layout order, so they stay fixed while up to four pages convert at
    ''' once. BuildPDF_EO_v3 calls this for both orientations at the same time.
    ''' </summary>
    Private Sub SaveSingleFilePagesFromHTML(aJSONData As JSONReportData, aReportProfile As ReportProfile, aReportName As String, aFileNamePrefix As String, aBaseDir As String, anOrientation As ReportingGlobals.PageOrientation, aCounterOffset As Integer, aLengthOfComments As Integer)
        Dim lOptions As New HtmlToPdfOptions()

        lOptions.MinLoadWaitTime = 2000
        ' An orientation value not listed here leaves PageSize and OutputArea at their defaults.
        Select Case anOrientation
            Case ReportingGlobals.PageOrientation.Landscape
                lOptions.PageSize = New SizeF(11, 8.5)
                lOptions.OutputArea = New RectangleF(0.125, 0, 10.75, 8.5)
            Case ReportingGlobals.PageOrientation.Portrait, ReportingGlobals.PageOrientation.None
                lOptions.PageSize = New SizeF(8.5, 11)
                lOptions.OutputArea = New RectangleF(0, 0, 8.5, 11)
        End Select
        lOptions.ZoomLevel = 1
        Dim lAddCustomLogo As Boolean = False

        If Not aReportProfile Is Nothing Then
            If aReportProfile.CustomLogo <> "" Then
                lAddCustomLogo = True
            End If
        End If

        Dim lStartHTMLDoc = New HtmlDocument()
        lStartHTMLDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\Data\ReportingTemplate_PDF.html")

        Dim lTitleNode = lStartHTMLDoc.DocumentNode.SelectSingleNode("/html/head/title")
        If Not lTitleNode Is Nothing Then
            lTitleNode.InnerHtml = aReportName
        End If

        ' Portrait numbering starts after the title and comments files. Landscape numbering starts
        ' at 0.
        Dim lPdfOffset As Integer = aCounterOffset

        Dim lStartHTMLFile As String = lStartHTMLDoc.DocumentNode.InnerHtml
        Dim lOffsetsCriticalObject As New Object
        Dim lHTMLCriticalObject As New Object
        Dim lPDFPageMarkerList As New List(Of Integer)

        'Calculate offset
        'Count numbers of docs which get created in parallel
        For Each lPage In myListOfPages
            ' Builds one marker per page: the file number for pages of this orientation, and -1
            ' for the rest. Example: pages Portrait, Landscape, Portrait with an offset of 2 give
            ' [2, -1, 3] in the portrait run and [-1, 0, -1] in the landscape run.
            If lPage.Orientation = anOrientation Then
                lPDFPageMarkerList.Add(lPdfOffset)
                lPdfOffset += 1
            Else
                lPDFPageMarkerList.Add(-1)
            End If
        Next

        ' Parallel loop through lists and create documents
        Parallel.For(0, myListOfPages.Count, New ParallelOptions() With {.MaxDegreeOfParallelism = 4},
          Sub(index As Integer)
              Dim lPage As ReportPage
              Dim lPageMarker As Integer
              ' Reads the shared lists under a lock before any work starts. Pages of the other
              ' orientation fall through and produce no file.
              SyncLock lOffsetsCriticalObject
                  lPage = myListOfPages(index)
                  lPageMarker = lPDFPageMarkerList(index)
              End SyncLock

              If lPage.Orientation = anOrientation Then
                  Dim lCurrentHTMLDoc = New HtmlDocument()
                  lCurrentHTMLDoc.LoadHtml(lStartHTMLFile)
                  'Prepare Json Data for this specific page. 
                  Dim lPageJSonData As JSONReportData
                  ' The clone runs under a lock, so iterations within this call never clone the
                  ' shared model at the same moment. Everything after this works on the private
                  ' copy.
                  SyncLock lHTMLCriticalObject
                      lPageJSonData = aJSONData.Clone()
                  End SyncLock
                  lPageJSonData.ClearAllItems()
                  'Add the reference to the page into the report.
                  For Each iItem In lPage.ListOfItems
                      lPageJSonData.AddItem(iItem)
                  Next
                  'Clear any images which were not used on this page
                  For z = lPageJSonData.report.embeddedImages.Count - 1 To 0 Step -1
                      If lPageJSonData.report.embeddedImages(z).name <> "hhHeaderLogo" AndAlso lPageJSonData.report.embeddedImages(z).name <> "customLogo" Then
                          lPageJSonData.report.embeddedImages.RemoveAt(z)
                      End If
                  Next

                  'Adjust the prefix for the page number based on which segment of the report this is.
                  lPageJSonData.report.startPageNumber = lPage.PageNumber + aLengthOfComments

                  ' Serialize JSON file and save final HTML file
                  Dim lSerializedData As String = JsonConvert.SerializeObject(lPageJSonData, Formatting.None)
                  lSerializedData = "//<![CDATA[" & vbCrLf &
                                  "window.hhData = " & lSerializedData & ";" & vbCrLf & "//]]>"
                  ' NOTE: We need to use the HAP methods since collection operations do NOT work.
                  For Each iNode In lCurrentHTMLDoc.DocumentNode.SelectNodes("//script")
                      If iNode.InnerText.Contains("/* HH DATA */") Then
                          iNode.InnerHtml = lSerializedData
                      End If
                  Next

                  Dim lReportWrapper As HtmlNode = lCurrentHTMLDoc.GetElementbyId("report-wrapper")
                  lPage.WriteHTML(lReportWrapper, lAddCustomLogo)
                  ' lPageMarker is never -1 here, because only pages of the matching orientation
                  ' reach this line.
                  WriteHTMLtoPDF(lOptions, lCurrentHTMLDoc.DocumentNode.InnerHtml, aBaseDir.TrimEnd("\"c) & "\" & aFileNamePrefix & "-" & lPageMarker.ToString() & ".pdf")

              End If

          End Sub)


    End Sub

    ''' <summary>
    ''' Converts one HTML string to a PDF file and returns its page count. Two converter errors, all
    ''' workers busy and timed out, are retried after a one-second pause with no retry limit, and a
    ''' timeout is also logged. Any other exception is rethrown.
    ''' </summary>
    Private Function WriteHTMLtoPDF(anOptions As HtmlToPdfOptions, anHTMLString As String, aPDFFilePath As String) As Integer
        Dim lDoc As New PdfDocument()
        Dim lRepeat As Boolean = True
        While lRepeat
            Try
                HtmlToPdf.ConvertHtml(anHTMLString, lDoc, anOptions)
                lRepeat = False
            Catch ex As HtmlToPdfException
                ' Errors are matched by exact message text, so any other wording goes to the
                ' rethrow branch.
                If ex.Message = "Conversion failed. All workers are busy. Please increase HtmlToPdf.MaxConcurrentTaskCount." Then
                    Thread.Sleep(1000)
                ElseIf ex.Message = "Conversion failed. The operation has timed out." Then
                    logger.Error("{652F2E12-20D8-40A1-B3BF-7A0505A154C3}", "PDF conversion timed out")
                    Thread.Sleep(1000)
                Else
                    Throw ex
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End While

        lDoc.Save(aPDFFilePath)
        ' Cleanup helper temporary files
        HtmlToPdf.ClearResult()
        ' The caller uses this page count to shift page numbers by the length of a multi-page
        ' comments file.
        Return lDoc.Pages.Count
    End Function

    ''' <summary>
    ''' Maps a one-based page number to myListOfPages. Numbers past the end return Nothing, while
    ''' numbers below 1 throw from Item.
    ''' </summary>
    Private Function GetPage(aPageNumber As Integer) As ReportPage
        If aPageNumber <= myListOfPages.Count Then
            Return myListOfPages.Item(aPageNumber - 1)
        Else
            Return Nothing
        End If
    End Function

    Public Sub WriteHTMLReportToS3(aReportName As String, aReportID As String, aTemplateLocation As String)
    End Sub

    ''' <summary>
    ''' Builds the title-page car table from the profile's comma-separated car list, stores it in
    ''' myTitlePageTable and adds it to the JSON model. Names with no car profile are skipped.
    ''' Nothing happens unless a title page is requested and the list is not blank.
    ''' </summary>
    Private Sub BuildTitlePageCarTable(aProfile As ReportProfile)
        If Not aProfile Is Nothing AndAlso aProfile.IncludeTitlePage AndAlso aProfile.Cars.Trim <> "" Then
            ' Example: ' 7, 12 ,x' splits into three entries, each trimmed before lookup. If 'x'
            ' has no profile, only cars 7 and 12 are listed.
            Dim lCars As String() = aProfile.Cars.Split(",")
            Dim lCarList As New List(Of CarProfileItem)
            Dim lAddCarImage As Boolean = False
            For Each iCar As String In lCars
                Dim lCarProfile As CarProfileItem = myCarProfileManager.GetCarProfile(iCar.Trim)
                If Not lCarProfile Is Nothing Then
                    lCarList.Add(lCarProfile)
                    ' The image column is added only if at least one listed car has an image. Cars
                    ' without one then get no 'i' entry.
                    If Not lCarProfile.CarImage Is Nothing AndAlso lCarProfile.CarImage <> "" Then
                        lAddCarImage = True
                    End If
                End If
            Next
            Dim lColumnList As New List(Of JSONTableColumnInfo)
            ' The fourth argument of each column (c, cl, t, d, i) is the dictionary key used in
            ' every row below.
            lColumnList.Add(New JSONTableColumnInfo("Car", ReportingConstants.ColumnTypeEnum.String_, 10, "c"))
            lColumnList.Add(New JSONTableColumnInfo("Class", ReportingConstants.ColumnTypeEnum.String_, 12, "cl"))
            lColumnList.Add(New JSONTableColumnInfo("Team", ReportingConstants.ColumnTypeEnum.String_, 30, "t"))
            lColumnList.Add(New JSONTableColumnInfo("Drivers", ReportingConstants.ColumnTypeEnum.String_, 24, "d"))
            If lAddCarImage Then
                lColumnList.Add(New JSONTableColumnInfo("", ReportingConstants.ColumnTypeEnum.Image, 24, "i"))
            End If

            Dim lDataArray As New List(Of Dictionary(Of String, Object))
            ' This is done to enforce that the highlights can be turned on and off.
            Dim lRowHighlightsArray As New List(Of String)
            Dim lCurrentRowId As Integer = 0

            If lCarList.Count > 0 Then

                'Now add the data rows.

                For Each iCar In lCarList
                    Dim lCurrentCarDict As New Dictionary(Of String, Object)
                    lCurrentCarDict.Add("c", iCar.Number)
                    lCurrentCarDict.Add("t", iCar.Team)
                    lCurrentCarDict.Add("cl", iCar.Category)
                    ' Cell colours: the car cell gets the car's colour, and the class cell gets
                    ' its category colour when the category is found.
                    Dim lHighlightCellsDict As New Dictionary(Of String, String)
                    lHighlightCellsDict.Add("c", iCar.Color)
                    Dim lCategoryProfile As CategoryProfileItem = myCarProfileManager.GetCategoryByID(iCar.Category)
                    If Not lCategoryProfile Is Nothing Then
                        lHighlightCellsDict.Add("cl", lCategoryProfile.CategoryColour)
                    End If
                    lCurrentCarDict.Add("highlightCells", lHighlightCellsDict)

                    ' Auto reports list every driver active in any selected session across all
                    ' chapters, and Distinct keeps first-seen order. Other reports use only the
                    ' session passed to the constructor.
                    If aProfile.AutoReport Then
                        'Get all drivers for this car in the category.
                        Dim lAllDrivers As New List(Of String)
                        For Each iChapter In aProfile.ListOfChapters
                            For Each iSession In iChapter.Sessions
                                If iSession.IsSelected Then
                                    lAllDrivers.AddRange(myCarProfileManager.GettAllActiveDriversForCarForSession(iSession.SessionID.ToString, iCar.Number))
                                End If
                            Next
                        Next
                        lAllDrivers = lAllDrivers.Distinct.ToList
                        Dim lDriverEntry As String = ""
                        If Not lAllDrivers Is Nothing AndAlso lAllDrivers.Count > 0 Then
                            ' Joins names with '<br />' and no trailing break. Example: A, B, C
                            ' give 'A<br />B<br />C'. A single name is used as is, and no names
                            ' give an empty cell.
                            For z = 0 To lAllDrivers.Count - 2
                                lDriverEntry &= lAllDrivers(z) & "<br />"
                            Next
                            lDriverEntry &= lAllDrivers(lAllDrivers.Count - 1)
                        End If
                        lCurrentCarDict.Add("d", lDriverEntry)
                    Else
                        Dim lAllDrivers As New List(Of String)
                        lAllDrivers.AddRange(myCarProfileManager.GettAllActiveDriversForCarForSession(myCurrentSessionID.ToString, iCar.Number))
                        Dim lDriverEntry As String = ""
                        If Not lAllDrivers Is Nothing AndAlso lAllDrivers.Count > 0 Then
                            For z = 0 To lAllDrivers.Count - 2
                                lDriverEntry &= lAllDrivers(z) & "<br />"
                            Next
                            lDriverEntry &= lAllDrivers(lAllDrivers.Count - 1)
                        End If
                        lCurrentCarDict.Add("d", lDriverEntry)
                    End If
                    If lAddCarImage AndAlso Not iCar.CarImage Is Nothing AndAlso iCar.CarImage <> "" Then
                        lCurrentCarDict.Add("i", "data:image/png;base64," & iCar.CarImage)
                    End If

                    ' Every row is highlighted and gets a sequential DT_RowId starting at 0.
                    ' lRowHighlightsArray gets one '#ffffff' entry per row, so its length matches
                    ' the data.
                    lCurrentCarDict.Add("highlightRow", True)
                    lCurrentCarDict.Add("DT_RowId", lCurrentRowId)
                    lCurrentRowId += 1
                    lDataArray.Add(lCurrentCarDict)
                    lRowHighlightsArray.Add("#ffffff")
                Next

            End If


            ' The table is sorted on column 'c' in ascending order. PreLayout is called here
            ' because this table never passes through LayoutPages.
            myTitlePageTable = New JSONTableItem(lDataArray, lColumnList, lRowHighlightsArray, "c", "asc", "")
            myTitlePageTable.width = "90%"
            myTitlePageTable.headerBGColour = "#000000"
            myTitlePageTable.rowHighlightAllowed = False
            myTitlePageTable.maxTableHeight = 200

            myTitlePageTable.PreLayout()

            ' Adding the table to the JSON model puts its data in the HTML output and in the table
            ' count used for tracking.
            myJsonData.AddTable(myTitlePageTable)
        End If

    End Sub

    ''' <summary>
    ''' Appends the comments page to aParentNode: a header with logos, a 'Comments' heading, an
    ''' empty paragraph and a footer. The comments text itself is not placed here; it travels in
    ''' report.comments in the serialized data. Nothing is written without a profile or comments.
    ''' </summary>
    Private Sub WriteHTMLForCommentsPage(aParentNode As HtmlNode, aReportProfile As ReportProfile, addCustomLogo As Boolean)
        If Not aReportProfile Is Nothing AndAlso aReportProfile.Comments <> "" Then
            Dim lPageNode = aParentNode.OwnerDocument.CreateElement("div")
            lPageNode.SetAttributeValue("class", "pageLandscape")
            lPageNode.SetAttributeValue("id", "comments-page1")

            aParentNode.ChildNodes.Add(lPageNode)

            Dim lHeaderNode As HtmlNode = lPageNode.OwnerDocument.CreateElement("div")
            lHeaderNode.SetAttributeValue("class", "page-header")
            lPageNode.AppendChild(lHeaderNode)
            Dim lHHLogoHeaderSpan As HtmlNode = lPageNode.OwnerDocument.CreateElement("span")
            lHHLogoHeaderSpan.SetAttributeValue("class", "page-header-logo")
            lHeaderNode.AppendChild(lHHLogoHeaderSpan)
            Dim lHHLogoHeaderImg As HtmlNode = lPageNode.OwnerDocument.CreateElement("img")
            ' Each img tag carries a data-name that matches an embeddedImages entry, plus a blank
            ' src. The image data exists only in the JSON.
            lHHLogoHeaderImg.SetAttributeValue("data-name", "hhHeaderLogo")
            lHHLogoHeaderImg.SetAttributeValue("alt", "")
            lHHLogoHeaderImg.SetAttributeValue("class", "show-about-hh")
            lHHLogoHeaderImg.SetAttributeValue("src", "about:blank")
            lHHLogoHeaderSpan.AppendChild(lHHLogoHeaderImg)
            If addCustomLogo Then
                Dim lCustomLogoSpan As HtmlNode = lPageNode.OwnerDocument.CreateElement("span")
                lCustomLogoSpan.SetAttributeValue("class", "page-header-custom")
                lHeaderNode.AppendChild(lCustomLogoSpan)
                Dim lCustomLogoImg As HtmlNode = lPageNode.OwnerDocument.CreateElement("img")
                lCustomLogoImg.SetAttributeValue("data-name", "customLogo")
                lCustomLogoImg.SetAttributeValue("class", "page-header-custom-image")
                lCustomLogoImg.SetAttributeValue("alt", "")
                lCustomLogoImg.SetAttributeValue("src", "about:blank")
                lCustomLogoSpan.AppendChild(lCustomLogoImg)
            End If

            Dim lTitle As HtmlNode = lPageNode.OwnerDocument.CreateElement("h2")
            lTitle.SetAttributeValue("class", "hh-page-title")
            lTitle.InnerHtml = "Comments"
            lPageNode.AppendChild(lTitle)

            Dim lCommentsNode As HtmlNode = lPageNode.OwnerDocument.CreateElement("p")
            lCommentsNode.SetAttributeValue("class", "comments")
            lPageNode.AppendChild(lCommentsNode)

            Dim lFooterNode As HtmlNode = lPageNode.OwnerDocument.CreateElement("div")
            lFooterNode.SetAttributeValue("class", "page-footer")
            lPageNode.AppendChild(lFooterNode)
            Dim lDateNode As HtmlNode = lPageNode.OwnerDocument.CreateElement("span")
            lDateNode.SetAttributeValue("class", "page-footer-date")
            ' The date shows the current culture's month name, a two-digit day and a four-digit
            ' year.
            lDateNode.InnerHtml = DateTime.Now.ToString("MMMM dd, yyyy")
            lFooterNode.AppendChild(lDateNode)
            Dim lPageNumberNode As HtmlNode = lPageNode.OwnerDocument.CreateElement("span")
            lPageNumberNode.SetAttributeValue("class", "page-footer-number")
            lPageNumberNode.InnerHtml = 1 'It is assumed that this will always be the second page of the document.
            lFooterNode.AppendChild(lPageNumberNode)
            Dim lReportTitleNode As HtmlNode = lPageNode.OwnerDocument.CreateElement("span")
            lReportTitleNode.SetAttributeValue("class", "page-footer-title")
            lReportTitleNode.InnerHtml = aReportProfile.ReportTitle
            lFooterNode.AppendChild(lReportTitleNode)

        End If
    End Sub

    ''' <summary>
    ''' Appends the title page to aParentNode and is used by both the HTML path and the PDF
    ''' title-page render. It reads myTitlePageTable, so BuildTitlePageCarTable must run first for
    ''' the car table to appear.
    ''' </summary>
    Public Sub WriteHTMLForTitlePage(aParentNode As HtmlNode, aProfile As ReportProfile, addCustomLogo As Boolean)
        Dim lPageNode = aParentNode.OwnerDocument.CreateElement("div")
        lPageNode.SetAttributeValue("id", "title_page")
        lPageNode.SetAttributeValue("class", "page")

        aParentNode.AppendChild(lPageNode)

        If addCustomLogo Then
            Dim lHeaderNode As HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
            lHeaderNode.SetAttributeValue("class", "title-page-header")
            lPageNode.AppendChild(lHeaderNode)
            Dim lCustomLogoSpan As HtmlNode = aParentNode.OwnerDocument.CreateElement("span")
            lCustomLogoSpan.SetAttributeValue("class", "title-page-header-custom")
            lHeaderNode.AppendChild(lCustomLogoSpan)
            Dim lCustomLogoImg As HtmlNode = aParentNode.OwnerDocument.CreateElement("img")
            lCustomLogoImg.SetAttributeValue("data-name", "customLogo")
            lCustomLogoImg.SetAttributeValue("class", "title-page-header-custom-image")
            lCustomLogoImg.SetAttributeValue("alt", "")
            lCustomLogoImg.SetAttributeValue("src", "about:blank")
            lCustomLogoSpan.AppendChild(lCustomLogoImg)
        End If


        Dim lTitle As HtmlNode = aParentNode.OwnerDocument.CreateElement("h1")
        lTitle.SetAttributeValue("id", "title_page_title")
        lTitle.InnerHtml = aProfile.ReportTitle
        lPageNode.AppendChild(lTitle)

        Dim lTitlePageTitleTableTrackMapDiv As HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
        lTitlePageTitleTableTrackMapDiv.SetAttributeValue("class", "title-page-titleTable-trackMap-div")
        lPageNode.AppendChild(lTitlePageTitleTableTrackMapDiv)

        Dim lTitlePageTitleTable As HtmlNode = aParentNode.OwnerDocument.CreateElement("span")
        lTitlePageTitleTable.SetAttributeValue("class", "title-page-title-table-span")
        lTitlePageTitleTableTrackMapDiv.AppendChild(lTitlePageTitleTable)


        Dim lTitleTable As HtmlNode = aParentNode.OwnerDocument.CreateElement("table")
        lTitleTable.SetAttributeValue("id", "title_page_table")

        Dim lHasTitleTableContent As Boolean = False
        ' Each of the four header rows appears only when its field is not blank. The table element
        ' is attached only if at least one row was added.
        If aProfile.Championship.Trim <> "" Then
            AddRowToTable("CHAMPIONSHIP", aProfile.Championship, lTitleTable)
            lHasTitleTableContent = True
        End If
        If aProfile.EventName.Trim <> "" Then
            AddRowToTable("EVENT", aProfile.EventName, lTitleTable)
            lHasTitleTableContent = True
        End If
        If aProfile.SessionName.Trim <> "" Then
            AddRowToTable("SESSION", aProfile.SessionName, lTitleTable)
            lHasTitleTableContent = True
        End If
        If aProfile.DateP.Trim <> "" Then
            AddRowToTable("DATE", aProfile.DateP, lTitleTable)
            lHasTitleTableContent = True
        End If

        If lHasTitleTableContent Then lTitlePageTitleTable.AppendChild(lTitleTable)

        ' The track map is referenced by name, and its data goes into myJsonData's embeddedImages
        ' under 'trackMapImage'.
        If aProfile.TrackMapImage <> "" Then
            Dim lTitlePageTrackMapSpan As HtmlNode = aParentNode.OwnerDocument.CreateElement("span")
            lTitlePageTrackMapSpan.SetAttributeValue("class", "title_page_track_map_span")
            lTitlePageTitleTableTrackMapDiv.AppendChild(lTitlePageTrackMapSpan)
            Dim lTrackMapImg As HtmlNode = aParentNode.OwnerDocument.CreateElement("img")
            lTrackMapImg.SetAttributeValue("data-name", "trackMapImage")
            lTrackMapImg.SetAttributeValue("class", "title_page_track_map")
            lTrackMapImg.SetAttributeValue("alt", "")
            lTrackMapImg.SetAttributeValue("src", "about:blank")
            lTitlePageTrackMapSpan.AppendChild(lTrackMapImg)
            myJsonData.report.embeddedImages.Add(New EmbeddedImage("trackMapImage", "data:image/png;base64," & aProfile.TrackMapImage))
        End If

        ' A spacer is added first, so the car table sits below the title block.
        If Not myTitlePageTable Is Nothing Then
            Dim lVerticalSpacer As New VerticalSpacer()
            lVerticalSpacer.AppendHtml(lPageNode)
            myTitlePageTable.AppendHtml(lPageNode)
        End If

        If aProfile.ExecSummary.Trim <> "" Then
            Dim lExecSummaryTitle As HtmlNode = aParentNode.OwnerDocument.CreateElement("h2")
            lExecSummaryTitle.InnerHtml = "EXECUTIVE SUMMARY"
            lPageNode.AppendChild(lExecSummaryTitle)

            Dim lExecSummaryText As HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
            lExecSummaryText.SetAttributeValue("id", "executive_summary_wrapper")
            lPageNode.AppendChild(lExecSummaryText)
            Dim lExecSummaryContents As HtmlNode = aParentNode.OwnerDocument.CreateElement("p")
            ' Line feeds in the executive summary become '<br/>' breaks.
            lExecSummaryContents.InnerHtml = aProfile.ExecSummary.Replace(vbLf, "<br/>")
            lExecSummaryText.AppendChild(lExecSummaryContents)
        End If

        Dim lFooterNode As HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
        lFooterNode.SetAttributeValue("class", "title-page-footer")
        lPageNode.AppendChild(lFooterNode)
        Dim lHHLogoFooterSpan As HtmlNode = aParentNode.OwnerDocument.CreateElement("span")
        lHHLogoFooterSpan.SetAttributeValue("class", "title_page_logo")
        lFooterNode.AppendChild(lHHLogoFooterSpan)
        Dim lHHLogoFooterImg As HtmlNode = aParentNode.OwnerDocument.CreateElement("img")
        ' The footer reuses the 'hhHeaderLogo' image name.
        lHHLogoFooterImg.SetAttributeValue("data-name", "hhHeaderLogo")
        lHHLogoFooterImg.SetAttributeValue("class", "show-about-hh")
        lHHLogoFooterImg.SetAttributeValue("alt", "")
        lHHLogoFooterImg.SetAttributeValue("src", "about:blank")
        lHHLogoFooterSpan.AppendChild(lHHLogoFooterImg)

    End Sub

    ''' <summary>
    ''' Adds a label and value row. Both cells are set through InnerHtml, so markup in the values is
    ''' parsed.
    ''' </summary>
    Private Sub AddRowToTable(col1Text As String, col2Text As String, tableNode As HtmlNode)
        Dim lRow As HtmlNode = tableNode.OwnerDocument.CreateElement("tr")
        tableNode.AppendChild(lRow)
        Dim lCol1 As HtmlNode = tableNode.OwnerDocument.CreateElement("td")
        lCol1.SetAttributeValue("class", "title_page_table_column_1")
        lCol1.InnerHtml = col1Text
        lRow.AppendChild(lCol1)
        Dim lCol2 As HtmlNode = tableNode.OwnerDocument.CreateElement("td")
        lCol2.InnerHtml = col2Text
        lRow.AppendChild(lCol2)
    End Sub

    ''' <summary>
    ''' Embeds an image file into the report under anImageKey and returns True. It returns False
    ''' when the helper reports that the file cannot be opened for writing. .png and .jpg/.jpeg
    ''' files get a matching data URI prefix, and any other extension is stored as bare base64.
    ''' </summary>
    Private Function AddImageToReport(aFilePath As String, anImageKey As String) As Boolean
        If FileHelperFunctionsWinForms.FileCanBeOpenedForWrite(aFilePath) Then
            Dim lImageData As String = Convert.ToBase64String(File.ReadAllBytes(aFilePath))
            Dim lFileExtension As String = IO.Path.GetExtension(aFilePath).ToLower
            Select Case lFileExtension
                Case ".png"
                    lImageData = "data:image/png;base64," & lImageData
                Case ".jpg", ".jpeg"
                    lImageData = "data:image/jpeg;base64," & lImageData
            End Select
            myJsonData.report.embeddedImages.Add(New EmbeddedImage(anImageKey, lImageData))
            Return True
        Else
            Return False
        End If
    End Function

End Class
