''' <summary>
''' Tags a plot series with its name; every new instance starts with SeriesType set to Normal.
''' </summary>
Public Class SeriesTagObject
    Public Sub New(aSeriesName As String)
        SeriesName = aSeriesName
        SeriesType = eSeriesTagType.Normal

    End Sub

    Public Property SeriesType As eSeriesTagType = eSeriesTagType.Normal
    Public Property SeriesName As String = ""

End Class
