Imports BeldeVel.Core.WinForms.Controls.AutoScaleText

Public Class SelectChampionship

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RegisterPaintEvents()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub btn_MoveNext_Click(sender As Object, e As EventArgs)
        RaiseSelectionCompleteEvent()
    End Sub

    Private Sub SelectChampionship_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        LabelWithAutoSizeText1.Width = Me.Width
        ' Matches the 15% top row; the Double rounds to Integer, e.g. 352 * 0.15 = 52.8 becomes
        ' 53.
        LabelWithAutoSizeText1.Height = Me.Height * 0.15
    End Sub

End Class
