''' <summary>
''' Serialisable stint record with start and end times and an optional driver name, lap count and
''' average lap time.
''' </summary>
Public Class JSONStintItem
    Public Property startTime As Double
    Public Property endTime As Double

    ''' <summary>
    ''' When the short constructor is used, the name stays blank and the lap count and average stay
    ''' at -1, which marks them as not supplied.
    ''' </summary>
    Public Property driverName As String = ""
    Public Property numberOfLaps As Integer = -1
    Public Property stintAverageLapTime As Double = -1

    Public Sub New(aStartTime As Double, anEndTime As Double)
        startTime = aStartTime
        endTime = anEndTime

    End Sub

    Public Sub New(aStartTime As Double, anEndTime As Double, aDriverName As String, aNumberOfLaps As Integer, anAverageLapTime As Double)
        startTime = aStartTime
        endTime = anEndTime

        driverName = aDriverName
        numberOfLaps = aNumberOfLaps

        stintAverageLapTime = anAverageLapTime
    End Sub

End Class
