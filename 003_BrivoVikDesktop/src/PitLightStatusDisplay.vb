' Draws a vertical pit light of three lamps (red, green and blue from the top), with the letters
' of "PIT" stacked on its left and the mode name stacked on its right. UpdatePitLightState stores
' the entry and exit statuses, UpdatePitLightMode picks which of them is shown, and both repaint
' immediately. OnPaint reads only these three fields. A status is tested bit by bit, so several
' lamps can be lit at once.
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports System.Drawing.Drawing2D

Public Class PitLightStatusDisplay
  Private myPitEntrytStatus As Core.Definitions.Enums.ePitLightStatus = ePitLightStatus.Unknown
  Private myPitExitStatus As Core.Definitions.Enums.ePitLightStatus = ePitLightStatus.Unknown

  ''' <summary>
  ''' Defaults to entry, and any mode other than exit shows the entry status.
  ''' </summary>
  Private myPitLightMode As PitLightStatusWorksheet.ePitLightEnum = PitLightStatusWorksheet.ePitLightEnum.PitEntry


  Public Sub New()
    InitializeComponent()
  End Sub

  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    MyBase.OnPaint(e)
    e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
    Dim aPitStatus As Core.Definitions.Enums.ePitLightStatus
    If (myPitLightMode = PitLightStatusWorksheet.ePitLightEnum.PitEntry) Then
      aPitStatus = myPitEntrytStatus
    ElseIf (myPitLightMode = PitLightStatusWorksheet.ePitLightEnum.PitExit) Then
      aPitStatus = myPitExitStatus
    Else
      aPitStatus = myPitEntrytStatus
    End If

    Dim spacing As Single = 4
    ' --------------
    ' Small light
    ' --------------
    Dim lightSize As Single = Math.Min(Width - 4, (Height - 4 - 2 * spacing) / 3)
    If lightSize <= 0 Then Return
    ' --------------
    ' Vertical offset to centre lights
    ' --------------
    Dim totalLightHeight As Single = 3 * lightSize + 2 * spacing
    ' This centres the stack: for 40x100, totalLightHeight = 3*29.33+8 = 96, offsetY = 2 and
    ' offsetX = (40-29.33)/2 = 5.33.
    Dim offsetY As Single = (Height - totalLightHeight) / 2
    Dim offsetX As Single = (Width - lightSize) / 2
    ' --------------
    ' Light colours
    ' --------------
    For i As Integer = 0 To 2
      ' Each lamp sits one lamp height plus one gap below the previous one.
      Dim y As Single = offsetY + i * (lightSize + spacing)
      Dim rect As New RectangleF(offsetX, y, lightSize, lightSize)

      Dim color1, color2 As Color
      Select Case i
        Case 0
          ' HasFlag checks a single bit, so a status that combines Red and Green lights both of
          ' those lamps; any lamp whose bit is not set is drawn grey.
          If aPitStatus.HasFlag(ePitLightStatus.Red) Then
            color1 = Drawing.Color.Red
            color2 = Color.Maroon
          Else
            color1 = Drawing.Color.Gray
            color2 = Color.DarkGray
          End If
        Case 1
          If aPitStatus.HasFlag(ePitLightStatus.Green) Then
            color1 = Drawing.Color.Lime
            color2 = Color.Green
          Else
            color1 = Drawing.Color.Gray
            color2 = Color.DarkGray
          End If
        Case 2
          If aPitStatus.HasFlag(ePitLightStatus.Blue) Then
            color1 = Drawing.Color.Blue
            color2 = Color.DarkBlue
          Else
            color1 = Drawing.Color.Gray
            color2 = Color.DarkGray
          End If
        Case Else
          color1 = Drawing.Color.Gray
          color2 = Color.DarkGray
      End Select
      ' Draw lights
      Using lightBrush As New LinearGradientBrush(rect, color1, color2, 45.0F)
        e.Graphics.FillEllipse(lightBrush, rect)
      End Using
      ' Draw border
      Using borderPen As New Pen(Drawing.Color.Black, 1)
        e.Graphics.DrawEllipse(borderPen, rect)
      End Using
    Next

    ' --------------
    ' Draw text
    ' --------------
    Dim fontSizeLabel As Single = Math.Min(Width, Height) / 10
    Dim fontLable As New Font("Microsoft Sans Serif", fontSizeLabel, FontStyle.Bold)
    Dim sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}

    Dim charHeightLabel = fontLable.GetHeight(e.Graphics)

    ' -- Draw "Pit" on the left --
    Dim leftTextWidth As Single = offsetX - spacing
    Dim leftText As String = "PIT"
    Dim totalTextHeightLeft As Single = leftText.Length * charHeightLabel
    ' This centres the text on the lamp stack; text taller than the lamps starts above offsetY.
    Dim leftStartY = offsetY + (totalLightHeight - totalTextHeightLeft) / 2

    For i As Integer = 0 To leftText.Length - 1
      Dim charStr As String = leftText(i).ToString()
      Dim rect As New RectangleF(0, leftStartY + i * charHeightLabel, leftTextWidth, charHeightLabel)
      e.Graphics.DrawString(charStr, fontLable, Brushes.Black, rect, sf)
    Next

    ' -- Draw state on the right --
    Dim rightTextWidth As Single = Width - (offsetX + lightSize + spacing)
    Dim rightText As String
    Dim rightTextStartX As Single = offsetX + lightSize + spacing

    ' The label follows the same mode test that chose which status is shown.
    If (myPitLightMode = PitLightStatusWorksheet.ePitLightEnum.PitEntry) Then
      rightText = "ENTRY"
    ElseIf (myPitLightMode = PitLightStatusWorksheet.ePitLightEnum.PitExit) Then
      rightText = "EXIT"
    End If

    Dim totalTextHeightState As Single = rightText.Length * charHeightLabel
    Dim rightStartY As Single = offsetY + (totalLightHeight - totalTextHeightState) / 2

    For i As Integer = 0 To rightText.Length - 1
      Dim charStr As String = rightText(i).ToString()
      Dim rect As New RectangleF(rightTextStartX, rightStartY + i * charHeightLabel, rightTextWidth, charHeightLabel)
      e.Graphics.DrawString(charStr, fontLable, Brushes.Black, rect, sf)
    Next
    ' The font and format are created on every paint, so they are released here.
    sf.Dispose()
    fontLable.Dispose()
  End Sub

  ''' <summary>
  ''' Both statuses are stored even though only one is shown, so switching mode later needs no new
  ''' data.
  ''' </summary>
  Public Sub UpdatePitLightState(aPitEntryStatus As ePitLightStatus, aPitExitStatus As ePitLightStatus)
    myPitEntrytStatus = aPitEntryStatus
    myPitExitStatus = aPitExitStatus
    Refresh()
  End Sub

  Friend Sub UpdatePitLightMode(value As PitLightStatusWorksheet.ePitLightEnum)
    myPitLightMode = value
    Refresh()
  End Sub
End Class
