' Packs report content onto pages. Each ReportPage collects IReportContent items while their
' summed Height_Actual fits the usable height for its orientation. It then writes one page div
' containing header logos, each item's own HTML and a footer. Callers fill a page through
' TryAddItem and start a new page when it returns False, or they bypass every check with
' ForceAddItem. Rendering and bookmark positions walk the same list, so the order of addition is
' the order on the page. DebugWriter is a TextWriter that sends text to the debug log with a JS
' CONSOLE prefix.
Imports HtmlAgilityPack
Imports BeldeVel.Core.NETStandard.Logging

Public Class DebugWriter
    Inherits System.IO.TextWriter

    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Each call becomes a separate log entry, so text written in pieces is not joined into one
    ''' line.
    ''' </summary>
    Public Overrides Sub Write(value As String)
        logger.Debug("JS CONSOLE: " & value)
    End Sub

    Public Overrides Sub WriteLine(value As String)
        logger.Debug("JS CONSOLE: " & value)
    End Sub

    Public Overrides ReadOnly Property Encoding As System.Text.Encoding
        Get

        End Get
    End Property

End Class

Public Class ReportPage
    ''' <summary>
    ''' Page number counting from the first page of the report and ignoring the position in the body of the final report (frontMatter/toc/body/backMatter)
    ''' </summary>
    Private myPageNumber As Integer

    Private myPageTitle As String = ""
    Public Property PageChapterTitle As String = ""
    Private myListOfItems As New List(Of IReportContent)
    Private myPageOrientation As ReportingGlobals.PageOrientation
    Public Property PDFPageNumber As Integer

    Public Sub New(aPageNumber As Integer, aPageTitle As String, aPageOrientation As ReportingGlobals.PageOrientation)
        myPageNumber = aPageNumber
        myPageTitle = aPageTitle
        myPageOrientation = aPageOrientation
    End Sub

    ''' <summary>
    ''' Checks run in order, and any failed check returns False with the page unchanged. First, a
    ''' Fixed-height item is accepted only by an empty page, so it always starts a page. Next, an
    ''' item whose orientation is not None must match the page's orientation. Last, its height must
    ''' fit.
    ''' </summary>
    Public Function TryAddItem(anItem As IReportContent) As Boolean
        If anItem.DimModeHeight = ReportingConstants.ReportElementDimensionMode.Fixed AndAlso myListOfItems.Count > 0 Then

            Return False
        End If

        If anItem.PageOrientation <> ReportingGlobals.PageOrientation.None Then
            If anItem.PageOrientation <> myPageOrientation Then
                'This item has a different page orientation than this page
                Return False
            End If
        End If

        If GetAvailableHeight() >= anItem.Height_Actual Then
            'There is enough space to add this item
            If myListOfItems.Count > 0 Then
                ' A table placed after other content needs room for itself plus the 30-unit
                ' VerticalSpacer added before it. Example: with 200 available, a 180-high table is
                ' refused here, although on its own it would fit.
                If GetType(JSONTableItem).IsAssignableFrom(anItem.GetType) Then
                    If GetAvailableHeight() >= anItem.Height_Actual + 30 Then
                        'Put a little space between tables
                        myListOfItems.Add(New VerticalSpacer)
                        myListOfItems.Add(anItem)
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If

            ' Reached for the first item on a page, or for any item that is not a table; no spacer
            ' is added.
            myListOfItems.Add(anItem)
            Return True
        Else
            'If the item won't fit, then don't add it and return False
            Return False
        End If
    End Function

    ''' <summary>
    ''' Skips the Fixed, orientation and height checks, so the page can overfill and
    ''' GetAvailableHeight can go negative.
    ''' </summary>
    Public Sub ForceAddItem(anItem As IReportContent)
        myListOfItems.Add(anItem)
    End Sub

    ''' <summary>
    ''' Usable height for the orientation minus the height already used. For None, no case matches
    ''' and the base is 0.
    ''' </summary>
    Private Function GetAvailableHeight() As Double
        Dim lTotalUsableHeight As Integer
        Select Case myPageOrientation
            Case ReportingGlobals.PageOrientation.Portrait
                lTotalUsableHeight = ReportingConstants.TOTAL_USABLE_PAGE_HEIGHT_PORTRAIT
            Case ReportingGlobals.PageOrientation.Landscape
                lTotalUsableHeight = ReportingConstants.TOTAL_USABLE_PAGE_HEIGHT_LANDSCAPE
        End Select
        Return lTotalUsableHeight - GetConsumedHeight()
    End Function

    ''' <summary>
    ''' True as soon as any item on the page is a ReportSectionDivider.
    ''' </summary>
    Public Function IsChapterPage() As Boolean
        For Each lItem As IReportContent In myListOfItems
            If TypeOf lItem Is ReportSectionDivider Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the text of the first divider on the page, or an empty string when there is none.
    ''' </summary>
    Public Function GetChapterName() As String
        For Each lItem As IReportContent In myListOfItems
            If TypeOf lItem Is ReportSectionDivider Then
                Return CType(lItem, ReportSectionDivider).TextToShow
            End If
        Next

        Return ""
    End Function

    Private Function GetConsumedHeight() As Double
        Dim lTotalConsumedHeight As Double = 0

        'Get the height of all of the items that have been added to the page
        For Each lItem As IReportContent In myListOfItems
            lTotalConsumedHeight += lItem.Height_Actual
        Next

        Return lTotalConsumedHeight
    End Function

    Public Sub WriteHTML(aParentNode As HtmlNode, addCustomLogo As Boolean)
        ' Any orientation other than Portrait, including None, gets the landscape class.
        Dim lPageClass As String = IIf(myPageOrientation = ReportingGlobals.PageOrientation.Portrait, "page", "pageLandscape")
        Dim lPageDiv = aParentNode.OwnerDocument.CreateElement("div")
        ' & binds looser than -, so page 1 gets id "page0". Element ids are zero-based, while the
        ' footer shows myPageNumber as is.
        lPageDiv.SetAttributeValue("id", "page" & myPageNumber - 1)
        lPageDiv.SetAttributeValue("class", lPageClass)
        aParentNode.AppendChild(lPageDiv)

        'HEADER
        Dim lPageHeader As HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
        lPageHeader.SetAttributeValue("class", "page-header")
        lPageDiv.AppendChild(lPageHeader)

        'LOGO
        Dim lLogoSpan As HtmlNode = aParentNode.OwnerDocument.CreateElement("span")
        lLogoSpan.SetAttributeValue("class", "page-header-logo")
        lPageHeader.AppendChild(lLogoSpan)

        Dim lLogoImage As HtmlNode = aParentNode.OwnerDocument.CreateElement("img")
        lLogoImage.SetAttributeValue("data-name", "hhHeaderLogo")
        lLogoImage.SetAttributeValue("alt", "")
        lLogoImage.SetAttributeValue("class", "show-about-hh")
        ' Both logo images start with about:blank as their source; data-name is what tells them
        ' apart.
        lLogoImage.SetAttributeValue("src", "about:blank")
        lLogoSpan.AppendChild(lLogoImage)

        If addCustomLogo Then
            Dim lCustomLogoSpan As HtmlNode = aParentNode.OwnerDocument.CreateElement("span")
            lCustomLogoSpan.SetAttributeValue("class", "page-header-custom")
            lPageHeader.AppendChild(lCustomLogoSpan)

            Dim lCustomLogoImage As HtmlNode = aParentNode.OwnerDocument.CreateElement("img")
            lCustomLogoImage.SetAttributeValue("data-name", "customLogo")
            lCustomLogoImage.SetAttributeValue("class", "page-header-custom-image")
            lCustomLogoImage.SetAttributeValue("alt", "")
            lCustomLogoImage.SetAttributeValue("src", "about:blank")
            lCustomLogoSpan.AppendChild(lCustomLogoImage)
        End If

        'BODY
        For Each lItem As IReportContent In myListOfItems
            lItem.AppendHtml(lPageDiv)
        Next

        'FOOTER
        Dim lPageFooter As HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
        lPageFooter.SetAttributeValue("class", "page-footer")
        lPageDiv.AppendChild(lPageFooter)

        'DATE
        Dim lPageFooterDate As HtmlNode = aParentNode.OwnerDocument.CreateElement("span")
        lPageFooterDate.SetAttributeValue("class", "page-footer-date")
        ' Uses the clock and culture at render time, so month names follow the running culture.
        lPageFooterDate.InnerHtml = Date.Now.ToString("MMMM dd, yyyy")
        lPageFooter.AppendChild(lPageFooterDate)

        'PAGE NUMBER
        Dim lPageFooterPageNumber As HtmlNode = aParentNode.OwnerDocument.CreateElement("span")
        lPageFooterPageNumber.SetAttributeValue("class", "page-footer-number")
        lPageFooterPageNumber.InnerHtml = myPageNumber
        lPageFooter.AppendChild(lPageFooterPageNumber)

        'PAGE TITLE
        Dim lPageFooterTitle As HtmlNode = aParentNode.OwnerDocument.CreateElement("span")
        lPageFooterTitle.SetAttributeValue("class", "page-footer-title")
        If PageChapterTitle <> "" Then
            ' Only the chapter title is HTML-encoded; myPageTitle goes in as markup.
            lPageFooterTitle.InnerHtml = myPageTitle & " - " & HtmlDocument.HtmlEncode(PageChapterTitle)
        Else
            lPageFooterTitle.InnerHtml = myPageTitle
        End If
        lPageFooter.AppendChild(lPageFooterTitle)
    End Sub

    Public Function GetAllElemBookmarkInfo() As List(Of ReportElemBookmarkInfo)
        Dim lBMInfo As New List(Of ReportElemBookmarkInfo)

        ' The offset starts 50 units down, and each item's height is added only after its ratio is
        ' taken, so the ratio marks the item's top. Example: with a usable height of 1000 and
        ' items 300 and 200 high, the ratios are 0.05 and 0.35. Untitled items get no bookmark but
        ' still advance the offset.
        Dim lHorizontalBackOffset As Double = 50
        For Each lItem As IReportContent In myListOfItems
            Dim lPageRatio As Double = lHorizontalBackOffset / GetTotalUsableHeight()
            Dim lElemTitle As String = lItem.ElementTitle
            If lElemTitle <> "" Then
                lBMInfo.Add(New ReportElemBookmarkInfo With {
                    .PagePositionRatio = lPageRatio,
                    .Text = lElemTitle
                })
            End If
            lHorizontalBackOffset += lItem.Height_Actual
        Next

        Return lBMInfo
    End Function

    ''' <summary>
    ''' Same orientation mapping as GetAvailableHeight, without subtracting content.
    ''' </summary>
    Private Function GetTotalUsableHeight() As Double
        Dim retVal As Integer
        Select Case myPageOrientation
            Case ReportingGlobals.PageOrientation.Portrait
                retVal = ReportingConstants.TOTAL_USABLE_PAGE_HEIGHT_PORTRAIT
            Case ReportingGlobals.PageOrientation.Landscape
                retVal = ReportingConstants.TOTAL_USABLE_PAGE_HEIGHT_LANDSCAPE
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the live list, so changes made through it skip TryAddItem's checks.
    ''' </summary>
    Public ReadOnly Property ListOfItems As List(Of IReportContent)
        Get
            Return myListOfItems
        End Get
    End Property

    Public ReadOnly Property NumberOfItemsOnPage As Integer
        Get
            Return myListOfItems.Count
        End Get
    End Property

    Public ReadOnly Property Orientation As ReportingGlobals.PageOrientation
        Get
            Return myPageOrientation
        End Get
    End Property

    Public ReadOnly Property PageNumber As Integer
        Get
            Return myPageNumber
        End Get
    End Property
End Class

Public Class ReportElemBookmarkInfo
    Public Property PagePositionRatio As Double
    Public Property Text As String
End Class
