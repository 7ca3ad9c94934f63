' Turns a distance-based track map definition into drawing geometry. TrackMapDefinitionContainer
' wraps the definition's main points, sectors and corners into a closed contour and builds one
' TrackMapContourContainer for it and one for each additional contour. Each contour container maps
' every sector and corner distance onto an index in the contour's point list, and onto a
' coordinate interpolated between points, through the shared helpers GetIndexForDistance and
' GetEstimatedLatLongForDistance. The definition container also keeps the bounding box of the main
' contour's points under a rotation angle. The processed sector and corner classes copy their
' definition's fields and hold these computed values.
Imports System.Drawing.Drawing2D

''' <summary>
''' Holds one contour plus its sectors and corners resolved to point indices and coordinates; all of
''' it is computed once in the constructor.
''' </summary>
Public Class TrackMapContourContainer
    Private _ContourDefinition As Definitions.DataContainers.ContourDefinition
    Public ReadOnly Property ContourDefinition As Definitions.DataContainers.ContourDefinition
        Get
            Return _ContourDefinition
        End Get
    End Property

    Public Property SectorsPP As System.Collections.Generic.List(Of ProcessedTrackMapSector) = New System.Collections.Generic.List(Of ProcessedTrackMapSector)
    Public Property SlowZoneSectorsPP As System.Collections.Generic.List(Of ProcessedTrackMapSector) = New System.Collections.Generic.List(Of ProcessedTrackMapSector)
    Public Property MarshallSectorsPP As System.Collections.Generic.List(Of ProcessedTrackMapSector) = New System.Collections.Generic.List(Of ProcessedTrackMapSector)
    Public Property CornersPP As System.Collections.Generic.List(Of ProcessedTrackMapCorner) = New System.Collections.Generic.List(Of ProcessedTrackMapCorner)

    ''' <summary>
    ''' Each list is walked in definition order, so the processed lists keep that order. Only main
    ''' sectors get a MidpointCoordinate, while slow-zone and marshall sectors leave it at its
    ''' default.
    ''' </summary>
    Public Sub New(aContourDefinition As Definitions.DataContainers.ContourDefinition)
        Me._ContourDefinition = aContourDefinition

        For Each tmsi In Me.ContourDefinition.Sectors
            Dim processedSector As New ProcessedTrackMapSector(tmsi)
            processedSector.StartIndex = TrackMapDefinitionContainer.GetIndexForDistance(tmsi.StartDistance, Me.ContourDefinition.Points)
            processedSector.LabelIndex = TrackMapDefinitionContainer.GetIndexForDistance(tmsi.LabelDistance, Me.ContourDefinition.Points)
            processedSector.LabelCoordinate = TrackMapDefinitionContainer.GetEstimatedLatLongForDistance(tmsi.LabelDistance, Me.ContourDefinition.Points)
            ' The end index is found from StartDistance plus Length; for example, a sector
            ' starting at 1200 with length 350 ends at the point nearest 1550.
            processedSector.EndIndex = TrackMapDefinitionContainer.GetIndexForDistance(tmsi.StartDistance + tmsi.Length, Me.ContourDefinition.Points)
            ' The midpoint is half a sector length past its start, e.g. 1200 + 350 / 2 = 1375.
            processedSector.MidpointCoordinate = TrackMapDefinitionContainer.GetEstimatedLatLongForDistance(tmsi.StartDistance + tmsi.Length / 2.0, Me.ContourDefinition.Points)

            Me.SectorsPP.Add(processedSector)
        Next

        For Each tmsi In Me.ContourDefinition.SlowZoneSectors
            Dim processedSector As New ProcessedTrackMapSector(tmsi)
            processedSector.StartIndex = TrackMapDefinitionContainer.GetIndexForDistance(tmsi.StartDistance, Me.ContourDefinition.Points)
            processedSector.LabelIndex = TrackMapDefinitionContainer.GetIndexForDistance(tmsi.LabelDistance, Me.ContourDefinition.Points)
            processedSector.LabelCoordinate = TrackMapDefinitionContainer.GetEstimatedLatLongForDistance(tmsi.LabelDistance, Me.ContourDefinition.Points)
            processedSector.EndIndex = TrackMapDefinitionContainer.GetIndexForDistance(tmsi.StartDistance + tmsi.Length, Me.ContourDefinition.Points)
            Me.SlowZoneSectorsPP.Add(processedSector)
        Next

        For Each tmsi In Me.ContourDefinition.MarshallSectors
            Dim processedSector As New ProcessedTrackMapSector(tmsi)
            processedSector.StartIndex = TrackMapDefinitionContainer.GetIndexForDistance(tmsi.StartDistance, Me.ContourDefinition.Points)
            processedSector.LabelIndex = TrackMapDefinitionContainer.GetIndexForDistance(tmsi.LabelDistance, Me.ContourDefinition.Points)
            processedSector.LabelCoordinate = TrackMapDefinitionContainer.GetEstimatedLatLongForDistance(tmsi.LabelDistance, Me.ContourDefinition.Points)
            processedSector.EndIndex = TrackMapDefinitionContainer.GetIndexForDistance(tmsi.StartDistance + tmsi.Length, Me.ContourDefinition.Points)
            Me.MarshallSectorsPP.Add(processedSector)
        Next

        For Each tmsi In Me.ContourDefinition.Corners
            Dim processedCorner As New ProcessedTrackMapCorner(tmsi)
            ' Reads Distance from the processed corner, which its constructor has already copied
            ' from the definition corner.
            processedCorner.PositionIndex = TrackMapDefinitionContainer.GetIndexForDistance(processedCorner.Distance, Me.ContourDefinition.Points)
            processedCorner.ActualCoordinate = TrackMapDefinitionContainer.GetEstimatedLatLongForDistance(processedCorner.Distance, Me.ContourDefinition.Points)
            Me.CornersPP.Add(processedCorner)
        Next

    End Sub
End Class


''' <summary>
''' Builds contour containers from a track map definition and tracks the main contour's rotated
''' bounding box.
''' </summary>
Public Class TrackMapDefinitionContainer

    ''' <summary>
    ''' The bounds start inverted, largest negative maximum and largest positive minimum, so the
    ''' first point processed sets both ends of each range.
    ''' </summary>
    Private myMaxX As System.Double = Double.MinValue
    Private myMinX As System.Double = Double.MaxValue
    Private myMaxY As System.Double = Double.MinValue
    Private myMinY As System.Double = Double.MaxValue

    Public ReadOnly Property MaxX As System.Double
        Get
            Return myMaxX
        End Get
    End Property

    Public ReadOnly Property MinX As System.Double
        Get
            Return myMinX
        End Get
    End Property

    Public ReadOnly Property MaxY As System.Double
        Get
            Return myMaxY
        End Get
    End Property

    Public ReadOnly Property MinY As System.Double
        Get
            Return myMinY
        End Get
    End Property

    Private _Version As Integer
    Public ReadOnly Property Version As Integer
        Get
            Return _Version
        End Get
    End Property
    Private _SplineTension As Single
    Public ReadOnly Property SplineTension As Single
        Get
            Return _SplineTension
        End Get
    End Property
    Private _RangeForTangent As Integer
    Public ReadOnly Property RangeForTangent As Integer
        Get
            Return _RangeForTangent
        End Get
    End Property

    Private _MainTrackContourContainer As TrackMapContourContainer
    Public ReadOnly Property MainTrackContourContainer As TrackMapContourContainer
        Get
            Return _MainTrackContourContainer
        End Get
    End Property


    Private _AdditionalTrackContourContainers As System.Collections.Generic.List(Of TrackMapContourContainer) = New System.Collections.Generic.List(Of TrackMapContourContainer)
    Public ReadOnly Property AdditionalTrackContourContainers As System.Collections.Generic.List(Of TrackMapContourContainer)
        Get
            Return _AdditionalTrackContourContainers
        End Get
    End Property

    Public Sub New(aDefinition As Definitions.DataContainers.TrackMapDefinition)
        ' The contours are built from the value returned by Clone, while Version, SplineTension
        ' and RangeForTangent are read from aDefinition itself.
        Dim processingDefinition = CType(aDefinition.Clone, Definitions.DataContainers.TrackMapDefinition)

        ' The main contour is always marked closed; additional contours are used exactly as the
        ' definition holds them.
        Dim MainContour As New Definitions.DataContainers.ContourDefinition With
            {
            .Points = processingDefinition.Points,
            .Sectors = processingDefinition.Sectors,
            .SlowZoneSectors = processingDefinition.SlowZoneSectors,
            .MarshallSectors = processingDefinition.MarshallSectors,
            .Corners = processingDefinition.Corners,
            .IsClosed = True
            }

        _MainTrackContourContainer = New TrackMapContourContainer(MainContour)

        For Each kvp In processingDefinition.AdditionalContours
            Me.AdditionalTrackContourContainers.Add(New TrackMapContourContainer(kvp.Value))
        Next

        Me._Version = aDefinition.Version
        Me._SplineTension = aDefinition.SplineTension
        Me._RangeForTangent = aDefinition.RangeForTangent
        ' Must run after the main container is assigned, since it reads that container's points;
        ' angle 0 gives the unrotated bounds.
        CalculateMinAndMax(0)

    End Sub

    ''' <summary>
    ''' Recomputes the bounds for a new rotation angle in radians, as Math.Sin and Math.Cos expect.
    ''' </summary>
    Public Sub UpdateMinMax(aRotationAngle As System.Double)
        CalculateMinAndMax(aRotationAngle)
    End Sub

    Private Sub CalculateMinAndMax(aRotationAngle As Double)

        ' With no point list, the previous bounds stay untouched. Otherwise they are reset first,
        ' so extremes from an earlier angle cannot persist, and an empty list leaves the sentinel
        ' values in place.
        If Me.MainTrackContourContainer.ContourDefinition.Points Is Nothing = False Then
            myMaxX = Double.MinValue
            myMinX = Double.MaxValue
            myMaxY = Double.MinValue
            myMinY = Double.MaxValue
            Dim lSinusAngle As System.Double = Math.Sin(aRotationAngle)
            Dim lCosinusAngle As System.Double = Math.Cos(aRotationAngle)
            For Each mTMP As Definitions.DataContainers.TrackMapPoint In Me.MainTrackContourContainer.ContourDefinition.Points
                ' Standard rotation about the origin: for example, point (1, 0) at angle pi/2 maps
                ' to (0, 1).
                Dim lX As Double = mTMP.X * lCosinusAngle - mTMP.Y * lSinusAngle
                Dim lY As Double = mTMP.X * lSinusAngle + mTMP.Y * lCosinusAngle
                If lX > myMaxX Then myMaxX = lX
                If lX < myMinX Then myMinX = lX
                If lY > myMaxY Then myMaxY = lY
                If lY < myMinY Then myMinY = lY
            Next
        End If

    End Sub

    ''' <summary>
    ''' Linear scan that relies on points being ordered by increasing Distance. It returns the first
    ''' exact match, or the point just before the difference starts to grow; a distance past the
    ''' last point returns Count - 1, which is -1 for an empty list.
    ''' </summary>
    Public Shared Function GetIndexForDistance(aDistance As Double, points As System.Collections.Generic.List(Of Definitions.DataContainers.TrackMapPoint)) As Integer
        If aDistance = 0 Then Return 0
        Dim lDiffOld As System.Double = Double.MaxValue
        Dim lDiff As System.Double
        Dim lCounterIdx As Integer = 0
        For Each lTMP As Definitions.DataContainers.TrackMapPoint In points
            lDiff = Math.Abs(aDistance - lTMP.Distance)
            ' The running minimum includes the current point, so the check below only fires once a
            ' point is strictly farther than the best one seen. On a tie the later point wins: for
            ' distances 0, 10, 20, 30 and target 15, index 2 is returned.
            lDiffOld = Math.Min(lDiffOld, lDiff)
            If lDiff = 0 Then Return lCounterIdx
            ' Example: for distances 0, 10, 20 and 30 with target 14, the differences are 14, 4
            ' and then 6, which exceeds 4, so index 1 is returned.
            If lDiff > lDiffOld Then Return lCounterIdx - 1
            lCounterIdx += 1
        Next
        Return points.Count - 1
    End Function
    ''' <summary>
    ''' Returns X and Y from the point list, interpolated linearly when the nearest point lies more
    ''' than 0.5 distance units from the target; otherwise it snaps to that point. The doubles are
    ''' narrowed to Single by PointF.
    ''' </summary>
    Public Shared Function GetEstimatedLatLongForDistance(aDistance As Double, points As System.Collections.Generic.List(Of Definitions.DataContainers.TrackMapPoint)) As System.Drawing.PointF
        Dim lIndex As Integer = GetIndexForDistance(aDistance, points)
        ' The nearest point lies beyond the target, so the target is interpolated between that
        ' point and the previous one; the lIndex > 0 check keeps the first point from reaching
        ' back.
        If points(lIndex).Distance - aDistance > 0.5 AndAlso lIndex > 0 Then
            Dim lX As Double = points(lIndex - 1).X + (points(lIndex).X - points(lIndex - 1).X) * ((aDistance - points(lIndex - 1).Distance) / (points(lIndex).Distance - points(lIndex - 1).Distance))
            Dim lY As Double = points(lIndex - 1).Y + (points(lIndex).Y - points(lIndex - 1).Y) * ((aDistance - points(lIndex - 1).Distance) / (points(lIndex).Distance - points(lIndex - 1).Distance))
            Return New Drawing.PointF(lX, lY)
        ElseIf points(lIndex).Distance - aDistance < -0.5 AndAlso lIndex < points.Count - 1 Then
            Dim lX As Double = points(lIndex).X + (points(lIndex + 1).X - points(lIndex).X) * ((aDistance - points(lIndex).Distance) / (points(lIndex + 1).Distance - points(lIndex).Distance))
            Dim lY As Double = points(lIndex).Y + (points(lIndex + 1).Y - points(lIndex).Y) * ((aDistance - points(lIndex).Distance) / (points(lIndex + 1).Distance - points(lIndex).Distance))
            Return New Drawing.PointF(lX, lY)
        Else
            Return New Drawing.PointF(points(lIndex).X, points(lIndex).Y)
        End If
    End Function


