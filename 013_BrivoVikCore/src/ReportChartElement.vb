' Builds JSON line and scatter charts from this element's report series and adds each chart to a
' report, along with one table-of-contents entry per chart. WriteToReport chooses one of five
' grouping strategies from SeriesDisplayMode. Each strategy turns series data into points through
' GetListOfData, or through GetScalarSeries for scalar series. Each one styles its plotted series
' through GetJSONSeriesLegendEntry and gathers axis format strings and extra tooltip keys. Styling
' relies on template options that HandleTemplateInitialization stores by template ID before
' WriteToReport runs. When x values are categories, an ordinal domain is built in first-seen
' order, and SetOrderOfPoints rearranges each series' points to follow it.
Imports System.Drawing
Imports Newtonsoft.Json
Imports BeldeVel.Core.NETStandard.Enums
Imports BeldeVel.Core.WinForms.Helpers
Imports BeldeVel.ReportGeneration
Imports BeldeVel.ReportGeneration.Globals
Imports BrivoVik.Core.Definitions

Public Class ReportChartElement

    Inherits BaseReportElement

    ''' <summary>
    ''' Axis titles go through GetEscapedString with a series' ID dictionary when a chart is built,
    ''' so they are resolved per chart rather than used verbatim.
    ''' </summary>
    <JsonProperty> Public Property XAxisTitle As String

    <JsonProperty> Public Property YAxisTitle As String

    ''' <summary>
    ''' Index into each data element's yValues that supplies the plotted y; every other index
    ''' becomes extra tooltip data keyed by its channel function name. Example: with three y
    ''' functions and YIndexToPlot = 1, y(1) is plotted while y(0) and y(2) become additional data.
    ''' ScalarSeries mode does not use it and charts every y value.
    ''' </summary>
    <JsonProperty> Public Property YIndexToPlot As Integer = 0

    ''' <summary>
    ''' Alias names that drive grouping. In SeparateElementsThenMergeSeries, element 0 splits series
    ''' into charts and element 1 merges series within a chart. In MergeSeriesPerCustomAlias and
    ''' NewElementPerCustomAliases, the whole list forms the grouping key.
    ''' </summary>
    <JsonProperty> Public Property ListOfOfSeparateAliases() As String()

    ''' <summary>
    ''' Handed only to the ScalarSeries chart as its y-axis limits; the other modes pass a fixed
    ''' {Double.MaxValue, Double.MaxValue} pair in the matching position instead.
    ''' </summary>
    <JsonProperty> Public Property EnforcedYAxisLimits() As Double() = {Double.MaxValue, Double.MaxValue}

    ''' <summary>
    ''' Filled by HandleTemplateInitialization and searched by template ID in
    ''' GetReportChartTemplateOptions. It has no JsonProperty attribute, and Clone does not copy it.
    ''' </summary>
    Public Property ListOfTemplateOptions() As New List(Of ReportChartTemplateOptions)

    ''' <summary>
    ''' AllOnOneElement, NewElementPerCustomAliases and ScalarSeries drop a series whose data falls
    ''' short of this count; the two merge modes ignore it. Placeholder points that GetListOfData
    ''' adds for empty y values in numeric-x series count toward the threshold.
    ''' </summary>
    <JsonProperty> Public Property MinNumberOfPointsForASeries As Integer = 2

    Public Sub New()
    End Sub

    Public Sub New(aTitle As String, anXAxisTitle As String, aYAxisTitle As String)
        MyBase.New(aTitle)
        XAxisTitle = anXAxisTitle
        YAxisTitle = aYAxisTitle
    End Sub

    ''' <summary>
    ''' This overload also switches the element to NewElementPerCustomAliases, so each distinct
    ''' combination of the given alias values gets its own chart.
    ''' </summary>
    Public Sub New(aTitle As String, anXAxisTitle As String, aYAxisTitle As String, aListOfAliasesOnSeparateGraphs() As String)
        MyBase.New(aTitle)
        XAxisTitle = anXAxisTitle
        YAxisTitle = aYAxisTitle
        SeriesDisplayMode = eSeriesDisplayMode.NewElementPerCustomAliases
        ListOfOfSeparateAliases = aListOfAliasesOnSeparateGraphs
    End Sub

#Region "Getting chart objects"

