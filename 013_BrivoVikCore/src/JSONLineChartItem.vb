''' <summary>
''' Line chart item that builds its x and y axes from the series it is given, taking each axis bound
''' either from a value the caller supplies or from the extremes of the data. A Double.MaxValue
''' entry in a {min, max} array means the bound is not fixed: the loops scan the non-empty points
''' for that bound, and after the loop any fixed entry overwrites the scanned value. The chart is
''' laid out 700 wide and 700 × aspect ratio high. The empty constructor, followed by AddSeries and
''' then SetAxesMinMax or SetAxesMinMaxX, lets series be added later and the domains be computed
''' afterwards.
''' </summary>
Public Class JSONLineChartItem
    Inherits JSONBaseChartItem(Of AbstractJSONChartDataPoint)

    ''' <summary>
    ''' aMinMaxX holds {min, max}; only x is scanned here, and the y axis is given no bounds.
    ''' </summary>
    Public Sub New(aListOfSeries As List(Of IJSONChartSeries(Of AbstractJSONChartDataPoint)), aTitle As String, anXAxisLabel As String, aYAxisLabel As String, aWidth_mm As Integer, anAspectRatio As Double, aMinMaxX As Double())
        series = aListOfSeries

        dimensions = New JSONChartDimensions(700, aWidth_mm, anAspectRatio)
        title = aTitle

        ' Both start at opposite extremes so that the first non-empty point sets both; if there is
        ' no such point and no fixed bound, min stays at MaxValue and max stays at MinValue.
        Dim myMinX As Double = Double.MaxValue
        Dim myMaxX As Double = Double.MinValue

        ' Each series is converted to JSONLineChartSeries to reach its points; xOrdinal points are
        ' passed over because they have no numeric x.
        For Each mySeries As JSONLineChartSeries In aListOfSeries
            For Each myPoint As AbstractJSONChartDataPoint In mySeries.points


                If TypeOf myPoint Is JSONChartDataPoint_Numeric Then
                    Dim myNumericPoint As JSONChartDataPoint_Numeric = myPoint
                    ' isEmpty is -1 for an empty point, and Not -1 is 0, which is False, so only
                    ' points whose isEmpty is 0 are scanned.
                    If Not myPoint.isEmpty Then
                        ' point is not empty                        
                        If myNumericPoint.x > myMaxX AndAlso aMinMaxX(1) = Double.MaxValue Then myMaxX = myNumericPoint.x
                        If myNumericPoint.x < myMinX AndAlso aMinMaxX(0) = Double.MaxValue Then myMinX = myNumericPoint.x
                    End If

                End If
            Next
        Next


        ' Example: aMinMaxX = {Double.MaxValue, 10} with x values 2, 5 and 8 gives a min of 2 from
        ' the scan and a max of 10 from this line.
        If aMinMaxX(1) <> Double.MaxValue Then myMaxX = aMinMaxX(1)
        If aMinMaxX(0) <> Double.MaxValue Then myMinX = aMinMaxX(0)

        ' The height is CInt(700 * aspect ratio); for example, 0.6 gives 420, which both places
        ' the x axis and sets the y range.
        xAxis = New JSONChartXAxis(anXAxisLabel, 700, CInt(700 * anAspectRatio), myMinX, myMaxX)
        yAxes.Add(New JSONChartYAxis(aYAxisLabel, CInt(700 * anAspectRatio)))
    End Sub

    ''' <summary>
    ''' Like the constructor above, but it also scans y; xOrdinal points contribute only their y.
    ''' </summary>
    Public Sub New(aListOfSeries As List(Of IJSONChartSeries(Of AbstractJSONChartDataPoint)), aTitle As String, anXAxisLabel As String, aYAxisLabel As String, aWidth_mm As Integer, anAspectRatio As Double, aMinMaxX As Double(), aMinMaxY As Double())
        series = aListOfSeries

        dimensions = New JSONChartDimensions(700, aWidth_mm, anAspectRatio)
        title = aTitle

        Dim myMinX As Double = Double.MaxValue
        Dim myMaxX As Double = Double.MinValue

        Dim myMinY As Double = Double.MaxValue
        Dim myMaxY As Double = Double.MinValue


        For Each mySeries As JSONLineChartSeries In aListOfSeries
            For Each myPoint As AbstractJSONChartDataPoint In mySeries.points

                If TypeOf myPoint Is JSONChartDataPoint_Numeric Then
                    Dim myNumericPoint As JSONChartDataPoint_Numeric = myPoint
                    If Not myPoint.isEmpty Then
                        ' point is not empty                        
                        If myNumericPoint.x > myMaxX AndAlso aMinMaxX(1) = Double.MaxValue Then myMaxX = myNumericPoint.x
                        If myNumericPoint.x < myMinX AndAlso aMinMaxX(0) = Double.MaxValue Then myMinX = myNumericPoint.x

                        If myNumericPoint.y > myMaxY AndAlso aMinMaxY(1) = Double.MaxValue Then myMaxY = myNumericPoint.y
                        If myNumericPoint.y < myMinY AndAlso aMinMaxY(0) = Double.MaxValue Then myMinY = myNumericPoint.y
                    End If
                ElseIf TypeOf myPoint Is JSONChartDataPoint_xOrdinal Then
                    Dim myNumericPoint As JSONChartDataPoint_xOrdinal = myPoint
                    If Not myPoint.isEmpty Then
                        ' point is not empty                        
                        If myNumericPoint.y > myMaxY AndAlso aMinMaxY(1) = Double.MaxValue Then myMaxY = myNumericPoint.y
                        If myNumericPoint.y < myMinY AndAlso aMinMaxY(0) = Double.MaxValue Then myMinY = myNumericPoint.y
                    End If
                End If
            Next
        Next


        If aMinMaxX(1) <> Double.MaxValue Then myMaxX = aMinMaxX(1)
        If aMinMaxX(0) <> Double.MaxValue Then myMinX = aMinMaxX(0)

        If aMinMaxY(1) <> Double.MaxValue Then myMaxY = aMinMaxY(1)
        If aMinMaxY(0) <> Double.MaxValue Then myMinY = aMinMaxY(0)

        ' When neither y bound is fixed, the scanned y values are discarded and the y domain spans
        ' the full Double range.
        If aMinMaxY(0) = Double.MaxValue AndAlso aMinMaxY(1) = Double.MaxValue Then
            myMinY = Double.MinValue
            myMaxY = Double.MaxValue
        End If

        xAxis = New JSONChartXAxis(anXAxisLabel, 700, CInt(700 * anAspectRatio), myMinX, myMaxX)
        yAxes.Add(New JSONChartYAxis(aYAxisLabel, CInt(700 * anAspectRatio), myMinY, myMaxY))
    End Sub

    ''' <summary>
    ''' Starts with no series and a placeholder x domain of 0 to 1; add series with AddSeries, then
    ''' call SetAxesMinMax or SetAxesMinMaxX to set the domains.
    ''' </summary>
    Public Sub New(aTitle As String, anXAxisLabel As String, aYAxisLabel As String, aWidth_mm As Integer, anAspectRatio As Double)
        series = New List(Of IJSONChartSeries(Of AbstractJSONChartDataPoint))


        dimensions = New JSONChartDimensions(700, aWidth_mm, anAspectRatio)
        title = aTitle


        xAxis = New JSONChartXAxis(anXAxisLabel, 700, CInt(700 * anAspectRatio), 0, 1)
        yAxes.Add(New JSONChartYAxis(aYAxisLabel, CInt(700 * anAspectRatio)))
    End Sub

    ''' <summary>
    ''' Accepts only JSONLineChartSeries, which matches the conversions the scans rely on.
    ''' </summary>
    Public Sub AddSeries(aSeries As JSONLineChartSeries)
        series.Add(aSeries)
    End Sub

    ''' <summary>
    ''' Recomputes both domains in place from the current series under the same rule that MaxValue
    ''' means scan; unlike the constructor, y bounds that are not fixed keep the scanned extremes.
    ''' Each point is converted to JSONChartDataPoint_Numeric, so every series must hold only
    ''' numeric points.
    ''' </summary>
    Public Sub SetAxesMinMax(aMinMaxX As Double(), aMinMaxY As Double())
        Dim myMinX As Double = Double.MaxValue
            Dim myMaxX As Double = Double.MinValue

            Dim myMinY As Double = Double.MaxValue
            Dim myMaxY As Double = Double.MinValue


            For Each mySeries As JSONLineChartSeries In series
                For Each myPoint As JSONChartDataPoint_Numeric In mySeries.points
                    If Not myPoint.isEmpty Then
                        ' point is not empty                        
                        If myPoint.x > myMaxX AndAlso aMinMaxX(1) = Double.MaxValue Then myMaxX = myPoint.x
                        If myPoint.x < myMinX AndAlso aMinMaxX(0) = Double.MaxValue Then myMinX = myPoint.x

                        If myPoint.y > myMaxY AndAlso aMinMaxY(1) = Double.MaxValue Then myMaxY = myPoint.y
                        If myPoint.y < myMinY AndAlso aMinMaxY(0) = Double.MaxValue Then myMinY = myPoint.y
                    End If
            Next
            Next


            If aMinMaxX(1) <> Double.MaxValue Then myMaxX = aMinMaxX(1)
            If aMinMaxX(0) <> Double.MaxValue Then myMinX = aMinMaxX(0)

            If aMinMaxY(1) <> Double.MaxValue Then myMaxY = aMinMaxY(1)
            If aMinMaxY(0) <> Double.MaxValue Then myMinY = aMinMaxY(0)

            ' Writes into the domain arrays of the existing axes; the ranges are left unchanged,
            ' and only the first y axis is updated.
            xAxis.domain(0) = myMinX
            xAxis.domain(1) = myMaxX

            yAxes(0).domain(0) = myMinY
            yAxes(0).domain(1) = myMaxY

    End Sub

    ''' <summary>
    ''' Recomputes only the x domain and leaves the y domain as it was.
    ''' </summary>
    Public Sub SetAxesMinMaxX(aMinMaxX As Double())
        Dim myMinX As Double = Double.MaxValue
        Dim myMaxX As Double = Double.MinValue


        For Each mySeries As JSONLineChartSeries In series
            For Each myPoint As JSONChartDataPoint_Numeric In mySeries.points
                If Not myPoint.isEmpty Then
                    ' point is not empty                        
                    If myPoint.x > myMaxX AndAlso aMinMaxX(1) = Double.MaxValue Then myMaxX = myPoint.x
                    If myPoint.x < myMinX AndAlso aMinMaxX(0) = Double.MaxValue Then myMinX = myPoint.x


                End If
            Next
        Next


        If aMinMaxX(1) <> Double.MaxValue Then myMaxX = aMinMaxX(1)
        If aMinMaxX(0) <> Double.MaxValue Then myMinX = aMinMaxX(0)

        xAxis.domain(0) = myMinX
        xAxis.domain(1) = myMaxX

    End Sub

End Class
