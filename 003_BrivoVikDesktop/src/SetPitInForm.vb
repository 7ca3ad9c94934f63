''' <summary>
''' Dialog that collects a car ID list and an add-start-finish-and-pit-out flag, both bound two-way
''' to its own properties. The flag is stored in user settings and saved on each change, while the
''' ID list lives only in the form. OK and Cancel set the dialog result that ShowDialog returns.
''' </summary>
Public Class SetPitInForm

#Region "Property, Declaration and Initializors"
    Private _CarIDList As String

    Public Property CarIDList() As String
        Get
            Return _CarIDList
        End Get
        Set(ByVal value As String)
            _CarIDList = value
        End Set
    End Property

    Public Property AddSfAndPitOut() As Boolean
        Get
            Return My.Settings.ForceCarsToPitInAddSfAndPitOut
        End Get
        Set(ByVal value As Boolean)
            ' A checkbox change persists here at once, so Cancel does not undo it.
            My.Settings.ForceCarsToPitInAddSfAndPitOut = value
            My.Settings.Save()
        End Set
    End Property

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        tb_CarID.DataBindings.Add(New Binding("Text", Me, "CarIDList"))
        ' Bound to Me, so the checkbox starts from the saved setting.
        chb_AddSfAndPitOut.DataBindings.Add(New Binding("Checked", Me, "AddSfAndPitOut"))

    End Sub

#End Region

#Region "Buttons"

    Private Sub btn_OK_Click(sender As System.Object, e As System.EventArgs) Handles btn_OK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As System.Object, e As System.EventArgs) Handles btn_Cancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
#End Region

End Class