#Region "Data accumulators"

    ''' <summary>
    ''' Converts a series' flattened data into chart points: ordinal-x points when the x type is not
    ''' numeric, numeric points otherwise. The y at YIndexToPlot becomes the point's y. Every other
    ''' y channel is attached as additional data under its channel function name. An empty numeric
    ''' value is shown as "N/A", and a non-numeric value is stored as its ToString text.
    ''' </summary>
    Private Function GetListOfData(aSeries As ReportSeriesItem) As List(Of AbstractJSONChartDataPoint)
        Dim ReturnList As New List(Of AbstractJSONChartDataPoint)

        Dim ListOfData As List(Of DataElement) = aSeries.GetFlattenedData()

        ' In the ordinal branch, a point with an empty plotted y is skipped entirely, while the
        ' numeric branch below keeps a placeholder. Example: x = {A, B, C} with y empty at B
        ' yields only the points A and C.
        If aSeries.IsXValueTypeNumeric() = False Then
            For Each dp As DataElement In ListOfData
                If dp.yValues(YIndexToPlot).Empty = False Then
                    ' The plotted y goes through CDbl even here, so the channel at YIndexToPlot
                    ' must hold a value convertible to Double whatever the x type is.
                    Dim PrimaryDataPoint As New JSONChartDataPoint_xOrdinal(CStr(dp.xValue.ScalarValue), CDbl(dp.yValues(YIndexToPlot).ScalarValue))
                    For i As Integer = 0 To dp.yValues.Count - 1
                        If i <> YIndexToPlot Then

                            If aSeries.IsYValueTypeNumeric(i) Then
                                If dp.yValues(i).Empty Then
                                    ' An empty numeric extra is written as "N/A" text, so every
                                    ' point still carries a value under each channel's key.
                                    Dim AdditionalValue As String = "N/A"
                                    PrimaryDataPoint.AddAdditionalData(aSeries.GetYChannelFunctionName(i), AdditionalValue)
                                Else
                                    Dim AdditionalValue As Object = dp.yValues(i).ScalarValue()
                                    PrimaryDataPoint.AddAdditionalData(aSeries.GetYChannelFunctionName(i), AdditionalValue)
                                End If

                            Else
                                ' A non-numeric extra is stored as text, and the Empty check used
                                ' for numeric channels is not applied here.
                                Dim AdditionalValue As String = dp.yValues(i).ScalarValue.ToString()
                                PrimaryDataPoint.AddAdditionalData(aSeries.GetYChannelFunctionName(i), AdditionalValue)
                            End If

                        End If
                    Next
                    ReturnList.Add(PrimaryDataPoint)
                End If
            Next
        Else
            For Each dp As DataElement In ListOfData
                ' A numeric-x point with an empty plotted y is kept as an empty placeholder rather
                ' than dropped, so the result holds one point per flattened data element.
                If dp.yValues(YIndexToPlot).Empty Then
                    'Ignore the point
                    ReturnList.Add(New JSONChartDataPoint_Numeric)
                Else
                    ' Both the x value and the plotted y are converted with CDbl, so numeric-typed
                    ' x data must hold values convertible to Double.
                    Dim PrimaryDataPoint As New JSONChartDataPoint_Numeric(CDbl(dp.xValue.ScalarValue), CDbl(dp.yValues(YIndexToPlot).ScalarValue))
                    For i As Integer = 0 To dp.yValues.Count - 1
                        If i <> YIndexToPlot Then

                            If aSeries.IsYValueTypeNumeric(i) Then
                                If dp.yValues(i).Empty Then
                                    Dim AdditionalValue As String = "N/A"
                                    PrimaryDataPoint.AddAdditionalData(aSeries.GetYChannelFunctionName(i), AdditionalValue)
                                Else
                                    Dim AdditionalValue As Object = dp.yValues(i).ScalarValue()
                                    PrimaryDataPoint.AddAdditionalData(aSeries.GetYChannelFunctionName(i), AdditionalValue)
                                End If

                            Else
                                Dim AdditionalValue As String = dp.yValues(i).ScalarValue.ToString()
                                PrimaryDataPoint.AddAdditionalData(aSeries.GetYChannelFunctionName(i), AdditionalValue)
                            End If

                        End If
                    Next
                    ReturnList.Add(PrimaryDataPoint)
                End If
            Next
        End If
        Return ReturnList
    End Function

