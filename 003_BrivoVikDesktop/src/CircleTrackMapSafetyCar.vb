Imports System.Drawing

''' <summary>
''' The safety car marker, drawn only while IsDeployed is set.
''' </summary>
Public Class CircleTrackMapSafetyCar
    Inherits CircleTrackMapCar

    Public Property IsDeployed As Boolean

    Public Sub New(aSafetyCarID As String)
        MyBase.New(aSafetyCarID, Color.Yellow, "", "")
        Me.IsDeployed = False
    End Sub

    Public Overrides Sub Draw(aGraphics As Graphics, aColour As Color, borderColour As Color, categoryColour As Color,
                      aIsBlackBackground As Boolean, anIsHighlighted As Boolean,
                      isGhost As Boolean, aTrackMapScaleValue As Double, highlighLeaders As Boolean)
        ' When IsDeployed is False the method returns without drawing the car or the label.
        If IsDeployed Then
            DrawCar(aGraphics, aIsBlackBackground)
            ' The label always uses the highlighted size and CarColor, ignoring aColour.
            DrawLabel(aGraphics, aIsBlackBackground, True, New PointF(CSng(labelPositionX), CSng(labelPositionY)),
                  CarColor)
        End If
    End Sub

    ''' <summary>
    ''' Draws the marker as a straight line segment from the inner to the outer track position, so
    ''' it appears as a bar across the track.
    ''' </summary>
    Private Overloads Sub DrawCar(aGraphics As Graphics, aIsBlackBackground As Boolean)
        ' The Yellow that the constructor assigns gives a single solid 16-pixel bar, while any
        ' other CarColor gets a wide line with a narrower coloured line on top.
        If CarColor = Color.Yellow Then
            Using carPen As New Pen(CarColor, 16)
                aGraphics.DrawLine(carPen, New PointF(CSng(innerPositionX), CSng(innerPositionY)),
                                       New PointF(CSng(outerPositionX), CSng(outerPositionY)))
            End Using
        Else
            ' The 16-pixel line takes the background colour, black or white, so the 11-pixel
            ' coloured line leaves a (16 - 11) / 2 = 2.5 pixel border on each side.
            If aIsBlackBackground Then
                Using carPen As New Pen(Color.Black, 16)
                    aGraphics.DrawLine(carPen, New PointF(CSng(innerPositionX), CSng(innerPositionY)),
                                       New PointF(CSng(outerPositionX), CSng(outerPositionY)))
                End Using
            Else
                Using carPen As New Pen(Color.White, 16)
                    aGraphics.DrawLine(carPen, New PointF(CSng(innerPositionX), CSng(innerPositionY)),
                                       New PointF(CSng(outerPositionX), CSng(outerPositionY)))
                End Using
            End If
            ' This line must come after the wider line so it stays visible on top.
            Using carPen As New Pen(CarColor, 11)
                aGraphics.DrawLine(carPen, New PointF(CSng(innerPositionX), CSng(innerPositionY)),
                                   New PointF(CSng(outerPositionX), CSng(outerPositionY)))
            End Using
        End If

    End Sub

End Class
