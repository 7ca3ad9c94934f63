''' <summary>
''' Holds the computed drawing geometry for a full track map: contour points, sector, marshall and
''' slow-zone point arrays, dividing lines, and label positions. Each collection is created once per
''' instance and filled by callers.
''' </summary>
Public Class FullTrackMapCalculatedContourParameters
	''' <summary>
	''' ReadOnly fixes only the list reference; callers still add and remove items in place.
	''' </summary>
	Public ReadOnly Property CalculatedPoints As New List(Of PointF)
	''' <summary>
	''' Each element is a whole point array, not a single point.
	''' </summary>
	Public ReadOnly Property CalculatedSectorPoints As New List(Of PointF())
	Public ReadOnly Property CalculatedSlowZoneSectorPoints As New List(Of PointF())
	Public ReadOnly Property CalculatedMarshallSectorPoints As New List(Of PointF())

	Public ReadOnly Property ListOfSectorLines As New List(Of LineDefinition)

	Public ReadOnly Property ListOfSectorLabelPoints As New List(Of PointF)
	Public ReadOnly Property ListOfMidSectorPoints As New List(Of PointF)

	Public ReadOnly Property ListOfMarshallSectorLines As New List(Of LineDefinition)

	Public ReadOnly Property ListOfMarshallSectorLabelPoints As New List(Of PointF)

	Public ReadOnly Property ListOfSlowZoneSectorLines As New List(Of LineDefinition)

	Public ReadOnly Property ListOfSlowZoneSectorLabelPoints As New List(Of PointF)

	Public ReadOnly Property AllCalculatedPoints As New List(Of PointF)

	Public ReadOnly Property ListOfCornerLabelTrackPoints As New List(Of PointF)

	Public ReadOnly Property ListOfMarshallSectorLabelTrackPoints As New List(Of PointF)

	Public ReadOnly Property ListOfSlowZoneSectorLabelTrackPoints As New List(Of PointF)

	Public ReadOnly Property ListOfSectorLabelTrackPoints As New List(Of PointF)

	Public ReadOnly Property ListOfCornerLabelPoints As New List(Of PointF)


	''' <summary>
	''' Empties only CalculatedSectorPoints and CalculatedPoints; every other list keeps its items
	''' and must be cleared separately before refilling.
	''' </summary>
	Public Sub Clear()
		CalculatedSectorPoints.Clear()
		CalculatedPoints.Clear()
	End Sub
End Class
