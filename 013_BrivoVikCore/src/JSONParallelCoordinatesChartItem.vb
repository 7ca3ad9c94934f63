''' <summary>
''' Chart item for parallel coordinates, with one x-axis label and one y axis per coordinate; each
''' series carries one value per coordinate.
''' </summary>
Public Class JSONParallelCoordinatesChartItem
    Inherits JSONBaseChartItem(Of Double)

    ''' <summary>
    ''' Builds a fixed sample with six named coordinates, six y axes with domain 0 to 100 and two
    ''' hard-coded series.
    ''' </summary>
    Public Sub New(rand As Random)

        dimensions = New JSONChartDimensions(700, 700, 0.6)

        series = New List(Of IJSONChartSeries(Of Double))

        xAxis = New JSONParallelCoordinatesXAxis({"S1", "S2", "S3", "Best", "Best Theo", "Avg Best 20"})

        yAxes.Add(New JSONChartYAxis("", 50, 0, 100))
        yAxes.Add(New JSONChartYAxis("", 50, 0, 100))
        yAxes.Add(New JSONChartYAxis("", 50, 0, 100))
        yAxes.Add(New JSONChartYAxis("", 50, 0, 100))
        yAxes.Add(New JSONChartYAxis("", 50, 0, 100))
        yAxes.Add(New JSONChartYAxis("", 50, 0, 100))


        series.Add(New JSONParallelCoordinatesSeries("Test", Drawing.Color.Red, New Double() {1, 2, 3, 4, 5, 6}.ToList()))
        series.Add(New JSONParallelCoordinatesSeries("Test2", Drawing.Color.Red, New Double() {2, 4, 6, 4, 3, 2}.ToList()))
    End Sub

    Public Sub New(data As List(Of IJSONChartSeries(Of Double)), coordinates As List(Of String))
        ' Only this constructor sets the chart type string.
        Me.type = "parallelCoordinates"

        dimensions = New JSONChartDimensions(700, 700, 0.6)
        series = data
        xAxis = New JSONParallelCoordinatesXAxis(coordinates.ToArray)

        ' Adds one y axis per coordinate, each with domain 0 to 1 and height 500, so the number of
        ' axes matches the number of coordinates.
        For Each myCoord As String In coordinates
            yAxes.Add(New JSONChartYAxis("", 500, 0, 1))
        Next
    End Sub

End Class
