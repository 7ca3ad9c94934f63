' Describes a best-sector scoreboard report element that writes only a title and an empty
' placeholder div into the HTML page. Its data is carried by its serialized properties: highlight
' colours, default highlighted rows, and a list of tables, each with row dictionaries, column
' descriptions and an optional sort. Properties marked JsonIgnore are layout settings that the
' report engine reads through IReportContent, and they are left out of the serialized output.
' Height_Actual reads PageOrientation, so the orientation must be set before the height is read.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Text.Json
Imports HtmlAgilityPack

Public Class JSONBestSectorScoreboard
    Implements IReportContent
    <Newtonsoft.Json.JsonIgnore()>
    Public Property ElementTitle As String = "" Implements IReportContent.ElementTitle
    <Newtonsoft.Json.JsonIgnore()>
    Public Property TOCEntry As JSONReportTableOfContentsItem Implements IReportContent.TOCEntry
    <Newtonsoft.Json.JsonIgnore()>
    Property TableTitle As String Implements IReportContent.TableTitle
        Get
            Return Me.ElementTitle
        End Get
        Set(value As String)
            Me.ElementTitle = value
        End Set
    End Property

    ''' <summary>
    ''' Only the constructor sets this value. AppendHtml writes it as the wrapper div's id
    ''' attribute, and it is also serialized through id.
    ''' </summary>
    Private myID As String
    Public ReadOnly Property id() As String Implements IReportContent.id
        Get
            Return Me.myID
        End Get
    End Property

    Property highlightColors As Dictionary(Of String, String)
    Property defaultHighlightRows As List(Of String)
    Property tables As List(Of JSONBestSectorScoreboardTable)

    ''' <summary>
    ''' The given lists are stored by reference without copying, so later changes made by the caller
    ''' show up in this element.
    ''' </summary>
    Public Sub New(aTitle As String, anID As String, aHighlightColours As Dictionary(Of String, String), aDefaultHighlightRows As List(Of String), aTables As List(Of JSONBestSectorScoreboardTable))
        Me.TableTitle = aTitle
        Me.myID = anID
        Me.highlightColors = aHighlightColours
        Me.defaultHighlightRows = aDefaultHighlightRows
        Me.tables = aTables
    End Sub
    ''' <summary>
    ''' Adds an h2 only when the title is non-empty, then an empty div carrying this element's id.
    ''' No rows or cells are generated here.
    ''' </summary>
    Public Sub AppendHtml(aParentNode As HtmlNode) Implements IReportContent.AppendHtml
        If Me.TableTitle <> "" Then
            Dim theTitle As HtmlNode = aParentNode.OwnerDocument.CreateElement("h2")
            theTitle.InnerHtml = Me.TableTitle
            theTitle.SetAttributeValue("class", "hh-page-title")
            aParentNode.AppendChild(theTitle)
        End If

        Dim theTableWrapper As HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
        theTableWrapper.SetAttributeValue("id", Me.id)
        theTableWrapper.SetAttributeValue("class", "tableWrapper bestSector")
        aParentNode.AppendChild(theTableWrapper)

    End Sub

    Public ReadOnly Property DimModeHeight As ReportingConstants.ReportElementDimensionMode Implements IReportContent.DimModeHeight
        Get
            Return ReportingConstants.ReportElementDimensionMode.Fixed
        End Get
    End Property

    Public ReadOnly Property DimModeWidth As ReportingConstants.ReportElementDimensionMode Implements IReportContent.DimModeWidth
        Get
            Return ReportingConstants.ReportElementDimensionMode.Fill
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore()>
    Public Property Height_Actual As Double Implements IReportContent.Height_Actual
        Get
            ' The height is recomputed on every read, and the setter stores nothing. For example,
            ' 50 rows with a title in portrait give 50*23 + 46 + 33 = 1229, which is capped to
            ' 986.
            Dim calculatedHeight As Double = Me.GetTableHeight
            Dim maxHeight As Integer
            Dim view As ReportingGlobals.PageOrientation = Me.PageOrientation
            ' For any orientation other than the two handled here, maxHeight stays 0, so the
            ' result is 0.
            Select Case view
                Case ReportingGlobals.PageOrientation.Portrait
                    maxHeight = ReportingConstants.TOTAL_USABLE_PAGE_HEIGHT_PORTRAIT
                Case ReportingGlobals.PageOrientation.Landscape
                    maxHeight = ReportingConstants.TOTAL_USABLE_PAGE_HEIGHT_LANDSCAPE
            End Select

            If calculatedHeight >= maxHeight Then
                Return maxHeight
            Else
                Return calculatedHeight
            End If
        End Get
        Set(value As Double)

        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore()>
    Public Property PageBreakAfter As Boolean Implements IReportContent.PageBreakAfter
    <Newtonsoft.Json.JsonIgnore()>
    Public Property PageBreakBefore As Boolean Implements IReportContent.PageBreakBefore

    Private myPageOrientation As ReportingGlobals.PageOrientation = ReportingGlobals.PageOrientation.Portrait
    <Newtonsoft.Json.JsonIgnore()>
    Public Property PageOrientation As ReportingGlobals.PageOrientation Implements IReportContent.PageOrientation
        Get
            Return myPageOrientation
        End Get
        Set(value As ReportingGlobals.PageOrientation)
            myPageOrientation = value
        End Set
    End Property
    Public Sub PreLayout() Implements IReportContent.PreLayout

    End Sub
    <Newtonsoft.Json.JsonIgnore()>
    Public Property Width_MM As Double Implements IReportContent.Width_MM

    ''' <summary>
    ''' A fixed pixel height is assumed for every row.
    ''' </summary>
    Private myRowHeight As Integer = 23
    ''' <summary>
    ''' Only the first table's rows are counted, so other tables never change the height, and an
    ''' empty list gives 0 even with a title. Two extra row heights are added, plus 33 for a title.
    ''' For example, 10 rows with a title give 230 + 46 + 33 = 309.
    ''' </summary>
    Private Function GetTableHeight() As Double
        If Me.tables.Count < 1 Then
            Return 0
        End If
        Dim calculatedHeight As Double = (Me.tables.Item(0).aaData.Count * myRowHeight) + (2 * myRowHeight)
        Dim newTitleHeight As Double = 0
        If Me.TableTitle <> "" Then
            newTitleHeight = 33
        End If
        Return calculatedHeight + newTitleHeight
    End Function
End Class

''' <summary>
''' Holds one table's rows, column definitions and sort order.
''' </summary>
Public Class JSONBestSectorScoreboardTable
    Property aaData As List(Of Dictionary(Of String, Object))
    Property aoColumns As List(Of JSONTableColumnInfo)
    Property aaSorting As New List(Of List(Of Object))
    Public Sub New(data As List(Of Dictionary(Of String, Object)), columns As List(Of JSONTableColumnInfo), aSortIndex As Integer, aSortDirection As String)
        Me.aaData = data
        Me.aoColumns = columns
        ' A negative index leaves aaSorting empty. Otherwise it holds one [index, direction] pair,
        ' such as [[2, "desc"]] for index 2 and direction "desc".
        If aSortIndex >= 0 Then
            Dim aSort As New List(Of Object)
            aSort.Add(aSortIndex)
            aSort.Add(aSortDirection)
            Me.aaSorting.Add(aSort)
        End If
    End Sub

End Class
