' Builds a strategy overview for the report. Every flattened data point of every series describes
' a stint; stints are grouped by car, given a driver name and a lap-time figure, and then handed
' to the report sorted by position. StintLookup, keyed by StintID, keeps each stint to a single
' entry, and a repeat point can only fill in a missing theoretical best lap time. GetCar finds or
' creates the entry for a car and colours it from FunctionForCarColour. The third entry of
' DataToDisplay chooses which lap-time figure each stint carries.
Imports BrivoVik.Core.Enums
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.DataStructures
Imports BeldeVel.Core.WinForms.Helpers
Imports System.Drawing
Imports Newtonsoft.Json

Public Class ReportStrategyOverviewElement
	Inherits BaseReportElement

	Public Sub New()

	End Sub


	<JsonProperty()> Public Property FunctionForCarColour As String = ""
	''' <summary>
	''' Only index 2 is read here. "SanitizedAverageLapTime" or "BestTheoreticalLapTime" selects the
	''' lap-time figure, and any other value, or an array shorter than three, falls back to the
	''' sanitized value.
	''' </summary>
	<JsonProperty()> Public Property DataToDisplay As String() = {"DriverName", "NumberOfLaps", "SanitizedAverageLapTime"}

	Public Overrides Sub WriteToReport(aReport As Report, aCarProfileManager As BaseCarProfileManager, aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode, aTableOfContentsList As List(Of JSONReportTableOfContentsItem))
		Dim lItem As New JSONStrategyOverview
		Dim lCarsWithPosition As New List(Of ReportStrategyOverviewElement.JSONStrategyCarItemWithPosition)

		lItem.PageOrientation = Me.Orientation

		' The first point seen for a StintID creates the stint. Later points with the same ID
		' never add a second one.
		Dim StintLookup As New Dictionary(Of String, JSONStintItem)
		For Each S As ReportSeriesItem In ListOfSeries
			Dim lData As List(Of DataElement) = S.GetFlattenedData
			For Each E As DataElement In lData
				' yValues(0) holds the named stint fields, yValues(1) holds the position, and
				' yValues(2), when present, holds the theoretical best lap time.
				Dim lDataPoint As IReportReturnDataPoint = E.yValues(0)
				Dim lStintID As String = lDataPoint.GetValue("StintID")
				If StintLookup.ContainsKey(lStintID) Then
					'seen this stint before... should only occur when we are using a more complicated definition of average lap time than in the series function... i.e. theoretical best lap time
					Dim lStint As JSONStintItem
					If StintLookup.TryGetValue(lStintID, lStint) AndAlso DataToDisplay.Count >= 3 AndAlso DataToDisplay(2) = "BestTheoreticalLapTime" Then
						' A value of -1 means the first point for this stint had no theoretical
						' best, so the first repeat point that carries one fills it in.
						If lStint.stintAverageLapTime = -1 Then
							Dim lAverageLapTime As Object = E.yValues(2)
							Dim lAverageLapTimeDouble As Double = -1
							If lAverageLapTime IsNot Nothing Then
								lAverageLapTimeDouble = lAverageLapTime.ScalarValue
								lStint.stintAverageLapTime = lAverageLapTimeDouble
							End If
						End If
					End If
				Else
					'insert into map
					Dim lCarID As String = lDataPoint.GetValue("CarID")
					' GetCar returns the existing entry for a known CarID, so stints from
					' different series collect under the same car.
					Dim lCar As ReportStrategyOverviewElement.JSONStrategyCarItemWithPosition = GetCar(lCarID, lCarsWithPosition, aCarProfileManager, aSoftwareMode, S)


					Dim lStintStartTime As Double = lDataPoint.GetValue("StartTime")
					Dim lStintEndTime As Double = lDataPoint.GetValue("EndTime")
					Dim lTotalNumberOfLaps As Integer = lDataPoint.GetValue("TotalNumberOfLaps")
					Dim lStintDriverName As String = ""
					Dim lStintDriverProfile As DriverProfileItem = aCarProfileManager.GetDriverByID(lDataPoint.GetValue("DriverID"))
					If lStintDriverProfile IsNot Nothing Then
						lStintDriverName = lStintDriverProfile.ReportName
					End If
					Dim lStintNumberOfLaps As Double = lDataPoint.GetValue("SanitizedAverageLapTime")
					' -1 marks "no theoretical best available". It is also the value a stint keeps
					' when BestTheoreticalLapTime is chosen but yValues(2) is missing.
					Dim lTheoreticalBestLapTime As Double = -1
					If E.yValues.Count > 2 Then
						Dim lTheoreticalBestLapTimeDataPoint As Object = E.yValues(2)
						If lTheoreticalBestLapTimeDataPoint IsNot Nothing Then
							lTheoreticalBestLapTime = lTheoreticalBestLapTimeDataPoint.ScalarValue
						End If
					End If

					Dim lAverageLapTime As Double = lStintNumberOfLaps
					If DataToDisplay.Count >= 3 Then
						If DataToDisplay(2) = "SanitizedAverageLapTime" Then
							lAverageLapTime = lStintNumberOfLaps
						ElseIf DataToDisplay(2) = "BestTheoreticalLapTime" Then
							lAverageLapTime = lTheoreticalBestLapTime
						End If
					End If
					Dim lStint As New JSONStintItem(lStintStartTime, lStintEndTime, lStintDriverName, lTotalNumberOfLaps, lAverageLapTime)
					lCar.stints.Add(lStint)

					' The position is kept only when the scalar is an Integer; otherwise it stays
					' at Integer.MaxValue and the car sorts last. Each new stint overwrites the
					' car's position, so the car ends up with the position of its last stint.
					Dim lPos As Object = E.yValues(1).ScalarValue
					Dim lPosition As Integer = Integer.MaxValue
					If lPos IsNot Nothing AndAlso GetType(Integer).IsAssignableFrom(lPos.GetType) Then
						'types okay
						lPosition = lPos
					End If
					lCar.Position = lPosition
					StintLookup.Add(lStintID, lStint)
				End If
			Next
		Next



		' Sorts ascending by Position. For example, positions 3, 1 and MaxValue come out as 1, 3,
		' MaxValue. List.Sort is not stable, so cars with equal positions may appear in either
		' order.
		lCarsWithPosition.Sort(New JSONStrategyCarItemWithPositionComparer)
		lItem.cars.AddRange(lCarsWithPosition)


		' When no data points were found, nothing is added to the report or to the table of
		' contents.
		If lItem.cars.Count > 0 Then
			aTableOfContentsList.Add(New JSONReportTableOfContentsItem With {.title = lItem.title, .target = "#" & lItem.id})
			aReport.AddStrategyOverview(lItem)
		End If

	End Sub

	Private Class JSONStrategyCarItemWithPositionComparer
		Implements IComparer(Of ReportStrategyOverviewElement.JSONStrategyCarItemWithPosition)

		Public Function Compare(x As ReportStrategyOverviewElement.JSONStrategyCarItemWithPosition, y As ReportStrategyOverviewElement.JSONStrategyCarItemWithPosition) As Integer Implements IComparer(Of JSONStrategyCarItemWithPosition).Compare
			Return x.Position.CompareTo(y.Position)
		End Function
	End Class

	Private Class JSONStrategyCarItemWithPosition
		Inherits JSONStrategyCarItem
		''' <summary>
		''' JsonIgnore lets Position drive the sort without appearing in the serialized car.
		''' </summary>
		<JsonIgnore> Public Property Position As Integer

		Public Sub New(aCarID As String, aColour As String)
			MyBase.New(aCarID, aColour)
		End Sub
	End Class

	''' <summary>
	''' Looks up the car with a linear search by carID. A new car is black unless the colour
	''' expression evaluates to text that ColorTranslator.FromHtml accepts; text it rejects also
	''' falls back to black.
	''' </summary>
	Private Function GetCar(aCarID As String, aList As List(Of ReportStrategyOverviewElement.JSONStrategyCarItemWithPosition), aCarProfileManager As BaseCarProfileManager, aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode, aSeries As ReportSeriesItem) As ReportStrategyOverviewElement.JSONStrategyCarItemWithPosition
		For Each lCar As JSONStrategyCarItemWithPosition In aList
			If lCar.carID = aCarID Then
				Return lCar
			End If
		Next

		'create car
		Dim MyColour As Color = Color.Black
		If FunctionForCarColour <> "" Then
			Dim lHTML As String = ProcessEscapedTextVisitor.ParseExpression(FunctionForCarColour, aSeries.IDDictionary, aCarProfileManager, aSoftwareMode)
			Try
				MyColour = ColorTranslator.FromHtml(lHTML)
			Catch ex As Exception
				MyColour = Color.Black
			End Try
		End If

		Dim NewCarItem As New JSONStrategyCarItemWithPosition(aCarID, ColorFunctionsWinForms.GetHTMLOfColour(MyColour))
		aList.Add(NewCarItem)

		Return NewCarItem
	End Function

	Public Overrides Function Clone() As BaseReportElement
		Dim lClone As New ReportStrategyOverviewElement With {
			.Orientation = Me.Orientation,
			.FunctionForCarColour = Me.FunctionForCarColour
		   }
		lClone.TemplateInfo.AddRange(Me.TemplateInfo)
		' Array Clone gives the copy its own array, so replacing one of its entries does not
		' change the original's DataToDisplay.
		lClone.DataToDisplay = Me.DataToDisplay.Clone
		Return lClone
	End Function
End Class