#End Region

    ''' <summary>
    ''' Returns the first entry in ListOfTemplateOptions whose TemplateID matches, or Nothing when
    ''' none does; GetJSONSeriesLegendEntry then falls back to its defaults.
    ''' </summary>
    Private Function GetReportChartTemplateOptions(aTemplateID As Guid) As ReportChartTemplateOptions
        For Each ElementTemplateOption As ReportChartTemplateOptions In ListOfTemplateOptions
            If ElementTemplateOption.TemplateID = aTemplateID Then Return ElementTemplateOption
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a series' legend and style entry. Each attribute starts at a default: black line,
    ''' "#000000" marker colour, solid dash, no marker, width 2, marker size 10. A default is
    ''' replaced only when the series' template has a non-empty expression for that attribute.
    ''' ProcessEscapedTextVisitor.ParseExpression evaluates each expression against the series' own
    ''' ID dictionary, so one template can give different series different styles.
    ''' </summary>
    Private Function GetJSONSeriesLegendEntry(aSeries As ReportSeriesItem, aCarProfileManager As BaseCarProfileManager, aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode) As JSONChartLegendEntry
        Dim Template As ReportChartTemplateOptions = GetReportChartTemplateOptions(aSeries.ChannelTemplateID)
        Dim SeriesColour As Color = Color.Black
        If Template IsNot Nothing AndAlso Template.FunctionForLineColour <> "" Then
            Dim ColourCodeString As String = ProcessEscapedTextVisitor.ParseExpression(Template.FunctionForLineColour, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
            Try
                ' ColorTranslator.FromHtml accepts HTML colour text; for example "#FF0000" gives
                ' red, and any text it rejects throws, leaving the line black.
                SeriesColour = ColorTranslator.FromHtml(ColourCodeString)
            Catch ex As Exception
                SeriesColour = Color.Black
            End Try
        End If

        Dim SeriesMarkerColourCode As String = "#000000"
        If Template IsNot Nothing AndAlso Template.FunctionForMarkerColour <> "" Then
            Dim ColourCodeString As String = ProcessEscapedTextVisitor.ParseExpression(Template.FunctionForMarkerColour, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
            Try
                ' The evaluated marker colour text is passed through unchanged, without the
                ' FromHtml check used for the line colour.
                SeriesMarkerColourCode = ColourCodeString
            Catch ex As Exception
                SeriesMarkerColourCode = "#000000"
            End Try
        End If

        Dim SeriesDashStyle As eDashStyle = eDashStyle.Solid
        If Template IsNot Nothing AndAlso Template.FunctionForLineStyle <> "" Then
            Dim DashStyleString As String = ProcessEscapedTextVisitor.ParseExpression(Template.FunctionForLineStyle, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
            Dim ParsedDashStyle As Integer
            ' The evaluated text must parse as a whole number, which is then assigned to the enum.
            ' For example "1" selects the eDashStyle member with value 1, while non-numeric text
            ' fails TryParse and keeps Solid.
            If Integer.TryParse(DashStyleString, ParsedDashStyle) = True Then
                SeriesDashStyle = ParsedDashStyle
            Else
                SeriesDashStyle = eDashStyle.Solid
            End If
        End If

        Dim SeriesMarkerStyle As eMarkerStyle = eMarkerStyle.None
        If Template IsNot Nothing AndAlso Template.FunctionForMarkerStyle <> "" Then
            Dim MarkerStyleString As String = ProcessEscapedTextVisitor.ParseExpression(Template.FunctionForMarkerStyle, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
            Dim ParsedMarkerStyle As Integer
            ' As with the dash style, the parsed integer is stored directly as the marker style,
            ' and unparsable text leaves None.
            If Integer.TryParse(MarkerStyleString, ParsedMarkerStyle) = True Then
                SeriesMarkerStyle = ParsedMarkerStyle
            Else
                SeriesMarkerStyle = eMarkerStyle.None
            End If
        End If

        Dim SeriesLineWidth As Integer = 2
        If Template IsNot Nothing AndAlso Template.FunctionForLineWidth <> "" Then
            Dim LineWidthString As String = ProcessEscapedTextVisitor.ParseExpression(Template.FunctionForLineWidth, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
            Dim ParsedLineWidth As Integer
            ' Example: "3" gives width 3, while "3.5" fails Integer.TryParse and the width stays
            ' at the default of 2.
            If Integer.TryParse(LineWidthString, ParsedLineWidth) = True Then
                SeriesLineWidth = ParsedLineWidth
            Else
                SeriesLineWidth = 2
            End If
        End If

        Dim SeriesMarkerSize As Integer = 10
        If Template IsNot Nothing AndAlso Template.FunctionForMarkerSize <> "" Then
            Dim MarkerSizeString As String = ProcessEscapedTextVisitor.ParseExpression(Template.FunctionForMarkerSize, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
            Dim ParsedMarkerSizeWidth As Integer
            ' Unparsable marker-size text, such as an empty result or a decimal, keeps the default
            ' size of 10.
            If Integer.TryParse(MarkerSizeString, ParsedMarkerSizeWidth) = True Then
                SeriesMarkerSize = ParsedMarkerSizeWidth
            Else
                SeriesMarkerSize = 10
            End If
        End If

        ' The line colour is turned back into HTML text through GetHTMLOfColour, whereas the
        ' marker colour stays the evaluated string.
        Return New JSONChartLegendEntry(aSeries.GetEscapedSeriesName(aCarProfileManager), ColorFunctionsWinForms.GetHTMLOfColour(SeriesColour), SeriesDashStyle, SeriesLineWidth, SeriesMarkerColourCode, SeriesMarkerStyle, SeriesMarkerSize)

    End Function

#Region "Write to report"

    ''' <summary>
    ''' Dispatches on SeriesDisplayMode. Each branch adds zero or more charts to aReport and one
    ''' table-of-contents entry per chart added, targeting "#" plus the chart id. A display mode not
    ''' handled by the Select adds nothing.
    ''' </summary>
    Public Overrides Sub WriteToReport(aReport As Report, aCarProfileManager As BaseCarProfileManager, aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode, aTableOfContentsList As List(Of JSONReportTableOfContentsItem))
        Select Case SeriesDisplayMode
            ' One chart is built per distinct value of the first alias. Inside each chart, series
            ' sharing the same value of the second alias are merged into one plotted series.
            Case eSeriesDisplayMode.SeparateElementsThenMergeSeries

                ' Checked up front because this branch indexes alias 0 to split charts and alias 1
                ' to merge series.
                If ListOfOfSeparateAliases.Count <> 2 Then Throw New ArgumentException("If creating a eSeriesDisplayMode.SeparateElementsThenMergeSeries graph, ListOfOfSeparateAliases must have exactly two elements in it.")

                'For this mode of output, only support selecting items separated by one channel separated out by an alias

                Dim ListOfElements As New List(Of SeparateElement)
                For Each Series As ReportSeriesItem In ListOfSeries
                    ' Alias values are string arrays, so buckets are matched element by element
                    ' with SequenceEqual rather than by reference; for example, two separately
                    ' returned {"A"} arrays land in the same chart.
                    Dim ExistingElement As SeparateElement = ListOfElements.FirstOrDefault(Function(x) x.AliasValue.SequenceEqual(Series.GetValueFromAlias(ListOfOfSeparateAliases(0))))
                    If ExistingElement Is Nothing Then
                        'Create new element
                        ExistingElement = New SeparateElement With {.AliasValue = Series.GetValueFromAlias(ListOfOfSeparateAliases(0))}
                        ListOfElements.Add(ExistingElement)
                    End If
                    ExistingElement.ListOfSeries.Add(Series)
                Next

                ' Format strings, extra keys and the category list start fresh for each chart.
                ' ListOfXScale gathers ordinal x categories from all series in this chart in
                ' first-seen order.
                For Each Element As SeparateElement In ListOfElements
                    Dim XValueFormatString As String = ""
                    Dim PrimaryYValueFormatString As String = ""
                    Dim AdditionalKeys As New List(Of AdditionalDataKeyItem)

                    Dim SeparateElements As New List(Of LineChartSeriesAliasGrouping)

                    Dim ListOfXScale As New List(Of String)
                    For Each Series As ReportSeriesItem In Element.ListOfSeries

                        Dim RelevantAliases As New List(Of AliasValueCouple)
                        Dim RequiredAlias As String = ListOfOfSeparateAliases(1)
                        ' A series lacking the second alias gets an empty key. Empty keys match
                        ' each other, so all such series in this chart merge into one plotted
                        ' series.
                        If Series.ContainsAlias(RequiredAlias) = True Then
                            RelevantAliases.Add(New AliasValueCouple(RequiredAlias, Series.GetValueFromAlias(RequiredAlias)))
                        End If
                        'Check to see if sub element exists or not
                        Dim SeparateElement As LineChartSeriesAliasGrouping = GetLineChartSeriesAliasGroupingByList(RelevantAliases, SeparateElements)
                        ' The first series with a given key supplies the merged series' name and
                        ' legend styling; later series with that key only contribute points.
                        If SeparateElement Is Nothing Then
                            'Need to create a new sub-element

                            'Create Series legend entry
                            Dim SeriesLegendEntry As JSONChartLegendEntry = GetJSONSeriesLegendEntry(Series, aCarProfileManager, aSoftwareMode)

                            'Load data
                            Dim SeriesData As List(Of AbstractJSONChartDataPoint) = GetListOfData(Series)

                            'Build series for rendering
                            If Series.IsXValueTypeNumeric() = False Then
                                ' Only ordinal-x series feed the category domain, and the Contains
                                ' check keeps each category once, in the order it is first seen.
                                For Each Pt In SeriesData
                                    If ListOfXScale.Contains(Pt.x) = False Then ListOfXScale.Add(Pt.x)
                                Next
                            End If

                            Dim SeriesObj As New JSONLineChartSeries(Series.GetEscapedSeriesName(aCarProfileManager), SeriesData, eChartType.Scatter, SeriesLegendEntry)

                            SeparateElements.Add(New LineChartSeriesAliasGrouping With {.AliasValueLinks = New List(Of AliasValueCouple)(RelevantAliases), .Series = SeriesObj})
                        Else
                            'Append to sub element

                            'Load data
                            Dim SeriesData As List(Of AbstractJSONChartDataPoint) = GetListOfData(Series)

                            'Build series for rendering
                            If Series.IsXValueTypeNumeric() = False Then
                                For Each Pt In SeriesData
                                    If ListOfXScale.Contains(Pt.x) = False Then ListOfXScale.Add(Pt.x)
                                Next
                            End If

                            ' Points are appended unsorted and are sorted once all series are
                            ' gathered; MinNumberOfPointsForASeries is not applied in this mode.
                            SeparateElement.Series.points.AddRange(SeriesData)
                        End If

                        'Configure axes properties
                        For i As Integer = 0 To Series.NumberOfYFunctions - 1
                            ' Each non-plotted channel adds an extra-data key with its JavaScript
                            ' number format, deduplicated by
                            ' AdditionalDataKeyItemEqualityComparer. The plotted channel sets the
                            ' primary y tooltip format instead, and a later series overwrites it.
                            If i <> YIndexToPlot Then
                                Dim Key As String = Series.GetYChannelFunctionName(i)
                                Dim FormatString As String = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForY(i))
                                Dim CurrentKeyItem As New AdditionalDataKeyItem(Key, FormatString)
                                If AdditionalKeys.Contains(CurrentKeyItem, New AdditionalDataKeyItemEqualityComparer) = False Then
                                    AdditionalKeys.Add(CurrentKeyItem)
                                End If

                            Else
                                PrimaryYValueFormatString = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForY(i))
                            End If
                        Next
                        ' Overwritten for every series, so the last series in this chart decides
                        ' the x tooltip and tick format.
                        XValueFormatString = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForX)

                    Next

                    If SeparateElements.Count > 0 Then
                        Dim ListOfSeries As New List(Of IJSONChartSeries(Of AbstractJSONChartDataPoint))
                        For Each GroupedElement In SeparateElements
                            ' Merged points are sorted by x: as Doubles when both points are
                            ' numeric, otherwise by comparing their text.
                            GroupedElement.Series.points.Sort(New AbstractJSONChartDataPointComparer)
                            ListOfSeries.Add(GroupedElement.Series)
                        Next
                        ' The chart title and axis titles are escaped against this chart's first
                        ' series, so series-specific parts of that text come from the first series
                        ' in this bucket.
                        Dim Chart As New JSONLineChartItem(ListOfSeries, GetEscapedTitle(aCarProfileManager, Element.ListOfSeries(0).IDDictionary), GetEscapedString(XAxisTitle, aCarProfileManager, Element.ListOfSeries(0).IDDictionary), GetEscapedString(YAxisTitle, aCarProfileManager, Element.ListOfSeries(0).IDDictionary), 200, 0.6, {Double.MaxValue, Double.MaxValue})
                        Chart.PageOrientation = Orientation


                        Chart.xAxis.toolTipFormat = XValueFormatString
                        Chart.xAxis.axisTickFormat = XValueFormatString
                        Chart.yAxes(0).toolTipFormat = PrimaryYValueFormatString

                        For Each dk As AdditionalDataKeyItem In AdditionalKeys
                            Chart.additionalDataKeys.Add(dk)
                        Next

                        ' When any category was collected, the x axis becomes ordinal over that
                        ' domain. Each series' points are then rearranged to follow it, replacing
                        ' the sorted order for those series.
                        If ListOfXScale.Count > 0 Then
                            Chart.xAxis.scale = "ordinal"
                            Chart.xAxis.domain = ListOfXScale.ToArray
                            For Each Series As JSONLineChartSeries In Chart.series
                                SetOrderOfPoints(ListOfXScale, Series.points)
                            Next
                        End If

                        aTableOfContentsList.Add(New JSONReportTableOfContentsItem With {
                            .title = Chart.title,
                            .target = "#" & Chart.id
                        })

                        aReport.AddChart(Chart)
                    End If
                Next


            ' Each qualifying series becomes its own plotted series on a single chart; nothing is
            ' merged, sorted or given an ordinal domain.
            Case eSeriesDisplayMode.AllOnOneElement
                Dim ListOfChartSeries As New List(Of IJSONChartSeries(Of AbstractJSONChartDataPoint))
                Dim AdditionalKeys As New List(Of AdditionalDataKeyItem)
                Dim MinXValue As Double = Double.MaxValue
                Dim MinYValue As Double = Double.MaxValue

                Dim XValueFormatString As String
                Dim PrimaryYValueFormatString As String

                'Go through all series and turn them into data series
                For Each Series As ReportSeriesItem In ListOfSeries
                    'Load data
                    Dim SeriesData As List(Of AbstractJSONChartDataPoint) = GetListOfData(Series)

                    ' The x format is read from every series, including ones later dropped for
                    ' having too few points, so the last series in ListOfSeries sets it.
                    XValueFormatString = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForX)

                    ' Only a series meeting the point threshold contributes extra keys, the
                    ' primary y format and a plotted series.
                    If SeriesData.Count >= MinNumberOfPointsForASeries Then
                        'Configure axes properties
                        For i As Integer = 0 To Series.NumberOfYFunctions - 1
                            If i <> YIndexToPlot Then
                                Dim Key As String = Series.GetYChannelFunctionName(i)
                                Dim FormatString As String = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForY(i))
                                Dim CurrentKeyItem As New AdditionalDataKeyItem(Key, FormatString)
                                If AdditionalKeys.Contains(CurrentKeyItem, New AdditionalDataKeyItemEqualityComparer) = False Then
                                    AdditionalKeys.Add(CurrentKeyItem)
                                End If
                            Else
                                PrimaryYValueFormatString = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForY(i))
                            End If
                        Next

                        'Create Series legend entry
                        Dim SeriesLegendEntry As JSONChartLegendEntry = GetJSONSeriesLegendEntry(Series, aCarProfileManager, aSoftwareMode)

                        'Build series for rendering
                        Dim SeriesObj As New JSONLineChartSeries(Series.GetEscapedSeriesName(aCarProfileManager), SeriesData, eChartType.Scatter, SeriesLegendEntry)
                        ListOfChartSeries.Add(SeriesObj)

                    End If
                Next

                If ListOfChartSeries.Count > 0 Then
                    ' The titles are escaped against the first series in ListOfSeries, even when
                    ' that series was dropped for too few points.
                    Dim Chart As New JSONLineChartItem(ListOfChartSeries, GetEscapedTitle(aCarProfileManager, ListOfSeries.First.IDDictionary), GetEscapedString(XAxisTitle, aCarProfileManager, ListOfSeries.First.IDDictionary), GetEscapedString(YAxisTitle, aCarProfileManager, ListOfSeries.First.IDDictionary), 200, 0.6, {MinYValue, MinXValue})
                    Chart.PageOrientation = Orientation


                    Chart.xAxis.toolTipFormat = XValueFormatString
                    Chart.xAxis.axisTickFormat = XValueFormatString
                    Chart.yAxes(0).toolTipFormat = PrimaryYValueFormatString

                    For Each dk As AdditionalDataKeyItem In AdditionalKeys
                        Chart.additionalDataKeys.Add(dk)
                    Next

                    aTableOfContentsList.Add(New JSONReportTableOfContentsItem With {
                        .title = Chart.title,
                        .target = "#" & Chart.id
                    })

                    aReport.AddChart(Chart)
                End If

            ' Builds a single chart in which series sharing the same values for all listed aliases
            ' are merged into one plotted series.
            Case eSeriesDisplayMode.MergeSeriesPerCustomAlias
                Dim XValueFormatString As String = ""
                Dim PrimaryYValueFormatString As String = ""
                Dim AdditionalKeys As New List(Of AdditionalDataKeyItem)

                Dim ListOfGrouped As New List(Of LineChartSeriesAliasGrouping)

                Dim ListOfXScale As New List(Of String)
                For Each Series As ReportSeriesItem In ListOfSeries
                    Dim RelevantAliases As New List(Of AliasValueCouple)
                    ' Aliases a series lacks are left out of its key, so keys can differ in
                    ' length. With aliases {P, Q}, a series having only P = 3 gets the key
                    ' [(P,3)], which never matches [(P,3),(Q,1)].
                    For Each RequiredAlias As String In ListOfOfSeparateAliases
                        If Series.ContainsAlias(RequiredAlias) = True Then
                            RelevantAliases.Add(New AliasValueCouple(RequiredAlias, Series.GetValueFromAlias(RequiredAlias)))
                        End If
                    Next

                    'Check to see if chart exists or not
                    Dim ChartToAddTo As LineChartSeriesAliasGrouping = GetLineChartSeriesAliasGroupingByList(RelevantAliases, ListOfGrouped)
                    ' The first series with a key names and styles the merged series; later
                    ' matches only append points, and the point threshold is not checked here.
                    If ChartToAddTo Is Nothing Then
                        'Create Series legend entry
                        Dim SeriesLegendEntry As JSONChartLegendEntry = GetJSONSeriesLegendEntry(Series, aCarProfileManager, aSoftwareMode)

                        'Load data
                        Dim SeriesData As List(Of AbstractJSONChartDataPoint) = GetListOfData(Series)

                        'Build series for rendering
                        If Series.IsXValueTypeNumeric() = False Then
                            For Each Pt In SeriesData
                                If ListOfXScale.Contains(Pt.x) = False Then ListOfXScale.Add(Pt.x)
                            Next
                        End If

                        Dim SeriesObj As New JSONLineChartSeries(Series.GetEscapedSeriesName(aCarProfileManager), SeriesData, eChartType.Scatter, SeriesLegendEntry)

                        ListOfGrouped.Add(New LineChartSeriesAliasGrouping With {.AliasValueLinks = New List(Of AliasValueCouple)(RelevantAliases), .Series = SeriesObj})
                    Else
                        'Load data
                        Dim SeriesData As List(Of AbstractJSONChartDataPoint) = GetListOfData(Series)

                        'Build series for rendering
                        If Series.IsXValueTypeNumeric() = False Then
                            For Each Pt In SeriesData
                                If ListOfXScale.Contains(Pt.x) = False Then ListOfXScale.Add(Pt.x)
                            Next
                        End If

                        ' Appended points stay unsorted until every series has been grouped.
                        ChartToAddTo.Series.points.AddRange(SeriesData)
                    End If

                    'Configure axes properties
                    For i As Integer = 0 To Series.NumberOfYFunctions - 1
                        If i <> YIndexToPlot Then
                            Dim Key As String = Series.GetYChannelFunctionName(i)
                            Dim FormatString As String = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForY(i))
                            Dim CurrentKeyItem As New AdditionalDataKeyItem(Key, FormatString)
                            If AdditionalKeys.Contains(CurrentKeyItem, New AdditionalDataKeyItemEqualityComparer) = False Then
                                AdditionalKeys.Add(CurrentKeyItem)
                            End If

                        Else
                            ' The primary y format from the last series processed wins, as does
                            ' the x format set just after this loop.
                            PrimaryYValueFormatString = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForY(i))
                        End If
                    Next
                    XValueFormatString = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForX)

                Next

                If ListOfGrouped.Count > 0 Then
                    Dim Charts As New List(Of IJSONChartSeries(Of AbstractJSONChartDataPoint))
                    For Each GroupedElement In ListOfGrouped
                        ' Points are sorted by x before the chart is built. For ordinal charts,
                        ' the reordering further down then replaces that order.
                        GroupedElement.Series.points.Sort(New AbstractJSONChartDataPointComparer)
                        Charts.Add(GroupedElement.Series)
                    Next
                    ' Titles come from the first series in ListOfSeries, since every merged series
                    ' shares this one chart.
                    Dim Chart As New JSONLineChartItem(Charts, GetEscapedTitle(aCarProfileManager, ListOfSeries(0).IDDictionary), GetEscapedString(XAxisTitle, aCarProfileManager, ListOfSeries(0).IDDictionary), GetEscapedString(YAxisTitle, aCarProfileManager, ListOfSeries(0).IDDictionary), 200, 0.6, {Double.MaxValue, Double.MaxValue})
                    Chart.PageOrientation = Orientation
                    Chart.xAxis.toolTipFormat = XValueFormatString
                    Chart.xAxis.axisTickFormat = XValueFormatString
                    Chart.yAxes(0).toolTipFormat = PrimaryYValueFormatString

                    For Each dk As AdditionalDataKeyItem In AdditionalKeys
                        Chart.additionalDataKeys.Add(dk)
                    Next

                    If ListOfXScale.Count > 0 Then
                        Chart.xAxis.scale = "ordinal"
                        Chart.xAxis.domain = ListOfXScale.ToArray
                        For Each Series As JSONLineChartSeries In Chart.series
                            SetOrderOfPoints(ListOfXScale, Series.points)
                        Next
                    End If

                    aTableOfContentsList.Add(New JSONReportTableOfContentsItem With {
                        .title = Chart.title,
                        .target = "#" & Chart.id
                    })

                    aReport.AddChart(Chart)
                End If

            ' Builds one chart per distinct alias-value key. Each series meeting the threshold is
            ' a separate plotted series on its key's chart.
            Case eSeriesDisplayMode.NewElementPerCustomAliases

                Dim AdditionalKeys As New List(Of AdditionalDataKeyItem)

                Dim ListOfGrouped As New List(Of LineChartAliasGrouping)

                For Each Series As ReportSeriesItem In ListOfSeries
                    Dim RelevantAliases As New List(Of AliasValueCouple)
                    For Each RequiredAlias As String In ListOfOfSeparateAliases
                        If Series.ContainsAlias(RequiredAlias) = True Then
                            RelevantAliases.Add(New AliasValueCouple(RequiredAlias, Series.GetValueFromAlias(RequiredAlias)))
                        End If
                    Next

                    'Check to see if chart exists or not
                    Dim ChartToAddTo As LineChartAliasGrouping = GetLineChartAliasGroupingByList(RelevantAliases, ListOfGrouped)
                    ' A chart is created the first time its key appears and is titled from that
                    ' series' ID dictionary, even when that series is then dropped for too few
                    ' points.
                    If ChartToAddTo Is Nothing Then
                        'Need to create a new chart
                        Dim NewChart As New JSONLineChartItem(GetEscapedTitle(aCarProfileManager, Series.IDDictionary), GetEscapedString(XAxisTitle, aCarProfileManager, Series.IDDictionary), GetEscapedString(YAxisTitle, aCarProfileManager, Series.IDDictionary), 200, 0.6)
                        NewChart.PageOrientation = Orientation
                        ChartToAddTo = New LineChartAliasGrouping With {.AliasValueLinks = New List(Of AliasValueCouple)(RelevantAliases), .Chart = NewChart}
                        ListOfGrouped.Add(ChartToAddTo)
                    End If

                    Dim XValueFormatString As String = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForX)
                    Dim PrimaryYValueFormatString As String

                    Dim ExistingChart As JSONLineChartItem = ChartToAddTo.Chart

                    'Load data
                    Dim SeriesData As List(Of AbstractJSONChartDataPoint) = GetListOfData(Series)

                    If SeriesData.Count >= MinNumberOfPointsForASeries Then
                        'Configure axes properties
                        For i As Integer = 0 To Series.NumberOfYFunctions - 1
                            If i <> YIndexToPlot Then
                                Dim Key As String = Series.GetYChannelFunctionName(i)
                                Dim FormatString As String = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForY(i))
                                Dim CurrentKeyItem As New AdditionalDataKeyItem(Key, FormatString)
                                ' AdditionalKeys is shared by every chart in this mode, so each
                                ' chart later receives the keys of all qualifying series,
                                ' including series on other charts.
                                If AdditionalKeys.Contains(CurrentKeyItem, New AdditionalDataKeyItemEqualityComparer) = False Then
                                    AdditionalKeys.Add(CurrentKeyItem)
                                End If

                            Else
                                PrimaryYValueFormatString = DotNetToJSFormatConverter.ConvertNumberFormatToJS(Series.GetSeriesFormatStringForY(i))
                            End If
                        Next
                        ' Each qualifying series overwrites its chart's formats, so the last
                        ' series added to a chart decides them.
                        ExistingChart.xAxis.axisTickFormat = XValueFormatString
                        ExistingChart.xAxis.toolTipFormat = XValueFormatString

                        ExistingChart.yAxes(0).toolTipFormat = PrimaryYValueFormatString

                        'Create Series legend entry
                        Dim SeriesLegendEntry As JSONChartLegendEntry = GetJSONSeriesLegendEntry(Series, aCarProfileManager, aSoftwareMode)

                        'Add series to chart
                        ExistingChart.AddSeries(New JSONLineChartSeries(Series.GetEscapedSeriesName(aCarProfileManager), SeriesData, eChartType.Scatter, SeriesLegendEntry))

                    End If

                Next
                'Add data keys to each chart
                For Each Chart As LineChartAliasGrouping In ListOfGrouped
                    ' A chart whose series were all dropped for too few points is not added to the
                    ' report or the table of contents.
                    If Chart.Chart.series.Count > 0 Then
                        For Each dk As AdditionalDataKeyItem In AdditionalKeys
                            Chart.Chart.additionalDataKeys.Add(dk)
                        Next
                        Chart.Chart.SetAxesMinMaxX({Double.MaxValue, Double.MaxValue})
                        aTableOfContentsList.Add(New JSONReportTableOfContentsItem With {
                            .title = Chart.Chart.title,
                            .target = "#" & Chart.Chart.id
                        })
                        aReport.AddChart(Chart.Chart)
                    End If
                Next

            ' Each series contributes one plotted series built from its first flattened scalar
            ' data element. The x channel name and every y channel name serve as the ordinal
            ' categories.
            Case eSeriesDisplayMode.ScalarSeries
                'Load scalar series (special time after all data seeded in the report)
                If ListOfSeries.Count > 0 Then
                    Dim ListOfChartSeries As New List(Of IJSONChartSeries(Of AbstractJSONChartDataPoint))
                    For Each ser As ReportSeriesItem In ListOfSeries
                        Dim Data As List(Of DataElement) = ser.GetFlattenedScalarData()
                        ' The threshold is tested against the number of flattened scalar elements,
                        ' but only Data(0) is charted.
                        If Data.Count >= MinNumberOfPointsForASeries Then
                            Dim SeriesData As DataElement = Data(0)
                            Dim ReportSeries As JSONLineChartSeries = GetScalarSeries(SeriesData, ser, aCarProfileManager, aSoftwareMode)
                            ListOfChartSeries.Add(ReportSeries)
                        End If
                    Next

                    If ListOfChartSeries.Count > 0 Then
                        Dim Chart As New JSONLineChartItem(ListOfChartSeries, GetEscapedTitle(aCarProfileManager, ListOfSeries(0).IDDictionary), GetEscapedString(XAxisTitle, aCarProfileManager, ListOfSeries(0).IDDictionary), GetEscapedString(YAxisTitle, aCarProfileManager, ListOfSeries(0).IDDictionary), 200, 0.6, {Double.MaxValue, Double.MaxValue}, EnforcedYAxisLimits)
                        Chart.PageOrientation = Orientation

                        Chart.xAxis.scale = "ordinal"
                        Dim XValueList As New List(Of String)
                        ' The category domain comes from the first series' channel names: the x
                        ' name first, then each y name in order. SetOrderOfPoints drops any point
                        ' whose category is not among them.
                        XValueList.Add(ListOfSeries(0).GetEscapedXChannelFunctionName(aCarProfileManager))
                        For i As Integer = 0 To ListOfSeries(0).NumberOfYFunctions - 1
                            XValueList.Add(ListOfSeries(0).GetEscapedYChannelFunctionName(i, aCarProfileManager))
                        Next
                        ' Example: one x channel plus seven y channels makes 8 categories, so the
                        ' labels get the XAxisRotate class and 50 more bottom margin. Six y
                        ' channels give 7 categories and leave the axis unchanged.
                        If XValueList.Count >= 8 Then
                            'Too many x values - need to rotate the axis
                            Chart.xAxis.styleClass &= " XAxisRotate"
                            Chart.dimensions.margins.bottom += 50
                        End If
                        Chart.xAxis.domain = XValueList.ToArray

                        For Each Series As JSONLineChartSeries In Chart.series
                            SetOrderOfPoints(XValueList, Series.points)
                        Next

                        ' The y tooltip format is taken from the first series' y channel 0 for the
                        ' whole chart.
                        Chart.yAxes(0).toolTipFormat = DotNetToJSFormatConverter.ConvertNumberFormatToJS(ListOfSeries(0).GetSeriesFormatStringForY(0))

                        aTableOfContentsList.Add(New JSONReportTableOfContentsItem With {
                            .title = Chart.title,
                            .target = "#" & Chart.id
                        })

                        aReport.AddChart(Chart)
                    End If
                End If
        End Select


    End Sub

    ''' <summary>
    ''' Orders points by x for the merge modes: as Doubles when both points are numeric, otherwise
    ''' by the text of x. With text ordering, "10" sorts before "9".
    ''' </summary>
    Private Class AbstractJSONChartDataPointComparer
        Implements IComparer(Of AbstractJSONChartDataPoint)

        Public Function Compare(x As AbstractJSONChartDataPoint, y As AbstractJSONChartDataPoint) As Integer Implements IComparer(Of AbstractJSONChartDataPoint).Compare
            If GetType(JSONChartDataPoint_Numeric).IsAssignableFrom(x.GetType) AndAlso GetType(JSONChartDataPoint_Numeric).IsAssignableFrom(y.GetType) Then
                ' DirectCast requires the boxed x to be exactly a Double, which holds for numeric
                ' points built by GetListOfData through CDbl.
                Return DirectCast(x.x, Double).CompareTo(y.x)
            Else
                Return x.x.ToString.CompareTo(y.x.ToString)
            End If
        End Function
    End Class

    ''' <summary>
    ''' A bucket in SeparateElementsThenMergeSeries, holding the first-alias value that defines one
    ''' chart and the series that share it.
    ''' </summary>
    Private Class SeparateElement
        Public Property AliasValue() As String()
        Public Property ListOfSeries() As New List(Of ReportSeriesItem)
    End Class

    ''' <summary>
    ''' Ties a NewElementPerCustomAliases chart to the alias-value key that selects it.
    ''' </summary>
    Private Class LineChartAliasGrouping
        Property Chart As JSONLineChartItem
        Property AliasValueLinks As New List(Of AliasValueCouple)
    End Class

    ''' <summary>
    ''' Ties a merged plotted series to the alias-value key whose series feed it.
    ''' </summary>
    Private Class LineChartSeriesAliasGrouping
        Property Series As JSONLineChartSeries
        Property AliasValueLinks As New List(Of AliasValueCouple)
    End Class

    ''' <summary>
    ''' Finds the chart grouping whose key has the same size as aList and whose intersection with
    ''' aList, under AliasValueCouple_CompleteComparer, keeps every pair. Order does not matter:
    ''' [(P,1),(Q,2)] matches [(Q,2),(P,1)]. Returns Nothing when no grouping matches, and two empty
    ''' keys match each other.
    ''' </summary>
    Private Function GetLineChartAliasGroupingByList(aList As List(Of AliasValueCouple), aListOfGroupings As List(Of LineChartAliasGrouping))
        For Each GroupItem In aListOfGroupings
            If GroupItem.AliasValueLinks.Count = aList.Count AndAlso aList.Intersect(GroupItem.AliasValueLinks, New AliasValueCouple_CompleteComparer).ToList.Count = GroupItem.AliasValueLinks.Count Then
                Return GroupItem
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same key match as the chart lookup above, applied to merged-series groupings; returns
    ''' Nothing when the caller should start a new grouping.
    ''' </summary>
    Private Function GetLineChartSeriesAliasGroupingByList(aList As List(Of AliasValueCouple), aListOfGroupings As List(Of LineChartSeriesAliasGrouping))
        For Each GroupItem In aListOfGroupings
            If GroupItem.AliasValueLinks.Count = aList.Count AndAlso aList.Intersect(GroupItem.AliasValueLinks, New AliasValueCouple_CompleteComparer).ToList.Count = GroupItem.AliasValueLinks.Count Then
                Return GroupItem
            End If
        Next
        Return Nothing
    End Function

