''' <summary>
''' One value that a report function hands back: a scalar, or named values, or nothing.
''' </summary>
Public Interface IReportReturnDataPoint
    Property Empty As Boolean
    Property Values As Dictionary(Of String, Object)
    Function GetValue(key As String) As Object
    Function ScalarValue() As Object
End Interface
