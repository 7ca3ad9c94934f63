''' <summary>
''' Holds counts for lap statistics, namely the best-lap quantity and percentage plus the
''' moving-average window sizes, each defaulting to 10, 5 or 2.
''' </summary>
Public Class StatisticsSettingsContainer
  Public Property XBestLapsQuantity As Integer = 10
  Public Property XPercentBestLapsPercentage As Integer = 10
  Public Property MovingLaptimeAverageWindowSize As Integer = 10
  Public Property MovingLaptimeAverageXBestLaps As Integer = 5
  Public Property MovingAverageLapsBefore As Integer = 2
  Public Property MovingAverageLapsAfter As Integer = 2
End Class
