''' <summary>
''' Generic pair of an ID of type T with a value of type S.
''' </summary>
Public Class ReportDataPointStorage(Of T, S)

    Public Property ID As T
    Public Property Value As S

    Public Sub New(ByVal anID As T, ByVal aValue As S)
        ID = anID
        Value = aValue
    End Sub

End Class
