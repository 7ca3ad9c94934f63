' Hosts a selection step: it keeps the auto-size label spanning the control, raises the completion
' event from the next button, and opens clicked markup links through the shell.
Imports BeldeVel.Core.NETCore.Helpers
Imports BeldeVel.Core.WinForms.Controls.AutoScaleText

Public Class SelectData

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
        ' The label takes 15% of the control's height, so a 400-pixel-tall control gives a
        ' 60-pixel label.
        LabelWithAutoSizeText1.Height = Me.Height * 0.15
    End Sub

    Private Sub LabelX1_MarkupLinkClick(sender As Object, e As DevComponents.DotNetBar.MarkupLinkClickEventArgs) Handles LabelX1.MarkupLinkClick
        ProcessHelpers.StartProcessWithShell(e.HRef)
    End Sub

End Class
