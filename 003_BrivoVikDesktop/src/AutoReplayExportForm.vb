' A worksheet panel where the user picks a folder and turns automatic replay export on or off,
' with the on/off state held in one flag. StartExport checks or creates the folder, then sets the
' flag and locks the folder inputs. StopExport clears the flag and unlocks them. Other code
' reports export results through NotifyExportCompleted and NotifyExportFailed, which move the work
' onto the UI thread and ignore reports while export is stopped or the panel is gone. The
' worksheet interface members keep the panel out of saved layouts and projects, and closing it
' stops export first.
Imports System.IO
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.WinFormsControls.Workbook


''' <summary>
''' Control that allows the user to configure automatic replay export on session switch.
''' </summary>
Public Class AutoReplayExportForm
    Implements IWorksheetControlInternal

    Private Shared ReadOnly logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)

    ''' <summary>
    ''' This is the only on/off state. Only StartExport and StopExport set it. IsEnabled,
    ''' CloseWorksheet and both notify methods read it.
    ''' </summary>
    Private _isEnabled As Boolean = False

    ''' <summary>
    ''' Gets whether auto-export is currently running.
    ''' </summary>
    Public ReadOnly Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
    End Property

    ''' <summary>
    ''' Gets the configured export folder path.
    ''' </summary>
    Public ReadOnly Property ExportFolder As String
        Get
            ' The path is trimmed here. StartExport checks and creates this same trimmed path.
            Return txt_FolderPath.Text.Trim()
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' The panel fills its worksheet host.
        Me.Dock = DockStyle.Fill
        ' Export starts off, so the button state matches what StopExport sets.
        btn_StopExport.Enabled = False
    End Sub

    Public Event RequestCloseWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.RequestCloseWorksheetEventHandler Implements IWorksheetControlInternal.RequestCloseWorksheet
    Public Event WorksheetNameChanged As Global.BrivoVik.Desktop.Definitions.Worksheet.WorksheetNameChangedEventHandler Implements IWorksheetControlInternal.WorksheetNameChanged
    Public Event AddNewWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler Implements IWorksheetControlInternal.AddNewWorksheet
    ''' <summary>
    ''' The host does not keep this panel in a saved layout, which fits with SaveToXML and
    ''' LoadFromXML doing nothing.
    ''' </summary>
    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar
        ' The panel's one ribbon bar is returned as a single-element array.
        Return New DevComponents.DotNetBar.RibbonBar() {rbn_AutoReplayExport}
    End Function

    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl
        Return Nothing
    End Function

    Public Property IsAddedToProject As Boolean = False Implements IWorksheetControlInternal.IsAddedToProject

    Public Sub LoadFromXML(ByVal parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControlInternal.LoadFromXML
        ' Nothing to load
    End Sub

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed
        Get
            Return False
        End Get
    End Property

    Public Property WorksheetName As String Implements IWorksheetControlInternal.WorksheetName
        Get
            Return Me.Name
        End Get
        Set(ByVal value As String)
            Me.Name = value
        End Set
    End Property
    Public Sub SaveToXML(ByVal parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControlInternal.SaveToXML
        ' Nothing to save
    End Sub

    ''' <summary>
    ''' Export is stopped before closing so the flag and controls are reset. Returning True means
    ''' closing is never refused.
    ''' </summary>
    Private Function CloseWorksheet() As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.CloseWorksheet
        If _isEnabled Then StopExport()
        Return True
    End Function

    Public Function GetRibbonBars() As PlugInFramework.HHRibbonBar() Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetRibbonBars
        Return Nothing
    End Function

    Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetIcon
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Each instance gets a fresh ID. It is not restored later, because SaveToXML writes nothing.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid

    Public ReadOnly Property ControlID As Guid Implements IWorksheetControlInternal.ControlID
        Get
            Return myControlID
        End Get
    End Property

#Region "UI Events"

    Private Sub btn_Browse_Click(sender As Object, e As EventArgs) Handles btn_Browse.Click
        Using fbd = New FolderBrowserDialog()
            ' The dialog opens on the current folder only if that folder exists. Otherwise it
            ' keeps its own default.
            If Not String.IsNullOrWhiteSpace(txt_FolderPath.Text) AndAlso IO.Directory.Exists(txt_FolderPath.Text) Then
                fbd.SelectedPath = txt_FolderPath.Text
            End If

            ' Cancelling leaves the text box as it was.
            If fbd.ShowDialog() = DialogResult.OK Then
                txt_FolderPath.Text = fbd.SelectedPath
            End If
        End Using
    End Sub

    Private Sub btn_StartExport_Click(sender As Object, e As EventArgs) Handles btn_StartExport.Click
        StartExport()
    End Sub

    Private Sub btn_StopExport_Click(sender As Object, e As EventArgs) Handles btn_StopExport.Click
        StopExport()
    End Sub

#End Region

    Private Sub StartExport()
        ' Text that is empty or only whitespace, such as "   ", is rejected here before the
        ' trimmed ExportFolder path is used.
        If String.IsNullOrWhiteSpace(txt_FolderPath.Text) Then
            MessageBox.Show("Please select an export folder first.", "No folder selected", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Example: the text "  C:\Exports " gives ExportFolder "C:\Exports", which is created if
        ' missing. If creation throws, the error is shown and the flag stays False.
        If Not IO.Directory.Exists(ExportFolder) Then
            Try
                IO.Directory.CreateDirectory(ExportFolder)
            Catch ex As Exception
                MessageBox.Show("The selected folder does not exist and could not be created." & Environment.NewLine & ex.Message, "Invalid folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
        End If

        ' This point is reached only when the folder exists or was just created. The folder inputs
        ' are disabled so the path cannot change while export is active.
        _isEnabled = True
        txt_FolderPath.Enabled = False
        btn_Browse.Enabled = False
        btn_StartExport.Enabled = False
        btn_StopExport.Enabled = True
        lbl_Status.Text = "Active — replays will be exported on session switch."
        lbl_Status.ForeColor = Color.DarkGreen
    End Sub

    Private Sub StopExport()
        ' This mirrors StartExport. Calling it while already stopped just sets the same state
        ' again.
        _isEnabled = False
        txt_FolderPath.Enabled = True
        btn_Browse.Enabled = True
        btn_StartExport.Enabled = True
        btn_StopExport.Enabled = False
        lbl_Status.Text = "Stopped."
        lbl_Status.ForeColor = Color.Gray
    End Sub

    ''' <summary>
    ''' Called when an export completes successfully.
    ''' Updates the status label on the UI thread.
    ''' </summary>
    Public Sub NotifyExportCompleted(ByVal sessionName As String, ByVal filePath As String)
        ' These checks come before InvokeRequired because BeginInvoke needs a live window handle.
        ' Without one, the report is dropped without notice.
        If Me.IsDisposed OrElse Me.Disposing OrElse Not Me.IsHandleCreated Then Return
        ' Reports that arrive after StopExport do not overwrite the "Stopped." status.
        If Not _isEnabled Then Return

        If Me.InvokeRequired Then
            ' When called from another thread, the method re-posts itself to the UI thread without
            ' blocking the caller. The queued call runs the checks again, so it is dropped if
            ' export stopped or the panel was disposed in the meantime.
            Me.BeginInvoke(New Action(Sub() NotifyExportCompleted(sessionName, filePath)))
            Return
        End If

        ' Example: the file path "D:\out\run1.rep" handled at 14:05:09 shows "Last export:
        ' run1.rep (14:05:09)". The time is when the UI thread runs this line.
        lbl_Status.Text = $"Last export: {Path.GetFileName(filePath)} ({DateTime.Now:HH:mm:ss})"
        lbl_Status.ForeColor = Color.DarkGreen
    End Sub

    ''' <summary>
    ''' Called when an export fails.
    ''' Updates the status label on the UI thread.
    ''' </summary>
    Public Sub NotifyExportFailed(ByVal sessionName As String, ByVal reason As String)
        If Me.IsDisposed OrElse Me.Disposing OrElse Not Me.IsHandleCreated Then Return
        If Not _isEnabled Then Return

        If Me.InvokeRequired Then
            ' This uses the same marshalling as NotifyExportCompleted, and the checks above run
            ' again on the UI thread.
            Me.BeginInvoke(New Action(Sub() NotifyExportFailed(sessionName, reason)))
            Return
        End If

        ' Example: session "Lap3" with reason "disk full" shows "Export failed for 'Lap3': disk
        ' full" in dark red until the next report or stop.
        lbl_Status.Text = $"Export failed for '{sessionName}': {reason}"
        lbl_Status.ForeColor = Color.DarkRed
    End Sub
End Class
