' Orders nodes in a DevComponents AdvTree project tree so that folders come before other items,
' and untagged or missing nodes sink to the bottom. There are two entry points, and both start
' with the same rules: a typed overload on Node, and the IComparer implementation the tree calls
' through the untyped interface. Only the interface version goes further for project items. It
' reads the ChildrenSortMode of the folder holding them to choose between alphabetical and
' numerical order. Anything those rules do not settle falls back to comparing node text.
Imports DevComponents.AdvTree
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.ProjectFramework

Public Class ProjectTreeSorter
    Implements IComparer

    ''' <summary>
    ''' Typed overload: applies the null, tag and folder-first rules, then compares text, without
    ''' reading any folder sort mode.
    ''' </summary>
    Public Function Compare(ByVal x As Node, ByVal y As Node) As Integer
        ' A missing node ranks after a present one, so Nothing entries end up last.
        If x Is Nothing And y Is Nothing Then Return 0 'equal
        If x Is Nothing And y IsNot Nothing Then Return 1
        If x IsNot Nothing And y Is Nothing Then Return -1
        ' Both nodes exist at this point, so Tag can be read; a node with no Tag ranks after a
        ' tagged one.
        If x.Tag Is Nothing And y.Tag Is Nothing Then Return 0 'equal
        If x.Tag Is Nothing And y.Tag IsNot Nothing Then Return 1
        If x.Tag IsNot Nothing And y.Tag Is Nothing Then Return -1
        ' Folders rank ahead of any non-folder and, among themselves, follow String.Compare on the
        ' text, which uses the current culture.
        If TypeOf (x.Tag) Is ProjectTreeFolder And TypeOf (y.Tag) Is ProjectTreeFolder Then
            Return String.Compare(x.Text, y.Text)
        ElseIf TypeOf (x.Tag) Is ProjectTreeFolder And TypeOf (y.Tag) IsNot ProjectTreeFolder Then
            Return -1
        ElseIf TypeOf (x.Tag) IsNot ProjectTreeFolder And TypeOf (y.Tag) Is ProjectTreeFolder Then
            Return 1
        ElseIf TypeOf (x.Tag) IsNot ProjectTreeFolder And TypeOf (y.Tag) IsNot ProjectTreeFolder Then ' they are both project tree items
        End If
        Return String.Compare(x.Text, y.Text)
    End Function
    ''' <summary>
    ''' CType throws InvalidCastException if the tree passes something other than a Node; Nothing
    ''' passes through the cast and is handled by the checks below.
    ''' </summary>
    Public Function Compare1(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim xNode As Node = CType(x, Node)
        Dim yNode As Node = CType(y, Node)
        If xNode Is Nothing And yNode Is Nothing Then Return 0 'equal
        If xNode Is Nothing And yNode IsNot Nothing Then Return 1
        If xNode IsNot Nothing And yNode Is Nothing Then Return -1
        If xNode.Tag Is Nothing And yNode.Tag Is Nothing Then Return 0 'equal
        If xNode.Tag Is Nothing And yNode.Tag IsNot Nothing Then Return 1
        If xNode.Tag IsNot Nothing And yNode.Tag Is Nothing Then Return -1
        If TypeOf (xNode.Tag) Is ProjectTreeFolder And TypeOf (yNode.Tag) Is ProjectTreeFolder Then
            Return String.Compare(xNode.Text, yNode.Text)
        ElseIf TypeOf (xNode.Tag) Is ProjectTreeFolder And TypeOf (yNode.Tag) IsNot ProjectTreeFolder Then
            Return -1
        ElseIf TypeOf (xNode.Tag) IsNot ProjectTreeFolder And TypeOf (yNode.Tag) Is ProjectTreeFolder Then
            Return 1
        ElseIf TypeOf (xNode.Tag) IsNot ProjectTreeFolder And TypeOf (yNode.Tag) IsNot ProjectTreeFolder Then ' they are both project tree items
        End If
        If TypeOf (xNode.Tag) Is ProjectTreeNodeItem And TypeOf (yNode.Tag) Is ProjectTreeNodeItem Then
            If (xNode.Parent IsNot Nothing AndAlso xNode.Parent.Tag IsNot Nothing AndAlso TypeOf (xNode.Parent.Tag) Is ProjectTreeFolder) And
                    (yNode.Parent IsNot Nothing AndAlso yNode.Parent.Tag IsNot Nothing AndAlso TypeOf (yNode.Parent.Tag) Is ProjectTreeFolder) Then
                ' Only the mode of x's parent folder is read, so y's folder setting is not
                ' consulted.
                Dim aSortBy As ProjectFolderChildSortMode = CType(xNode.Parent.Tag, ProjectTreeFolder).ChildrenSortMode
                Select Case aSortBy
                    Case ProjectFolderChildSortMode.Alphabetical
                        Return String.Compare(xNode.Text, yNode.Text)
                    Case ProjectFolderChildSortMode.Numerical
                        Dim x_iOwnerID As Double
                        Dim y_iOwnerID As Double
                        ' Numeric order: texts 9 and 10 parse to 9.0 and 10.0, so 9 sorts first,
                        ' whereas alphabetical order would put 10 before 9. TryParse uses the
                        ' current culture.
                        If Double.TryParse(xNode.Text, x_iOwnerID) Then
                            If Double.TryParse(yNode.Text, y_iOwnerID) = True Then
                                Return x_iOwnerID.CompareTo(y_iOwnerID)
                            Else
                                Return -1 'x is parseable and y is not so give x a lower sort order so that it is put higher in the tree
                            End If
                        Else 'x is not parseable
                            If Double.TryParse(yNode.Text, y_iOwnerID) Then Return 1 'x has a higher sort order so that a parseable y is ranked higher in the tree
                            Return String.Compare(xNode.Text, yNode.Text) 'neither is parseable so order by text
                        End If

                    Case Else
                        Return String.Compare(xNode.Text, yNode.Text)
                End Select
            End If
            ' Reached when either item's parent is missing or is not a folder; plain text order
            ' applies.
            Return String.Compare(xNode.Text, yNode.Text)
        Else
        End If
        Return String.Compare(xNode.Text, yNode.Text)
    End Function
End Class