End Class

''' <summary>
''' A track map sector plus the point indices and coordinates that TrackMapContourContainer computes
''' for it.
''' </summary>
Public Class ProcessedTrackMapSector
    Inherits Core.Definitions.DataContainers.TrackMapSector

    Private _StartIndex As System.Int32
    Public Property StartIndex As Integer
        Get
            Return _StartIndex
        End Get
        Set(aValue As Integer)
            _StartIndex = aValue
        End Set
    End Property
    Private _EndIndex As System.Int32
    Public Property EndIndex As Integer
        Get
            Return _EndIndex
        End Get
        Set(aValue As Integer)
            _EndIndex = aValue
        End Set
    End Property
    Private _LabelIndex As System.Int32
    Public Property LabelIndex As Integer
        Get
            Return _LabelIndex
        End Get
        Set(aValue As Integer)
            _LabelIndex = aValue
        End Set
    End Property

    Private _LabelCoordinate As System.Drawing.PointF
    Public Property LabelCoordinate As System.Drawing.PointF
        Get
            Return _LabelCoordinate
        End Get
        Set(aValue As System.Drawing.PointF)
            _LabelCoordinate = aValue
        End Set
    End Property

    Private _MidpointCoordinate As System.Drawing.PointF
    Public Property MidpointCoordinate As System.Drawing.PointF
        Get
            Return _MidpointCoordinate
        End Get
        Set(aValue As System.Drawing.PointF)
            _MidpointCoordinate = aValue
        End Set
    End Property

    ''' <summary>
    ''' Copies the definition's fields; the index and coordinate properties stay at their defaults
    ''' until the contour container sets them.
    ''' </summary>
    Public Sub New(aTrackMapSector As Definitions.DataContainers.TrackMapSector)
        Me.Index = aTrackMapSector.Index
        Me.Name = aTrackMapSector.Name
        Me.AliasNames = aTrackMapSector.AliasNames
        Me.StartDistance = aTrackMapSector.StartDistance
        Me.Length = aTrackMapSector.Length
        Me.LabelDistance = aTrackMapSector.LabelDistance
        Me.LabelOrientation = aTrackMapSector.LabelOrientation
        Me.Colour = aTrackMapSector.Colour
        Me.ExpectedTime = aTrackMapSector.ExpectedTime
        Me.StartTimelineName = aTrackMapSector.StartTimelineName
    End Sub
