Imports BrivoVik.Desktop
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports DevComponents.DotNetBar
Imports Xunit

''' <summary>
''' A plug-in's ribbon bars as the workbook shows them: each HHRibbonBar becomes a RibbonBar whose
''' buttons hand the click to the plug-in's command with the workbook that holds them.
''' </summary>
Public Class PlugInRibbonTests

    <Fact>
    Public Sub PlugInBarBecomesRibbonBarAndClickReachesCommandWithWorkbook()
        Using aWorkbook As New Workbook()
            Dim clickedWith As Object = Nothing
            Dim bar As New HHRibbonBar("Plug-in tools")
            bar.Buttons.Add(New HHRibbonButton("Export", Nothing, Sub(sender) clickedWith = sender))

            Dim bars = PlugInRibbonBarHelpers.ConvertHHRibbonBarsToRibbonBars({bar}, aWorkbook)

            Assert.Equal("Plug-in tools", bars.Single().Text)
            Dim button = Assert.IsType(Of ButtonItem)(bars.Single().Items(0))
            Assert.Equal("Export", button.Text)
            button.PerformClick()
            Assert.Same(aWorkbook, clickedWith)
        End Using
    End Sub

End Class
