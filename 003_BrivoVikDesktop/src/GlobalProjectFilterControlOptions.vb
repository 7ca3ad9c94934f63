' Shows a dialog that lists the given filterable controls as unchecked checkbox nodes in a tree.
' When OK is pressed, it applies the filter object given to the constructor to the filter object
' of each checked control, then closes with an OK result. Cancel closes with a Cancel result, and
' the select button flips every node at once.
Imports BrivoVik.WinFormsControls.Filtering

Public Class GlobalProjectFilterControlOptions

    Public Event CloneControlFilterAndAddToProject()
    Public Event ApplyProjectFilterObjectToControl(aFilterObject As BrivoVik.WinFormsControls.Filtering.FilterObject)

    Private myListOfIFilterableControls As List(Of IFilterableControl)
    Private myFilterObject As FilterObject


    Public Sub New(aListOfFilterableControls As List(Of IFilterableControl), aFilterObject As FilterObject)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        myListOfIFilterableControls = aListOfFilterableControls
        myFilterObject = aFilterObject

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        AdvTree1.Nodes.Clear()
        ' One node per control, in list order; the OK handler pairs node i with list item i, so
        ' the tree must not be reordered or filtered.
        For Each itm As BrivoVik.WinFormsControls.Filtering.IFilterableControl In aListOfFilterableControls
            Dim myNode As DevComponents.AdvTree.Node = New DevComponents.AdvTree.Node(itm.Name)
            myNode.CheckBoxVisible = True
            myNode.Checked = False
            AdvTree1.Nodes.Add(myNode)
        Next
    End Sub

    Private Sub btn_Close_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btn_Apply_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        For i As Integer = 0 To AdvTree1.Nodes.Count - 1

            If AdvTree1.Nodes.Item(i).Checked Then
                ' Each checked control's own FilterObject receives the same stored filter object.
                myListOfIFilterableControls(i).FilterObject.ApplyFilterProjectObjectToControl(myFilterObject)
            End If

        Next

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btn_SelectAll_Click(sender As Object, e As EventArgs) Handles btn_SelectAll.Click
        If AdvTree1.Nodes.Count = 0 Then Exit Sub
        ' The new state is the inverse of the first node's state, so all nodes end up alike; e.g.
        ' if the first node is checked, a press unchecks every node.
        Dim myCheckStatus As Boolean = Not AdvTree1.Nodes(0).Checked()
        For i As Integer = 0 To AdvTree1.Nodes.Count - 1
            AdvTree1.Nodes.Item(i).Checked = myCheckStatus
        Next

    End Sub

End Class
