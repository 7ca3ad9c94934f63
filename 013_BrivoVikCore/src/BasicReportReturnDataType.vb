''' <summary>
''' A data point whose values live in a string-keyed dictionary. The single-value constructor and
''' ScalarValue share the "value" key.
''' </summary>
Public Class BasicReportReturnDataType
    Implements IReportReturnDataPoint
    Public Property Empty As Boolean Implements IReportReturnDataPoint.Empty
    Public Property Values As Dictionary(Of String, Object) Implements IReportReturnDataPoint.Values

    ''' <summary>
    ''' Leaves Empty at its default of False and the dictionary without entries, so ScalarValue
    ''' returns Nothing.
    ''' </summary>
    Public Sub New()
        Values = New Dictionary(Of String, Object)
    End Sub

    Public Sub New(aSingleValue As Object)
        Empty = False
        Values = New Dictionary(Of String, Object)
        Values.Add("value", aSingleValue)
    End Sub

    Public Function ScalarValue() As Object Implements IReportReturnDataPoint.ScalarValue
        Return GetValue("value")
    End Function

    Public Function GetValue(key As String) As Object Implements IReportReturnDataPoint.GetValue
        Dim myValue As Object = Nothing
        ' A missing key gives Nothing rather than throwing.
        If (Values.TryGetValue(key, myValue)) Then
            Return myValue
        Else
            Return Nothing
        End If
    End Function
End Class
