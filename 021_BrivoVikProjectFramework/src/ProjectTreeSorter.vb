' Orders AdvTree nodes for display. Missing nodes and nodes without a Tag go last, and nodes
' tagged with a ProjectTreeFolder, including ProjectTreeManagementItem, come before all others.
' Folders compare by their text. Compare1 implements IComparer.Compare and adds a rule for two
' ProjectTreeNodeItem nodes whose parents are both folders: the sort mode of the first node's
' parent folder decides their order. The typed Compare overload applies only the general rules and
' plain text order.
Imports DevComponents.AdvTree
Imports BeldeVel.ProjectFramework.Definitions

Public Class ProjectTreeSorter
Implements IComparer

    ''' <summary>
    ''' Not part of IComparer; callers holding Node references get the general ordering without the
    ''' per-folder sort mode.
    ''' </summary>
    Public Function Compare(ByVal x As Node, ByVal y As Node) As Integer
        If x Is Nothing And y Is Nothing Then
            Return 0
        ElseIf x Is Nothing And y IsNot Nothing Then
            Return 1
        ElseIf x IsNot Nothing And y Is Nothing Then
            Return -1
        ElseIf x.Tag Is Nothing And y.Tag Is Nothing Then
            Return 0
        ElseIf x.Tag Is Nothing And y.Tag IsNot Nothing Then
            Return 1
        ElseIf x.Tag IsNot Nothing And y.Tag Is Nothing Then
            Return -1

        ElseIf TypeOf (x.Tag) Is ProjectTreeFolder And TypeOf (y.Tag) Is ProjectTreeFolder Then
            ' String.Compare is culture-sensitive and case-sensitive here, so "item10" sorts
            ' before "item9".
            Return String.Compare(x.Text, y.Text)
        ElseIf TypeOf (x.Tag) Is ProjectTreeFolder And Not TypeOf (y.Tag) Is ProjectTreeFolder Then
            Return -1
        ElseIf Not TypeOf (x.Tag) Is ProjectTreeFolder And TypeOf (y.Tag) Is ProjectTreeFolder Then
            Return 1
        Else
            Return String.Compare(x.Text, y.Text)
        End If
    End Function


    Public Function Compare1(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' CType throws InvalidCastException if the compared objects are not Nodes; Nothing passes
        ' through to the checks below.
        Dim myAdvNodeX As Node = CType(x, Node)
        Dim myAdvNodeY As Node = CType(y, Node)
        If myAdvNodeX Is Nothing And myAdvNodeY Is Nothing Then
            Return 0
        ElseIf myAdvNodeX Is Nothing And myAdvNodeY IsNot Nothing Then
            Return 1
        ElseIf myAdvNodeX IsNot Nothing And myAdvNodeY Is Nothing Then
            Return -1
        ElseIf myAdvNodeX.Tag Is Nothing And myAdvNodeY.Tag Is Nothing Then
            Return 0
        ElseIf myAdvNodeX.Tag Is Nothing And myAdvNodeY.Tag IsNot Nothing Then
            Return 1
        ElseIf myAdvNodeX.Tag IsNot Nothing And myAdvNodeY.Tag Is Nothing Then
            Return -1


        ElseIf TypeOf (myAdvNodeX.Tag) Is ProjectTreeFolder And TypeOf (myAdvNodeY.Tag) Is ProjectTreeFolder Then
            Return String.Compare(myAdvNodeX.Text, myAdvNodeY.Text)
        ElseIf TypeOf (myAdvNodeX.Tag) Is ProjectTreeFolder And Not TypeOf (myAdvNodeY.Tag) Is ProjectTreeFolder Then
            Return -1
        ElseIf Not TypeOf (myAdvNodeX.Tag) Is ProjectTreeFolder And TypeOf (myAdvNodeY.Tag) Is ProjectTreeFolder Then
            Return 1
        ElseIf Not TypeOf (myAdvNodeX.Tag) Is ProjectTreeFolder And Not TypeOf (myAdvNodeY.Tag) Is ProjectTreeFolder Then
            If TypeOf (myAdvNodeX.Tag) Is ProjectTreeNodeItem And TypeOf (myAdvNodeY.Tag) Is ProjectTreeNodeItem Then
                ' The non-short-circuit And evaluates both parent checks, but each side
                ' short-circuits internally, so no Nothing parent or Tag is dereferenced.
                If (myAdvNodeX.Parent IsNot Nothing _
                    AndAlso myAdvNodeX.Parent.Tag IsNot Nothing _
                    AndAlso TypeOf myAdvNodeX.Parent.Tag Is ProjectTreeFolder) _
                    And (myAdvNodeY.Parent IsNot Nothing _
                    AndAlso myAdvNodeY.Parent.Tag IsNot Nothing _
                    AndAlso TypeOf myAdvNodeY.Parent.Tag Is ProjectTreeFolder) Then
                    ' Only the first node's parent decides the mode; for siblings, both parents
                    ' are the same folder.
                    Select Case CType(myAdvNodeX.Parent.Tag, ProjectTreeFolder).ChildrenSortMode
                        Case ProjectFolderChildSortMode.Alphabetical : Return String.Compare(myAdvNodeX.Text, myAdvNodeY.Text)
                        ' Numbers order by value and before any non-numeric text. With texts "10",
                        ' "9" and "abc" the order is "9", "10", "abc", whereas alphabetical mode
                        ' gives "10", "9", "abc". Double.TryParse uses the current culture, so
                        ' decimal separators follow the machine settings.
                        Case ProjectFolderChildSortMode.Numerical
                            Dim myDoubleX As Double
                            Dim myDoubleY As Double
                            If Double.TryParse(myAdvNodeX.Text, myDoubleX) Then
                                If Double.TryParse(myAdvNodeY.Text, myDoubleY) Then
                                    Return myDoubleX.CompareTo(myDoubleY)
                                Else : Return -1
                                End If
                            Else
                                If Double.TryParse(myAdvNodeY.Text, myDoubleY) Then Return 1
                                ' Reached only when neither text parses as a number, so such pairs
                                ' fall back to text order.
                                Return String.Compare(myAdvNodeX.Text, myAdvNodeY.Text)
                            End If

                        ' Any other sort mode value, including values not named in this Select,
                        ' sorts alphabetically.
                        Case Else : Return String.Compare(myAdvNodeX.Text, myAdvNodeY.Text)
                    End Select
                Else : Return String.Compare(myAdvNodeX.Text, myAdvNodeY.Text)
                End If
            Else : Return String.Compare(myAdvNodeX.Text, myAdvNodeY.Text)
            End If
        Else : Return String.Compare(myAdvNodeX.Text, myAdvNodeY.Text)
        End If
    End Function
End Class
