Option Explicit On

Public Class SelectTrack
    Inherits BaseDisableableControl

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        RegisterPaintEvents()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub btn_MoveNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RaiseSelectionCompleteEvent()
    End Sub

    Private Sub SelectChampionship_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        LabelWithAutoSizeText1.Width = Width
        ' Matches the 15 percent title row of TableLayoutPanel1; a height of 418 gives CInt(62.7)
        ' = 63.
        LabelWithAutoSizeText1.Height = CInt(CDbl(Height) * 0.15)
    End Sub
End Class
