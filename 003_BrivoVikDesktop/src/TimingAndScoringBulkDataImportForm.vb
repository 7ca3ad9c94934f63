' Gathers the settings for a bulk timing-and-scoring import: one or more CSV files, a protocol
' from a fixed list, a race or practice session type and a merge flag. The form binds its own
' properties to its controls and raises PropertyChanged for the session pair. The protocol and
' session type are read from and written to application settings. After the dialog closes with OK,
' the caller reads the choices through GetFiles, GetProtocol and GetSessionType.
Imports System.ComponentModel
Imports System.IO
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums

Public Class TimingAndScoringBulkDataImportForm
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Display names shown in the combo box. GetProtocol matches these exact strings, and the
    ''' constructor falls back to the first entry.
    ''' </summary>
    Private myProtocols As String() = {"WEC/ELMS/AsLMS Alkamel", "IMSA Alkamel", "IMSA Timing"}

    Private myFileInputControl As FileInputControl
    Private _MergeFiles As Boolean = False

    ''' <summary>
    ''' Updated from the checkbox through its binding. The setter raises no change event.
    ''' </summary>
    Public Property MergeFiles As Boolean
        Get
            Return _MergeFiles
        End Get
        Set(value As Boolean)
            If _MergeFiles = value Then Return

            _MergeFiles = value
        End Set
    End Property

    ''' <summary>
    ''' Backed directly by the saved setting, so there is no separate field and the last choice is
    ''' restored when the dialog opens again.
    ''' </summary>
    Public Property SelectedProtocol As String
        Get
            Return My.Settings.SelectedProtocolForBulkImport
        End Get
        Set(value As String)
            If String.Equals(SelectedProtocol, value, StringComparison.Ordinal) Then Return

            My.Settings.SelectedProtocolForBulkImport = value
        End Set
    End Property

    Public Property SessionIsRace As Boolean
        Get
            Return My.Settings.IsRaceForBulkImport
        End Get
        Set(value As Boolean)
            If SessionIsRace = value Then Return

            My.Settings.IsRaceForBulkImport = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SessionIsRace)))
        End Set
    End Property

    ''' <summary>
    ''' The inverse of the same setting that SessionIsRace uses, so the two values never agree, and
    ''' setting either one flips the other.
    ''' </summary>
    Public Property SessionIsPractice As Boolean
        Get
            Return Not My.Settings.IsRaceForBulkImport
        End Get
        Set(value As Boolean)
            If SessionIsPractice = value Then Return

            My.Settings.IsRaceForBulkImport = (Not value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SessionIsPractice)))
        End Set
    End Property

    Public Sub New()
        InitializeComponent()

        ' Preset to Cancel, so closing by the Cancel button or the window frame reports Cancel.
        ' Only btn_Ok_Click changes it.
        DialogResult = DialogResult.Cancel
        ' A saved name that is not in the list would have nothing to select in the combo box, so
        ' it is replaced by the first entry before the binding is made.
        If Not myProtocols.Contains(My.Settings.SelectedProtocolForBulkImport) Then
            My.Settings.SelectedProtocolForBulkImport = myProtocols(0)
        End If
        cmb_Protocols.DataSource = myProtocols

        ' Built in code rather than in the designer, then placed in row 2 across four columns of
        ' the layout.
        myFileInputControl = New FileInputControl("CSV|*.csv", "T&&S Import File", True, True)
        TableLayoutPanel1.Controls.Add(myFileInputControl)
        TableLayoutPanel1.SetColumnSpan(myFileInputControl, 4)
        TableLayoutPanel1.SetRow(myFileInputControl, 2)
        myFileInputControl.Dock = DockStyle.Fill


        ' OnPropertyChanged writes each control change into the property at once, instead of
        ' waiting for focus to leave the control.
        btn_RaceSession.DataBindings.Add(New Binding("Checked", Me, NameOf(SessionIsRace), False, DataSourceUpdateMode.OnPropertyChanged))
        btn_TimedSession.DataBindings.Add(New Binding("Checked", Me, NameOf(SessionIsPractice), False, DataSourceUpdateMode.OnPropertyChanged))
        cmb_Protocols.DataBindings.Add(New Binding("SelectedItem", Me, NameOf(SelectedProtocol), False, DataSourceUpdateMode.OnPropertyChanged))
        chb_MergeFiles.DataBindings.Add("Checked", Me, NameOf(MergeFiles), False, DataSourceUpdateMode.OnPropertyChanged)

        If SelectedProtocol = "" Then
            SelectedProtocol = "WEC/ELMS/AsLMS Alkamel"
        End If

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Forcing Checked here means a click on the already-chosen button never clears it, so one
    ''' session type stays selected. Clearing the other button keeps the pair in step where the
    ''' binding does not refresh it (Mono refreshes a binding only on a &lt;Name&gt;Changed event).
    ''' </summary>
    Private Sub btn_TimedSession_Click(sender As Object, e As EventArgs) Handles btn_TimedSession.Click
        btn_TimedSession.Checked = True
        btn_RaceSession.Checked = False
    End Sub

    ''' <summary>
    ''' The mirror of the handler above, with the roles of the two buttons swapped.
    ''' </summary>
    Private Sub btn_RaceSession_Click(sender As Object, e As EventArgs) Handles btn_RaceSession.Click
        btn_RaceSession.Checked = True
        btn_TimedSession.Checked = False
    End Sub

    Private Sub btn_Ok_Click(sender As Object, e As EventArgs) Handles btn_Ok.Click
        ' Set before Close so the caller of ShowDialog receives OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Close()
    End Sub


    ''' <summary>
    ''' Wraps each selected path in its own one-element list, so three chosen files give three inner
    ''' lists of one path each. With no selection the outer list is empty.
    ''' </summary>
    Public Function GetFiles() As List(Of List(Of String))
        Dim iFiles As New List(Of List(Of String))


        If myFileInputControl.UserSelectedFiles Is Nothing Then
            Return iFiles
        End If

        For i As Integer = 0 To myFileInputControl.UserSelectedFiles.Count - 1
            iFiles.Add({myFileInputControl.UserSelectedFiles(i)}.ToList)
        Next

        Return iFiles
    End Function

    ''' <summary>
    ''' Translates the displayed protocol name into a fixed identifier. The Case strings must match
    ''' the entries in myProtocols exactly.
    ''' </summary>
    Public Function GetProtocol() As Guid
        Dim iProtocolCode As Guid
        Select Case SelectedProtocol
            Case "WEC/ELMS/AsLMS Alkamel"
                iProtocolCode = Guid.Parse("{335AF1CC-835F-477F-8D1A-321478172E7B}")
            Case "IMSA Alkamel"
                iProtocolCode = Guid.Parse("{3C18935B-7B0A-48C7-B68F-816ED972B2BF}")
            Case "IMSA Timing"
                iProtocolCode = Guid.Parse("{DCC37CBB-FBAD-4BEF-9C1D-AB5363FAF5DB}")
        End Select

        Return iProtocolCode
    End Function

    ''' <summary>
    ''' Any state other than race is reported as practice.
    ''' </summary>
    Public Function GetSessionType() As eSessionType
        If SessionIsRace Then
            Return eSessionType.Race
        End If

        Return eSessionType.Practice
    End Function
End Class
