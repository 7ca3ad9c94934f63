''' <summary>
''' Greys its child controls when disabled and sizes the label with the control.
''' </summary>
Public Class ConfigureCars
    Public Sub New()
        InitializeComponent()
        RegisterPaintEvents()
    End Sub

    Private Sub btn_MoveNext_Click(sender As Object, e As EventArgs)
        RaiseSelectionCompleteEvent()
    End Sub

    Private Sub SelectChampionship_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        LabelWithAutoSizeText1.Width = Width
        ' The label takes 15% of the height, e.g. 200 gives 30.
        LabelWithAutoSizeText1.Height = CInt(Height * 0.15)
    End Sub
End Class
