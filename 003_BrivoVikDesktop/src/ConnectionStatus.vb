' Draws a round status lamp whose gradient colour reflects the last status passed to
' UpdateSoftwareState, which stores it and repaints at once.
Imports System.Drawing.Drawing2D
Imports BrivoVik.Core.Definitions.Enums

Public Class ConnectionStatus

  Private myConnectionStatus As eSoftwareStatus = eSoftwareStatus.NotConnected

  Public Sub New()
    InitializeComponent()
  End Sub

  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

    Dim color1, color2 As Color
    ' Statuses fall into four colour pairs: green when working, red when down or off, yellow for
    ' failures and retries, white for in-between states; color1 is the bright end of the gradient,
    ' color2 the dark end.
    Select Case myConnectionStatus
      Case eSoftwareStatus.Ok, eSoftwareStatus.Connected
        color1 = Drawing.Color.Lime
        color2 = Color.Green
      Case eSoftwareStatus.Disabled, eSoftwareStatus.Timeout, eSoftwareStatus.NotConnected
        color1 = Drawing.Color.Red
        color2 = Color.Maroon
      Case eSoftwareStatus.CommandFailure, eSoftwareStatus.Retrying, eSoftwareStatus.ReconnectFailure
        color1 = Drawing.Color.Yellow
        color2 = Color.FromArgb(192, 192, 0)
      Case eSoftwareStatus.ConnectionNotPossible, eSoftwareStatus.Reconnecting, eSoftwareStatus.Connecting, eSoftwareStatus.Waiting
        color1 = Drawing.Color.White
        color2 = Color.White
    End Select

    ' The lamp fits the smaller side with a 2 px margin on each side, so a 30x20 control gets size
    ' 16 drawn at (7,2); a control too small for that skips painting.
    Dim size As Single = Math.Min(Width, Height) - 4
    If size <= 0 Then Return
    ' The brush rectangle matches the ellipse bounds so the 45-degree gradient runs across the
    ' whole lamp.
    Using lightBrush As New LinearGradientBrush(New RectangleF(New PointF((Width - size) / 2, (Height - size) / 2), New SizeF(size, size)), color1, color2, 45.0F)
      e.Graphics.FillEllipse(lightBrush, (Width - size) / 2, (Height - size) / 2, size, size)
    End Using

    Using borderPen As New Pen(Drawing.Color.Black, 1)
      e.Graphics.DrawEllipse(borderPen, (Width - size) / 2, (Height - size) / 2, size, size)
    End Using
  End Sub

  Public Sub UpdateSoftwareState(aSoftwareState As eSoftwareState, aSoftwareStatus As eSoftwareStatus)
    MyConnectionStatus = aSoftwareStatus
    Refresh()

  End Sub
End Class
