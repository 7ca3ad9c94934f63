Imports BrivoVik.WinFormsControls.SessionOverview.BaseItems
Partial Public Class LapOverviewDesignable
  Inherits BaseOverview(Of Guid, LapOverviewOptions, LapOverviewLap, LapOverviewCar)

  Public Sub New()
    ' Session length is in hours and scaled to seconds. Without user options, 21600 s (6 h) and
    ' 100 laps are assumed.
    MyBase.New(If(UserOptions.GetInstance() IsNot Nothing, UserOptions.GetInstance().SessionLength * 3600, 21600),
               If(UserOptions.GetInstance() IsNot Nothing, UserOptions.GetInstance().NumberOfLapsInSession, 100))
    ' This call is required by the Windows Form Designer.
    InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.

  End Sub

  Protected Overrides Function GetNewOptionsInstance() As LapOverviewOptions
    GetNewOptionsInstance = New LapOverviewOptions()
  End Function
End Class
