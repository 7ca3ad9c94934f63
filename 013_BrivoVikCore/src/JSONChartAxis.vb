''' <summary>
''' Axis settings serialized for the chart script. The label-only constructor always turns autoScale
''' on. The bounded constructor does so only when both bounds are Double.MaxValue or Double.MinValue
''' sentinels.
''' </summary>
Public Class JSONChartAxis
	Public Property domain As Object() = {"0", "1"} 'Initialize the array to avoid null reference exceptions in JS
	Public Property range As Object() = {"0", "1"} 'Initialize the array to avoid null reference exceptions in JS
	Public Property autoScale As Boolean = False
	Public Property scale As String = "linear"
	Public Property styleClass As String
	Public Property translate As String
	Public Property orient As String
	Public Property label As JSONChartAxisLabel

       Public Property toolTipFormat As String = ""
       Public Property axisTickFormat As String = ""

	Public Sub New(aLabel As JSONChartAxisLabel, aStyleClass As String)
		label = aLabel
		styleClass = aStyleClass
           autoScale = True
	End Sub

	Public Sub New(aLabel As JSONChartAxisLabel, aStyleClass As String, aDomainLower As Double, aDomainUpper As Double)
		label = aLabel
		styleClass = aStyleClass
		' Overwrites the default "0"/"1" strings in this instance's array with Doubles, so a
		' bounded axis serializes numbers where the default axis holds strings.
		domain(0) = aDomainLower
		domain(1) = aDomainUpper

		' Example: (Double.MinValue, Double.MaxValue) sets autoScale. (0, 10), or a pair with only
		' one sentinel bound, keeps autoScale False and uses the given domain.
		If aDomainLower = Double.MaxValue OrElse aDomainLower = Double.MinValue Then
               If aDomainUpper = Double.MaxValue OrElse aDomainUpper = Double.MinValue Then
                   autoScale = True
               End If
		End If
	End Sub
End Class

Public Class JSONChartAxisLabel
	Public Property title As String
	Public Property transform As String
	Public Property x As Integer
	Public Property y As Integer
	Public Property dy As String
	Public Property anchor As String = "end"

	Public Sub New(aLabelText As String, anX As Integer, aY As Integer, aDy As String, aTransform As String)
		title = aLabelText
		x = anX
		y = aY
		dy = aDy
		transform = aTransform
	End Sub

End Class
