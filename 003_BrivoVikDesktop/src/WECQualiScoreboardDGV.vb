' Scoreboard grid for WECQualiScoreboardDataContainer rows that highlights one reference car. The
' constructor forwards its arguments to ScoreboardDGVInternal, fixes the last flag to True and
' stores the reference car ID. GetCellFormatColours then returns gray for that car's four driver
' lap-time columns and defers to the base for every other cell.
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.ElementConfiguration

''' <summary>
''' Only transition wec scoreboard is list type of scoreboard
''' </summary>
Public Class WECQualiScoreboardDGV
	Inherits ScoreboardDGVInternal(Of WECQualiScoreboardDataContainer)
	Sub New(aList As AdvBindingList(Of WECQualiScoreboardDataContainer), aDefaultNameForSectorListColumn As String, aUICarManager As BasicUICarManager, ByVal aTimerRefreshRequired As Boolean, ByVal aShowRowNumbers As Boolean, ByVal aReferenceCarID As String)
		' The final base argument is always True here and is not taken from a parameter.
		MyBase.New(aList, aDefaultNameForSectorListColumn, aUICarManager, aTimerRefreshRequired, aShowRowNumbers, True)
           ReferenceCarID = aReferenceCarID
       End Sub

	Private _ReferenceCarID As String
	Public Property ReferenceCarID() As String
		Get
			Return _ReferenceCarID
		End Get
		Set(ByVal aValue As String)
			_ReferenceCarID = aValue
		End Set
	End Property


	''' <summary>
	''' Do we have any bgcolours to set? default is none.
	''' </summary>
	Protected Overrides Function GetCellFormatColours(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) As Color()

		Dim lRow As Integer = e.RowIndex
		' The row index is used to read the bound item, and its CarID is compared with
		' ReferenceCarID; rows that do not match keep the base colouring.
		If myList(lRow).CarID = ReferenceCarID Then
			Dim lColumn As String = Me.Columns(e.ColumnIndex).Name
			'remove the before colour as it looks nicer
			If lColumn = "Driver1TimeFor1Lap" OrElse lColumn = "Driver1TimeFor2Laps" OrElse lColumn = "Driver2TimeFor1Lap" OrElse lColumn = "Driver2TimeFor2Laps" Then
				' Both branches of If give gray, so BlackBackground does not change the result,
				' and the returned pair holds the same colour twice.
				Dim lColor As Color = If(BlackBackground, Color.Gray, Color.Gray)
				Return {lColor, lColor}
			End If
		End If
		' Cells outside the reference car's four driver time columns fall through to the base
		' colours.
		Return MyBase.GetCellFormatColours(sender, e)

	End Function

End Class
