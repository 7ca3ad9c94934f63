' A grid over crossing-order rows that shows lap number cells in yellow when the lap's track
' status is yellow, and paints every "ListOfCrossingOrders" cell itself. Each such cell is filled
' with the car's own colour if the car is the focus car and with its category colour otherwise.
' The car ID is centred in the cell, and cells whose PIC is 1 get an outline. The focus car starts
' as the GapMapReferenceCar option, and changing it repaints the grid.
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.Core.Definitions
Imports BeldeVel.Core.WinForms.Helpers

Public Class CrossingOrderScoreboardDGV
    Inherits ScoreboardDGVInternal(Of CrossingOrderScoreboardDataContainer)

    Private myFocusCarID As String = UserOptions.GetInstance.GapMapReferenceCar

    Public Property FocusCarID As String
        Get
            Return myFocusCarID
        End Get
        Set(value As String)
            ' Refreshes only when the value actually changes.
            If value <> myFocusCarID Then
                myFocusCarID = value
                Refresh()
            End If

        End Set
    End Property

    Public Sub New(aList As AdvBindingList(Of CrossingOrderScoreboardDataContainer), aUICarManager As ElementConfiguration.BasicUICarManager)
        MyBase.New(aList, "\g", aUICarManager, True, False, True)
        AddHandler CellPainting, AddressOf HandleCellPainting
    End Sub

    Protected Overrides Function GetCellFormatColours(sender As Object, e As DataGridViewCellFormattingEventArgs) As Color()
        Dim lRow As Integer = e.RowIndex
        ' The header row (index -1) is skipped. Any column whose property name contains
        ' "LapNumber" qualifies.
        If lRow >= 0 AndAlso Columns(e.ColumnIndex).DataPropertyName.Contains("LapNumber") Then
            If TrackStatusHelpers.IsTrackStatusYellow(myList(lRow).LapTrackStatus) Then
                Return {Color.Yellow, Color.Black}
            Else
                Return CellFormatHandler_Simple(sender, e)
            End If
        Else
            Return CellFormatHandler_Simple(sender, e)
        End If
    End Function

    Private Sub HandleCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        Dim lRow As Integer = e.RowIndex
        If lRow >= 0 AndAlso Columns(e.ColumnIndex).DataPropertyName.Contains("ListOfCrossingOrders") Then
            ' Column index 1 reads the first crossing order entry; index 0 or below draws nothing
            ' here.
            Dim lIndex As Integer = GetListIndexFromColumnName(Columns(e.ColumnIndex).DataPropertyName) - 1
            If lIndex >= 0 Then
                Dim lText As String = myList(lRow).ListOfCrossingOrders(lIndex).CarID
                Dim lBackColour As Color
                If lText = FocusCarID Then
                    lBackColour = myUICarManager.GetColourForCar(lText)
                Else
                    lBackColour = myUICarManager.GetCategoryColourForCar(lText)
                End If
                Dim lPIC As Integer = myList(lRow).ListOfCrossingOrders(lIndex).PIC

                ' An empty car colour falls back to the cell style's back colour.
                If lBackColour.IsEmpty Then lBackColour = e.CellStyle.BackColor

                Dim lFrontColour As Color = ColorFunctionsWinForms.GetTextColor(lBackColour)

                Dim lFont As Font = e.CellStyle.Font
                Using lBackBrush As New SolidBrush(lBackColour)
                    e.Graphics.FillRectangle(lBackBrush, e.CellBounds)
                End Using
                Using lFrontBrush As New SolidBrush(lFrontColour)
                    DrawingFunctions.DrawCenteredString(e.Graphics, lFont, lText, lFrontBrush, New PointF(e.CellBounds.X + (e.CellBounds.Width / 2), e.CellBounds.Y + (e.CellBounds.Height / 2)))
                End Using
                If lPIC = 1 Then
                    Using lPen As New Pen(lFrontColour, 2)
                        ' A 2-pixel border, sized one pixel smaller so the right and bottom edges
                        ' stay inside the cell.
                        e.Graphics.DrawRectangle(lPen, New Rectangle(e.CellBounds.Location, New Size(e.CellBounds.Width - 1, e.CellBounds.Height - 1)))
                    End Using
                End If
                ' Marking the event handled stops default painting from drawing over this cell.
                e.Handled = True
            End If
        End If
    End Sub

End Class
