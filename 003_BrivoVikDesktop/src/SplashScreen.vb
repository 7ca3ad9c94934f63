Public Class SplashScreen

  Public Sub New(aVersion As String)
    InitializeComponent()

    lbl_Version.Text = aVersion.Substring(0, aVersion.LastIndexOf("."))
    lbl_Version.Location = New System.Drawing.Point(Me.Width - lbl_Version.Width - 20, lbl_Version.Location.Y)
  End Sub

  Private Sub SplashScreen_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Me.Invalidate()
  End Sub

End Class
