''' <summary>
''' Pairs one x data point with its list of y data points, stored as given.
''' </summary>
Public Class DataElement

    Public Property xValue As IReportReturnDataPoint

    Public Property yValues As List(Of IReportReturnDataPoint)

    Public Sub New(anXValue As IReportReturnDataPoint, aYValues As List(Of IReportReturnDataPoint))
        xValue = anXValue
        yValues = aYValues
    End Sub
End Class
