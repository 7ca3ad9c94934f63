' Places a virtual marker on the track map at the point on the lap reached by the time remaining
' at an average lap pace, and counts the whole laps left. CalculateFullTrackXandY must run first:
' it turns time into a lap distance, interpolates a map point from the ordered track points,
' transforms it, and stores both the dot's top-left corner and its centre. Draw paints a dot, with
' an optional ring and an optional lap count on it. DrawLapNumberTopLeft writes the lap count in
' the control's corner. Both draw methods skip drawing while the stored position is still 0,0.
Imports BrivoVik.Core.Definitions
Imports BeldeVel.Core.WinForms.Helpers

Public Class VirtualFinishTrackMapCar


#Region " Constants "
    ''' <summary>
    ''' Scaled by the map scale: the dot's diameter is twice this value and its top-left corner is
    ''' offset by this value from the track point.
    ''' </summary>
    Protected Const CAR_CIRCLE_RADIUS As Integer = 4
#End Region

#Region " Member Variables "

    Public Property AverageLapTime As Double
    Public Property CarName As String
    Public Property LapsRemaining As Integer

    ''' <summary>
    ''' The centre fields hold the transformed track point; myX and myY hold the top-left corner of
    ''' the dot derived from it.
    ''' </summary>
    Protected myCenterTextSquareX As Double
    Protected myCenterTextSquareY As Double
    Protected myX As Double
    Protected myY As Double
#End Region


#Region " Constructors "
    ''' <summary>
    ''' With AverageLapTime at 0, the calculation reports 0 laps and places the marker on the first
    ''' track point.
    ''' </summary>
    Public Sub New()
        Me.AverageLapTime = 0
        Me.CarName = "VC"
        Me.LapsRemaining = 0
    End Sub
#End Region

