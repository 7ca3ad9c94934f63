' Provides a labelled file-path input that a host drives through IUserInputControl. The textbox is
' bound to UserSelectedFile, so typed text and button picks end up in the same property. A pick
' writes that property and then refreshes the textbox from it. Validation and GetUserInput read
' the same string, with several paths joined by semicolons.
Imports System.ComponentModel
Imports BeldeVel.Core
Imports BeldeVel.Core.WinForms
Imports BeldeVel.Core.WinForms.Helpers
Imports NLog

Public Class FileInputControl
    Implements IUserInputControl
    Private myFileFilterString As String
    ''' <summary>
    ''' When True, picks and validation treat UserSelectedFile as a semicolon-separated list.
    ''' </summary>
    Private myAllowMultipleFileSelection As Boolean = False

#Region "Property Definitions"
    Public Property UserSelectedFile As String = ""
    Public Property UserSelectedFiles As String() = {}
    Public Property IsRequired As Boolean = True
#End Region

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(aFileFilterString As String, aFileDescription As String, anAllowMultiFileSelection As Boolean,
                   anIsRequired As Boolean)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myFileFilterString = aFileFilterString
        myAllowMultipleFileSelection = anAllowMultiFileSelection
        IsRequired = anIsRequired
        If anIsRequired = False Then
            tb_FileLocation.WatermarkText = "Optional"
        End If
        lbl_FileDescription.Text = aFileDescription + ": "
        ' OnPropertyChanged copies each textbox edit into UserSelectedFile; this is the textbox's
        ' only binding, which the click handler relies on when it reads Item(0).
        tb_FileLocation.DataBindings.Add(New Binding("Text", Me, "UserSelectedFile", False,
            DataSourceUpdateMode.OnPropertyChanged))
        AddHandler btn_SelectFile.Click, AddressOf btn_SelectFile_Click
    End Sub

    Private Sub btn_SelectFile_Click(sender As Object, e As EventArgs)
        If myAllowMultipleFileSelection Then
            UserSelectedFiles = FileHelperFunctionsWinForms.GetLoadMultipleFilesPathWithSafetyTest(myFileFilterString, "")
            ' If the helper returns Nothing, UserSelectedFile keeps its previous value.
            If UserSelectedFiles IsNot Nothing Then
                Dim anOutput As String = ""
                For i As Integer = 0 To UserSelectedFiles.Count - 1
                    anOutput += UserSelectedFiles(i) + ";"
                Next
                ' Every path gets a trailing semicolon, so trimming drops the last one:
                ' {"a.txt","b.txt"} builds "a.txt;b.txt;" and ends as "a.txt;b.txt".
                anOutput = anOutput.Trim(";"c)
                UserSelectedFile = anOutput
            End If
        Else
            UserSelectedFile = FileHelperFunctionsWinForms.GetLoadFilePath(myFileFilterString, "")
        End If
        ' ReadValue copies the property's new value into the textbox so the shown path matches the
        ' pick.
        tb_FileLocation.DataBindings.Item(0).ReadValue()
    End Sub

    Public Sub SetAppearance() Implements IUserInputControl.SetAppearance
        btn_SelectFile.Height = tb_FileLocation.Height
        lbl_FileDescription.Height = tb_FileLocation.Height
    End Sub

    Public Function ValidateUserInput() As Boolean Implements IUserInputControl.ValidateUserInput
        ' An empty optional field passes without a file check; an empty required field falls
        ' through, and its empty path is tested.
        If UserSelectedFile = "" AndAlso IsRequired = False Then
            Return True
        End If
        ' Typed text is split as well, so in multi-select mode "a;b" is checked as two paths, and
        ' checking stops at the first one that fails.
        Dim aPaths As String() = If(myAllowMultipleFileSelection, UserSelectedFile.Split(";"c), {UserSelectedFile})
        For Each aPath As String In aPaths
            If Not FileHelperFunctionsWinForms.FileCanBeOpenedForWrite(aPath) Then
                MessageBox.Show("The chosen files cannot be accessed or do not exist.")
                Return False
            End If
        Next
        Return True
    End Function

    Public Function GetUserInput() As String Implements IUserInputControl.GetUserInput
        Return UserSelectedFile
    End Function

End Class
