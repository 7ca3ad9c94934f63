''' <summary>
''' Supplies the base strategy overview worksheet with session settings from the user options,
''' exposes its chart items to reports, and turns its scoreboard requests into new worksheets.
''' </summary>
Public Class StrategyOverviewWorksheetControl
    Inherits BrivoVik.WinFormsControls.SessionOverview.StrategyOverview.StrategyOverviewWorksheetControl
    Implements BrivoVik.Core.IReportJsonChartProvider

    Public Sub New()
        MyBase.New(UserOptions.GetInstance.SessionLength, UserOptions.GetInstance.NumberOfLapsInSession)
        ' The constructor subscribes here, so each scoreboard request from the strategy overview
        ' reaches AddNewCarScoreboard below.
        AddHandler MyBase.StrategyOverview.AddNewCarScoreboard, AddressOf AddNewCarScoreboard
    End Sub

    Public Function GetJSONChartItem() As BrivoVik.Core.JSONBaseD3Item() Implements BrivoVik.Core.IReportJsonChartProvider.GetJSONChartItem
        Return MyBase.StrategyOverview.GetJSONChartItem
    End Function

    Private Sub AddNewCarScoreboard(aCarID As String)
        Dim lCarScoreboard As New CarScoreboard3(aCarID)
        MyBase.RaiseAddNewWorksheetControlEvent(lCarScoreboard)
    End Sub

End Class
