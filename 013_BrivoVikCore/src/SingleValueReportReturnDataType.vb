''' <summary>
''' Wraps one value as a report data point, and ScalarValue and GetValue return that value for any
''' key. The parameterless constructor leaves Empty False and the value Nothing, and Values is never
''' filled by this class.
''' </summary>
Public Class SingleValueReportReturnDataType
    Implements IReportReturnDataPoint
    Public Sub New()

    End Sub
    Public Sub New(aSingleValue As Object)
        Empty = False
        SingleValue = aSingleValue
    End Sub

    Public Property Empty As Boolean Implements IReportReturnDataPoint.Empty
    Public Property Values As Dictionary(Of String, Object) Implements IReportReturnDataPoint.Values


    Private Property SingleValue As Object

    Public Function ScalarValue() As Object Implements IReportReturnDataPoint.ScalarValue

        Return SingleValue
    End Function

    Public Function GetValue(key As String) As Object Implements IReportReturnDataPoint.GetValue

        Return SingleValue

    End Function

End Class
