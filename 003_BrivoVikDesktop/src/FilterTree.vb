' Shows a filter object's categories, cars and drivers as a checkable three-level tree, plus a
' class-leaders branch and optional driver-rating nodes, and keeps the tree and the filter in step
' in both directions. HandleFilterTreeStructureChanged builds nodes from the filter's session
' categories, UpdateNodeCollection swaps them in and adds the extra branches, and
' SetTreeNodesBasedOnFilterString copies the filter's selections onto the check boxes. User clicks
' reach HandleTreeCheck, which cascades checks, writes them back through
' UpdateFilterObjectBasedOnTree and raises the filter's FilterChanged with FilterTreeUpdated.
' Every programmatic pass over the check boxes detaches HandleTreeCheck from AfterCheck first and
' reattaches it afterwards.
Option Explicit On

Imports DevComponents.AdvTree
Imports BrivoVik.WinFormsControls.Filtering

Public Class FilterTree
    Inherits AdvTree

    ''' <summary>
    ''' The shared filter that this tree both reads selections from and writes them back to; the
    ''' constructor sets it and the class never replaces it.
    ''' </summary>
    Private myFilterObject As FilterObject

    ''' <summary>
    ''' Top-level "Class Leaders" parent node; it is Nothing until the first UpdateNodeCollection
    ''' call, so readers check for Nothing first.
    ''' </summary>
    Private myClassLeaderNode As Node
    ''' <summary>
    ''' Per-category leader nodes under myClassLeaderNode, kept separately so they can be visited
    ''' without searching; each one's Tag holds its category text.
    ''' </summary>
    Private myClassLeaderNodesList As List(Of Node)

    ''' <summary>
    ''' Applies fixed appearance settings; ";" is set as the path separator between node levels.
    ''' </summary>
    Private Sub InitializeTree()
        Dim lElementStyle1 As DevComponents.DotNetBar.ElementStyle = New DevComponents.DotNetBar.ElementStyle()
        lElementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square
        lElementStyle1.Name = "ElementStyle1"
        lElementStyle1.TextColor = System.Drawing.SystemColors.ControlText
        Me.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.BackgroundStyle.Class = "TreeBorderKey"
        Me.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ExpandButtonType = DevComponents.AdvTree.eExpandButtonType.Triangle
        Me.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.NodeStyle = lElementStyle1
        Me.PathSeparator = ";"
        Me.Styles.Add(lElementStyle1)
        Me.TabIndex = 0
        Me.Text = "AdvTree1"
    End Sub

    ''' <summary>
    ''' Passes straight through to the filter, so it reflects whatever the filter currently holds
    ''' rather than the tree's check boxes.
    ''' </summary>
    Public Property ShowClassLeaders As Boolean
        Get
            Return myFilterObject.ShowClassLeaders
        End Get
        Set(value As Boolean)
            myFilterObject.ShowClassLeaders = value
        End Set
    End Property

    ''' <summary>
    ''' The tree is fully built from the filter before the event subscriptions below, so the initial
    ''' build does not depend on any event; HandleTreeCheck is attached at the end of that build by
    ''' UpdateNodeCollection.
    ''' </summary>
    Public Sub New(ByVal aFilterObject As FilterObject)
        MyBase.New()
        InitializeTree()

        myFilterObject = aFilterObject
        HandleFilterTreeStructureChanged()

        AddHandler myFilterObject.FilterTreeStructureChanged, AddressOf HandleFilterTreeStructureChanged
        AddHandler myFilterObject.FilterChanged, AddressOf HandleFilterChanged
    End Sub

