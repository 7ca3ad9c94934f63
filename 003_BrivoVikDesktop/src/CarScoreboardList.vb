' Binding list of car scoreboard rows that passes "LapNumber" to the base constructor.
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class CarScoreboardList
	Inherits AdvBindingList(Of CarScoreboardDataContainer)

	Public Sub New()
		MyBase.New("LapNumber")
	End Sub

End Class
