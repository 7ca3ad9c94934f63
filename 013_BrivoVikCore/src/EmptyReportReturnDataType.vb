''' <summary>
''' A placeholder data point that is marked Empty from construction and has an empty value
''' dictionary.
''' </summary>
Public Class EmptyReportReturnDataType
    Implements IReportReturnDataPoint

    Sub New()
        Values = New Dictionary(Of String, Object)
        Empty = True
    End Sub

    Public Property Empty As Boolean Implements IReportReturnDataPoint.Empty

    Public Function ScalarValue() As Object Implements IReportReturnDataPoint.ScalarValue
        Return Nothing
    End Function

    Public Property Values As Dictionary(Of String, Object) Implements IReportReturnDataPoint.Values

    ''' <summary>
    ''' Ignores Values, so entries added later are never returned and any key gives Nothing.
    ''' </summary>
    Public Function GetValue(key As String) As Object Implements IReportReturnDataPoint.GetValue
        Return Nothing
    End Function
End Class