#Region " Public Methods "

    Public Sub CalculateFullTrackXandY(aTransform As AutoScaleTranslationTransform, trackLength As Double, timeRemaining As Double, aTrackDataList As List(Of Core.Definitions.DataContainers.TrackMapPoint), aTrackMapScaleValue As Double, aRangeForTangent As Integer)

        ' These stay at -100 when the track list is empty or the lap distance lies beyond the last
        ' point.
        Dim trackMapX As Integer = -100
        Dim trackMapY As Integer = -100

        Dim distanceInLap As Integer = 0
        If Me.AverageLapTime > 0 AndAlso timeRemaining > 0 Then
            ' Example: a 90 s average lap with 400 s left gives 400 mod 90 = 40 s, so the lap
            ' distance is 5000 x (1 - 40 / 90) = 2777.8, stored as 2778 on a 5000 m track. The lap
            ' count is floor(360 / 90) = 4. A whole number of laps left puts the marker on the
            ' line.
            Dim timeInLap = timeRemaining Mod Me.AverageLapTime
            distanceInLap = trackLength * (1 - timeInLap / AverageLapTime)

            Me.LapsRemaining = Math.Max(0, CInt(Math.Floor((timeRemaining - timeInLap) / Me.AverageLapTime)))
        Else
            Me.LapsRemaining = 0
        End If

        If distanceInLap <= 0 Then
            If aTrackDataList.Any Then
                trackMapX = aTrackDataList.Item(0).X
                trackMapY = aTrackDataList.Item(0).Y
            End If
        End If


        ' Takes the last point at or before the lap distance, which assumes the list is ordered by
        ' ascending Distance.
        Dim nextPoint = aTrackDataList.LastOrDefault(Function(x) x.Distance <= distanceInLap)
        If nextPoint IsNot Nothing Then
            Dim nextPointIndex = aTrackDataList.IndexOf(nextPoint)

            ' Because the chosen point's Distance is never above the lap distance, this is true
            ' only on an exact match. In that case the interpolation fraction is 1 and the result
            ' lands on that point.
            If aTrackDataList.Item(nextPointIndex).Distance - distanceInLap >= 0 Then
                If nextPointIndex > 0 Then
                    'X interpolation
                    trackMapX = aTrackDataList.Item(nextPointIndex - 1).X + (aTrackDataList.Item(nextPointIndex).X - aTrackDataList.Item(nextPointIndex - 1).X) * ((distanceInLap - aTrackDataList.Item(nextPointIndex - 1).Distance) / (aTrackDataList.Item(nextPointIndex).Distance - aTrackDataList.Item(nextPointIndex - 1).Distance))
                    'Y interpolation
                    trackMapY = aTrackDataList.Item(nextPointIndex - 1).Y + (aTrackDataList.Item(nextPointIndex).Y - aTrackDataList.Item(nextPointIndex - 1).Y) * ((distanceInLap - aTrackDataList.Item(nextPointIndex - 1).Distance) / (aTrackDataList.Item(nextPointIndex).Distance - aTrackDataList.Item(nextPointIndex - 1).Distance))
                End If
            Else
                ' Interpolates toward the following point. Example: points at 2700 and 2800 with a
                ' distance of 2778 give a fraction of 0.78. Past the last point no interpolation
                ' happens, and the defaults set above remain.
                If nextPointIndex < aTrackDataList.Count - 1 Then
                    'X interpolation
                    trackMapX = aTrackDataList.Item(nextPointIndex).X + (aTrackDataList.Item(nextPointIndex + 1).X - aTrackDataList.Item(nextPointIndex).X) * ((distanceInLap - aTrackDataList.Item(nextPointIndex).Distance) / (aTrackDataList.Item(nextPointIndex + 1).Distance - aTrackDataList.Item(nextPointIndex).Distance))
                    'Y interpolation
                    trackMapY = aTrackDataList.Item(nextPointIndex).Y + (aTrackDataList.Item(nextPointIndex + 1).Y - aTrackDataList.Item(nextPointIndex).Y) * ((distanceInLap - aTrackDataList.Item(nextPointIndex).Distance) / (aTrackDataList.Item(nextPointIndex + 1).Distance - aTrackDataList.Item(nextPointIndex).Distance))
                End If
            End If
        End If

        aTransform.TransformPoint(trackMapX, trackMapY)


        ' Example: at scale 1.5 the offset is 6 px, which centres the 12 px dot that Draw paints
        ' on the track point.
        myX = trackMapX - CAR_CIRCLE_RADIUS * aTrackMapScaleValue
        myY = trackMapY - CAR_CIRCLE_RADIUS * aTrackMapScaleValue
        myCenterTextSquareX = trackMapX
        myCenterTextSquareY = trackMapY
    End Sub

    Public Sub Draw(ByVal aGraphics As System.Drawing.Graphics,
                                carColour As Color,
                                borderColour As Color,
                                ByVal aIsBlackBackground As Boolean,
                                aTrackMapScaleValue As Double,
                                Optional showLapNumberOnDot As Boolean = False)
        Dim carDiameter As Single = CAR_CIRCLE_RADIUS * 2 * aTrackMapScaleValue
        ' 0,0 marks a position that has not been calculated yet; a point that really transforms to
        ' 0,0 is also skipped.
        If myX = 0.0 AndAlso myY = 0.0 Then
            Exit Sub
        End If
        Dim cx As Single = myX
        Dim cy As Single = myY

        ' The ring diameter is 2 x gap + dot diameter, which is four radii. At scale 1 that is an
        ' 8 px dot inside a 16 px ring. A border colour of Color.Empty skips the ring.
        Dim borderGap As Single = CAR_CIRCLE_RADIUS * aTrackMapScaleValue
        If borderColour <> Color.Empty Then
            Dim borderDiameter As Single = 2 * borderGap + carDiameter
            Using AntiBorderBrush = New SolidBrush(borderColour)
                aGraphics.FillEllipse(AntiBorderBrush, cx - borderGap, cy - borderGap, borderDiameter, borderDiameter)
            End Using
        End If

        Using fillBrush = New SolidBrush(carColour)
            aGraphics.FillEllipse(fillBrush, cx, cy, carDiameter, carDiameter)
        End Using

        If showLapNumberOnDot Then
            Dim textBrush = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetBrushForTextColor(carColour)
            Dim fontSize As Single = 10 * aTrackMapScaleValue
            ' The font shrinks for longer numbers: at scale 1, it is 10 for 0-9 laps, 8 for 10-99
            ' and 6 for 100 or more.
            If Me.LapsRemaining >= 100 Then
                fontSize *= 0.6F
            ElseIf Me.LapsRemaining >= 10 Then
                fontSize *= 0.8F
            End If

            Using stringFormatCenter As New StringFormat
            stringFormatCenter.Alignment = StringAlignment.Center
            stringFormatCenter.LineAlignment = StringAlignment.Center
            Dim borderTextFont As Font = DrawingFunctions.GetSharedFont(CInt(fontSize), FontStyle.Bold)
            aGraphics.DrawString(Me.LapsRemaining.ToString, borderTextFont, textBrush, New PointF(myCenterTextSquareX, myCenterTextSquareY), stringFormatCenter)
            End Using

        End If

    End Sub

    ''' <summary>
    ''' Writes the lap count in 15 pt bold, 10 px from the top-left corner: white on a black
    ''' background, otherwise black.
    ''' </summary>
    Public Sub DrawLapNumberTopLeft(ByVal aGraphics As System.Drawing.Graphics, controlWidth As Integer, controlHeight As Integer, aIsBlackBackground As Boolean)
        If myX = 0.0 AndAlso myY = 0.0 Then
            Exit Sub
        End If

        Dim borderTextFont As Font = DrawingFunctions.GetSharedFont(15, FontStyle.Bold)

        Dim borderTextBrush As Brush
        If aIsBlackBackground Then
            borderTextBrush = Brushes.White
        Else
            borderTextBrush = Brushes.Black
        End If


        Dim borderMargin = 10
        Dim lapText As String = Me.LapsRemaining.ToString
        aGraphics.DrawString(lapText, borderTextFont, borderTextBrush, New PointF(borderMargin, borderMargin))

    End Sub

#End Region

#Region " Public Properties "


    ''' <summary>
    ''' Returns the dot's top-left corner, not the track point itself.
    ''' </summary>
    Public ReadOnly Property X As Double
        Get
            Return myX
        End Get
    End Property
    Public ReadOnly Property Y As Double
        Get
            Return myY
        End Get
    End Property
#End Region
End Class
