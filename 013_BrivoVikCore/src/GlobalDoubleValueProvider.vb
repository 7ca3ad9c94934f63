''' <summary>
''' Values shared by the double-feed parsers. GlobalTimingTimeBasis names the time basis of the
''' timing feed; the double-feed manager takes it as the first speed-trap index, which every
''' other parser gives as 1 (feeds in seconds).
''' </summary>
Public Class GlobalDoubleValueProvider

    Public Enum GlobalTimingTimeBasis
        TimingTimeSeconds = 1
    End Enum

End Class
