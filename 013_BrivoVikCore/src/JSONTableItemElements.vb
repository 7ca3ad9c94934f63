' Defines a generic data table report element and the column descriptions it carries.
' JSONTableItem writes into the HTML only a title and a wrapper div holding an empty table tagged
' with a random id. Rows, columns, sort order, scroll height and colours are carried by its
' serialized properties. PageOrientation must be set before PreLayout runs, because PreLayout
' reads it to choose the page cap, sets a scroll height if one is needed, and prefixes row ids
' with this table's id.
Option Strict Off
Option Explicit On
Option Infer Off
Imports System.Text.Json
Imports HtmlAgilityPack

Public Class JSONTableColumnInfo
    Property sTitle As String
    ''' <summary>
    ''' The constructor replaces the default of 10 with the width percentage it is given.
    ''' </summary>
    Property sWidth As Double = 10
    ''' <summary>
    ''' Maps the private column type to its text name. Any value outside the three listed types
    ''' falls back to "string".
    ''' </summary>
    ReadOnly Property sType As String
        Get
            Select Case myColumnType
                Case ReportingConstants.ColumnTypeEnum.String_
                    Return "string"
                Case ReportingConstants.ColumnTypeEnum.Number
                    Return "number"
                Case ReportingConstants.ColumnTypeEnum.Image
                    Return "image"
                Case Else
                    Return "string"
            End Select
        End Get
    End Property
    Property mData As String = ""
    ''' <summary>
    ''' Kept private and exposed only through sType.
    ''' </summary>
    Dim myColumnType As ReportingConstants.ColumnTypeEnum
    Sub New(aColumnTitle As String, aColumnType As ReportingConstants.ColumnTypeEnum, aColumnWidthPercentage As Double, aMData As String)
        Me.sTitle = aColumnTitle
        Me.myColumnType = aColumnType
        Me.sWidth = aColumnWidthPercentage
        Me.mData = aMData
    End Sub
End Class