#End Region

#Region "Scalar series"

    ''' <summary>
    ''' Builds one series from a single data element. The first ordinal point holds the x value,
    ''' labelled with the x channel's name, followed by one point per y value labelled with its
    ''' channel name, so the chart plots channel names against readings. Non-numeric x or y types
    ''' throw NotImplementedException.
    ''' </summary>
    Private Function GetScalarSeries(aPt As DataElement, aSeries As ReportSeriesItem, aCarProfileManager As BaseCarProfileManager, aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode) As JSONLineChartSeries
        'Get Template Options
        Dim Template As ReportChartTemplateOptions = GetReportChartTemplateOptions(aSeries.ChannelTemplateID)


        'Create Series legend entry
        Dim SeriesLegendEntry As JSONChartLegendEntry = GetJSONSeriesLegendEntry(aSeries, aCarProfileManager, aSoftwareMode)


        'Load data
        Dim SeriesData As New List(Of AbstractJSONChartDataPoint)

        'Add x-value
        If aSeries.IsXValueTypeNumeric() Then
            ' An empty value, or one equal to Double.MaxValue, becomes an empty placeholder point
            ' instead of a labelled reading.
            If aPt.xValue.Empty OrElse aPt.xValue.ScalarValue = Double.MaxValue Then
                SeriesData.Add(New JSONChartDataPoint_xOrdinal)
            Else
                ' The category is the escaped x channel name and the plotted value is the x
                ' reading, matching the first entry of the domain built in WriteToReport.
                Dim XValue As New JSONChartDataPoint_xOrdinal(aSeries.GetEscapedXChannelFunctionName(aCarProfileManager), CDbl(aPt.xValue.ScalarValue))
                SeriesData.Add(XValue)
            End If
        Else
            Throw New NotImplementedException("Ordinal y-values not supported in charts yet!")
        End If

        'Add y-values
        For i As Integer = 0 To aPt.yValues.Count - 1
            If aSeries.IsYValueTypeNumeric(i) Then
                If aPt.yValues(i).Empty OrElse aPt.yValues(i).ScalarValue = Double.MaxValue Then
                    SeriesData.Add(New JSONChartDataPoint_xOrdinal)
                Else
                    ' Each y point is labelled with its escaped channel name, in the same order
                    ' the domain lists the y names.
                    Dim YValue As New JSONChartDataPoint_xOrdinal(aSeries.GetEscapedYChannelFunctionName(i, aCarProfileManager), CDbl(aPt.yValues(i).ScalarValue))
                    SeriesData.Add(YValue)
                End If
            Else
                Throw New NotImplementedException("Ordinal y-values not supported in charts yet!")
            End If
        Next

        'Build series for rendering
        Dim SeriesObj As New JSONLineChartSeries(aSeries.GetEscapedSeriesName(aCarProfileManager), SeriesData, eChartType.Scatter, SeriesLegendEntry)
        Return SeriesObj

    End Function

    ''' <summary>
    ''' Rebuilds the point list in domain order, keeping for each category the first ordinal point
    ''' whose x equals it. Points outside the domain, repeats of a category and non-ordinal points
    ''' are dropped. Example: domain {A, B, C} and points [C, A, A2 with x A] become [A, C].
    ''' </summary>
    Private Sub SetOrderOfPoints(anOrdinalScale As List(Of String), aSeries As List(Of AbstractJSONChartDataPoint))
        ' A copy is needed because aSeries, the chart series' own point list, is cleared and
        ' refilled in place.
        Dim SortedSeries As New List(Of AbstractJSONChartDataPoint)(aSeries)
        aSeries.Clear()
        For Each xStr As String In anOrdinalScale
            For Each Pt As AbstractJSONChartDataPoint In SortedSeries
                If GetType(JSONChartDataPoint_xOrdinal).IsAssignableFrom(Pt.GetType) AndAlso xStr = Pt.x Then
                    aSeries.Add(Pt)
                    Exit For
                End If
            Next
        Next
    End Sub

#End Region

    ''' <summary>
    ''' After base handling, chart-specific options are stamped with the template's ID and stored,
    ''' so GetReportChartTemplateOptions can find them from a series' ChannelTemplateID. Options of
    ''' any other type are ignored.
    ''' </summary>
    Public Overrides Sub HandleTemplateInitialization(aTemplateInfo As TemplateInformation, aTemplate As ReportChannelTemplate)
        MyBase.HandleTemplateInitialization(aTemplateInfo, aTemplate)

        If aTemplateInfo.TemplateOptions IsNot Nothing AndAlso TypeOf aTemplateInfo.TemplateOptions Is ReportChartTemplateOptions Then
            Dim ElementTemplateInfo As ReportChartTemplateOptions = aTemplateInfo.TemplateOptions
            ElementTemplateInfo.TemplateID = aTemplateInfo.TemplateID
            ListOfTemplateOptions.Add(ElementTemplateInfo)
        End If
    End Sub

    ''' <summary>
    ''' Copies settings through the four-argument constructor, then sets SeriesDisplayMode back
    ''' because that constructor forces NewElementPerCustomAliases. The alias and y-limit arrays are
    ''' shared with the clone rather than duplicated. ListOfTemplateOptions starts empty, while the
    ''' base TemplateInfo entries are appended.
    ''' </summary>
    Public Overrides Function Clone() As BaseReportElement
        Dim ReturnValue As New ReportChartElement(Me.Title, XAxisTitle, YAxisTitle, ListOfOfSeparateAliases) With {.SeriesDisplayMode = SeriesDisplayMode, .Orientation = Orientation, .JoinString = JoinString, .MinNumberOfPointsForASeries = MinNumberOfPointsForASeries, .EnforcedYAxisLimits = Me.EnforcedYAxisLimits, .YIndexToPlot = Me.YIndexToPlot, .RequiredData = Me.RequiredData}
        ReturnValue.TemplateInfo.AddRange(TemplateInfo)
        Return ReturnValue
    End Function
#End Region

End Class
