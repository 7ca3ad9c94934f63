' Basic class for calculating points on the circle track
' Assume x = 0, y = 0 is the top left corner for coordinate refs

Public Class BasicCircleTrackMapPointCalculator

    ' Provided bounds
    Private centerX As Double
    Private centerY As Double
    Private circleRadius As Double

    ''' <summary>
    ''' Must run before either CalculatePoint overload, because until then center and radius are
    ''' zero and every point is computed around the origin.
    ''' </summary>
    Public Sub UpdateValues(aCenterX As Double, aCenterY As Double, aCircleRadius As Double)
        centerX = aCenterX
        centerY = aCenterY
        circleRadius = aCircleRadius
    End Sub

    ' This is the function used by the original renderer and follow car functions
    Public Sub CalculatePoint(ByRef innerX As Double, ByRef innerY As Double, ByRef outerX As Double, ByRef outerY As Double, ByRef topLeftTextSquareX As Double, ByRef topLeftTextSquareY As Double, currentSectorAngleLength As Double, currentSectorAngleOffset As Double, currentSectorAngle As Double, inPits As Boolean)
        ' Cars in the pits are placed on an inner ring at 65% of the track radius, with the inner
        ' and outer marker ends 12 px either side of that ring. For example, a radius of 200 gives
        ' a ring at 130 and ends at 118 and 142.
        If inPits Then
            ' The angle used is offset minus length plus sector angle. With sin for x and minus
            ' cos for y, angle 0 points straight up from the center, and larger angles turn
            ' clockwise on screen because y grows downward. For example, pi/2 gives (centerX + r,
            ' centerY).
            innerX = centerX + ((circleRadius * 0.65) - 12) * Math.Sin(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
            innerY = centerY - ((circleRadius * 0.65) - 12) * Math.Cos(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
            outerX = centerX + ((circleRadius * 0.65) + 12) * Math.Sin(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
            outerY = centerY - ((circleRadius * 0.65) + 12) * Math.Cos(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
            ' top left of square to draw car number and distance
            topLeftTextSquareX = centerX + ((circleRadius * 0.65) - 15) * Math.Sin(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
            ' The pit text anchor uses the ring radius minus 15 for X but the ring radius plus 15
            ' for Y.
            topLeftTextSquareY = centerY - ((circleRadius * 0.65) + 15) * Math.Cos(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
        Else
            ' On track, the marker runs from 12 px inside the track circle to 12 px outside it
            ' along the same angle.
            innerX = centerX + (circleRadius - 12) * Math.Sin(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
            innerY = centerY - (circleRadius - 12) * Math.Cos(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
            outerX = centerX + (circleRadius + 12) * Math.Sin(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
            outerY = centerY - (circleRadius + 12) * Math.Cos(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
            ' top left of square to draw car number and distance
            topLeftTextSquareX = centerX + (circleRadius + 20) * Math.Sin(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
            ' Together with the X line above, this places the text anchor 20 px outside the track
            ' circle at the car's angle.
            topLeftTextSquareY = centerY - (circleRadius + 20) * Math.Cos(currentSectorAngleOffset - currentSectorAngleLength + currentSectorAngle)
        End If
    End Sub


    ''' <summary>
    ''' This overload adds travel direction and text size, so the label box is placed around an
    ''' anchor point instead of starting at it.
    ''' </summary>
    Public Sub CalculatePoint(ByRef innerX As Double, ByRef innerY As Double, ByRef outerX As Double, ByRef outerY As Double, ByRef topLeftTextSquareX As Double, ByRef topLeftTextSquareY As Double, currentSectorAngleLength As Double, currentSectorAngleOffset As Double, currentSectorAngle As Double, inPits As Boolean, isClockwise As Boolean, textWidth As Double, textHeight As Double)

        Dim preparedCurrentSectorAngle As Double
        Dim preparedCurrentSectorAngleOffset As Double
        Dim preparedCurrentSectorAngleLength As Double

        ' Clockwise passes all three angles through unchanged. Otherwise each is negated, which
        ' flips the sign of sin and leaves cos unchanged. That mirrors every point across the
        ' vertical line through the center, so pi/2 lands at centerX - r instead of centerX + r.
        If isClockwise Then
            preparedCurrentSectorAngle = currentSectorAngle
            preparedCurrentSectorAngleOffset = currentSectorAngleOffset
            preparedCurrentSectorAngleLength = currentSectorAngleLength
        Else
            preparedCurrentSectorAngle = -currentSectorAngle
            preparedCurrentSectorAngleOffset = -currentSectorAngleOffset
            preparedCurrentSectorAngleLength = -currentSectorAngleLength
        End If

        ' The pit branch matches the first overload except for the mirroring, and it ignores
        ' textWidth and textHeight.
        If inPits Then
            innerX = centerX + ((circleRadius * 0.65) - 12) * Math.Sin(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle)
            innerY = centerY - ((circleRadius * 0.65) - 12) * Math.Cos(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle)
            outerX = centerX + ((circleRadius * 0.65) + 12) * Math.Sin(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle)
            outerY = centerY - ((circleRadius * 0.65) + 12) * Math.Cos(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle)
            ' top left of square to draw car number and distance
            topLeftTextSquareX = centerX + ((circleRadius * 0.65) - 15) * Math.Sin(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle)
            topLeftTextSquareY = centerY - ((circleRadius * 0.65) + 15) * Math.Cos(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle)
        Else
            innerX = centerX + (circleRadius - 12) * Math.Sin(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle)
            innerY = centerY - (circleRadius - 12) * Math.Cos(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle)
            outerX = centerX + (circleRadius + 12) * Math.Sin(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle)
            outerY = centerY - (circleRadius + 12) * Math.Cos(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle)

            ' Calculate the coordinates of the center of the text square
            Dim centerXText As Integer = CInt(centerX + (circleRadius + 30) * Math.Sin(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle))
            ' Both anchor coordinates lie 30 px outside the track circle and are rounded to whole
            ' pixels by CInt before the box offset is subtracted.
            Dim centerYText As Integer = CInt(centerY - (circleRadius + 30) * Math.Cos(preparedCurrentSectorAngleOffset - preparedCurrentSectorAngleLength + preparedCurrentSectorAngle))

            ' Calculate the coordinates of the top-left corner of the text square
            topLeftTextSquareX = centerXText - (textWidth / 2)
            ' The box is centred horizontally on the anchor and raised by 0.8 of its height. For
            ' example, an anchor at (300,100) with 40x20 text gives a top-left corner of (280,84).
            topLeftTextSquareY = centerYText - (textHeight / 1.25)

        End If
    End Sub


End Class
