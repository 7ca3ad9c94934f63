''' <summary>
''' Dialog that collects a car number plus optional lap, elapsed-time and stint values for the
''' caller to read back. Two checkboxes switch their input groups on and off. Each text box writes
''' straight into a public property of the form through data binding. The caller should check for
''' DialogResult.OK before using the properties, because closing the form any other way leaves the
''' result as Cancel.
''' </summary>
Public Class UpdateSessionStateForm

    Public Property CarNumber As String = "1"

    Public ReadOnly Property LapNumberAndETEnabled As Boolean
        Get
            Return Me.chb_LapNoAndEt.Checked
        End Get
    End Property

    Public ReadOnly Property StintNumberEnabled As Boolean
        Get
            Return Me.chb_StintNumber.Checked
        End Get
    End Property

    Public Property NumberOfLapsCompleted As Integer = -1

    Public Property ElapsedTimeAtLastSFCrossing As Double = -1

    Public Property CurrentStintNumber As Integer = -1

    Public Property StartingLapNumberOfCurrentStint As Integer = -1

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DialogResult = DialogResult.Cancel
        ' With both boxes unchecked, the bindings below make both groups start disabled.
        Me.chb_LapNoAndEt.Checked = False
        Me.chb_StintNumber.Checked = False
        ' The group's Enabled follows the checkbox's Checked as soon as it changes.
        Me.grp_LapNoAndEt.DataBindings.Add("Enabled", Me.chb_LapNoAndEt, "Checked", True, DataSourceUpdateMode.OnPropertyChanged)
        Me.grp_StintNumber.DataBindings.Add("Enabled", Me.chb_StintNumber, "Checked", True, DataSourceUpdateMode.OnPropertyChanged)
        Me.tb_CarNumber.DataBindings.Add("Text", Me, "CarNumber", True, DataSourceUpdateMode.OnPropertyChanged)
        ' With formatting on, the box first shows the property's current value, such as -1, and
        ' typed text is parsed into the Integer or Double property on each change.
        Me.tb_LapNumber.DataBindings.Add("Text", Me, "NumberOfLapsCompleted", True, DataSourceUpdateMode.OnPropertyChanged)
        Me.tb_ElapsedTime.DataBindings.Add("Text", Me, "ElapsedTimeAtLastSFCrossing", True, DataSourceUpdateMode.OnPropertyChanged)
        Me.tb_StintsCompleted.DataBindings.Add("Text", Me, "CurrentStintNumber", True, DataSourceUpdateMode.OnPropertyChanged)
        Me.tb_StartLapOfCurrentStint.DataBindings.Add("Text", Me, "StartingLapNumberOfCurrentStint", True, DataSourceUpdateMode.OnPropertyChanged)

    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' OK only sets the result, because the bindings have already pushed the typed values into the
    ''' properties.
    ''' </summary>
    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
