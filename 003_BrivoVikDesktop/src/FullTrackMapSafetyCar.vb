' Draws the safety car on the full track map as an octagon badge with its ID text, and only while
' IsDeployed is true. The position fields it reads (myX, myY, the arrow end points and the text
' centre) are inherited from FullTrackMapCar2 and must already hold current values when Draw runs.
' The badge is a full-size octagon in the ring colour with an inner octagon at 90% size on top of
' it. The ring colour follows the background and the fill follows whether the passed colour is
' yellow. After the badge, an optional highlight arrow is drawn, and then the ID text centred on
' the text point.
Imports System.Drawing.Drawing2D
Imports BrivoVik.Core.Definitions
Imports BeldeVel.Core.WinForms.Helpers

''' <summary>
''' Inherits its position state and highlight settings from FullTrackMapCar2.
''' </summary>
Public Class FullTrackMapSafetyCar
    Inherits FullTrackMapCar2
    ''' <summary>
    ''' Whether the safety car is deployed on track
    ''' </summary>
    Public Property IsDeployed As Boolean

    Public Sub New(aSafetyCarID As String)

        ' Passes the ID for both of the base constructor's first two arguments and yellow as the
        ' colour.
        MyBase.New(aSafetyCarID, aSafetyCarID, Color.Yellow, String.Empty, String.Empty)
        ' The car starts hidden, so Draw returns immediately until something sets IsDeployed.
        Me.IsDeployed = False

    End Sub

    ''' <summary>
    ''' aColour is only compared with yellow. Black background: white ring, with a yellow fill if
    ''' the colour is yellow or a black fill otherwise. Other backgrounds: black ring, with a yellow
    ''' or white fill.
    ''' </summary>
    Public Overrides Sub Draw _
    (
         ByVal aGraphics As System.Drawing.Graphics,
         ByVal aColour As Color,
         ByVal borderColour As Color,
         ByVal categoryColour As Color,
         aIsBlackBackground As Boolean,
         ByVal anIsHighlighted As Boolean,
         ByVal isGhost As Boolean,
         ByVal aTrackMapScaleValue As Double,
         ByVal highlightLeaders As Boolean
    )
        If Not Me.IsDeployed Then Exit Sub


        Dim scaleFactor As Double = 1

        ' Example: a map scale of 1.5 gives a 42 px badge.
        Dim carDiameter As Single = 28 * scaleFactor * aTrackMapScaleValue
        Dim textColour As Color
        Dim borderPath As PointF()
        Dim fillPath As PointF()
        If aIsBlackBackground Then
            If aColour = Color.Yellow Then
                'fill yellow, border in white
                Using fillBrush = New SolidBrush(Color.White)
                    borderPath = DrawingFunctions.GetPointsForOctagon(New PointF(myX, myY), New Size(carDiameter, carDiameter))
                    aGraphics.FillPolygon(fillBrush, borderPath)
                End Using

                ' The inner octagon is inset by half the size difference on each side, so it stays
                ' centred; this treats the point passed in as the octagon's top-left corner. With
                ' 28 px, the inner shape is 25.2 px inset by 1.4 px, leaving a 1.4 px ring of the
                ' outer colour visible.
                Dim diameterFill = carDiameter * 0.9
                textColour = Color.Yellow
                Using fillBrush = New SolidBrush(Color.Yellow)
                    fillPath = DrawingFunctions.GetPointsForOctagon(New PointF(myX + (carDiameter - diameterFill) / 2, myY + (carDiameter - diameterFill) / 2), New Size(diameterFill, diameterFill))
                    aGraphics.FillPolygon(fillBrush, fillPath)
                End Using
            Else
                'fill black, border in white
                Using fillBrush = New SolidBrush(Color.White)
                    borderPath = DrawingFunctions.GetPointsForOctagon(New PointF(myX, myY), New Size(carDiameter, carDiameter))
                    aGraphics.FillPolygon(fillBrush, borderPath)
                End Using

                Dim diameterFill = carDiameter * 0.9
                textColour = Color.Black
                Using fillBrush = New SolidBrush(Color.Black)
                    fillPath = DrawingFunctions.GetPointsForOctagon(New PointF(myX + (carDiameter - diameterFill) / 2, myY + (carDiameter - diameterFill) / 2), New Size(diameterFill, diameterFill))
                    aGraphics.FillPolygon(fillBrush, fillPath)

                End Using
            End If

        Else
            If aColour = Color.Yellow Then
                'fill yellow, border in black
                Using fillBrush = New SolidBrush(Color.Black)

                    borderPath = DrawingFunctions.GetPointsForOctagon(New PointF(myX, myY), New Size(carDiameter, carDiameter))
                    aGraphics.FillPolygon(fillBrush, borderPath)
                End Using

                Dim diameterFill = carDiameter * 0.9
                textColour = Color.Yellow
                Using fillBrush = New SolidBrush(Color.Yellow)
                    fillPath = DrawingFunctions.GetPointsForOctagon(New PointF(myX + (carDiameter - diameterFill) / 2, myY + (carDiameter - diameterFill) / 2), New Size(diameterFill, diameterFill))
                    aGraphics.FillPolygon(fillBrush, fillPath)
                End Using
            Else
                'fill white, border in black
                Using fillBrush = New SolidBrush(Color.Black)

                    borderPath = DrawingFunctions.GetPointsForOctagon(New PointF(myX, myY), New Size(carDiameter, carDiameter))
                    aGraphics.FillPolygon(fillBrush, borderPath)
                End Using

                Dim diameterFill = carDiameter * 0.9
                textColour = Color.White
                Using fillBrush = New SolidBrush(Color.White)
                    fillPath = DrawingFunctions.GetPointsForOctagon(New PointF(myX + (carDiameter - diameterFill) / 2, myY + (carDiameter - diameterFill) / 2), New Size(diameterFill, diameterFill))
                    aGraphics.FillPolygon(fillBrush, fillPath)
                End Using
            End If
        End If

        'Draw Border Text
        Dim textBrush = ColorFunctionsWinForms.GetBrushForTextColor(textColour)
        ' Implicit Double-to-Integer conversion rounds to the nearest even number, so a scale of
        ' 1.25 gives 12.5, which becomes 12.
        Dim textSize As Integer = 10 * aTrackMapScaleValue
        'Draw Highlighting Arrow if car has been selected or we are tracking it
        Dim arrowColour As Color
        If anIsHighlighted Then
            Dim isDraw = True
            ' Test1 and Test2 highlights blink by the wall clock: the arrow is red on even seconds
            ' and skipped on odd ones, so at hh:mm:07 nothing is drawn. The blink only shows as
            ' the map is repainted.
            If HighlightType = Enums.eCarHighlightType.Test1 OrElse HighlightType = Enums.eCarHighlightType.Test2 Then
                If DateTime.Now.Second Mod 2 = 0 Then
                    arrowColour = Color.Red
                Else
                    isDraw = False
                End If
            Else
                If aIsBlackBackground Then
                    arrowColour = Color.White
                Else
                    arrowColour = Color.Black
                End If
            End If
            If isDraw Then
                ' The pen width scales with the arrow size. For example, an arrow size of 30 at
                ' scale 1 gives a 4 px pen.
                Using selectionPen = New Pen(arrowColour, 4 * myArrowSize / 30 * aTrackMapScaleValue)
                    selectionPen.StartCap = LineCap.ArrowAnchor
                    aGraphics.DrawLine(selectionPen, New PointF(myStartArrowX, myStartArrowY), New PointF(myEndArrowX, myEndArrowY))
                End Using
            End If
        End If

        Dim borderTextFont As Font = DrawingFunctions.GetSharedFont(textSize, FontStyle.Bold)

        Using stringFormatCenter As New StringFormat
        stringFormatCenter.Alignment = StringAlignment.Center
        stringFormatCenter.LineAlignment = StringAlignment.Center
        ' Ghost cars show myDisplayString in place of the ID.
        Dim text = Me.CarID
        If isGhost Then
            text = myDisplayString
        End If
        aGraphics.DrawString(text, borderTextFont, textBrush, New PointF(Me.myCenterTextSqaureX, Me.myCenterTextSqaureY), stringFormatCenter)
        End Using

    End Sub
End Class
