' Maps points between a screen rectangle (myMinX..myMaxX, myMinY..myMaxY) and a list-model
' rectangle (the myMinList/myMaxList bounds). The screen y axis is flipped, and the mapping also
' applies a scaling about myCenterX/myCenterY and a rotation given as a sine and cosine. Callers
' set the list bounds through the constructor or the properties, then call SetRotationAndScaling,
' and only then call InverseTransformPoint, which reads the stored scaling and rotation. The
' read-only size properties derive the track and list extents from the same bounds.
Partial Public Class AutoScaleTranslationTransform
  Private myMinX As Double
  Private myMaxX As Double
  Private myMinY As Double
  Private myMaxY As Double
  Private _myCenterX As Double
  Private _myCenterY As Double
  Private _myMinListX As Double
  Private _myMaxListX As Double
  Private _myMinListY As Double
  Private _myMaxListY As Double

  Public Property myCenterX() As Double
    Get
      Return _myCenterX
    End Get
    Set(value As Double)
      _myCenterX = value
    End Set
  End Property

  Public Property myCenterY() As Double
    Get
      Return _myCenterY
    End Get
    Set(value As Double)
      _myCenterY = value
    End Set
  End Property

  Public Property myMinListX As Double
    Get
      Return _myMinListX
    End Get
    Set(value As Double)
      _myMinListX = value
    End Set
  End Property

  Public Property myMaxListX As Double
    Get
      Return _myMaxListX
    End Get
    Set(value As Double)
      _myMaxListX = value
    End Set
  End Property

  Public Property myMinListY As Double
    Get
      Return _myMinListY
    End Get
    Set(value As Double)
      _myMinListY = value
    End Set
  End Property

  Public Property myMaxListY As Double
    Get
      Return _myMaxListY
    End Get
    Set(value As Double)
      _myMaxListY = value
    End Set
  End Property

  ''' <summary>
  ''' CInt rounds halves to even, so a width of 300.5 becomes 300.
  ''' </summary>
  Public ReadOnly Property TrackWidth As Integer
    Get
      Return CInt(myMaxX - myMinX)
    End Get
  End Property

  Public ReadOnly Property TrackHeight As Integer
    Get
      Return CInt(myMaxY - myMinY)
    End Get
  End Property

  Public ReadOnly Property MinDimension As Integer
    Get
      Return Math.Min(TrackWidth, TrackHeight)
    End Get
  End Property

  Public ReadOnly Property MaxDimension As Integer
    Get
      Return Math.Max(TrackWidth, TrackHeight)
    End Get
  End Property

  Private ReadOnly Property ListWidth As Double
    Get
      Return (myMaxListX - myMinListX)
    End Get
  End Property

  Private ReadOnly Property ListHeight As Double
    Get
      Return (myMaxListY - myMinListY)
    End Get
  End Property

  Private ReadOnly Property MaxListDimension As Double
    Get
      Return Math.Max(ListHeight, ListWidth)
    End Get
  End Property


  Private counter As Integer = 0

  ''' <summary>
  '''  returns the coordinates of the bottom left corner of the screen rect in the list model
  ''' </summary>
  Private Function GetSmallestMargin(sinTh As Double, cosTh As Double, xScaling As Double, yScaling As Double) As Double
    Dim x As Double = myMinListX
    Dim y As Double = myMaxListY
    TransformPoint(x, y, 0, 1, xScaling, yScaling)
    Return Math.Min(x, y)
  End Function

  Private Function GetRequiredMarginSize() As Double
    ' The margin grows with the larger track side but never falls below 35: a MaxDimension of 1200
    ' gives factor 2 and a margin of 140, while 200 gives 0.33, which is raised to 0.5, for a
    ' margin of 35.
    Dim factor As Double = Math.Max(0.5, MaxDimension / 600.0)
    Return 70 * factor
  End Function

  ''' <summary>
  '''  draws the track, i.e. initializes the screen rectangle corners myMinX, myMinY, myMaxX, myMaxY which are a 
  '''    margin-enlarged version of the list rectangle
  ''' </summary>
  Public Sub UpdateTransformation(width As Double, height As Double, sinTh As Double, cosTh As Double, xScaling As Double, yScaling As Double)
    UpdateTransformation(width, height, True, sinTh, cosTh, xScaling, yScaling)
  End Sub


  Public Sub SetRotationAndScaling(sinTh As Double, cosTh As Double, xScaling As Double, yScaling As Double)
    myXScaling = xScaling
    myYScaling = yScaling
    mySinTh = sinTh
    myCosTh = cosTh
  End Sub


  Private myXScaling As Double
  Private myYScaling As Double
  ''' <summary>
  ''' transforms a point from screen rect coordinates to list rect coordinates
  ''' </summary>
  Public Sub InverseTransformPoint(ByRef x As Double, ByRef y As Double)
    ' A zero-width or zero-height list rectangle leaves x and y unchanged; after the parameterless
    ' constructor every list bound is zero, so points pass through untouched until bounds are set.
    If myMaxListX <> myMinListX AndAlso myMaxListY <> myMinListY Then

      ' Undoes a scaling about the center: with scaling 2 and myCenterX 100, screen x 150 becomes
      ' (150 + 100) / 2 = 125, and 2·125 − 100 gives 150 back; a zero scaling skips this step.
      If myXScaling <> 0 Then
        x = (x - (1 - myXScaling) * myCenterX) / myXScaling
      End If
      If myYScaling <> 0 Then
        y = (y - (1 - myYScaling) * myCenterY) / myYScaling
      End If

      ' Measures y down from myMaxY, so the screen top myMinY lands on myMaxListY.
      Dim xNew As Double = (x - myMinX) / (myMaxX - myMinX) * (myMaxListX - myMinListX) + myMinListX
      Dim yNew As Double = (myMaxY - y) / (myMaxY - myMinY) * (myMaxListY - myMinListY) + myMinListY
      ' Until SetRotationAndScaling runs, the sine and cosine are both zero and every point comes
      ' out as (0, 0).
      x = xNew * myCosTh + yNew * mySinTh
      y = -xNew * mySinTh + yNew * myCosTh

    End If
  End Sub

  Private mySinTh As Double
  Private myCosTh As Double

  Public Sub New()

  End Sub

  Public Sub New(aMinListX As Double, aMaxListX As Double, aMinListY As Double, aMaxListY As Double)
    myMinListX = aMinListX
    myMaxListX = aMaxListX
    myMinListY = aMinListY
    myMaxListY = aMaxListY
  End Sub

End Class
