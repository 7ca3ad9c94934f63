Imports DevComponents.AdvTree
Imports BeldeVel.ProjectFramework.Definitions

Public Class ProjectUtilities

    Public Enum ProjectFunctionReturnValues
        Successful
    End Enum

    ''' <summary>
    ''' Generates a List(of Integer) which represents the Node-index-position on the TreeView.
    ''' </summary>
    ''' <param name="aNode">the Node defining the Node-index</param>
    ''' <returns>
    ''' a List(of Integer) with indexes, or Nothing if the node or its tree is missing.
    ''' </returns>
    Shared Function GenerateNodeIndexList(ByVal aNode As Node) As List(Of Integer)
        ' The path is the tree's root prefix followed by the node's path below its top-level node,
        ' whose own index is dropped. E.g. prefix {0,3} and local path {0,2,1} give {0,3,2,1}.
        If aNode Is Nothing Then Return Nothing
        Dim myTree As AdvTree = aNode.TreeControl
        If myTree Is Nothing Then Return Nothing

        ' The tree's Tag must be a TreeTagContainer, otherwise the cast or RootNodeIndexList
        ' access fails.
        Dim tag As TreeTagContainer = CType(myTree.Tag, TreeTagContainer)
        Dim myLowerNodeIndexList = GenerateLowerNodeIndexList(aNode)

        Dim myNewNodeIndexList As New List(Of Integer)
        myNewNodeIndexList.AddRange(tag.RootNodeIndexList)
        For i As Integer = 1 To myLowerNodeIndexList.Count - 1
            myNewNodeIndexList.Add(myLowerNodeIndexList(i))
        Next

        Return myNewNodeIndexList
    End Function

    ''' <summary>
    ''' Builds a lower level indexlist from the internal treestructure. This is needed to join them up to the top level Index List
    ''' </summary>
    ''' <param name="aNode"></param>
    ''' <returns></returns>
    Private Shared Function GenerateLowerNodeIndexList(ByVal aNode As Node) As List(Of Integer)
        ' The recursion reaches the top-level node first, so the list runs from top level down to
        ' aNode.
        If aNode.Parent Is Nothing Then
            Return New List(Of Integer) From {aNode.Index}
        Else
            Dim myLowerList = GenerateLowerNodeIndexList(aNode.Parent)
            myLowerList.Add(aNode.Index)
            Return myLowerList
        End If
    End Function

    Shared Function GetTreeNodeFromIndexList(ByVal aTree As AdvTree, ByVal anIndexList As List(Of Integer)) As Node
        If anIndexList Is Nothing Then Return Nothing
        Dim myNewIndexList = GetNewIndexList(aTree, anIndexList)
        ' Only the first index is checked against both bounds. Deeper indexes are checked only
        ' against the child count.
        If myNewIndexList.Count < 1 OrElse (myNewIndexList.Item(0) >= aTree.Nodes.Count Or myNewIndexList.Item(0) < 0) Then Return Nothing

        Dim myNode As Node = aTree.Nodes(myNewIndexList.Item(0))
        For i As Integer = 1 To myNewIndexList.Count - 1
            If myNewIndexList.Item(i) < myNode.Nodes.Count Then
                myNode = myNode.Nodes(myNewIndexList.Item(i))
            Else
                Return Nothing
            End If
        Next

        Return myNode
    End Function


    Shared Function GetMainTreeNodeFromOtherTreeNode(ByVal aMainTree As AdvTree, ByVal anOtherTreeNode As Node) As Node
        Dim myIndexList = GenerateNodeIndexList(anOtherTreeNode)
        If myIndexList Is Nothing Then
            Return Nothing
        Else
            Return GetTreeNodeFromIndexList(aMainTree, myIndexList)
        End If
    End Function

    Shared Function GetOtherTreeNodeFromMainTreeNode(ByVal aTree As AdvTree, ByVal aMainTreeNode As Node) As Node
        Dim myIndexList = GenerateNodeIndexList(aMainTreeNode)
        If myIndexList Is Nothing Then
            Return Nothing
        Else
            Return GetTreeNodeFromIndexList(aTree, myIndexList)
        End If
    End Function

    ''' <summary>
    ''' Drops as many leading entries as this tree's prefix has and puts 0 in front, so paths
    ''' resolve under top-level node 0. E.g. {0,3,2,1} with prefix {0,3} gives {0,2,1}. The
    ''' prefix values must match the leading entries, otherwise an empty list is returned, as it
    ''' is for a list shorter than the prefix.
    ''' </summary>
    Shared Function GetNewIndexList(ByVal aTree As AdvTree, ByVal anIndexList As List(Of Integer)) As List(Of Integer)
        Dim myNewNodeIndexList As New List(Of Integer)
        If anIndexList Is Nothing Then
            Return myNewNodeIndexList
        Else
            myNewNodeIndexList.AddRange(anIndexList)
            Dim tag As TreeTagContainer = CType(aTree.Tag, TreeTagContainer)
            For i As Integer = 0 To tag.RootNodeIndexList.Count - 1
                If myNewNodeIndexList.Count = 0 OrElse myNewNodeIndexList(0) <> tag.RootNodeIndexList(i) Then Return New List(Of Integer)
                myNewNodeIndexList.RemoveAt(0)
            Next
            myNewNodeIndexList.Insert(0, 0)

            Return myNewNodeIndexList
        End If
    End Function

    ''' <summary>
    ''' Depth-first, children before later siblings. The parent itself is not tested, and the first
    ''' active match wins.
    ''' </summary>
    Public Shared Function GetActiveChildNode(aParentNode As Node, anActiveString As String) As Node
        For Each tmpActiveNode As Node In aParentNode.Nodes
            If IsNodeActive(tmpActiveNode, anActiveString) Then
                Return tmpActiveNode
            Else
                Dim myNode As Node = GetActiveChildNode(tmpActiveNode, anActiveString)
                If myNode IsNot Nothing Then
                    Return myNode
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The first entry with a matching ActivityID decides, and later duplicates are ignored.
    ''' </summary>
    Public Shared Function IsNodeActive(aNode As Node, anActiveString As String) As Boolean
        If aNode Is Nothing Then
            Return False
        ElseIf aNode.Tag Is Nothing Then
            Return False
        ElseIf Not TypeOf aNode.Tag Is ProjectTreeNodeItem Then
            Return False
        Else
            Dim myList As List(Of ActiveNodeInformation) = CType(aNode.Tag, ProjectTreeNodeItem).ActiveNodeInformationList
            For Each activeInfo In myList
                If activeInfo.ActivityID = anActiveString Then
                    Return activeInfo.IsActive
                End If
            Next
        End If
        Return False
    End Function

End Class
Public Class TreeTagContainer
    Sub New()
        ' By default the prefix is {0}, so a full path equals the local path.
        myRootNodeIndexList = New List(Of Integer)
        myRootNodeIndexList.Add(0)
    End Sub
    Sub New(ByVal aRootNodeIndexList As List(Of Integer))
        ' The given list is stored, not copied, so later changes by the caller affect this
        ' container.
        myRootNodeIndexList = aRootNodeIndexList
    End Sub
    Dim myRootNodeIndexList As List(Of Integer)
    Public ReadOnly Property RootNodeIndexList As List(Of Integer)
        Get
            Return myRootNodeIndexList
        End Get
    End Property
End Class
