' Runs a dialog over a supplied tree root: in AddNewItem mode the user types a name and picks a
' destination folder, and in OpenItem mode the user picks an existing item. The OK button tracks
' OkButtonEnabled through PropertyChanged: name edits and selection changes announce it, and a
' handler wired in the constructor re-reads it. HandleFinishWithForm validates, then copies the
' selected node's index path into the list the caller passed in and sets DialogResult to OK.
' Callers read NewItemName and IndexListForNewNode after the dialog closes.
Imports System.ComponentModel
Imports DevComponents.AdvTree
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.ProjectFramework

Public Class AddNewItemToTreeForm
    Inherits BrivoVik.WinFormsControls.BaseHHForm
    Implements INotifyPropertyChanged

    Public Enum FormType
        AddNewItem
        OpenItem
    End Enum

    Dim myRootNode As Node
    Dim myNewItemName As String
    Dim myRootIndexList As List(Of Integer)
    Dim myFormType As FormType

    Public Property NewItemName As String
        Get
            Return myNewItemName
        End Get
        Set(value As String)
            ' Only OkButtonEnabled is announced because the button handler is the only listener;
            ' assigning the same text raises nothing.
            If myNewItemName <> value Then
                myNewItemName = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OkButtonEnabled)))
            End If
        End Set
    End Property

    Public ReadOnly Property IndexListForNewNode As List(Of Integer)
        Get
            Return myRootIndexList
        End Get
    End Property

    Public ReadOnly Property IsValidNodeSelected As Boolean
        Get
            ' Open mode needs a selected node whose Tag is a ProjectTreeNodeItem; add mode always
            ' passes because HandleFinishWithForm later climbs to a folder.
            If myFormType = FormType.OpenItem Then
                Return ((tre_MainTree.SelectedNode IsNot Nothing) AndAlso TypeOf tre_MainTree.SelectedNode.Tag Is ProjectTreeNodeItem)
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property IsItemNameValid As Boolean
        Get
            If myFormType = FormType.AddNewItem Then
                ' VB string comparison treats Nothing as "", so both an unset and an empty name
                ' fail.
                Return myNewItemName <> ""
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property OkButtonEnabled As Boolean
        Get
            Return IsItemNameValid And IsValidNodeSelected
        End Get
    End Property

    Public Sub New(aRootNode As Node, defaultName As String, aRootIndexList As List(Of Integer),
                   aFormType As FormType, formTitleText As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myRootNode = aRootNode
        myFormType = aFormType
        ' Cancel is the default so that closing by the Cancel button or the window frame reports
        ' Cancel; only HandleFinishWithForm sets OK.
        DialogResult = DialogResult.Cancel
        Text = formTitleText
        Select Case myFormType
            Case FormType.AddNewItem
                Me.Size = New Size(290, 360)
                btn_Ok.Location = New Point(110, 298)
                btn_Cancel.Location = New Point(191, 298)
            Case FormType.OpenItem
                ' The open form is 30 pixels shorter and its buttons sit 26 pixels higher because
                ' the name row is hidden.
                Me.Size = New Size(290, 330)
                btn_Ok.Location = New Point(110, 272)
                btn_Cancel.Location = New Point(191, 272)
                tb_ItemName.Visible = False
                lbl_ItemName.Visible = False
        End Select
        tre_MainTree.Nodes.Clear()
        tre_MainTree.Nodes.Add(myRootNode)
        AddHandler tre_MainTree.SelectionChanged, Sub() Me.HandleNodeSelection()
        AddHandler tre_MainTree.NodeDoubleClick, AddressOf Me.HandleNodeDoubleClick
        NewItemName = defaultName
        ' OnPropertyChanged pushes each keystroke into NewItemName, so the OK button updates while
        ' typing.
        tb_ItemName.DataBindings.Add(New Binding("Text", Me, "NewItemName", False, DataSourceUpdateMode.OnPropertyChanged))
        ' Set directly because NewItemName was assigned before the PropertyChanged handler below
        ' existed.
        btn_Ok.Enabled = OkButtonEnabled
        AddHandler PropertyChanged, Sub(sender, e) If e.PropertyName = NameOf(OkButtonEnabled) Then btn_Ok.Enabled = OkButtonEnabled
        ' The caller's list object is kept and later filled in place, so the caller sees the
        ' result through its own reference.
        myRootIndexList = aRootIndexList
        tb_ItemName.Focus()
        tb_ItemName.SelectAll()
        ' KeyPreview lets the form's KeyPress handler see Return before the text box does.
        KeyPreview = True
    End Sub

    Private Sub HandleNodeSelection()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(OkButtonEnabled)))
    End Sub

    Private Sub HandleNodeDoubleClick(sender As Object, e As TreeNodeMouseEventArgs)
        If myFormType = FormType.OpenItem Then
            ' Selects the double-clicked node so validation checks the node under the mouse.
            tre_MainTree.SelectedNode = e.Node
            HandleFinishWithForm()
        End If
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.Close()
    End Sub

    Private Sub btn_Ok_Click(sender As Object, e As EventArgs) Handles btn_Ok.Click
        HandleFinishWithForm()
    End Sub

    Private Sub HandleFinishWithForm()
        ' Do some validation.
        Select Case myFormType
            Case FormType.AddNewItem
                If NewItemName = "" Then
                    MessageBox.Show("Please enter a name for the new item.")
                    Exit Sub
                End If
                If Not FileHelperFunctionsWinForms.FilenameIsOK(NewItemName) Then
                    MessageBox.Show("The name contains illegal characters.")
                    Exit Sub
                End If
                ' With nothing selected the root is used; otherwise the selection climbs parents
                ' until it reaches a folder, so picking an item inside folder A places the new
                ' item in A.
                If tre_MainTree.SelectedNode Is Nothing Then
                    tre_MainTree.SelectedNode = tre_MainTree.Nodes(0)
                Else
                    Do While Not TypeOf tre_MainTree.SelectedNode.Tag Is ProjectTreeFolder
                        tre_MainTree.SelectedNode = tre_MainTree.SelectedNode.Parent
                    Loop
                End If
            Case FormType.OpenItem
                ' Returns silently, leaving the dialog open.
                If tre_MainTree.SelectedNode Is Nothing OrElse Not TypeOf tre_MainTree.SelectedNode.Tag Is ProjectTreeNodeItem Then
                    Exit Sub
                End If
        End Select
        Dim indexList As List(Of Integer) = ProjectUtilities.GenerateNodeIndexList(tre_MainTree.SelectedNode)
        ' Clear then AddRange keeps the caller's list object instead of replacing it.
        myRootIndexList.Clear()
        myRootIndexList.AddRange(indexList)
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub AddNewItemToTreeForm_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        ' Return only finishes when the name box has focus, which never happens in open mode
        ' because the box is hidden.
        If e.KeyChar = ChrW(Keys.Return) And tb_ItemName.Focused Then
            e.Handled = True
            Me.HandleFinishWithForm()
        End If
    End Sub

    Private Sub AddNewItemToTreeForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.tb_ItemName.Focus()
        tb_ItemName.SelectAll()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
