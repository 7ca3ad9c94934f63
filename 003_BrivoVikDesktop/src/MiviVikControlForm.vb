''' <summary>
''' Sets up a window with a stopwatch icon and a caption taken from the given title, falling back to
''' a default when the title is empty. F12 key releases are passed on through ControlFormKeyPress.
''' RecoverIconAndText puts back the icon and the title stored at construction.
''' </summary>
Public Class MiviVikControlForm

    Private myTitleText As String

    Public Sub New(titleText As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Me.Icon = My.Resources._1335921394_stop_watch_time
        AddHandler Me.KeyUp, AddressOf KeyboardShortcuts
        ' With KeyPreview on, the form's KeyUp fires before child controls handle the key, so F12
        ' is caught whichever control has focus.
        Me.KeyPreview = True

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        myTitleText = titleText
        ' In VB, comparing with "" also matches Nothing, so a null title also gets the default.
        If myTitleText = "" Then
            myTitleText = "HH Live Timing"
        End If
        Me.Text = myTitleText
    End Sub

    Private Sub KeyboardShortcuts(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        If e.KeyCode = Keys.F12 Then
            RaiseEvent ControlFormKeyPress(sender, e)
        End If
    End Sub

    Public Event ControlFormKeyPress(sender As Object, e As KeyEventArgs)

    Public Sub RecoverIconAndText()
        Me.Icon = My.Resources._1335921394_stop_watch_time
        Me.Text = myTitleText
    End Sub

End Class
