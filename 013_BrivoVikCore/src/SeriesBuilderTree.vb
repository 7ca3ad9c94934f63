' Keeps a forest of series-builder nodes and turns it into alias sets. RootNodes holds the
' top-level nodes and LowestNodes holds the current leaves. Nodes must be added through the two
' add methods so that LowestNodes stays correct. GetAllIDSets then walks each leaf up to its root
' and gathers the alias/value pairs along that path. Each returned set is one root-to-leaf
' combination.
Imports System.Runtime.CompilerServices
Imports BrivoVik.Core.Definitions
Imports System.Data.Common
Imports Meta.Numerics

Public Class SeriesBuilderTree

    Public Property RootNodes As New List(Of BaseSeriesBuilderNode)
    Public Property LowestNodes As New List(Of BaseSeriesBuilderNode)

    Public Sub AddChildNodeToNode(aNodeToAdd As BaseSeriesBuilderNode, aParentNode As BaseSeriesBuilderNode)
        If aParentNode Is Nothing = True Then
            AddChildNodeToRootNodes(aNodeToAdd)
            Exit Sub
        End If
        ' A parent that gains a child is no longer a leaf. For example, with root A, adding B
        ' under A gives LowestNodes [B]. Adding C under A then finds A already absent and gives
        ' [B, C].
        If LowestNodes.Contains(aParentNode) = True Then
            LowestNodes.Remove(aParentNode)
        End If
        LowestNodes.Add(aNodeToAdd)
        aParentNode.AddChild(aNodeToAdd)
    End Sub


    Public Sub AddChildNodeToRootNodes(aNodeToAdd As BaseSeriesBuilderNode)
        RootNodes.Add(aNodeToAdd)
        LowestNodes.Add(aNodeToAdd)
    End Sub


    Public Function GetAllIDSets() As List(Of AliasSet)
        Dim returnList As New List(Of AliasSet)
        For Each itemLowestNode In LowestNodes
            Dim newAliasSet As New AliasSet
            ' Pairs the alias at index i with the value at the same index, starting with the
            ' leaf's own pairs.
            For i As Integer = 0 To Math.Max(itemLowestNode.VariableAliases.Count, itemLowestNode.VariableValues.Count) - 1
                newAliasSet.AddNewCouple(itemLowestNode.VariableAliases(i), itemLowestNode.VariableValues(i))
            Next
            ' The set is added to the list before the ancestors' pairs are appended. The same
            ' object is filled in afterwards, so the returned set ends up holding the whole path.
            returnList.Add(newAliasSet)

            Dim ItemBackTraversed = itemLowestNode
            ' Climbs until a node with no parent, which is a root, so every ancestor contributes
            ' its pairs.
            Do While ItemBackTraversed.Parent Is Nothing = False
                ItemBackTraversed = ItemBackTraversed.Parent
                For i As Integer = 0 To Math.Max(ItemBackTraversed.VariableAliases.Count, ItemBackTraversed.VariableValues.Count) - 1
                    newAliasSet.AddNewCouple(ItemBackTraversed.VariableAliases(i), ItemBackTraversed.VariableValues(i))
                Next
            Loop
        Next
        Return returnList



    End Function

End Class
