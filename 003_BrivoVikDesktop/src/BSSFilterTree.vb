Option Explicit On

Imports DevComponents.AdvTree

''' <summary>
''' Check-box tree of the best sector scoreboard's boards, one node per board name, kept in step
''' with a BSSFilterObject. A name the filter has never seen is added as known and selected, so a
''' new board is shown by default.
''' </summary>
Public Class BSSFilterTree
    Inherits AdvTree

    Private myFilterObject As New BSSFilterObject

    Public Event FilterChanged()

    Public Sub New()
        MyBase.New()
        Me.BackColor = System.Drawing.SystemColors.Window
        AddHandler Me.AfterCheck, AddressOf HandleTreeCheck
    End Sub

    Public ReadOnly Property FilterObject As BSSFilterObject
        Get
            Return myFilterObject
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the nodes from the board names, in their order.
    ''' </summary>
    Public Sub UpdateNodes(ByVal aListOfNames As List(Of String))
        RemoveHandler Me.AfterCheck, AddressOf HandleTreeCheck
        Me.Nodes.Clear()
        For Each lName As String In aListOfNames
            If Not myFilterObject.IsObjectKnown(lName) Then
                myFilterObject.ListOfKnownObjects.Add(lName)
                If Not myFilterObject.IsObjectSelected(lName) Then myFilterObject.ListOfSelectedObjects.Add(lName)
            End If
            Dim lNode As New Node()
            lNode.Text = lName
            lNode.Name = lName
            lNode.CheckBoxVisible = True
            lNode.Checked = myFilterObject.IsObjectSelected(lName)
            Me.Nodes.Add(lNode)
        Next
        AddHandler Me.AfterCheck, AddressOf HandleTreeCheck
    End Sub

    ''' <summary>
    ''' Sets the check states from the filter object, e.g. after it was loaded.
    ''' </summary>
    Public Sub UpdateTreeNodes()
        RemoveHandler Me.AfterCheck, AddressOf HandleTreeCheck
        For Each lNode As Node In Me.Nodes
            lNode.Checked = myFilterObject.IsObjectSelected(lNode.Text)
        Next
        AddHandler Me.AfterCheck, AddressOf HandleTreeCheck
    End Sub

    Private Sub HandleTreeCheck(ByVal sender As Object, ByVal e As AdvTreeCellEventArgs)
        For Each lNode As Node In Me.Nodes
            If lNode.Checked Then
                If Not myFilterObject.IsObjectSelected(lNode.Text) Then myFilterObject.ListOfSelectedObjects.Add(lNode.Text)
            Else
                myFilterObject.ListOfSelectedObjects.Remove(lNode.Text)
            End If
        Next
        RaiseEvent FilterChanged()
    End Sub

End Class
