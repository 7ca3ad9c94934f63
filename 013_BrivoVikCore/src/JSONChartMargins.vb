''' <summary>
''' Serialisable chart margins that default to top 30, right 20, bottom 45 and left 70.
''' </summary>
Public Class JSONChartMargins
    Public Property top As Integer = 30
    Public Property right As Integer = 20
    Public Property bottom As Integer = 45
    Public Property left As Integer = 70


End Class