#Region "Handle Filter Changed"

    ''' <summary>
    ''' Parameterless overload for the constructor, forwarding Nothing for the unused sender and
    ''' event args.
    ''' </summary>
    Private Sub HandleFilterTreeStructureChanged()
        HandleFilterTreeStructureChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Rebuilds every category, car and driver node from scratch; all of them start checked, and
    ''' UpdateNodeCollection then overwrites the checks from the filter's stored selections.
    ''' </summary>
    Private Sub HandleFilterTreeStructureChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim lNodeCollection As NodeCollection = New NodeCollection()

        For Each lFilterObjectCategory As FilterObjectCategory In myFilterObject.CurrentSessionCategories
            Dim lCategoryNode As Node = New Node()
            lCategoryNode.Text = lFilterObjectCategory.CategoryID
            lCategoryNode.Name = lFilterObjectCategory.CategoryID
            lCategoryNode.Tag = "Category"
            lCategoryNode.CheckBoxVisible = True
            lCategoryNode.Checked = True

            For Each lFilterObjectCar As FilterObjectCar In lFilterObjectCategory.Cars
                Dim lCarNode As Node = New Node()
                lCarNode.Text = lFilterObjectCar.CarId
                lCarNode.Name = lFilterObjectCar.CarId
                lCarNode.Tag = "Car"
                lCarNode.CheckBoxVisible = True
                lCarNode.Checked = True
                lCategoryNode.Nodes.Add(lCarNode)

                ' Driver nodes are created only when the filter's ShowDriverNameSelections flag is
                ' set; otherwise car nodes are leaves.
                If FilterObject.ShowDriverNameSelections Then
                    For Each lFilterObjectDriver As FilterObjectDriver In lFilterObjectCar.Drivers
                        Dim lDriverNode As Node = New Node()
                        lDriverNode.Text = lFilterObjectDriver.DriverId
                        lDriverNode.Name = lFilterObjectDriver.DriverId
                        lDriverNode.Tag = "Driver"
                        lDriverNode.CheckBoxVisible = True
                        lDriverNode.Checked = True
                        lCarNode.Nodes.Add(lDriverNode)
                    Next
                    lCarNode.Nodes.Sort()
                    lCarNode.Collapse()
                End If
            Next

            lCategoryNode.Collapse()
            lNodeCollection.Add(lCategoryNode)
        Next

        ' Sorting happens per level: categories here, cars in the loop below, and drivers per car
        ' above.
        lNodeCollection.Sort()

        For Each lCategoryNode As Node In lNodeCollection
            lCategoryNode.Nodes.Sort()
        Next

        UpdateNodeCollection(lNodeCollection)
    End Sub

    Public Event FilterChanged()

    ''' <summary>
    ''' Only updates coming from the filter object itself or from the wizard repaint the tree;
    ''' FilterTreeUpdated, which HandleTreeCheck raises, falls outside this test, so the tree's own
    ''' edits are not written back onto it.
    ''' </summary>
    Private Sub HandleFilterChanged(ByVal sender As Object, ByVal e As FilterChangedEventArgs)
        If e.FilterObjectUpdateSource = eFilterObjectUpdateSource.FilterObjectUpdated OrElse e.FilterObjectUpdateSource = eFilterObjectUpdateSource.FilterWizardUpdated Then
            ' Detached so that check changes made while copying the filter onto the tree do not
            ' run HandleTreeCheck and push a half-applied state back into the filter.
            RemoveHandler Me.AfterCheck, AddressOf HandleTreeCheck
            SetTreeNodesBasedOnFilterString(myFilterObject)
            AddHandler Me.AfterCheck, AddressOf HandleTreeCheck
        End If
    End Sub

#End Region ' Handle Filter Changed

    ''' <summary>
    ''' Builds one leader node per category that has children, skipping the "Class Leaders" node
    ''' itself; it must run after the category nodes are in Me.Nodes. For example, a category node
    ''' "GT3" gets a child "GT3-Leader" whose Tag is "GT3", the value matched against
    ''' ClassesToShowLeader.
    ''' </summary>
    Private Sub CreateClassLeadersNode()
        myClassLeaderNode = New Node("Class Leaders")
        Me.Nodes.Add(myClassLeaderNode)
        myClassLeaderNode.CheckBoxVisible = True
        myClassLeaderNode.Tag = "ClassLeader"

        If myFilterObject IsNot Nothing Then
            myClassLeaderNodesList = New List(Of Node)()
            For Each lNode As Node In Me.Nodes
                If lNode.Text = "Class Leaders" Or lNode.Nodes.Count = 0 Then Continue For
                Dim lLeaderNode As Node = New Node(lNode.Text & "-Leader")
                myClassLeaderNode.Nodes.Add(lLeaderNode)
                lLeaderNode.CheckBoxVisible = True
                lLeaderNode.Tag = lNode.Text
                myClassLeaderNodesList.Add(lLeaderNode)
            Next
        End If
    End Sub

    Public Enum FilterControlLocation
        ControlBased
        GlobalProjectBased
    End Enum


    ''' <summary>
    ''' The five rating nodes are added as top-level leaves only when the filter's
    ''' ShowDriverRatingSelections flag is set; FindDriverCategorisationNode later looks them up by
    ''' text.
    ''' </summary>
    Private Sub CreateDriverCategorisationNodes()
        If FilterObject.ShowDriverRatingSelections Then
            CreateDriverCategorisationNode("Platinum")
            CreateDriverCategorisationNode("Gold")
            CreateDriverCategorisationNode("Silver")
            CreateDriverCategorisationNode("Bronze")
            CreateDriverCategorisationNode("Only In Car")
        End If
    End Sub

    Private Function CreateDriverCategorisationNode(ByVal name As String)
        Dim lCategoryNode As Node = New Node()
        lCategoryNode.Text = name
        lCategoryNode.Name = name
        lCategoryNode.Tag = "DriverCategorisation"
        lCategoryNode.CheckBoxVisible = True
        lCategoryNode.Checked = True
        Me.Nodes.Add(lCategoryNode)
    End Function

    ''' <summary>
    ''' Order matters: the new category nodes must be present before CreateClassLeadersNode scans
    ''' Me.Nodes, and all extra nodes must exist before SetTreeNodesBasedOnFilterString sets their
    ''' checks.
    ''' </summary>
    Public Sub UpdateNodeCollection(ByVal aNodeCollection As DevComponents.AdvTree.NodeCollection)
        RemoveHandler Me.AfterCheck, AddressOf HandleTreeCheck

        Me.Nodes.Clear()

        For Each lNode As Node In aNodeCollection
            Me.Nodes.Add(lNode)
        Next

        CreateClassLeadersNode()
        CreateDriverCategorisationNodes()
        SetTreeNodesBasedOnFilterString(myFilterObject)

        AddHandler Me.AfterCheck, AddressOf HandleTreeCheck
    End Sub

    ''' <summary>
    ''' Round trip from filter to tree and back, so the filter is left holding exactly the
    ''' selections the tree can represent.
    ''' </summary>
    Public Sub UpdateTreeNodes()
        RemoveHandler Me.AfterCheck, AddressOf HandleTreeCheck
        SetTreeNodesBasedOnFilterString(myFilterObject)
        UpdateFilterObjectBasedOnTree(myFilterObject)
        AddHandler Me.AfterCheck, AddressOf HandleTreeCheck
    End Sub

    ''' <summary>
    ''' Copies selections from aFilterObject onto the check boxes, but records newly seen categories
    ''' in myFilterObject. A category is checked as a whole when selected; otherwise each car
    ''' follows IsCarSelected, and only unselected cars have their drivers set one by one.
    ''' </summary>
    Private Sub SetTreeNodesBasedOnFilterString(ByVal aFilterObject As FilterObject)
        For Each lNode As Node In Me.Nodes
            ' Class-leader, childless and rating nodes are not category nodes and are handled
            ' after this loop.
            If lNode.Text = "Class Leaders" OrElse lNode.Nodes.Count = 0 OrElse lNode.Tag = "DriverCategorisation" Then Continue For

            ' A category the filter has never seen is registered as known and selected, so new
            ' categories show up fully checked. For example, "GT3" appearing for the first time is
            ' added to both lists and it and its cars are checked.
            If Not aFilterObject.IsCategoryKnown(lNode.Text) Then
                Me.myFilterObject.ListOfKnownCategories.Add(lNode.Text)
                If Not Me.myFilterObject.ListOfCategories.Contains(lNode.Text) Then
                    Me.myFilterObject.ListOfCategories.Add(lNode.Text)
                End If
                lNode.Checked = True

                For Each lCarNode As Node In lNode.Nodes
                    lCarNode.Checked = True
                Next
                Continue For
            End If

            If aFilterObject.IsCategorySelected(lNode.Text) Then
                lNode.Checked = True
                For Each lCarNode As Node In lNode.Nodes
                    lCarNode.Checked = True
                Next
                Continue For
            Else
                lNode.Checked = False
                For Each lCarNode As Node In lNode.Nodes
                    If aFilterObject.IsCarSelected(lCarNode.Text) Then
                        lCarNode.Checked = True
                    Else
                        lCarNode.Checked = False
                        For Each lDriverNode As Node In lCarNode.Nodes
                            If aFilterObject.IsDriverSelected(lCarNode.Text, lDriverNode.Text) Then
                                lDriverNode.Checked = True
                            Else
                                lDriverNode.Checked = False
                            End If
                        Next
                    End If
                Next
            End If
        Next

        ' myBlockFilterChangedEvent stays True only while these two properties are assigned; when
        ' aFilterObject is myFilterObject, the assignments write the same values back.
        myBlockFilterChangedEvent = True
        myFilterObject.ShowClassLeaders = aFilterObject.ShowClassLeaders
        myFilterObject.ClassesToShowLeader = aFilterObject.ClassesToShowLeader
        myBlockFilterChangedEvent = False

        If myClassLeaderNode IsNot Nothing Then
            myClassLeaderNode.Checked = aFilterObject.ShowClassLeaders
        End If

        ' Each per-category leader node is checked exactly when its Tag, the category text,
        ' appears in ClassesToShowLeader.
        If (Me.myFilterObject.ClassesToShowLeader IsNot Nothing And myClassLeaderNodesList.Count > 0) Then
            For Each classLeaderNode As Node In myClassLeaderNodesList
                If myFilterObject.ClassesToShowLeader.Contains(CStr(classLeaderNode.Tag)) Then
                    classLeaderNode.Checked = True
                Else
                    classLeaderNode.Checked = False
                End If
            Next
        End If


        ' Relies on the five rating nodes that CreateDriverCategorisationNodes adds when this flag
        ' is set.
        If myFilterObject.ShowDriverRatingSelections Then
            FindDriverCategorisationNode("Platinum").Checked = myFilterObject.ShowPlatinum
            FindDriverCategorisationNode("Gold").Checked = myFilterObject.ShowGold
            FindDriverCategorisationNode("Silver").Checked = myFilterObject.ShowSilver
            FindDriverCategorisationNode("Bronze").Checked = myFilterObject.ShowBronze
            FindDriverCategorisationNode("Only In Car").Checked = myFilterObject.ShowInCar
        End If
    End Sub

    ''' <summary>
    ''' Set to True only around the class-leader assignments in SetTreeNodesBasedOnFilterString and
    ''' reset right after.
    ''' </summary>
    Private myBlockFilterChangedEvent As Boolean = False

    ''' <summary>
    ''' Writes the tree's checks into aFilterObject. A checked category stands for all its cars, so
    ''' cars are listed only under unchecked categories, and drivers only under unchecked cars. For
    ''' example, unchecked "GT3" with car "12" checked and car "7" unchecked but driver "A" checked
    ''' yields ListOfCars {"12"} and ListOfDrivers {("7","A")}.
    ''' </summary>
    Public Sub UpdateFilterObjectBasedOnTree(ByVal aFilterObject As FilterObject)
        ' An empty tree leaves the filter untouched rather than clearing every selection.
        If Me.Nodes.Count = 0 Then
            Return
        End If

        ' Cars and drivers are rebuilt from scratch, while categories are only added or removed
        ' one by one, so categories absent from the tree keep their current entry.
        aFilterObject.ListOfCars.Clear()
        aFilterObject.ListOfDrivers.Clear()
        For Each lCategoryNode As Node In Me.Nodes
            If lCategoryNode.Tag = "ClassLeader" OrElse lCategoryNode.Tag = "DriverCategorisation" Then Continue For
            If lCategoryNode.Checked Then
                If Not aFilterObject.ListOfCategories.Contains(lCategoryNode.Text) Then
                    aFilterObject.ListOfCategories.Add(lCategoryNode.Text)
                End If
            Else
                If aFilterObject.ListOfCategories.Contains(lCategoryNode.Text) Then
                    aFilterObject.ListOfCategories.Remove(lCategoryNode.Text)
                End If

                For Each lCarNode As Node In lCategoryNode.Nodes
                    If lCarNode.Checked Then
                        aFilterObject.ListOfCars.Add(lCarNode.Text)
                    Else
                        For Each lDriverNode As Node In lCarNode.Nodes
                            If lDriverNode.Checked Then
                                aFilterObject.ListOfDrivers.Add(ValueTuple.Create(lCarNode.Text, lDriverNode.Text))
                            End If
                        Next
                    End If
                Next

            End If
        Next
        If myClassLeaderNode IsNot Nothing Then
            aFilterObject.ShowClassLeaders = myClassLeaderNode.Checked
        End If

        ' Replaced with a new list, not cleared, so a list shared with another filter object
        ' through ApplyFilterProjectObjectToControl is left unchanged.
        aFilterObject.ClassesToShowLeader = New List(Of String)
        If myClassLeaderNodesList.Count > 0 Then
            For Each classLeaderNode As Node In myClassLeaderNodesList
                If classLeaderNode.Checked And Not aFilterObject.ClassesToShowLeader.Contains(CStr(classLeaderNode.Tag)) Then
                    aFilterObject.ClassesToShowLeader.Add(CStr(classLeaderNode.Tag))
                End If
            Next
        End If

        If FilterObject.ShowDriverRatingSelections Then
            FilterObject.ShowPlatinum = CBool(FindDriverCategorisationNode("Platinum").Checked)
            FilterObject.ShowGold = CBool(FindDriverCategorisationNode("Gold").Checked)
            FilterObject.ShowSilver = CBool(FindDriverCategorisationNode("Silver").Checked)
            FilterObject.ShowBronze = CBool(FindDriverCategorisationNode("Bronze").Checked)
            FilterObject.ShowInCar = CBool(FindDriverCategorisationNode("Only In Car").Checked)
        End If
    End Sub


    ''' <summary>
    ''' Linear search over top-level nodes only; returns Nothing when no rating node with that text
    ''' exists.
    ''' </summary>
    Private Function FindDriverCategorisationNode(ByVal driverCategory As String)
        For Each foundNode As Node In Me.Nodes
            If foundNode.Tag = "DriverCategorisation" AndAlso foundNode.Text = driverCategory Then
                Return foundNode
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps parent and child checks consistent, then pushes the whole tree into the filter and
    ''' announces it as FilterTreeUpdated.
    ''' </summary>
    Private Sub HandleTreeCheck(ByVal sender As Object, ByVal e As AdvTreeCellEventArgs)
        ' This acts on the node that owns the checked cell in e.
        Dim lSelectedNode As Node = e.Cell.Parent
        If lSelectedNode IsNot Nothing Then
            ' Detached so the cascading Checked assignments below do not re-enter this handler
            ' once per changed node.
            RemoveHandler Me.AfterCheck, AddressOf HandleTreeCheck
            Dim lTagObject As Object = lSelectedNode.Tag

            Select Case lTagObject
                Case "Category"
                    For Each lCarNode As Node In lSelectedNode.Nodes
                        lCarNode.Checked = lSelectedNode.Checked
                        For Each lDriverNode As Node In lCarNode.Nodes
                            lDriverNode.Checked = lSelectedNode.Checked
                        Next
                    Next
                ' Unchecking a car must uncheck its category, because a checked category would
                ' otherwise still select every car; checking a car does not re-check the category.
                Case "Car"
                    If Not lSelectedNode.Checked Then
                        lSelectedNode.Parent.Checked = False
                    End If
                    For Each lDriverNode As Node In lSelectedNode.Nodes
                        lDriverNode.Checked = lSelectedNode.Checked
                    Next
                ' Unchecking a driver clears both its car and its category for the same reason;
                ' checking a driver leaves its ancestors as they are.
                Case "Driver"
                    If Not lSelectedNode.Checked Then
                        lSelectedNode.Parent.Checked = False
                        lSelectedNode.Parent.Parent.Checked = False
                    End If

                ' Only the "Class Leaders" parent cascades; per-category leader nodes carry their
                ' category text as Tag, match no case here, and just change their own check.
                Case "ClassLeader"
                    For Each foundNode2 As Node In myClassLeaderNodesList
                        foundNode2.Checked = myClassLeaderNode.Checked
                    Next
            End Select

            ' Reattached before writing back; UpdateFilterObjectBasedOnTree only reads the checks.
            AddHandler Me.AfterCheck, AddressOf HandleTreeCheck
            UpdateFilterObjectBasedOnTree(myFilterObject)
            myFilterObject.RaiseFilterChanged(eFilterObjectUpdateSource.FilterTreeUpdated)
        End If
    End Sub

    Public ReadOnly Property FilterObject As FilterObject
        Get
            Return myFilterObject
        End Get
    End Property

    Public Property FilterObjectName As String
        Get
            Return myFilterObject.FilterName
        End Get
        Set(value As String)
            myFilterObject.FilterName = value
        End Set
    End Property

    ''' <summary>
    ''' Copies another filter's stored selections into this control's filter, paints them onto the
    ''' tree, then reads the tree back so the filter holds only what the tree can show. List
    ''' contents are copied with AddRange, while ClassesToShowLeader is assigned as the same list
    ''' reference.
    ''' </summary>
    Public Sub ApplyFilterProjectObjectToControl(aFilterObject As FilterObject)
        RemoveHandler Me.AfterCheck, AddressOf HandleTreeCheck

        myFilterObject.ListOfDrivers.Clear()
        myFilterObject.ListOfCars.Clear()
        myFilterObject.ListOfCategories.Clear()

        myFilterObject.ShowClassLeaders = aFilterObject.ShowClassLeaders
        myFilterObject.ClassesToShowLeader = aFilterObject.ClassesToShowLeader
        myFilterObject.ListOfDrivers.AddRange(aFilterObject.ListOfDrivers)
        myFilterObject.ListOfCars.AddRange(aFilterObject.ListOfCars)
        myFilterObject.ListOfCategories.AddRange(aFilterObject.ListOfCategories)
        myFilterObject.ShowPlatinum = aFilterObject.ShowPlatinum
        myFilterObject.ShowGold = aFilterObject.ShowGold
        myFilterObject.ShowSilver = aFilterObject.ShowSilver
        myFilterObject.ShowBronze = aFilterObject.ShowBronze
        myFilterObject.ShowInCar = aFilterObject.ShowInCar

        SetTreeNodesBasedOnFilterString(myFilterObject)
        UpdateFilterObjectBasedOnTree(myFilterObject)

        AddHandler Me.AfterCheck, AddressOf HandleTreeCheck
        ' Raises this control's own FilterChanged event, not the filter object's, so handlers of
        ' the shared filter are not notified by this call.
        RaiseEvent FilterChanged()

    End Sub

End Class
