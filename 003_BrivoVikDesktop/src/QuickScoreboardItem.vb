''' <summary>
''' Lays the control out as a left column of two stacked half-height panels and a right panel of
''' half the width, recomputing this on construction and on every resize; position figures go to the
''' bottom-left label and gap figures to the right label, one pair per two lines.
''' </summary>
Public Class QuickScoreboardItem

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        HandleResize()
    End Sub

    Private Sub QuickScoreboardItem_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        HandleResize()
    End Sub

    Private Sub HandleResize()
        pnl_BottomLeft.Width = CInt(Me.Width / 2)
        pnl_BottomLeft.Height = CInt(Me.Height / 2)
        pnl_BottomLeft.Location = New Point(0, CInt(Me.Height / 2))

        pnl_TopLeft.Width = CInt(Me.Width / 2)
        pnl_TopLeft.Height = CInt(Me.Height / 2)
        pnl_TopLeft.Location = New Point(0, 0)

        pnl_Right.Width = CInt(Me.Width / 2)
    End Sub

    Public Sub UpdatePosition(pos As Integer, posInClass As Integer)
        lbl_BottomLeft.Text = pos & vbNewLine & posInClass
    End Sub

    Public Sub UpdateInformation(gap As String, gapInClass As String)
        lbl_Right.Text = gap & vbNewLine & gapInClass
    End Sub
End Class
