' Collects a directory and a name for a new project, plus an optional template, and closes with
' DialogResult.OK only after all three pass validation. The two text boxes are data-bound to
' ProjectDirectory and ProjectName. ProjectDirectory lives in application settings, so the last
' directory used carries over between sessions. Until the user types in the name box, each change
' of directory generates a default name that does not collide with an existing folder there. The
' template list comes from the subfolders of a Template Projects folder under My Documents, with
' "Empty Project" first, and the template chosen last time is preselected.
Imports System.ComponentModel
Imports System.IO
Imports BrivoVik.Core
Imports BeldeVel.Core
Imports BeldeVel.Core.Logging
Imports BeldeVel.Core.Logging.DialogResources
Imports BeldeVel.Core.WinForms
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.WinFormsControls
Imports PropertyChanged


<AddINotifyPropertyChangedInterface>
Public Class NewProjectForm
    Inherits BaseHHForm
    Implements INotifyPropertyChanged

    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)

    Public Property ProjectDirectory As String
        Get
            ' There is no backing field: the getter reads the setting directly, so a value the
            ' setter rejects leaves the previous directory in place.
            Return My.Settings.MRU_ProjectCreationDirectory
        End Get
        Set(value As String)
            ' The early return skips the warning and renaming when the binding writes back text
            ' that has not changed.
            If String.Equals(ProjectDirectory, value, StringComparison.Ordinal) Then Return

            ' The check is a case-insensitive substring test on the whole path, so any folder
            ' whose name contains the word also triggers it.
            If value.ToLower.Contains("onedrive") Then
                Dim result = MessageBox.Show(
                    "Your selected directory appears to be in OneDrive. This may cause:" & vbCrLf &
                    "• Sync conflicts" & vbCrLf &
                    "• Performance issues" & vbCrLf &
                    "• File locking problems" & vbCrLf & vbCrLf &
                    "It is recommended to select a directory outside of OneDrive." & vbCrLf & vbCrLf &
                    "Do you want to continue anyway?",
                    "OneDrive Location Warning",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Warning)

                ' Answering No returns before anything is stored, so the setting keeps its
                ' previous directory.
                If result = DialogResult.No Then Return
            End If

            ' A new directory is stored first, and only then is the name regenerated, because
            ' SetDefaultProjectName reads ProjectDirectory.
            If value <> My.Settings.MRU_ProjectCreationDirectory Then
                My.Settings.MRU_ProjectCreationDirectory = value

                If myAutoNameEnabled Then
                    SetDefaultProjectName()
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' This is the base for generated names and is replaced by the constructor argument when that
    ''' argument is non-empty.
    ''' </summary>
    Private myDefaultProjectName As String = "ZENDARIX Timing Project"
    ''' <summary>
    ''' Auto-naming is cleared on the first key press in the name box, and nothing in this form sets
    ''' it back.
    ''' </summary>
    Private myAutoNameEnabled As Boolean = True
    Private myProjectName As String = "ZENDARIX Timing Project"
    Property ProjectName() As String
        Get
            Return myProjectName
        End Get
        Set(ByVal value As String)
            If String.Equals(myProjectName, value, StringComparison.Ordinal) Then Return
            If myProjectName <> value Then
                myProjectName = value
                ' Raising the event lets the bound name box refresh when SetDefaultProjectName
                ' assigns a name from code.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProjectName"))
            End If
        End Set
    End Property


    ReadOnly Property TemplateName As String
        Get
            Return AdvTree1.SelectedNode.Text
        End Get
    End Property

    Public Sub New(ByVal aShowTemplateProjects As Boolean, ByVal aDefaultFileName As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        If aDefaultFileName <> "" Then
            myDefaultProjectName = aDefaultFileName
        End If

        ' OnPropertyChanged writes each keystroke to the property, so the directory setter runs on
        ' every character typed.
        tb_ProjectDirectory.DataBindings.Add(New Binding("Text", Me, "ProjectDirectory", False, DataSourceUpdateMode.OnPropertyChanged))
        tb_ProjectName.DataBindings.Add(New Binding("Text", Me, "ProjectName", False, DataSourceUpdateMode.OnPropertyChanged))

        AddHandler tb_ProjectName.KeyPress, AddressOf HandleKeyPress_ProjectName

        Dim dirTemplateProjects As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BrivoVik\Template Projects")
        ' Create does nothing if the folder already exists, and it keeps GetDirectories from
        ' failing the first time the program runs.
        dirTemplateProjects.Create()
        Dim allDirectories() As DirectoryInfo = dirTemplateProjects.GetDirectories()

        Dim projectTemplates As New List(Of String)
        ' "Empty Project" is always at index 0, which makes it the fallback selection.
        projectTemplates.Add("Empty Project")

        For i As Integer = 0 To allDirectories.Count - 1
            projectTemplates.Add(allDirectories(i).Name)
        Next

        AdvTree1.DataSource = projectTemplates.ToArray

        For Each lNode As DevComponents.AdvTree.Node In AdvTree1.Nodes
            If lNode.Text = "Empty Project" Then
                lNode.Image = My.Resources.BlankFile_48
            Else
                lNode.Image = My.Resources.HHProject_48_Grey
            End If
        Next

        ' If the saved template name no longer matches a folder, the index stays 0. For example, a
        ' saved "B" against [Empty Project, A, B] selects index 2.
        Dim selectedIndex As Integer = 0
        For i As Integer = 0 To projectTemplates.Count - 1
            If projectTemplates(i) = My.Settings.MRU_ProjectTemplateName Then
                selectedIndex = i
            End If
        Next


        If selectedIndex >= 0 Then AdvTree1.SelectedIndex = selectedIndex

        SetDefaultProjectName()

        Me.KeyPreview = True
        ' Starting from Cancel means any close other than a successful finish reports Cancel.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel

        ' This branch hides the tree and shrinks the form by the tree's height. The hidden tree's
        ' selection still feeds TemplateName and the saved template name.
        If Not aShowTemplateProjects Then
            lbl_ProjectTemplateTitle.Font = New Font(lbl_ProjectTemplateTitle.Font.FontFamily, 10)
            lbl_ProjectTemplateTitle.Text = "*.hht files are now being converted back to unarchived projects.  Please choose where you would like this new project to be saved:"
            TableLayoutPanel1.RowStyles.Item(0).Height = 44
            AdvTree1.Visible = False
            Me.Height -= AdvTree1.Height
        End If
    End Sub



    ''' <summary>
    ''' Each time the sender scroll bar's visibility changes, it is set visible again.
    ''' </summary>
    Private Sub HandleScrollbarVisibleChanged(sender As Object, e As EventArgs)
        CType(sender, VScrollBar).Visible = True
    End Sub

    Private Sub HandleKeyPress_ProjectName()
        myAutoNameEnabled = False
    End Sub

    Private Sub HandleTextChanged_ProjectDirectory()
        If myAutoNameEnabled Then
            SetDefaultProjectName()
        End If
    End Sub


    ''' <summary>
    ''' Names get a suffix starting at 1 until no folder of that name exists. For example, with "X"
    ''' and "X 1" present, the loop tries X, then X 1, then X 2, and returns "X 2". If the directory
    ''' is invalid, the current name stays as it is.
    ''' </summary>
    Private Sub SetDefaultProjectName()
        If DirectoryIsValid(ProjectDirectory) Then
            Dim name = myDefaultProjectName
            Dim completeName = name
            Dim counter = 1

            While Directory.Exists(ProjectDirectory.TrimEnd("\"c) & "\" & completeName)
                completeName = name & " " & counter
                counter += 1
            End While

            ProjectName = completeName
        End If
    End Sub

    Private Sub btn_BrowseDirectory_Click(sender As Object, e As EventArgs) Handles btn_BrowseDirectory.Click
        Dim fbd As FolderBrowserDialog = New FolderBrowserDialog

        If (fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            ProjectDirectory = fbd.SelectedPath
            ' The setter raises no change notification, so ReadValue copies the stored directory
            ' back into the text box.
            tb_ProjectDirectory.DataBindings(0).ReadValue()
        End If
    End Sub

    Private Sub btn_Ok_Click(sender As Object, e As EventArgs) Handles btn_Ok.Click
        HandleFinishWithForm()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' A name is rejected if it contains any character the platform disallows in file names, or an
    ''' apostrophe. An empty name passes this check, but HandleFinishWithForm rejects it earlier.
    ''' </summary>
    Private Function FileNameIsValid(aFileName As String) As Boolean

        Dim invalidChars = Path.GetInvalidFileNameChars

        For Each curChar As Char In invalidChars
            If aFileName.Contains(curChar) Then
                Return False
            End If
        Next

        If aFileName.Contains("'") Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' A missing directory is tested by creating it and then deleting it. Any exception, such as a
    ''' malformed path or denied access, yields False.
    ''' </summary>
    Private Function DirectoryIsValid(aDirectoryPath As String) As Boolean
        If aDirectoryPath.Contains("'") Then
            Return False
        Else
            Try
                If Directory.Exists(aDirectoryPath) Then
                    Return True
                Else
                    Directory.CreateDirectory(aDirectoryPath)
                    Directory.Delete(aDirectoryPath)
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function


    ''' <summary>
    ''' Because KeyPreview is on, Enter pressed in any control reaches this handler first. Setting
    ''' Handled keeps the control from also processing the key.
    ''' </summary>
    Private Sub AddNewItemToTreeForm_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = Chr(Keys.Enter) Then
            e.Handled = True
            HandleFinishWithForm()
        End If
    End Sub


    Private Sub HandleFinishWithForm()
        ' Both the directory and the name must be non-empty before any further check runs.
        If ProjectDirectory <> "" And myProjectName <> "" Then
            If DirectoryIsValid(ProjectDirectory) AndAlso FileNameIsValid(myProjectName) AndAlso FileHelperFunctionsWinForms.GetFolderAccess(ProjectDirectory) Then
                ' TrimEnd keeps a directory that ends in a backslash from producing a doubled
                ' separator.
                Dim projFilePath As String = ProjectDirectory.TrimEnd("\") & "\" & myProjectName
                If Directory.Exists(projFilePath) Then
                    MessageBox.Show("A directory with this project name already exists in this location.  Please choose a different name for your project.", "Error Creating Project", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    ' The template is saved as the most recent one only when the project is
                    ' actually accepted.
                    My.Settings.MRU_ProjectTemplateName = AdvTree1.SelectedNode.Text
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            Else
                ' The checks run again in the same order so the message names the first one that
                ' fails. The last branch is reached only if a check gives a different result on
                ' this second call.
                If (Not DirectoryIsValid(ProjectDirectory)) Then
                    MessageBox.Show("Please enter a valid directory", "Error Creating Project", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ElseIf (FileNameIsValid(myProjectName) = False) Then
                    MessageBox.Show("Please enter a valid project name", "Error Creating Project", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ElseIf Not FileHelperFunctionsWinForms.GetFolderAccess(ProjectDirectory) Then
                    MessageBox.Show("ZENDARIX Timing does not have permission to write to the directory:" & vbCrLf & ProjectDirectory & vbCrLf & "Please try another location, or try running the software with Administrator privileges.", "Error Creating Project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show("ZENDARIX Timing is unable to create the project in this location for an unknown reason.  Please try another location.  We will try to fix this issue.", "Error Creating Project", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    logger.InfoExt("{E644B692-D211-45B4-8D15-1A9860ED4C68}", "Unable to write project to location - failed for unknown reason: " & ProjectDirectory & " " & myProjectName)
                End If
            End If
        Else
            MessageBox.Show("Please enter project name and select directory", "Error Creating Project", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
