' Paints a compass control: black cross axes with an arrowhead on the north arm and an "N" label
' above it, a red needle set by CurrentBearing, and text lines for wind speed and bearing below
' the centre. Every length and the font size scale from the smaller of the control's width and
' height divided by 200, so the drawing keeps its shape when resized. Each nullable property turns
' its part of the drawing on or off: a null bearing hides both the needle and the bearing text.
' The properties are plain auto-properties, so whoever sets them must cause a repaint.
Imports System.Drawing.Drawing2D
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.Core.Definitions
Public Class CompassDisplay

    ''' <summary>
    ''' Degrees. Null hides the red needle and the bearing text line.
    ''' </summary>
    Public Property CurrentBearing As Double? = Nothing
    ''' <summary>
    ''' The number is drawn exactly as stored; only the unit label after it follows the user's units
    ''' scheme.
    ''' </summary>
    Public Property WindSpeedKMH As Double? = Nothing


    Private Const COMPASS_RADIUS As Integer = 130

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        'Added to try and fix the flickering
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        '------------------------------------------

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        'Perform the paint of base objects
        MyBase.OnPaint(e)
        Me.BackColor = Color.White
        ' Scale example: a 300 x 400 control gives 300 / 200 = 1.5, so each 65-unit axis arm is
        ' 97.5 px long.
        Dim scaleFactor As Double = Math.Min(Me.Height, Me.Width) / 200

        Dim aPointF As New PointF(Me.Width / 2, Me.Height / 2)

        ' Draw the radial line.
        Dim penWidth As Single = 4 * scaleFactor
        Dim nPenWidth As Single = 6 * scaleFactor
        Dim penColour As Color = Color.Black
        Dim nPenColour As Color = Color.Red

        Using pen1 As New Pen(penColour, penWidth)
            Using arial15Font As New Font("Microsoft Sans Serif", CSng(15 * scaleFactor), FontStyle.Bold)
                Using shadowBlack = New SolidBrush(penColour)
                    ' The "N" label is centred 75 scaled units above the centre, 10 units beyond
                    ' the tip of the north arm.
                    DrawingFunctions.DrawCenteredString(e.Graphics, arial15Font, "N", shadowBlack, New PointF(aPointF.X, aPointF.Y - 65 * scaleFactor - 10 * scaleFactor))

                    If Me.WindSpeedKMH IsNot Nothing Then
                        Dim windSpeedString As String = "km/h"
                        If UserOptions.GetInstance.UnitsScheme = Enums.eUnitsScheme.Imperial Then
                            windSpeedString = "mph"
                        End If
                        DrawingFunctions.DrawCenteredString(e.Graphics, arial15Font, Me.WindSpeedKMH.Value.ToString("0.0") & " " & windSpeedString, shadowBlack, New PointF(aPointF.X, aPointF.Y + 65 * scaleFactor + 15 * scaleFactor))
                    End If

                    If Me.CurrentBearing IsNot Nothing Then
                        DrawingFunctions.DrawCenteredString(e.Graphics, arial15Font, Me.CurrentBearing.Value.ToString("0.0") & " º", shadowBlack, New PointF(aPointF.X, aPointF.Y + 65 * scaleFactor + 35 * scaleFactor))
                    End If

                End Using
            End Using
            ' The start point is the top end, so only the north arm gets an arrowhead; the cap is
            ' reset before the horizontal axis so that line has none.
            pen1.StartCap = LineCap.ArrowAnchor
            e.Graphics.DrawLine(pen1, New PointF(aPointF.X, aPointF.Y - 65 * scaleFactor), New PointF(aPointF.X, aPointF.Y + 65 * scaleFactor))

            pen1.StartCap = LineCap.NoAnchor
            e.Graphics.DrawLine(pen1, New PointF(aPointF.X - 65 * scaleFactor, aPointF.Y), New PointF(aPointF.X + 65 * scaleFactor, aPointF.Y))
        End Using


        If Me.CurrentBearing IsNot Nothing Then
            Using nPen As New Pen(nPenColour, nPenWidth)

                ' Adding 180 puts the needle's outer end opposite the bearing. Bearing 0 gives pi
                ' radians, dx = 0, dy = -1, so the arrowhead sits 65 scaled units below the
                ' centre; bearing 90 places it to the left.
                Dim radians As Double = ((Me.CurrentBearing.Value + 180) Mod 360) * Math.PI / 180.0

                ' Find the line's X and Y values.
                Dim dx As Double = Math.Sin(radians)
                Dim dy As Double = Math.Cos(radians)
                Dim X1 As Double = 65 * scaleFactor * dx + aPointF.X
                ' Subtracted because screen Y grows downward, while a cosine of +1 must point up.
                Dim Y1 As Double = aPointF.Y - 65 * scaleFactor * dy
                Dim X2 As Double = aPointF.X
                Dim Y2 As Double = aPointF.Y

                ' Draw the line.
                nPen.StartCap = LineCap.ArrowAnchor
                nPen.EndCap = LineCap.Round
                e.Graphics.DrawLine(nPen, New PointF(X1, Y1), New PointF(X2, Y2))
            End Using
        End If


    End Sub
End Class
