' A wizard panel that ties its close button to its disabled state, keeps a header label sized to
' the panel, and sends markup link clicks either to listeners of OpenHelpFile or to the shell.
Imports BrivoVik.Desktop.Definitions
Imports DevComponents.DotNetBar

Public Class CreateDisplays
    Inherits BrivoVik.Desktop.BaseDisableableControl

    Public Event OpenHelpFile()

    Public Sub New()

        ' This call is required by designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RegisterPaintEvents()
    End Sub

    Protected Overrides Sub HandleDisabledChanged(ByVal aNewVaue As Boolean)
        MyBase.HandleDisabledChanged(aNewVaue)
        ' Disabling the control also disables the close button, and re-enabling it restores the
        ' button.
        btn_CloseWizard.Enabled = Not aNewVaue
    End Sub

    Private Sub btn_MoveNext_Click(sender As System.Object, e As System.EventArgs)
        RaiseSelectionCompleteEvent()
    End Sub

    Private Sub SelectChampionship_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        LabelWithAutoSizeText1.Width = MyBase.Width
        ' The label spans the full width and takes 15% of the height, so a 267-pixel-tall control
        ' gives CInt(40.05) = 40 pixels.
        LabelWithAutoSizeText1.Height = CInt(Me.Height * 0.15)
    End Sub

    Private Sub LabelX2_MarkupLinkClick(sender As Object, e As MarkupLinkClickEventArgs)
        ' Only the exact HELPFILE target raises the event; every other link is opened through the
        ' shell.
        If e.HRef = "HELPFILE" Then
            RaiseEvent OpenHelpFile()
        Else
            BeldeVel.Core.NETCore.Helpers.ProcessHelpers.StartProcessWithShell(e.HRef)
        End If

    End Sub
End Class
