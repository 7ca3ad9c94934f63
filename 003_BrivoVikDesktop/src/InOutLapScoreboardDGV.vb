Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums

''' <summary>
''' In/out lap grid that colours the driver categorisation column by category.
''' </summary>
Public Class InOutLapScoreboardDGV
    Inherits ScoreboardDGVInternal(Of InOutLapScoreboardDataContainer)

    ''' <summary>
    ''' Colours the driver categorisation cells of an in/out lap grid by category and leaves every
    ''' other cell to the base grid. The cell-formatting hook reads the row's value from the bound
    ''' list at the same index as the grid row. It then maps that value through a fixed table of
    ''' colour pairs, background first and text second.
    ''' </summary>
    Public Sub New(aList As AdvBindingList(Of InOutLapScoreboardDataContainer), aUICarManager As ElementConfiguration.BasicUICarManager)
        MyBase.New(aList, "\g", aUICarManager, True, False, True)
    End Sub

    ''' <summary>
    ''' Runs for each cell as it is formatted. The column is matched by its DataPropertyName, not
    ''' its header text, so renaming the bound property would stop the colouring.
    ''' </summary>
    Protected Overrides Function GetCellFormatColours(sender As Object, e As DataGridViewCellFormattingEventArgs) As Color()
        Dim lColName As String = Columns(e.ColumnIndex).DataPropertyName
        Dim lRow As Integer = e.RowIndex
        ' Only DriverCategorisation is coloured here; every other column and the header row go to
        ' the base colours.
        If lRow >= 0 AndAlso lColName = "DriverCategorisation" Then
            ' For example, a row whose DriverCategorisation is "Gold" gets {Color.Gold,
            ' Color.Black}. An unrecognised value returns Nothing to the caller instead of falling
            ' back to the base colours.
            Return GetDriverCategorisationColours(myList(lRow).DriverCategorisation)
        Else
            Return MyBase.GetCellFormatColours(sender, e)
        End If
    End Function

    Private Function GetTrackStatusColours(trackStatus As Core.Definitions.Enums.eTrackStatus?, e As DataGridViewCellFormattingEventArgs) As Color()
        Dim lColour As Color
        If Not trackStatus.HasValue OrElse trackStatus.Value = eTrackStatus.GREEN Then
            e.Value = String.Empty
            Return MyBase.GetCellFormatColours(Nothing, e)
        Else
            lColour = WinFormsControlsUserOptions.GetTrackStatusColour(trackStatus.Value)
            If lColour = Color.Transparent Then
                Return MyBase.GetCellFormatColours(Nothing, e)
            Else
                Dim lFrontColour As Color = If(TrackStatusHelpers.IsTrackStatusGreen(trackStatus.Value) OrElse
                           TrackStatusHelpers.IsTrackStatusRed(trackStatus.Value), Color.White, Color.Black)
                Return {lColour, lFrontColour}
            End If
        End If
    End Function

    Private Function GetDriverCategorisationColours(categorisation As String) As Color()
        Select Case categorisation
            Case "Bronze"
                ' Bronze has no named Color, so it is built from RGB (205, 127, 50), and it is the
                ' only category given white text.
                Return {Color.FromArgb(205, 127, 50), Color.White}
            Case "Silver"
                Return {Color.Silver, Color.Black}
            Case "Gold"
                Return {Color.Gold, Color.Black}
            Case "Platinum"
                ' Platinum is likewise built from RGB values, a grey-blue, with black text.
                Return {Color.FromArgb(160, 178, 198), Color.Black}
            Case Else
                ' Any other categorisation, including an empty one, returns Nothing rather than a
                ' colour pair.
                Return Nothing
        End Select
    End Function

End Class
