Partial Public Class AutoScaleTranslationTransform

  ''' <summary>
  '''  transforms a point from list rect coordinates to screen rect coordinates, with the rotation and
  '''  scaling last stored by UpdateTransformation or SetRotationAndScaling
  ''' </summary>
  Public Sub TransformPoint(ByRef x As Double, ByRef y As Double)
    TransformPoint(x, y, mySinTh, myCosTh, myXScaling, myYScaling)
  End Sub

  ''' <summary>
  '''  transforms a point from list rect coordinates to screen rect coordinates: the reverse of
  '''  InverseTransformPoint. The point is rotated by theta, the list rect is mapped onto the screen
  '''  rect with Y flipped (list Y grows upward, screen Y downward), then the point is scaled about the
  '''  centre. Zero scaling skips the scaling step.
  ''' </summary>
  Public Sub TransformPoint(ByRef x As Double, ByRef y As Double, sinTh As Double, cosTh As Double, xScaling As Double, yScaling As Double)
    ' When the list rect has zero width or height, the point is returned unchanged.
    If myMaxListX <> myMinListX AndAlso myMaxListY <> myMinListY Then
      Dim xRotated As Double = x * cosTh - y * sinTh
      Dim yRotated As Double = x * sinTh + y * cosTh

      x = (xRotated - myMinListX) / (myMaxListX - myMinListX) * (myMaxX - myMinX) + myMinX
      y = myMaxY - (yRotated - myMinListY) / (myMaxListY - myMinListY) * (myMaxY - myMinY)

      If xScaling <> 0 Then
        x = xScaling * x + (1 - xScaling) * myCenterX
      End If
      If yScaling <> 0 Then
        y = yScaling * y + (1 - yScaling) * myCenterY
      End If
    End If
  End Sub

  ''' <summary>
  '''  fits the list rect, keeping its aspect ratio, centred into a width x height screen with the
  '''  margin GetRequiredMarginSize gives. The margin follows the size of the fitted track, so a
  '''  first pass fits once more with the margin of the track it has just fitted.
  ''' </summary>
  Public Sub UpdateTransformation(width As Double, height As Double, firstPass As Boolean, sinTh As Double, cosTh As Double, xScaling As Double, yScaling As Double)
    SetRotationAndScaling(sinTh, cosTh, xScaling, yScaling)
    myCenterX = width / 2
    myCenterY = height / 2

    ' With an empty list rect there is nothing to fit and the screen rect stays as it was.
    If ListWidth <= 0 OrElse ListHeight <= 0 Then Exit Sub

    Dim margin As Double = GetRequiredMarginSize()
    Dim factor As Double = Math.Min((width - 2 * margin) / ListWidth, (height - 2 * margin) / ListHeight)
    If factor <= 0 Then
      ' A control smaller than twice the margin still shows the track, without a margin.
      factor = Math.Min(width / ListWidth, height / ListHeight)
    End If

    myMinX = myCenterX - ListWidth * factor / 2
    myMaxX = myCenterX + ListWidth * factor / 2
    myMinY = myCenterY - ListHeight * factor / 2
    myMaxY = myCenterY + ListHeight * factor / 2

    If firstPass Then
      UpdateTransformation(width, height, False, sinTh, cosTh, xScaling, yScaling)
    End If
  End Sub

End Class