End Class

''' <summary>
''' A track map corner plus its point index and interpolated coordinate, which
''' TrackMapContourContainer fills in.
''' </summary>
Public Class ProcessedTrackMapCorner
    Inherits Core.Definitions.DataContainers.TrackMapCorner
    Private _PositionIndex As System.Int32
    Public Property PositionIndex As Integer
        Get
            Return _PositionIndex
        End Get
        Set(aValue As Integer)
            _PositionIndex = aValue
        End Set
    End Property

    Private _ActualCoordinate As System.Drawing.PointF
    Public Property ActualCoordinate As System.Drawing.PointF
        Get
            Return _ActualCoordinate
        End Get
        Set(aValue As System.Drawing.PointF)
            _ActualCoordinate = aValue
        End Set
    End Property

    ''' <summary>
    ''' Only these four fields are copied; PositionIndex and ActualCoordinate are set afterwards by
    ''' the contour container.
    ''' </summary>
    Public Sub New(aTrackMapCorner As Definitions.DataContainers.TrackMapCorner)
        Me.Name = aTrackMapCorner.Name
        Me.Distance = aTrackMapCorner.Distance
        Me.LabelDistance = aTrackMapCorner.LabelDistance
        Me.LabelOrientation = aTrackMapCorner.LabelOrientation
    End Sub
