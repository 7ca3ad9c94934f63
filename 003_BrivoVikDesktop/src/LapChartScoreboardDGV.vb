' Paints a lap chart grid where each cell under a ListOfLapChartItems column shows the car holding
' a position on a given lap. The cell is filled with that car's colour, or with its category
' colour when it is not a focus car. Focus cars come from a comma-separated ID string, seeded from
' the gap map reference car option and re-parsed into a case-insensitive set whenever FocusCarID
' changes, after which the grid refreshes. Cell formatting marks yellow-flag laps in LapNumber
' columns. The CellPainting handler draws header cells of yellow-flag laps in yellow and overlays
' lapped, tyre, pit and PIC markers on data cells.
Imports BrivoVik.Core.Definitions
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.WinFormsControls

Public Class LapChartScoreboardDGV
    Inherits ScoreboardDGVInternal(Of LapChartScoreboardDataContainer)

    ''' <summary>
    ''' Raw focus string. The constructor parses it once, because this initializer bypasses the
    ''' property setter, which is the only other place the set is rebuilt.
    ''' </summary>
    Private myFocusCarID As String = UserOptions.GetInstance.GapMapReferenceCar

    Public Property FocusCarID As String
        Get
            Return myFocusCarID
        End Get
        Set(ByVal value As String)
            ' In Visual Basic string comparison, Nothing and an empty string are equal, so
            ' switching between them neither reparses nor repaints. Only a real change refreshes
            ' the grid, so that the painting handler uses the new set.
            If value <> myFocusCarID Then
                myFocusCarID = value
                ParseFocusCarIDs(value)
                Refresh()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Case-insensitive set of parsed focus IDs, checked for every painted cell, so "12a" in the
    ''' option matches car "12A".
    ''' </summary>
    Private myFocusCarIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Rebuilds the set from scratch. For example, " 12, 7 ,,33" yields 12, 7 and 33. Blank or
    ''' whitespace input leaves the set empty, so every car gets its category colour.
    ''' </summary>
    Private Sub ParseFocusCarIDs(value As String)

        myFocusCarIDs.Clear()

        If String.IsNullOrWhiteSpace(value) Then
            Return
        End If

        Dim parts = value.Split(","c)

        For Each part In parts
            Dim trimmed = part.Trim()
            If trimmed.Length > 0 Then
                myFocusCarIDs.Add(trimmed)
            End If
        Next

    End Sub


    Public Sub New(aList As WinFormsControls.Scoreboards.AdvBindingList(Of LapChartScoreboardDataContainer), aUICarManager As WinFormsControls.ElementConfiguration.BasicUICarManager)
        ' In the order the ScoreboardDGVInternal constructor takes them, the base gets a required
        ' timer refresh, no row numbers and smart column updating.
        MyBase.New(aList, "\g", aUICarManager, True, False, True)
        ' Runs after the base constructor, once field initializers have executed, so the set
        ' exists and reflects the option value before the first paint.
        ParseFocusCarIDs(myFocusCarID)
        ' All custom drawing happens in this handler; any cell it does not mark handled gets the
        ' grid's default painting.
        AddHandler CellPainting, AddressOf HandleCellPainting
    End Sub

    ''' <summary>
    ''' Lap number cells in data rows get yellow and black when that row's LapTrackStatus counts as
    ''' yellow. Every other cell, including lap number cells with other statuses, uses the simple
    ''' handler's colours.
    ''' </summary>
    Protected Overrides Function GetCellFormatColours(sender As Object, e As DataGridViewCellFormattingEventArgs) As Color()
        Dim rowIndex = e.RowIndex

        ' if its a lap number column, apply track status
        If rowIndex >= 0 AndAlso Columns(e.ColumnIndex).DataPropertyName.Contains("LapNumber") Then
            If TrackStatusHelpers.IsTrackStatusYellow(myList(rowIndex).LapTrackStatus) Then
                Return {Color.Yellow, Color.Black}
            End If
        End If

        Return CellFormatHandler_Simple(sender, e)
    End Function

    ''' <summary>
    ''' Two cases share this handler: header cells of lap columns and data cells in those columns. A
    ''' header that is not yellow falls through, and because the data branch needs a non-negative
    ''' row index, it is left to default painting.
    ''' </summary>
    Private Sub HandleCellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs)
        Dim aRowIndex = e.RowIndex

        If IsColumnHeader(e) AndAlso LapChartIsInRotatedMode(e) Then
            Dim listIndex As Integer = GetListIndexFromColumnName(Me.Columns(e.ColumnIndex).DataPropertyName) - 1           ' minus 1 because the column name starts with C0 for the first lap therefore we have to subtract 1

            ' Row 0 stands in for the whole lap because a header has no row of its own. The guards
            ' stop an empty list, or a lap beyond row 0's items, from indexing out of range.
            If listIndex >= 0 AndAlso myList.Count > 0 AndAlso listIndex < myList(0).ListOfLapChartItems.Count Then
                Dim lapChartItem As LapChartItem = myList(0).ListOfLapChartItems(listIndex)
                If lapChartItem IsNot Nothing Then
                    If TrackStatusHelpers.IsTrackStatusYellow(lapChartItem.LapTrackStatus) Then
                        ' The helper has already set Handled, and returning skips the data branch.
                        e = PaintHeaderInYellow(e)
                        Return
                    End If
                End If
            End If
        End If

        If aRowIndex >= 0 AndAlso (Me.Columns(e.ColumnIndex).DataPropertyName.Contains("ListOfLapChartItems")) Then

            Dim listIndex As Integer = GetListIndexFromColumnName(Me.Columns(e.ColumnIndex).DataPropertyName) - 1           ' minus 1 because the column name starts with C0 for the first lap therefore we have to subtract 1
            ' A missing item, or an index beyond this row's items, leaves Handled false, so the
            ' grid paints the cell normally.
            If listIndex >= 0 AndAlso listIndex < myList(aRowIndex).ListOfLapChartItems.Count AndAlso myList(aRowIndex).ListOfLapChartItems(listIndex) IsNot Nothing Then
                Dim carID As String = myList(aRowIndex).ListOfLapChartItems(listIndex).CarID

                Dim carColour As Color
                ' Focus cars stand out with their own colour; all other cars share their category
                ' colour.
                If myFocusCarIDs.Contains(carID) Then
                    carColour = myUICarManager.GetColourForCar(carID)
                Else
                    carColour = myUICarManager.GetCategoryColourForCar(carID)
                End If

                ' A PIC value of 1 triggers the border drawn near the end.
                Dim aCellPositionIsPIC As Integer = myList(aRowIndex).ListOfLapChartItems(listIndex).PIC

                ' if no category colour is found then just stick with default
                If carColour.IsEmpty Then
                    carColour = e.CellStyle.BackColor
                End If

                ' ---------------------------------
                ' calculate fonts and colours
                ' ---------------------------------
                Dim textColour As Color
                Dim f = e.CellStyle.Font

                Dim lci = myList(aRowIndex).ListOfLapChartItems(listIndex)
                ' Lapped cars are drawn 35 percent closer to white and get a star marker.
                Dim hasLapsDown As Boolean = (lci IsNot Nothing AndAlso lci.LapsDown > 0)

                ' Baseline, optionally lightened color
                Dim baseCellColor As Color = carColour
                If hasLapsDown Then
                    baseCellColor = LightenColor(carColour, 0.35)
                End If

                ' Text colour is picked against the final fill, so a lightened cell can get
                ' different text than the plain car colour would.
                textColour = ColorFunctionsWinForms.GetTextColor(baseCellColor)

                ' --- Fill base background with the (possibly lightened) colour ---
                Using bkgrndBrush As New SolidBrush(baseCellColor)
                    ' The fill covers the whole cell and replaces the default background, because
                    ' the cell is marked handled.
                    e.Graphics.FillRectangle(bkgrndBrush, e.CellBounds)
                End Using

                ' --- Draw the car ID ---
                Using b As New SolidBrush(textColour)
                    ' Centre of the cell, computed in floating point so odd widths and heights are
                    ' not rounded.
                    Dim location = New PointF(e.CellBounds.X + e.CellBounds.Width / 2, e.CellBounds.Y + e.CellBounds.Height / 2)
                    DrawingFunctions.DrawCenteredString(e.Graphics, f, carID, b, location)
                End Using

                ' small marker in the top-left corner for cars that are laps down
                If hasLapsDown Then
                    Dim g = e.Graphics
                    Dim cellBounds = e.CellBounds
                    Dim margin As Integer = 2
                    Dim markerBaseFont As Font = e.CellStyle.Font
                    ' Marker size is the cell height divided by 2.8, capped at the cell font size
                    ' and floored at 8. A 28-pixel cell with a 9-point font gives min(9, 10) = 9.
                    Dim markerFontSize As Single = Math.Max(8.0F, Math.Min(markerBaseFont.Size, cellBounds.Height / 2.8F))

                    Using markerFont As New Font(markerBaseFont.FontFamily, markerFontSize, FontStyle.Bold)
                        TextRenderer.DrawText(g, "*", markerFont, New Point(cellBounds.Left + margin, cellBounds.Top + margin - 1), textColour, TextFormatFlags.NoPadding)
                    End Using
                End If

                ' ---------------------------------
                ' Draw tyre text in top-right
                ' ---------------------------------
                If lci IsNot Nothing AndAlso Not String.IsNullOrEmpty(lci.TyreText) Then
                    Dim cellBounds = e.CellBounds
                    Dim g = e.Graphics
                    Dim oldSmoothingMode = g.SmoothingMode
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    Const horizontalMargin As Integer = 1
                    Const verticalMargin As Integer = 1
                    Dim tyreLabel As String = lci.TyreText
                    ' Only a label of exactly one character is drawn; longer labels still get a
                    ' colour lookup, but nothing is painted.
                    Dim hasTextShorterThan5Characters As Boolean = (tyreLabel.Length = 1)

                    ' Get colour from user options
                    Dim tyreColorFromUserOptions = GetTyreColourFromUserOptions(tyreLabel)

                    ' A configured colour for this label wins; otherwise the label uses the car
                    ' ID's text colour.
                    Dim textColourForTyreLabel = If(tyreColorFromUserOptions.IsEmpty, textColour, tyreColorFromUserOptions)

                    If hasTextShorterThan5Characters Then
                        ' maybe adjust font size a bit for this usage:
                        Dim baseFont As Font = e.CellStyle.Font

                        ' Size is 80 percent of the cell font, capped at a quarter of the cell
                        ' height and floored at 6. A 10-point font in a 28-pixel cell gives min(8,
                        ' 7) = 7.
                        Using newFont = New Font(baseFont.FontFamily, Math.Max(6.0F, Math.Min(baseFont.Size * 0.8F, cellBounds.Height / 4.0F)), FontStyle.Bold)
                            ' Measure
                            Dim tyreFontSize As Size = TextRenderer.MeasureText(tyreLabel, newFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding)
                            ' Top-right coordinates inside cell
                            Dim drawX As Integer = cellBounds.Right - horizontalMargin - tyreFontSize.Width
                            Dim drawY As Integer = cellBounds.Top + verticalMargin
                            ' Draw without padding
                            TextRenderer.DrawText(g, tyreLabel, newFont, New Point(drawX, drawY), textColourForTyreLabel,
                                          TextFormatFlags.NoPadding)
                        End Using
                    End If

                    ' The Graphics object is shared with the rest of the grid's painting, so the
                    ' smoothing mode is restored before leaving.
                    g.SmoothingMode = oldSmoothingMode
                End If

                ' ================================================
                ' DRAW CURRENT PIT EVENT TYPE
                ' ================================================
                If lci IsNot Nothing AndAlso lci.Pit <> PitEventType.None Then
                    Dim cellBounds = e.CellBounds
                    Dim g = e.Graphics
                    Dim oldSmoothingMode = g.SmoothingMode
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                    Const margin As Integer = 2
                    ' Uses integer division: the side is a third of the shorter cell edge, but
                    ' never under 10. A 60 by 28 cell gives 28 \ 3 = 9, which is raised to 10.
                    Dim indicatorSize As Integer = Math.Max(10, Math.Min(cellBounds.Width, cellBounds.Height) \ 3)

                    ' Triangle in the bottom-right corner of the cell
                    Dim lineStartPoint As New Point(cellBounds.Right - indicatorSize - margin, cellBounds.Bottom - margin)          ' bottom left corner
                    Dim linePoint2 As New Point(cellBounds.Right - margin, cellBounds.Bottom - margin)   ' bottom right corner
                    Dim linePoint3 As New Point(cellBounds.Right - margin, cellBounds.Bottom - indicatorSize - margin)  ' top right corner
                    Dim trianglePoints() As Point = {lineStartPoint, linePoint2, linePoint3}

                    ' Set colour depending on event type
                    Dim triangleColour As Color = Color.Red
                    ' PitOut draws blue; every other pit event except None draws red.
                    If lci.Pit = PitEventType.PitOut Then triangleColour = Color.Blue

                    ' Draw FILLED right triangle
                    Using b As SolidBrush = New SolidBrush(triangleColour)
                        g.FillPolygon(b, trianglePoints)
                    End Using

                    ' Draw a small outline for better visibility
                    Using p As Pen = New Pen(Color.White, 2)
                        p.LineJoin = Drawing2D.LineJoin.Round
                        ' The white outline keeps the triangle visible against red or blue car
                        ' colours.
                        g.DrawPolygon(p, trianglePoints)
                    End Using

                    g.SmoothingMode = oldSmoothingMode
                End If

                ' draw white border around PIC
                If aCellPositionIsPIC = 1 Then
                    Using p As New Pen(textColour, 2)
                        ' Width and height are reduced by one so the right and bottom edges fall
                        ' inside the cell bounds. The border uses the text colour chosen for the
                        ' fill.
                        e.Graphics.DrawRectangle(p, New Rectangle(e.CellBounds.Location, New Size(e.CellBounds.Width - 1, e.CellBounds.Height - 1)))
                    End Using
                End If

                ' Marks the cell as fully drawn, so the grid does not paint its default content
                ' over the custom drawing.
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints the background, a yellow fill, the header text centred in black and a ControlDark
    ''' border, then marks the cell handled. It returns the same event object it received.
    ''' </summary>
    Private Shared Function PaintHeaderInYellow(e As DataGridViewCellPaintingEventArgs) As DataGridViewCellPaintingEventArgs
        e.PaintBackground(e.ClipBounds, True)
        Using b As New SolidBrush(Color.Yellow)
            e.Graphics.FillRectangle(b, e.CellBounds)
        End Using

        Dim cellValue As String = If(e.FormattedValue IsNot Nothing, e.FormattedValue.ToString(), "")
        TextRenderer.DrawText(e.Graphics, cellValue, e.CellStyle.Font, e.CellBounds, Color.Black, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)

        Using gridColorPen As New Pen(SystemColors.ControlDark)
            e.Graphics.DrawRectangle(gridColorPen, New Rectangle(e.CellBounds.X, e.CellBounds.Y, e.CellBounds.Width - 1, e.CellBounds.Height - 1))
        End Using
        e.Handled = True
        Return e
    End Function

    Private Shared Function IsColumnHeader(e As DataGridViewCellPaintingEventArgs) As Boolean
        ' Row -1 is the header row; requiring a non-negative column excludes the top-left corner
        ' cell.
        Return e.RowIndex = -1 AndAlso e.ColumnIndex >= 0
    End Function

    Private Function LapChartIsInRotatedMode(e As DataGridViewCellPaintingEventArgs) As Boolean
        ' A column bound to ListOfLapChartItems means laps run across the columns, so its header
        ' stands for one lap.
        Return Columns(e.ColumnIndex).DataPropertyName.Contains("ListOfLapChartItems")
    End Function

    ''' <summary>
    ''' Returns Color.Empty in these cases: a blank label, no custom colour table, no entry or a
    ''' blank entry for the label, or an exception during lookup or HTML parsing. The caller treats
    ''' Empty as a signal to use the default text colour.
    ''' </summary>
    Private Shared Function GetTyreColourFromUserOptions(ByVal tyreText As String) As Color
        If String.IsNullOrWhiteSpace(tyreText) Then
            Return Color.Empty
        End If

        Dim customTyreColours = WinFormsControlsUserOptions.CustomTyreSpecificationColours

        If customTyreColours Is Nothing Then
            Return Color.Empty
        End If

        Try
            If customTyreColours.ContainsKey(tyreText) Then
                Dim html = customTyreColours(tyreText)

                If Not String.IsNullOrWhiteSpace(html) Then
                    Return ColorFunctionsWinForms.GetColourFromHTMLString(html)
                End If
            End If
        Catch ex As Exception
        End Try

        Return Color.Empty
    End Function

    ''' <summary>
    ''' Moves each channel toward 255 by the clamped fraction and keeps alpha. With 0.35, (200, 0,
    ''' 0) becomes (219, 89, 89), since 200 + 55 × 0.35 = 219.25 and 255 × 0.35 = 89.25, both
    ''' rounded by CInt.
    ''' </summary>
    Private Shared Function LightenColor(c As Color, amount As Double) As Color
        amount = Math.Max(0, Math.Min(1, amount))
        Dim r = CInt(c.R + (255 - c.R) * amount)
        Dim g = CInt(c.G + (255 - c.G) * amount)
        Dim b = CInt(c.B + (255 - c.B) * amount)
        Return Color.FromArgb(c.A, r, g, b)
    End Function

End Class
