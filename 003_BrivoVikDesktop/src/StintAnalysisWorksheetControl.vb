''' <summary>
''' Seeds the base stint analysis worksheet with session length and lap count from the shared user
''' options.
''' </summary>
Public Class StintAnalysisWorksheetControl
    Inherits BrivoVik.WinFormsControls.SessionOverview.StintAnalysis.StintAnalysisWorkSheetControl

    Public Sub New()
        MyBase.New(UserOptions.GetInstance.SessionLength, UserOptions.GetInstance.NumberOfLapsInSession)
    End Sub
End Class
