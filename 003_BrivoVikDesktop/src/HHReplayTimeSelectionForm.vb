''' <summary>
''' Dialog that reads a duration as hours, minutes and seconds from three bound text boxes and, on
''' OK, returns it in seconds as TotalTime.
''' </summary>
Public Class HHReplayTimeSelectionForm
  Inherits WinFormsControls.BaseHHForm

#Region "Properties"

  Public Property TotalTime As Double
  
  Public Property Hours As Double = 0
  Public Property Minutes As Double = 0
  Public Property Seconds As Double = 0

#End Region

#Region "Construction and Destruction"

  Public Sub New()

    InitializeComponent()

    ' OnPropertyChanged pushes each keystroke into the property at once, so the OK handler reads
    ' current values.
    Me.tb_Hours.DataBindings.Add(New Binding("Text", Me, "Hours", False, DataSourceUpdateMode.OnPropertyChanged))
    Me.tb_Minutes.DataBindings.Add(New Binding("Text", Me, "Minutes", False, DataSourceUpdateMode.OnPropertyChanged))
    Me.tb_Seconds.DataBindings.Add(New Binding("Text", Me, "Seconds", False, DataSourceUpdateMode.OnPropertyChanged))

  End Sub

#End Region

#Region "Event Handlers"

  Private Sub btn_Ok_Click(sender As Object, e As EventArgs) Handles btn_Ok.Click
    
    ' Converts to seconds, e.g. 1 h, 2 min, 3 s gives 3600 + 120 + 3 = 3723.
    TotalTime = Me.Hours * 3600 + Me.Minutes * 60 + Me.Seconds
    
    Me.DialogResult = DialogResult.OK
    Me.Close()

  End Sub

  Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click

    ' Closes without computing TotalTime.
    Me.Close()

  End Sub

#End Region

End Class
