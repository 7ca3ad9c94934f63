''' <summary>
''' Chart size as a pixel width, a physical width and an aspect ratio; height is derived as
''' width_actual times AR.
''' </summary>
Public Class JSONChartDimensions
	Public Property width_px As Integer
	Public Property width_actual As Integer
	Public Property AR As Double
	Public Property margins As New JSONChartMargins

	Public Sub New(aWidthPx As Integer, aWidthMM As Integer, anAR As Double)
		width_px = aWidthPx 'Represents int
		width_actual = aWidthMM  'Represents int
		AR = anAR  'Represents double
	End Sub
End Class