Public Class JSONTableItem
    Implements IReportContent
    ''' <summary>
    ''' Assigned once per instance at construction. The table id, the wrapper id and the row id
    ''' prefix are all derived from it.
    ''' </summary>
    Private myID As String = Globals.GetRandomID

    ReadOnly Property id As String Implements IReportContent.id
        Get
            Return myID
        End Get
    End Property

    ''' <summary>
    ''' Stays empty unless PreLayout finds the table taller than the page. In that case it holds a
    ''' pixel height such as "930px".
    ''' </summary>
    Property sScrollY As String = ""
    Property rowHighlightColours As New List(Of String)

    Property aaData As New List(Of Dictionary(Of String, Object))
    Property aoColumns As New List(Of JSONTableColumnInfo)
    Property aaSorting As New List(Of List(Of Object))

    Property hideTitleRow As Boolean = False

    Property width As String = "100%"
    Property headerBGColour As String = "#6792AB"
    Property rowHighlightAllowed As Boolean = True

    Property maxTableHeight As Integer = 0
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

    Private myRowHeight As Integer = 23

    ''' <summary>
    ''' Adds a sort entry only for a non-negative column index, so a negative index means no initial
    ''' sort.
    ''' </summary>
    Sub New(data As List(Of Dictionary(Of String, Object)),
            columns As List(Of JSONTableColumnInfo),
            rowColours As List(Of String),
            aSortIndex As Integer,
            aSortDirection As String,
            aTableTitle As String)
        Me.TableTitle = aTableTitle
        Me.aaData = data
        Me.aoColumns = columns
        Me.rowHighlightColours = rowColours

        If aSortIndex >= 0 Then
            Dim aSort As New List(Of Object)
            aSort.Add(aSortIndex)
            aSort.Add(aSortDirection)
            Me.aaSorting.Add(aSort)
        End If
    End Sub
    ''' <summary>
    ''' Sorts by a column identifier instead of an index. The pair is always added, whatever the
    ''' value of aSortID.
    ''' </summary>
    Sub New(data As List(Of Dictionary(Of String, Object)),
            columns As List(Of JSONTableColumnInfo),
            rowColours As List(Of String),
            aSortID As String,
            aSortDirection As String,
            aTableTitle As String)
        Me.TableTitle = aTableTitle
        Me.aaData = data
        Me.aoColumns = columns
        Me.rowHighlightColours = rowColours

        Dim aSort As New List(Of Object)
        aSort.Add(aSortID)
        aSort.Add(aSortDirection)
        Me.aaSorting.Add(aSort)

    End Sub
    ''' <summary>
    ''' Produces a title, a wrapper div whose id has "_wrapper" appended, and an empty table element
    ''' that carries the bare id. No rows are written to the HTML.
    ''' </summary>
    Public Sub AppendHtml(aParentNode As HtmlNode) Implements IReportContent.AppendHtml
        If Me.TableTitle <> "" Then
            Dim theTitle As HtmlNode = aParentNode.OwnerDocument.CreateElement("h2")
            theTitle.InnerHtml = Me.TableTitle
            theTitle.SetAttributeValue("class", "hh-page-title")
            aParentNode.AppendChild(theTitle)
        End If

        Dim theTableWrapper As HtmlNode = aParentNode.OwnerDocument.CreateElement("div")
        theTableWrapper.SetAttributeValue("id", Me.id + "_wrapper")
        theTableWrapper.SetAttributeValue("class", "center_table tableWrapper")
        aParentNode.AppendChild(theTableWrapper)

        Dim theTable As HtmlNode = aParentNode.OwnerDocument.CreateElement("table")
        theTable.SetAttributeValue("id", Me.id)
        theTableWrapper.AppendChild(theTable)
    End Sub

    <Newtonsoft.Json.JsonIgnore()>
    Public Property Height_Actual As Double Implements IReportContent.Height_Actual
        Get
            ' Takes the full height from GetTableHeight and caps it at the usable page height for
            ' the orientation. It is recomputed on each read, and the setter stores nothing. With
            ' an orientation other than the two handled, the cap is 0.
            Dim calculatedHeight As Double = Me.GetTableHeight
            Dim maxHeight As Integer
            Dim view As ReportingGlobals.PageOrientation = Me.PageOrientation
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
    Public Property Width_MM As Double Implements IReportContent.Width_MM

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property DimModeHeight As ReportingConstants.ReportElementDimensionMode Implements IReportContent.DimModeHeight
        Get
            Return ReportingConstants.ReportElementDimensionMode.Fixed
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property DimModeWidth As ReportingConstants.ReportElementDimensionMode Implements IReportContent.DimModeWidth
        Get
            Return ReportingConstants.ReportElementDimensionMode.Fill
        End Get
    End Property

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
        Dim maxHeight As Integer

        Dim view As ReportingGlobals.PageOrientation = Me.PageOrientation
        Select Case view
            Case ReportingGlobals.PageOrientation.Portrait
                maxHeight = ReportingConstants.TOTAL_USABLE_PAGE_HEIGHT_PORTRAIT
            Case ReportingGlobals.PageOrientation.Landscape
                maxHeight = ReportingConstants.TOTAL_USABLE_PAGE_HEIGHT_LANDSCAPE
        End Select
        ' The comparison is strict, so a table exactly as tall as the page gets no scroll height.
        ' For example, portrait with a title gives 986 - 33 - 23 = 930, so sScrollY becomes
        ' "930px" after subtracting the title and one row height.
        If Me.GetTableHeight > maxHeight Then
            Dim newTitleHeight As Double = 0
            If Me.TableTitle <> "" Then
                newTitleHeight = 33
            End If
            Me.sScrollY = (maxHeight - newTitleHeight - myRowHeight) & "px"
        End If

        '' Create the row ID's
        For Each aRow As Dictionary(Of String, Object) In Me.aaData
            ' A row is rewritten only when "DT_RowId" is the last key in its enumeration order.
            ' Its value becomes this table's id, an underscore and the old value, so 7 becomes the
            ' id followed by _7. Every further PreLayout call adds the prefix again.
            If aRow.Keys.Count > 0 AndAlso aRow.Keys.ElementAtOrDefault(aRow.Keys.Count - 1) = "DT_RowId" Then
                aRow("DT_RowId") = Me.id + "_" & aRow.Values.ElementAtOrDefault(aRow.Keys.Count - 1)
            End If
        Next
    End Sub

    Private Function GetTableHeight() As Double
        ' Counts all rows, plus two extra row heights and 33 for a non-empty title. For example,
        ' 40 rows without a title give 920 + 46 = 966, which is under the portrait cap of 986 but
        ' over the landscape cap of 739.
        Dim calculatedHeight As Double = (Me.aaData.Count * myRowHeight) + (2 * myRowHeight)
        Dim newTitleHeight As Double = 0
        If Me.TableTitle <> "" Then
            newTitleHeight = 33
        End If
        Return calculatedHeight + newTitleHeight
    End Function

    <Newtonsoft.Json.JsonIgnore()>
    Public Property PageBreakBefore As Boolean = False Implements IReportContent.PageBreakBefore
    <Newtonsoft.Json.JsonIgnore()>
    Public Property PageBreakAfter As Boolean = False Implements IReportContent.PageBreakAfter


End Class
