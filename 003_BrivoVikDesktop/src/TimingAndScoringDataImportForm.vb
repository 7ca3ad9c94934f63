' Dialog in which the user picks a data importer definition and a race or timed session, then
' fills in one input row for each file or parameter description that the definition lists for that
' session type. Both choices are stored in My.Settings and reach the combo box and the two session
' buttons through data bindings to form properties that raise PropertyChanged. UpdateForm throws
' away and rebuilds the input controls and resizes the form whenever either choice changes. OK
' validates every input before closing with DialogResult.OK, and the caller then reads GetFiles,
' GetProtocolID and GetSessionType.
Imports System.ComponentModel
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.WinFormsControls

Public Class TimingAndScoringDataImportForm
    Inherits BaseHHForm
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The input controls currently shown, in row order; UpdateForm disposes and refills it, and
    ''' GetFiles and the OK handler walk it in that same order.
    ''' </summary>
    Private myListOfFileInputControls As New List(Of IUserInputControl)
    Public Property SelectedImportDefinition As DataImporterDefinition
        Get
            Return mySelectedImportDefinition
        End Get
        Set(value As DataImporterDefinition)
            ' Object.Equals copes with Nothing on either side, and returning early keeps a binding
            ' write-back of the same item from rebuilding all inputs.
            If Object.Equals(mySelectedImportDefinition, value) Then
                Return
            End If

            mySelectedImportDefinition = value
            ' Storing the ID lets the constructor preselect this importer the next time the dialog
            ' opens.
            My.Settings.SelectedDataImporterID = mySelectedImportDefinition.ID
            UpdateForm()
        End Set
    End Property
    Private mySelectedImportDefinition As DataImporterDefinition

    ''' <summary>
    ''' SessionIsRace and SessionIsPractice are two views of one stored flag, so setting either
    ''' changes both, but each setter raises PropertyChanged only under its own name.
    ''' </summary>
    Public Property SessionIsRace As Boolean
        Get
            Return My.Settings.IsRaceForImport
        End Get
        Set(value As Boolean)

            ' Comparing with the stored flag skips unchanged writes, so a binding echoing the
            ' current value raises no event.
            If SessionIsRace = value Then
                Return
            End If

            My.Settings.IsRaceForImport = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SessionIsRace)))
        End Set
    End Property
    Public Property SessionIsPractice As Boolean
        Get
            Return Not My.Settings.IsRaceForImport
        End Get
        Set(value As Boolean)

            If SessionIsPractice = value Then
                Return
            End If
            My.Settings.IsRaceForImport = Not value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SessionIsPractice)))

        End Set
    End Property
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' DialogResult starts as Cancel, so any close other than through a validated OK reports
    ''' Cancel.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DialogResult = DialogResult.Cancel

        ' With OnPropertyChanged, picking an item in the combo box at once writes
        ' SelectedImportDefinition, whose setter rebuilds the inputs.
        Me.cmb_Protocols.DataBindings.Add(New Binding("SelectedItem", Me, NameOf(SelectedImportDefinition), False, DataSourceUpdateMode.OnPropertyChanged))

        cmb_Protocols.DisplayMember() = "Name"

        Dim allSessionAnalyzerProtocols = BrivoVik.Core.DataImportFactory.DataImporterDefinitions.Values

        Dim mySortedProtocolsList = allSessionAnalyzerProtocols.OrderBy(Function(x) x.Name).ToList

        cmb_Protocols.DataSource = mySortedProtocolsList

        ' Restores the importer saved in settings; when the stored ID matches no definition, the
        ' first one in alphabetical order is used.
        Dim selectedProtocol = mySortedProtocolsList.SingleOrDefault(Function(x) x.ID = My.Settings.SelectedDataImporterID)
        If selectedProtocol IsNot Nothing Then
            SelectedImportDefinition = selectedProtocol
        Else
            SelectedImportDefinition = mySortedProtocolsList(0)
        End If

        ' The two buttons bind to opposite properties of the same flag, so only one of them reads
        ' as checked.
        Me.btn_RaceSession.DataBindings.Add(New Binding("Checked", Me, NameOf(SessionIsRace), False, DataSourceUpdateMode.OnPropertyChanged))
        Me.btn_TimedSession.DataBindings.Add(New Binding("Checked", Me, NameOf(SessionIsPractice), False, DataSourceUpdateMode.OnPropertyChanged))

        UpdateForm()
    End Sub

    Private Sub btn_TimedSession_Click(sender As Object, e As EventArgs) Handles btn_TimedSession.Click
        ' Checking the button writes the session property through its binding, and clearing the
        ' other keeps the pair in step where the binding does not refresh it (Mono refreshes a
        ' binding only on a <Name>Changed event). The inputs are then rebuilt for that session type.
        btn_TimedSession.Checked = True
        btn_RaceSession.Checked = False
        UpdateForm()
    End Sub
    ''' <summary>
    ''' Same as the timed handler, with the roles of the two buttons swapped.
    ''' </summary>
    Private Sub btn_RaceSession_Click(sender As Object, e As EventArgs) Handles btn_RaceSession.Click
        btn_RaceSession.Checked = True
        btn_TimedSession.Checked = False
        UpdateForm()
    End Sub
    Private Sub UpdateForm()
        ' Guards calls made before any importer is chosen, such as a binding firing during
        ' construction.
        If SelectedImportDefinition Is Nothing Then
            Return
        End If

        ' Each old control is disabled, removed from the panel and disposed before the list is
        ' cleared, so no stale control stays in the layout.
        For Each myControl In myListOfFileInputControls
            DirectCast(myControl, Control).Enabled = False
            tlp_FileInputControls.Controls.Remove(myControl)
            DirectCast(myControl, Component).Dispose()
        Next
        myListOfFileInputControls.Clear()


        Dim myProtocolFileDescriptions As Object()
        ' The timed and race helpers each return that session type's description array for the
        ' importer ID, or Nothing when the ID is not in the factory dictionary.
        If SessionIsPractice Then
            myProtocolFileDescriptions = GetProtocolFileDescriptions_Timed(SelectedImportDefinition.ID)
        Else
            myProtocolFileDescriptions = GetProtocolFileDescriptions_Race(SelectedImportDefinition.ID)

        End If

        Dim control_column As Integer = 0
        Dim control_row As Integer = 0

        Dim myControlHeight As Integer = 31

        tlp_FileInputControls.RowCount = myProtocolFileDescriptions.Count
        tlp_FileInputControls.SuspendLayout()
        tlp_FileInputControls.RowStyles.Clear()

        For i = 0 To myProtocolFileDescriptions.Count - 1
            Dim myInputControl As IUserInputControl
            ' Each description is either a file description or a parameter description; members
            ' read from the Object element are resolved late-bound.
            If TypeOf myProtocolFileDescriptions(i) Is ProtocolFileDescription Then

                myInputControl = New FileInputControl(myProtocolFileDescriptions(i).FileType, myProtocolFileDescriptions(i).Description, False, CType(myProtocolFileDescriptions(i), ProtocolFileDescription).IsRequired)
            ElseIf TypeOf myProtocolFileDescriptions(i) Is ProtocolImportParameterDescription Then

                Dim myParaInputControl As New ParameterInputControl(myProtocolFileDescriptions(i).Description, CType(myProtocolFileDescriptions(i), ProtocolImportParameterDescription).InputTestFunction) With {
                    .UserEnteredParameter = CType(myProtocolFileDescriptions(i), ProtocolImportParameterDescription).DefaultValue}

                myInputControl = myParaInputControl
            End If

            CType(myInputControl, Control).Location = New Point(9, control_row + myControlHeight * control_column)
            ' Dock Fill makes the table cell, not Location, decide the control's final bounds.
            CType(myInputControl, Control).Dock = DockStyle.Fill

            Dim myRowStyle As RowStyle = New RowStyle(SizeType.Percent)

            tlp_FileInputControls.RowStyles.Add(myRowStyle)

            tlp_FileInputControls.Controls.Add(myInputControl)
            tlp_FileInputControls.SetRow(myInputControl, i)
            ' Every row gets an equal percentage share; four descriptions give 25 each.
            tlp_FileInputControls.RowStyles(i).Height = 1 / myProtocolFileDescriptions.Count * 100

            myListOfFileInputControls.Add(myInputControl)
            myInputControl.SetAppearance()

            control_column += 1
        Next

        tlp_FileInputControls.ResumeLayout()

        Dim UIScaleMultiplicator As Double = 1
        If myListOfFileInputControls.Count > 0 Then
            For Each myFileInputControl In myListOfFileInputControls
                If TypeOf myFileInputControl Is FileInputControl Then
                    ' The scale comes from the first file control's text box height against 20
                    ' pixels; a height of 30 gives (30-20)/20+1 = 1.5, and with no file control
                    ' the scale stays 1.
                    UIScaleMultiplicator = (DirectCast(myFileInputControl, FileInputControl).tb_FileLocation.Height - 20) / 20 + 1
                    Exit For
                End If
            Next
        End If

        ' Base height plus 35 scaled pixels for each row after the first; three rows at scale 1.5
        ' give 210 + 2 × 52.5 = 315.
        Dim AdditionalHeight As Integer = 140 * UIScaleMultiplicator + Math.Max(0, myProtocolFileDescriptions.Count - 1) * (35 * UIScaleMultiplicator)

        Me.Height = AdditionalHeight

    End Sub

    Private Function GetProtocolFileDescriptions_Timed(aProtocolID As Guid) As Object()
        Dim myProtocolDescription As Core.DataImporterDefinition = Nothing

        If Not BrivoVik.Core.DataImportFactory.DataImporterDefinitions.TryGetValue(aProtocolID, myProtocolDescription) Then
            Return Nothing
        End If

        Return myProtocolDescription.ProtocolImportDescriptionsTimedSession
    End Function

    Private Function GetProtocolFileDescriptions_Race(aProtocolID As Guid) As Object()
        Dim myProtocolDescription As Core.DataImporterDefinition = Nothing

        If Not BrivoVik.Core.DataImportFactory.DataImporterDefinitions.TryGetValue(aProtocolID, myProtocolDescription) Then
            Return Nothing
        End If

        Return myProtocolDescription.ProtocolImportDescriptionsRaceSession
    End Function

    ''' <summary>
    ''' The first input that fails validation stops the loop and leaves the dialog open, so the user
    ''' can correct it.
    ''' </summary>
    Private Sub btn_Ok_Click(sender As Object, e As EventArgs) Handles btn_Ok.Click

        For Each myInputControl In myListOfFileInputControls
            If myInputControl.ValidateUserInput() = False Then
                Return
            End If
        Next

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns one inner list holding one entry per input control, parameters included, in row
    ''' order, so index i matches description i.
    ''' </summary>
    Public Function GetFiles() As List(Of List(Of String))

        Dim myFileList As New List(Of String)

        For Each myInputControl In myListOfFileInputControls

            myFileList.Add(myInputControl.GetUserInput())

        Next

        Return {myFileList}.ToList
    End Function

    Public Function GetProtocolID() As Guid
        Return mySelectedImportDefinition.ID
    End Function

    ''' <summary>
    ''' Race when the stored flag is set, TimedSession otherwise, matching whichever button shows as
    ''' checked.
    ''' </summary>
    Public Function GetSessionType() As Enums.eSessionType

        If SessionIsRace Then
            Return Enums.eSessionType.Race
        Else
            Return Enums.eSessionType.TimedSession

        End If

    End Function

    ''' <summary>
    ''' Rebuilds the inputs again once the form loads.
    ''' </summary>
    Private Sub TimingAndScoringDataImportForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        UpdateForm()
    End Sub
End Class