End Class


''' <summary>
''' Plain holder for a longitude and latitude pair.
''' </summary>
Public Class GPSCoordinate
    Private _Longitude As Double

    Public Property Longitude As System.Double
        Get
            Return _Longitude
        End Get
        Set(aValue As System.Double)
            _Longitude = aValue
        End Set
    End Property
    Private _Latitude As Double
    Public Property Latitude As System.Double
        Get
            Return _Latitude
        End Get
        Set(aValue As System.Double)
            _Latitude = aValue
        End Set
    End Property

End Class

''' <summary>
''' Immutable sector description; the exposed values are fixed by the constructor and have read-only
''' properties.
''' </summary>
Public Class TrackMapSectorInfo

    Private mySectorIndex As Integer
    Private mySectorName As String
    Private mySectorLength As Double
    Private mySectorStartDistance As Double
    Private mySectorStartIndex As Integer
    Private mySectorEndIndex As Integer
    Private mySectorDataLength As Integer
    Private myStartIndex As Integer
    Private myEndIndex As Integer
    Private myTextX As Double
    Private myTextY As Double


    Public ReadOnly Property SectorIndex As Integer
        Get
            Return mySectorIndex
        End Get
    End Property

    Public ReadOnly Property SectorName As String
        Get
            Return mySectorName
        End Get
    End Property

    Public ReadOnly Property SectorLength As Double
        Get
            Return mySectorLength
        End Get
    End Property

    Public ReadOnly Property SectorStartDistance As Double
        Get
            Return mySectorStartDistance
        End Get
    End Property

    Public ReadOnly Property SectorStartIndex As Integer
        Get
            Return mySectorStartIndex
        End Get
    End Property

    Public ReadOnly Property SectorEndIndex As Integer
        Get
            Return mySectorEndIndex
        End Get
    End Property

    Public Sub New(aSectorName As String, aSectorIndex As Integer, aSectorLength As Double, aSectorStartDistance As Double, aSectorStartIndex As Integer, aSectorEndIndex As Integer)
        mySectorIndex = aSectorIndex
        mySectorName = aSectorName
        mySectorLength = aSectorLength
        mySectorStartDistance = aSectorStartDistance
        mySectorStartIndex = aSectorStartIndex
        mySectorEndIndex = aSectorEndIndex
    End Sub

    Public Sub Draw(ByVal myGraphics As System.Drawing.Graphics, ByVal myPen As System.Drawing.Pen)
    End Sub


End Class
