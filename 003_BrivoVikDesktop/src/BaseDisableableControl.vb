''' <summary>
''' Lays a light grey rectangle over a user control while Disabled is true, and lets subclasses
''' raise SelectionCompleted. OnPaint draws the overlay after normal painting. Subclasses call
''' RegisterPaintEvents after InitializeComponent so their child controls get the same overlay. Each
''' real change of Disabled calls the overridable hook and then Refresh to repaint.
''' </summary>
Public Class BaseDisableableControl
    Public Event SelectionCompleted(ByVal sender As Object)
    Private myDisabled As Boolean = False
    Public Property Disabled() As Boolean
        Get
            Return myDisabled
        End Get
        Set(ByVal value As Boolean)
            ' Equal values are skipped, so the constructor's Disabled = False neither calls the
            ' hook nor repaints.
            If myDisabled <> value Then
                myDisabled = value
                HandleDisabledChanged(myDisabled)
                Refresh()
            End If
        End Set
    End Property

    Protected Overridable Sub HandleDisabledChanged(ByVal aNewVaue As Boolean)

    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Disabled = False
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        DrawGreyRectangle(New Object, e)
    End Sub

    Protected Sub DrawGreyRectangle(ByVal sender As Object, ByVal e As PaintEventArgs)
        If Disabled Then
            Using backBrush As New SolidBrush(Color.FromArgb(190, 190, 190))
                ' The control's own Size is used even when painting a child, so each child is
                ' covered from its own origin.
                e.Graphics.FillRectangle(backBrush, New Rectangle(New Point(0, 0), Size))
            End Using
        End If
    End Sub

    Protected Sub RegisterPaintEvents()
        ' Only children present at this call are hooked; controls added later are not greyed.
        For Each aControl As Control In Controls
            AddHandler aControl.Paint, AddressOf DrawGreyRectangle
        Next
    End Sub

    Protected Sub RaiseSelectionCompleteEvent()
        RaiseEvent SelectionCompleted(Me)
    End Sub

End Class
