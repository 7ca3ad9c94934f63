' Turns a report element's series into table payloads and adds each one to a report, along with a
' table-of-contents entry pointing at its id. WriteToReport picks one of four layouts from
' SeriesDisplayMode: one table merging all series, one table per series, a scalar table with one
' row per series, or a best-sector scoreboard with one sub-table per Y function. Row dictionaries
' come from GetRowDict, GetRowDictScalar or GetRowsForBestSectorScoreboard. They are keyed by each
' channel function's FunctionID, which is also each column's data key, so columns and rows must
' come from the same channel template. Once every row is known, CalculateColumnWidths resizes the
' columns from text lengths, and the serialized properties steer sorting, row colours and
' highlighting.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Xml.XPath
Imports Indy.IndyCar.Schema
Imports BrivoVik.Core.Definitions.BrivoVikCoreGlobals
Imports BeldeVel.Core.WinForms.Helpers
Imports Newtonsoft.Json

Public Class ReportTableElement
    Inherits BaseReportElement

    ''' <summary>
    ''' Expression evaluated once per series through ProcessEscapedTextVisitor.ParseExpression to
    ''' get colour text; an empty value turns row colouring off in the scalar and scoreboard
    ''' layouts.
    ''' </summary>
    <JsonProperty>
    Property FunctionForRowColour As String
    <JsonProperty>
    Property HideTitleRow As Boolean = False
    ''' <summary>
    ''' Key looked up in each series' IDDictionary; when it is empty no row is highlighted, and when
    ''' it resolves, any of its values found in IDForRowHighlighting marks that series' row.
    ''' </summary>
    <JsonProperty>
    Property AliasForRowHighlighting As String = ""
    <JsonProperty>
    Property AliasForIDForRowHighlighting As String = ""
    ''' <summary>
    ''' Unlike its neighbours it has no JsonProperty attribute, and it defaults to an empty array,
    ''' so Contains is false until something assigns IDs.
    ''' </summary>
    Property IDForRowHighlighting As String() = {}
    <JsonProperty>
    Property SortColumn As String = ""
    <JsonProperty>
    Property SortDirection As String = ""

    ''' <summary>
    ''' Leaves every property at its declared default, which lets Newtonsoft.Json create the element
    ''' before setting its JsonProperty members.
    ''' </summary>
    Sub New()

    End Sub

    Sub New(aTitle As String,
            aTableMode As eSeriesDisplayMode,
            aFunctionForRowColour As String)

        MyBase.New(aTitle)

        SeriesDisplayMode = aTableMode
        FunctionForRowColour = aFunctionForRowColour

    End Sub

    Sub New(aTitle As String,
            aTableMode As eSeriesDisplayMode,
            aFunctionForRowColour As String,
            aJoinString As String())

        MyBase.New(aTitle, aJoinString)

        SeriesDisplayMode = aTableMode
        FunctionForRowColour = aFunctionForRowColour

    End Sub

    ''' <summary>
    ''' Full constructor, also used by Clone; aSortID is stored as SortColumn.
    ''' </summary>
    Sub New(aTitle As String,
            aTableMode As eSeriesDisplayMode,
            aFunctionForRowColour As String,
            aJoinString As String(),
            aSortID As String,
            aSortDirection As String)

        MyBase.New(aTitle, aJoinString)

        SeriesDisplayMode = aTableMode
        FunctionForRowColour = aFunctionForRowColour
        SortColumn = aSortID
        SortDirection = aSortDirection

    End Sub

    ''' <summary>
    ''' Builds the header for one table: the X function first, then each Y function in order, each
    ''' keyed by its FunctionID so the rows from GetRowDict and GetRowDictScalar line up with them;
    ''' the column type follows whether that function's values are numeric.
    ''' </summary>
    Private Function GetTableColumns(aSeries As ReportSeriesItem, aCarProfileManager As BaseCarProfileManager) As List(Of JSONTableColumnInfo)
        Dim RetVal As New List(Of JSONTableColumnInfo)
        ' Even split as a starting width, e.g. 3 Y functions give 100 / 4 = 25 per column;
        ' CalculateColumnWidths overwrites it later from text lengths.
        Dim ColWidth As Double = (1 / (aSeries.NumberOfYFunctions + 1)) * 100
        RetVal.Add(New JSONTableColumnInfo(aSeries.GetEscapedXChannelFunctionName(aCarProfileManager),
                                           CInt(IIf(aSeries.IsXValueTypeNumeric,
                                                    ReportingConstants.ColumnTypeEnum.Number,
                                                    ReportingConstants.ColumnTypeEnum.String_)),
                                           ColWidth,
                                           aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID))
        For i = 0 To aSeries.NumberOfYFunctions - 1
            RetVal.Add(New JSONTableColumnInfo(aSeries.GetEscapedYChannelFunctionName(i, aCarProfileManager),
                                               CInt(IIf(aSeries.IsYValueTypeNumeric(i),
                                                        ReportingConstants.ColumnTypeEnum.Number,
                                                        ReportingConstants.ColumnTypeEnum.String_)),
                                               ColWidth,
                                               aSeries.ChannelTemplate.ChannelFunctionStringY(i).FunctionID))
        Next

        Return RetVal

    End Function

    ''' <summary>
    ''' Emits zero or more tables for this element, and each table added is paired with a
    ''' table-of-contents entry whose target is # plus the table id.
    ''' </summary>
    Public Overrides Sub WriteToReport(aReport As Report,
                                       aCarProfileManager As BaseCarProfileManager,
                                       aSoftwareMode As eSoftwareMode,
                                       aTableOfContentsList As List(Of JSONReportTableOfContentsItem))

        Select Case SeriesDisplayMode
            Case eSeriesDisplayMode.AllOnOneElement
                ' With no series there is nothing to build, and the column fallback below would
                ' have no first series to read.
                If ListOfSeries.Count = 0 Then
                    Return
                End If
                Dim ListOfColumns As List(Of JSONTableColumnInfo) = Nothing
                Dim ListOfRows As New List(Of Dictionary(Of String, Object))
                ' Counts only rows actually added and runs on across all series, so DT_RowId stays
                ' unique and gap-free in the merged table.
                Dim RowCounter As Integer = 0
                For Each s As ReportSeriesItem In ListOfSeries
                    Dim ListOfDataElements As List(Of DataElement) = s.GetFlattenedData
                    If ListOfDataElements.Count > 0 Then
                        ' Columns come from the first series that yields data; later series are
                        ' expected to share its FunctionIDs, or their values land under keys no
                        ' column reads.
                        If ListOfColumns Is Nothing Then
                            ListOfColumns = GetTableColumns(s, aCarProfileManager)
                        End If
                        For Each pt As DataElement In ListOfDataElements
                            Dim CurrentRow As Dictionary(Of String, Object) = GetRowDict(pt, s, aCarProfileManager, aSoftwareMode)
                            ' GetRowDict returns Nothing when any Y value is empty, so such points
                            ' are dropped without using up a row id.
                            If CurrentRow IsNot Nothing Then
                                CurrentRow.Add("DT_RowId", RowCounter)
                                ListOfRows.Add(CurrentRow)
                                RowCounter += 1
                            End If
                        Next
                    End If
                Next

                ' When no series had data, headers still come from the first series, so an empty
                ' table is still emitted with its columns.
                If ListOfColumns Is Nothing Then
                    ListOfColumns = GetTableColumns(ListOfSeries(0), aCarProfileManager)
                End If

                ' Has to run after all rows exist because each width depends on the longest cell
                ' text in its column.
                CalculateColumnWidths(ListOfColumns, ListOfRows)

                Dim tableItem As JSONTableItem
                If SortColumn <> "" AndAlso SortDirection <> "" Then
                    ' No row colour list is passed in this layout, and the title is resolved
                    ' against the first series' IDDictionary.
                    tableItem = New JSONTableItem(ListOfRows, ListOfColumns, Nothing, SortColumn, SortDirection, GetEscapedTitle(aCarProfileManager, ListOfSeries(0).IDDictionary))
                Else
                    tableItem = New JSONTableItem(ListOfRows, ListOfColumns, Nothing, 0, "asc", GetEscapedTitle(aCarProfileManager, ListOfSeries(0).IDDictionary))
                End If

                tableItem.PageOrientation = Orientation
                tableItem.hideTitleRow = HideTitleRow
                ' TableTitle and id are read back from the built tableItem, so the entry matches
                ' the emitted table.
                aTableOfContentsList.Add(New JSONReportTableOfContentsItem With {
                                            .title = tableItem.TableTitle,
                                            .target = "#" + tableItem.id
                                        })
                aReport.AddTable(tableItem)

            Case eSeriesDisplayMode.OnePerElement
                For Each s As ReportSeriesItem In ListOfSeries
                    Dim ListOfDataElements As List(Of DataElement) = s.GetFlattenedData
                    ' A series without data produces neither a table nor a table-of-contents
                    ' entry.
                    If ListOfDataElements.Count > 0 Then
                        Dim ListOfColumns As List(Of JSONTableColumnInfo) = GetTableColumns(s, aCarProfileManager)
                        Dim ListOfRows As New List(Of Dictionary(Of String, Object))
                        ' Row ids restart at 0 in each series' own table.
                        Dim RowCounter As Integer = 0
                        For Each pt As DataElement In ListOfDataElements
                            Dim CurrentRow As Dictionary(Of String, Object) = GetRowDict(pt, s, aCarProfileManager, aSoftwareMode)
                            If CurrentRow IsNot Nothing Then
                                CurrentRow.Add("DT_RowId", RowCounter)
                                ListOfRows.Add(CurrentRow)
                                RowCounter += 1
                            End If
                        Next

                        CalculateColumnWidths(ListOfColumns, ListOfRows)

                        Dim tableItem As JSONTableItem
                        If SortColumn <> "" AndAlso SortDirection <> "" Then
                            ' The title uses this series' IDDictionary, so each table can carry
                            ' its own title.
                            tableItem = New JSONTableItem(ListOfRows, ListOfColumns, Nothing, SortColumn, SortDirection, GetEscapedTitle(aCarProfileManager, s.IDDictionary))
                        Else
                            tableItem = New JSONTableItem(ListOfRows, ListOfColumns, Nothing, 0, "asc", GetEscapedTitle(aCarProfileManager, s.IDDictionary))
                        End If

                        tableItem.PageOrientation = Orientation
                        tableItem.hideTitleRow = HideTitleRow

                        aTableOfContentsList.Add(New JSONReportTableOfContentsItem With {
                                                        .title = tableItem.TableTitle,
                                                        .target = "#" + tableItem.id
                                                 })

                        aReport.AddTable(tableItem)
                    End If

                Next

            Case eSeriesDisplayMode.ScalarSeries
                If ListOfSeries.Count > 0 Then
                    Dim RowCounter As Integer = 0
                    ' Every row in this layout is read through the first series' columns.
                    Dim ListOfColumns As List(Of JSONTableColumnInfo) = GetTableColumns(ListOfSeries(0), aCarProfileManager)
                    Dim ListOfRows As New List(Of Dictionary(Of String, Object))
                    ' Stays Nothing when no colour function is set, and Nothing is then passed
                    ' through to JSONTableItem.
                    Dim ListOfRowColours As List(Of String) = Nothing
                    If FunctionForRowColour <> "" Then
                        ListOfRowColours = New List(Of String)
                    End If

                    For Each s As ReportSeriesItem In ListOfSeries
                        Dim HasData As Boolean = False
                        'If this series has data then ...
                        Dim ListOfDataElements As List(Of DataElement) = s.GetFlattenedScalarData
                        If ListOfDataElements.Count > 0 Then
                            'Get the values for x and y functions
                            Dim pt As DataElement = ListOfDataElements(0)
                            ' GetRowDictScalar turns empty Y values into empty strings rather than
                            ' dropping the point, so RowHasData and RowHasRequiredData decide
                            ' whether the row is kept.
                            Dim CurrentRow As Dictionary(Of String, Object) = GetRowDictScalar(pt, s, aCarProfileManager, aSoftwareMode)
                            'If the current row has some data then add it ...
                            If CurrentRow IsNot Nothing AndAlso
                                RowHasData(CurrentRow) AndAlso
                                RowHasRequiredData(CurrentRow, RequiredData) Then
                                'If we have an id to highlight and the current row contains the id to highlight then mark the row as highlighted
                                Dim AliasValues As String()
                                If AliasForRowHighlighting <> "" AndAlso
                                    s.IDDictionary.TryGetValue(AliasForRowHighlighting, AliasValues) Then
                                    ' The loop exits on the first match, so highlightRow is added
                                    ' at most once per row.
                                    For Each idValue In AliasValues
                                        If IDForRowHighlighting.Contains(idValue) Then
                                            CurrentRow.Add("highlightRow", True)
                                            Exit For
                                        End If
                                    Next
                                End If

                                ' HasData is set only for rows actually added, which keeps
                                ' ListOfRowColours index-aligned with ListOfRows.
                                HasData = True
                                CurrentRow.Add("DT_RowId", RowCounter)
                                ListOfRows.Add(CurrentRow)

                                RowCounter += 1
                            End If
                        End If

                        If ListOfRowColours IsNot Nothing Then
                            If HasData Then
                                ' The colour expression sees only the series' IDDictionary and not
                                ' the point, so it yields one colour per series.
                                Dim sColor As String = ProcessEscapedTextVisitor.ParseExpression(FunctionForRowColour, s.IDDictionary, aCarProfileManager, aSoftwareMode)
                                Dim color As Color = Color.Black
                                ' The text (Unknown Function) leaves the row black; any other text
                                ' that ColorTranslator.FromHtml rejects turns it red, while valid
                                ' text such as #00FF00 gives green.
                                If sColor <> "(Unknown Function)" Then
                                    Try
                                        color = ColorTranslator.FromHtml(sColor)
                                    Catch ex As Exception
                                        color = Color.Red
                                    End Try
                                End If

                                ' The parsed colour is turned back into HTML text through
                                ' GetHTMLOfColour before being stored.
                                ListOfRowColours.Add(ColorFunctionsWinForms.GetHTMLOfColour(color))
                            End If
                        End If

                    Next

                    CalculateColumnWidths(ListOfColumns, ListOfRows)

                    Dim tableItem As JSONTableItem
                    If SortColumn <> "" AndAlso SortDirection <> "" Then
                        tableItem = New JSONTableItem(ListOfRows, ListOfColumns,
                                                      ListOfRowColours,
                                                      SortColumn, SortDirection,
                                                      GetEscapedTitle(aCarProfileManager, ListOfSeries(0).IDDictionary))
                    Else
                        tableItem = New JSONTableItem(ListOfRows, ListOfColumns,
                                                      ListOfRowColours, 0, "asc",
                                                      GetEscapedTitle(aCarProfileManager, ListOfSeries(0).IDDictionary))
                    End If
                    tableItem.PageOrientation = Orientation
                    tableItem.hideTitleRow = HideTitleRow
                    aTableOfContentsList.Add(New JSONReportTableOfContentsItem With {
                                                .title = tableItem.TableTitle,
                                                .target = "#" + tableItem.id
                                             })
                    aReport.AddTable(tableItem)

                End If

            Case eSeriesDisplayMode.BestSectorScoreboard
                If ListOfSeries.Count > 0 Then
                    ' One random ID per scoreboard; each row's DT_RowClass is built from it, so
                    ' the rows of one series share a class across every sub-table.
                    Dim TableID As String = Globals.GetRandomID()
                    ' Sub-tables are created empty from the first series, one per Y function, and
                    ' GetRowsForBestSectorScoreboard then appends rows to them.
                    Dim ListOfBestSectorScoreboards As List(Of JSONBestSectorScoreboardTable) = GetBestSectorScoreboards(ListOfSeries(0), aCarProfileManager)

                    Dim RowColourDict As Dictionary(Of String, String) = Nothing
                    If FunctionForRowColour <> "" Then
                        RowColourDict = New Dictionary(Of String, String)()
                    End If
                    Dim ListOfRowsToHighlight As List(Of String) = New List(Of String)()
                    ' RowCount indexes series, not added rows: a series without data still
                    ' advances it and still gets a colour and a highlight check, so colours and
                    ' highlights stay keyed by series position.
                    For RowCount = 0 To ListOfSeries.Count - 1
                        Dim s As ReportSeriesItem = ListOfSeries(RowCount)
                        Dim ListOfDataElements As List(Of DataElement) = s.GetFlattenedScalarData
                        If ListOfDataElements.Count > 0 Then
                            Dim pt As DataElement = ListOfDataElements(0)
                            GetRowsForBestSectorScoreboard(pt, s, aCarProfileManager, aSoftwareMode, ListOfBestSectorScoreboards, TableID, RowCount)
                        End If

                        If RowColourDict IsNot Nothing Then
                            ' Unlike the scalar layout there is no (Unknown Function) check, so
                            ' any text that FromHtml rejects gives red.
                            Dim sColor As String = ProcessEscapedTextVisitor.ParseExpression(FunctionForRowColour, s.IDDictionary, aCarProfileManager, aSoftwareMode)
                            Dim color As Color = Color.Black
                            Try
                                color = ColorTranslator.FromHtml(sColor)
                            Catch ex As Exception
                                color = Color.Red
                            End Try

                            ' The Integer RowCount is stored as its text form because the
                            ' dictionary is keyed by String, e.g. the third series maps under 2.
                            RowColourDict.Add(RowCount, ColorFunctionsWinForms.GetHTMLOfColour(color))
                        End If
                        Dim AliasValues As String()
                        If AliasForRowHighlighting <> "" AndAlso
                                    s.IDDictionary.TryGetValue(AliasForRowHighlighting, AliasValues) Then
                            For Each idValue In AliasValues
                                If IDForRowHighlighting.Contains(idValue) Then
                                    ' Stored as the series index text, matching the numbering in
                                    ' DT_RowClass.
                                    ListOfRowsToHighlight.Add(RowCount)
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    Dim aBSSB As New JSONBestSectorScoreboard(GetEscapedTitle(aCarProfileManager, ListOfSeries(0).IDDictionary), TableID, RowColourDict, ListOfRowsToHighlight, ListOfBestSectorScoreboards)
                    ' The scoreboard gets the page orientation but no hideTitleRow setting.
                    aBSSB.PageOrientation = Orientation
                    aTableOfContentsList.Add(New JSONReportTableOfContentsItem With {
                                                .title = aBSSB.TableTitle,
                                                .target = "#" + aBSSB.id
                                             })
                    aReport.AddBestSectorScoreboard(aBSSB)
                End If
        End Select


    End Sub

    ''' <summary>
    ''' True when at least one value is a non-empty string; non-string values such as a raw X object
    ''' or the highlightCells dictionary never count, so a row whose only content is a non-string X
    ''' reads as empty.
    ''' </summary>
    Private Function RowHasData(aDict As Dictionary(Of String, Object)) As Boolean
        For Each o In aDict.Values
            If TypeOf o Is String Then
                If o <> "" Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The outer array lists conditions that must all hold, and each inner array lists alternative
    ''' keys of which at least one must map to a non-empty value. E.g. {{a, b}, {c}} passes when a
    ''' or b is filled and c is filled; an empty outer array always passes and an empty inner array
    ''' always fails.
    ''' </summary>
    Private Function RowHasRequiredData(aDict As Dictionary(Of String, Object),
                                        aRequiredData As String()()) As Boolean
        For iReq As Integer = 0 To aRequiredData.Count - 1
            Dim FoundData As Boolean = False
            For iInner As Integer = 0 To aRequiredData(iReq).Count - 1
                Dim sValue As String
                If aDict.TryGetValue(aRequiredData(iReq)(iInner), sValue) AndAlso sValue <> "" Then
                    FoundData = True
                    Exit For
                End If
            Next
            If FoundData = False Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Builds one empty sub-table per Y function, each with a car column titled by the X function
    ''' and a time column titled by that Y function, with level 1 and ascending order fixed; the car
    ''' and time keys match what GetRowsForBestSectorScoreboard writes.
    ''' </summary>
    Private Function GetBestSectorScoreboards(aSeries As ReportSeriesItem, aCarProfileManager As BaseCarProfileManager) As List(Of JSONBestSectorScoreboardTable)
        Dim RetVal As New List(Of JSONBestSectorScoreboardTable)
        For i = 0 To (aSeries.NumberOfYFunctions - 1)
            Dim ListOfColumns As New List(Of JSONTableColumnInfo)
            ListOfColumns.Add(New JSONTableColumnInfo(aSeries.GetEscapedXChannelFunctionName(aCarProfileManager),
                                                      ReportingConstants.ColumnTypeEnum.String_,
                                                      0,
                                                      "car"))
            ListOfColumns.Add(New JSONTableColumnInfo(aSeries.GetEscapedYChannelFunctionName(i, aCarProfileManager),
                                                      ReportingConstants.ColumnTypeEnum.Number,
                                                      0,
                                                      "time"))

            Dim CurrentRow As New List(Of Dictionary(Of String, Object))
            Dim Order = "asc"
            Dim Level = 1

            Dim SectorScoreboard = New JSONBestSectorScoreboardTable(CurrentRow, ListOfColumns, Level, Order)
            RetVal.Add(SectorScoreboard)

        Next
        Return RetVal

    End Function

    ''' <summary>
    ''' Gives each column a share of 100 in proportion to its widest text, with the title length as
    ''' the starting minimum. E.g. titles Car (3) and Lap Time (8) with cells 12 and 1:23.456 give
    ''' widths 3 and 8 and a total of 11, so 27.3 and 72.7 per cent.
    ''' </summary>
    Private Sub CalculateColumnWidths(aListOfColumns As List(Of JSONTableColumnInfo),
                                      aListOfRows As List(Of Dictionary(Of String, Object)))

        Dim listOfColumnWidths As New List(Of Integer)
        Dim listOfColumnID As New List(Of String)

        'Setup the initial size of the string in each cell to the length of the column title
        For iCol As Integer = 0 To aListOfColumns.Count - 1
            listOfColumnWidths.Add(aListOfColumns(iCol).sTitle.Length)
            listOfColumnID.Add(aListOfColumns(iCol).mData)
        Next

        'Find out which row has the longest entry in each column
        For Each row In aListOfRows
            For iColID = 0 To listOfColumnID.Count - 1
                Dim iValue As Object
                ' A missing key or a Nothing value leaves the width unchanged; any other value is
                ' measured through ToString.
                If row.TryGetValue(listOfColumnID(iColID), iValue) Then
                    If iValue IsNot Nothing Then
                        Dim sValue As String = iValue.ToString
                        If sValue.Length > listOfColumnWidths(iColID) Then
                            listOfColumnWidths(iColID) = sValue.Length
                        End If
                    End If
                End If
            Next
        Next

        'Sum the lengths
        Dim iTotalLength As Integer = listOfColumnWidths.Sum

        'Apply the calculated lengths to the column definitions
        For iCol As Integer = 0 To aListOfColumns.Count - 1
            ' Written in place on the column objects that the table item receives afterwards.
            aListOfColumns(iCol).sWidth = (CDbl(listOfColumnWidths(iCol)) / CDbl(iTotalLength)) * 100.0
        Next
    End Sub

    ''' <summary>
    ''' Builds one row for the merged and per-series layouts. A numeric X is formatted with the X
    ''' format string, an empty numeric X becomes an empty string, and a non-numeric X is stored as
    ''' its raw object. Returns Nothing as soon as any Y value is empty, so the whole point is
    ''' discarded.
    ''' </summary>
    Private Function GetRowDict(aPt As DataElement,
                                aSeries As ReportSeriesItem,
                                aCarProfileManager As BaseCarProfileManager,
                                aSoftwareMode As eSoftwareMode) As Dictionary(Of String, Object)
        Dim RetVal As New Dictionary(Of String, Object)()
        Dim highlightedCells As New Dictionary(Of String, String)()
        If aSeries.IsXValueTypeNumeric Then

            'Add the xValue
            If aPt.xValue.Empty Then
                RetVal.Add(aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID, "")
            Else
                RetVal.Add(aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID, GetFormattedValue(aSeries.GetSeriesFormatStringForX(), CDbl(aPt.xValue.ScalarValue)))
            End If
            ' The cell colour expression takes only the series' IDDictionary, so every row of a
            ' series gets the same colour for this cell.
            If aSeries.GetOptionsForX.SinglePointColourFunction <> "" Then
                Dim sColor As String = ProcessEscapedTextVisitor.ParseExpression(aSeries.GetOptionsForX.SinglePointColourFunction, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
                highlightedCells.Add(aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID, sColor)
            End If
        Else
            'Add the xValue
            RetVal.Add(aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID, aPt.xValue.ScalarValue)
            If aSeries.GetOptionsForX.SinglePointColourFunction <> "" Then
                Dim sColor As String = ProcessEscapedTextVisitor.ParseExpression(aSeries.GetOptionsForX.SinglePointColourFunction, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
                highlightedCells.Add(aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID, sColor)
            End If
        End If


        For i = 0 To aPt.yValues.Count - 1
            If aPt.yValues(i).Empty Then
                Return Nothing
            Else
                Dim yValue As Object = aPt.yValues(i).ScalarValue

                Dim sValue As String = ""
                ' Numeric Y values go through the format string for index i, other values are
                ' stored as ToString text, and Nothing becomes an empty string.
                If yValue IsNot Nothing Then
                    If BeldeVel.Core.NETStandard.Helpers.TypeHelpers.IsNumericType(yValue.GetType()) Then
                        sValue = GetFormattedValue(aSeries.GetSeriesFormatStringForY(i), CDbl(yValue))
                    Else
                        sValue = yValue.ToString
                    End If
                End If
                RetVal.Add(aSeries.ChannelTemplate.ChannelFunctionStringY(i).FunctionID, sValue)
                ' Y options may be Nothing and are checked before SinglePointColourFunction is
                ' read.
                If aSeries.GetOptionsForY(i) IsNot Nothing AndAlso aSeries.GetOptionsForY(i).SinglePointColourFunction <> "" Then
                    Dim sColor As String = ProcessEscapedTextVisitor.ParseExpression(aSeries.GetOptionsForY(i).SinglePointColourFunction, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
                    highlightedCells.Add(aSeries.ChannelTemplate.ChannelFunctionStringY(i).FunctionID, sColor)
                End If

            End If
        Next
        ' highlightCells is added only when at least one cell has a colour, and maps FunctionID to
        ' colour text.
        If highlightedCells.Keys.Count > 0 Then
            RetVal.Add("highlightCells", highlightedCells)
        End If

        Return RetVal
    End Function
    ''' <summary>
    ''' Same row shape as GetRowDict, but an empty or Nothing Y value becomes an empty string
    ''' instead of discarding the row, so the scalar layout keeps partial rows and filters them
    ''' afterwards; it always returns a dictionary.
    ''' </summary>
    Private Function GetRowDictScalar(aPt As DataElement, aSeries As ReportSeriesItem, aCarProfileManager As BaseCarProfileManager, aSoftwareMode As eSoftwareMode) As Dictionary(Of String, Object)
        Dim RetVal As New Dictionary(Of String, Object)()
        Dim highlightedCells As New Dictionary(Of String, String)()
        If aSeries.IsXValueTypeNumeric Then

            'Add the xValue
            If aPt.xValue.Empty Then
                RetVal.Add(aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID, "")
            Else
                RetVal.Add(aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID, GetFormattedValue(aSeries.GetSeriesFormatStringForX(), CDbl(aPt.xValue.ScalarValue)))
            End If
            If aSeries.GetOptionsForX.SinglePointColourFunction <> "" Then
                Dim sColor As String = ProcessEscapedTextVisitor.ParseExpression(aSeries.GetOptionsForX.SinglePointColourFunction, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
                highlightedCells.Add(aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID, sColor)
            End If
        Else
            'Add the xValue
            RetVal.Add(aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID, aPt.xValue.ScalarValue)
            If aSeries.GetOptionsForX.SinglePointColourFunction <> "" Then
                Dim sColor As String = ProcessEscapedTextVisitor.ParseExpression(aSeries.GetOptionsForX.SinglePointColourFunction, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
                highlightedCells.Add(aSeries.ChannelTemplate.ChannelFunctionStringX.FunctionID, sColor)
            End If
        End If

        'Add the y values
        For i = 0 To aPt.yValues.Count - 1
            ' OrElse keeps Empty from being read on a Nothing element.
            If aPt.yValues(i) Is Nothing OrElse
               aPt.yValues(i).Empty Then
                RetVal.Add(aSeries.ChannelTemplate.ChannelFunctionStringY(i).FunctionID, "")
            Else
                Dim yValue As Object = aPt.yValues(i).ScalarValue

                Dim sValue As String = ""
                If yValue IsNot Nothing Then
                    If BeldeVel.Core.NETStandard.Helpers.TypeHelpers.IsNumericType(yValue.GetType()) Then
                        sValue = GetFormattedValue(aSeries.GetSeriesFormatStringForY(i), CDbl(yValue))
                    Else
                        sValue = yValue.ToString
                    End If
                End If
                RetVal.Add(aSeries.ChannelTemplate.ChannelFunctionStringY(i).FunctionID, sValue)

                If aSeries.GetOptionsForY(i) IsNot Nothing AndAlso aSeries.GetOptionsForY(i).SinglePointColourFunction <> "" Then
                    Dim sColor As String = ProcessEscapedTextVisitor.ParseExpression(aSeries.GetOptionsForY(i).SinglePointColourFunction, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
                    highlightedCells.Add(aSeries.ChannelTemplate.ChannelFunctionStringY(i).FunctionID, sColor)
                End If

            End If
        Next
        If highlightedCells.Keys.Count > 0 Then
            RetVal.Add("highlightCells", highlightedCells)
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Appends one row per Y value of the point, sending row i to sub-table i with the same car
    ''' text in each; indexing by i expects the point to have no more Y values than the first series
    ''' has Y functions.
    ''' </summary>
    Private Sub GetRowsForBestSectorScoreboard(aPt As DataElement,
                                               aSeries As ReportSeriesItem,
                                               aCarProfileManager As BaseCarProfileManager,
                                               aSoftwareMode As eSoftwareMode,
                                               aListOfBestSectorScoreboards As List(Of JSONBestSectorScoreboardTable),
                                               aTableID As String,
                                               aRowCounter As Integer)


        Dim highlightedCells As New Dictionary(Of String, String)()
        Dim xValue As String
        'Add the xValue
        If aSeries.IsXValueTypeNumeric Then
            ' The car cell holds the formatted X for numeric series and the raw scalar otherwise.
            xValue = GetFormattedValue(aSeries.GetSeriesFormatStringForX(), CDbl(aPt.xValue.ScalarValue))
        Else
            xValue = aPt.xValue.ScalarValue
        End If

        'Add the y values
        For i = 0 To aPt.yValues.Count - 1
            Dim rowDict = New Dictionary(Of String, Object)
            rowDict.Add("car", xValue)

            ' An empty numeric Y becomes an empty string, while a non-numeric Y is stored raw
            ' whether empty or not.
            If aSeries.IsYValueTypeNumeric(i) = True Then
                If aPt.yValues(i).Empty Then
                    rowDict.Add("time", "")
                Else
                    rowDict.Add("time", GetFormattedValue(aSeries.GetSeriesFormatStringForY(i), CDbl(aPt.yValues(i).ScalarValue)))
                End If
            Else
                rowDict.Add("time", aPt.yValues(i).ScalarValue)
            End If

            ' E.g. the table ID followed by _3 for the fourth series, the same index used as the
            ' key in RowColourDict and ListOfRowsToHighlight.
            rowDict.Add("DT_RowClass", aTableID + "_" + CStr(aRowCounter))
            'This adds the result to the list of best sector scoreboards
            aListOfBestSectorScoreboards(i).aaData.Add(rowDict)
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the element through the full constructor and copies the remaining settings.
    ''' TemplateInfo entries are appended to the new element's own list. IDForRowHighlighting is
    ''' assigned rather than copied, so both elements share one array.
    ''' </summary>
    Public Overrides Function Clone() As BaseReportElement
        Dim Element As New ReportTableElement(Title,
                                              SeriesDisplayMode,
                                              FunctionForRowColour,
                                              JoinString,
                                              SortColumn,
                                              SortDirection) With {.Orientation = Orientation,
 .HideTitleRow = HideTitleRow,
 .AliasForRowHighlighting = AliasForRowHighlighting,
 .AliasForIDForRowHighlighting = AliasForIDForRowHighlighting,
 .IDForRowHighlighting = IDForRowHighlighting,
 .RequiredData = RequiredData}

        Element.TemplateInfo.AddRange(TemplateInfo)

        Return Element
    End Function
End Class
