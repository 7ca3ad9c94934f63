Imports BrivoVik.WinFormsControls
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BeldeVel.Core.WinForms.Helpers

''' <summary>
''' Lap-by-lap grid for one car, coloured by car status, lap state and track status.
''' </summary>
Public Class CarScoreboardDGV
    Inherits ScoreboardDGVInternal(Of CarScoreboardDataContainer)

    Public Property ColorWithTrackStatus As Boolean = True

    Public Sub New(aList As CarScoreboardList)
        MyBase.New(aList, "\g", Nothing, True, False, True)
    End Sub

    ''' <summary>
    ''' Checks run in priority order: end of session or retired on LapNumber, track limits, a lap
    ''' that is not real, then an unfinished lap. Track status comes next, and the default colours
    ''' come last.
    ''' </summary>
    Protected Overrides Function GetCellFormatColours(sender As Object, e As DataGridViewCellFormattingEventArgs) As Color()
        CellFormatHandler_Simple(sender, e)
        Dim lRow As Integer = e.RowIndex
        Try
            If Columns(e.ColumnIndex).DataPropertyName = "LapNumber" AndAlso myList(lRow).CarStatus = eCarStatus.Eos Then
                'the car has reached the end of the session
                Return {Color.Blue, Color.White}
            ElseIf Columns(e.ColumnIndex).DataPropertyName = "LapNumber" AndAlso myList(lRow).CarStatus = eCarStatus.Retired Then
                'the car has retired
                Return {Color.Red, Color.Black}
            ElseIf Columns(e.ColumnIndex).DataPropertyName = "TrackLimits" AndAlso myList(lRow).TrackLimits Then
                'the car has a track limits infringement
                Return {Color.Red, Color.Black}
            ElseIf Not myList(lRow).IsRealLap Then
                'this lap is not a real lap so use a greyish colour
                Return {Color.Gray, Color.Black}
            ElseIf Not myList(lRow).IsLapCompleted Then
                'these columns are filled in at the start of the lap
                If Columns(e.ColumnIndex).DataPropertyName = "Laptime" AndAlso myList(lRow).Laptime.Value <> Double.MaxValue Then Return {Color.Gray, Color.Black}
                ' Double.MaxValue means the value is not set yet, so only values already filled in
                ' are greyed.
                If Columns(e.ColumnIndex).DataPropertyName = "ElapsedTime" AndAlso myList(lRow).ElapsedTime.Value <> Double.MaxValue Then Return {Color.Gray, Color.Black}
            End If
            If Not TrackStatusHelpers.IsTrackStatusGreen(myList(lRow).TrackStatus) AndAlso Not TrackStatusHelpers.IsTrackStatusRed(myList(lRow).TrackStatus) Then
                'if the track status is not green or red then colour the row
                Dim lIsFlagColumn As Boolean = Columns(e.ColumnIndex).DataPropertyName = "FlagType"
                ' Setting ColorWithTrackStatus off still colours the FlagType column.
                If ColorWithTrackStatus OrElse lIsFlagColumn Then
                    Dim lTrackStatusBackColour As Color = WinFormsControlsUserOptions.GetTrackStatusColour(myList(lRow).TrackStatus)
                    ' Transparent means no colour is configured, so the default colours are used.
                    If lTrackStatusBackColour <> Color.Transparent Then Return {lTrackStatusBackColour, ColorFunctionsWinForms.GetTextColor(lTrackStatusBackColour)}
                End If
            End If
        Catch ex As Exception
        End Try
        Return CellFormatHandler_NonOverwrite(sender, e)
    End Function

End Class
