''' <summary>
''' Per-track user options; the pit-stop cutoff time defaults to Double.MaxValue.
''' </summary>
Public Class UserDefinedTrackInformation
    Public Property FuelOnlyPitstopCutoffTime As Double = Double.MaxValue
    Public Property PitlaneNotAtStartFinish As Boolean = False
    Public Property AllowFirstLapAsBest As Boolean = False
End Class
