Imports BrivoVik.Core
Imports BrivoVik.Desktop
Imports Xunit

''' <summary>
''' The forms whose designers read images and icons from their own resources: the main
''' scoreboard's column options, the online replay selector, and the plot appearance part of the
''' session editor and Car Quick Options.
''' </summary>
Public Class FormResourcesTests

    <Fact>
    Public Sub TheColumnOptionsReplaySelectorAndPlotAppearanceOpen()
        UserOptions.Initialize(UserOptions.UserOptionsMode.Server)
        Using lScoreboard As New UIScoreboard()
            Dim lParams = lScoreboard.dgv_MainGridView.GetColumnOptionsFormParameters()
            Using lOptions As New OptionsForm(lParams.ScoreboardColumnOptions, lParams.CarNumbers.ToArray()),
                  lReplays As New ReplaySelectorForm(New ReplaysResult(), New ChampionshipProjectItem(), Nothing, Nothing),
                  lAppearance As New ObjectPlotAppearanceControl()
                lOptions.Show()
                lReplays.Show()
                Assert.NotNull(lOptions.Icon)
                Assert.True(lReplays.Visible)
            End Using
        End Using
    End Sub

End Class
