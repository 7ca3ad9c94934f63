' Edits one ReportChapter: its name, inclusion flag, report structure, focus cars, ordered session
' selection and category/car selection. The project's shared session list is mirrored into a bound
' list of ReportSessionConfigItem wrappers shown in tre_SessionSelection. Checks, drag reorders
' and node creation there are written back into myChapter.Sessions, either by rebuilding that list
' in SessionIndex order or by updating one item's IsSelected. The car tree is built from the
' categories and the car profile manager, restored from myChapter.SelectedCategoriesAndCars, and
' written back on every check. Delete, move and copy actions are only raised as events for the
' owning container to carry out.
Imports System.ComponentModel
Imports BrivoVik.Core
Imports BeldeVel.Core.WinForms.Extensions
Imports BeldeVel.Core.NETStandard.Extensions
Public Class ReportChapterConfig
    ''' <summary>
    ''' Used to pick a default structure when the chapter has none.
    ''' </summary>
    Private myListOfReportStructures As BindingList(Of ReportStructure)


    ''' <summary>
    ''' Shared project-wide session list. This control listens to its ListChanged and BeforeRemove
    ''' events to keep the bound wrappers in step.
    ''' </summary>
    Private myListOfSessions As BindingListWithRemove(Of SessionProjectItem)
    ''' <summary>
    ''' One wrapper per session shown in the tree. The tree order is kept in each wrapper's
    ''' SessionIndex, not in the order of this list.
    ''' </summary>
    Private myListOfSessionsForBinding As New BindingList(Of ReportSessionConfigItem) 'BoundSessions
    Private myListOfCategrories As BindingList(Of CategoryCorrelationItem)
    Private myCarProfileManager As BaseCarProfileManager
    ''' <summary>
    ''' The model being edited. Every handler in this control writes its result here.
    ''' </summary>
    Private myChapter As ReportChapter


    ''' <summary>
    ''' The control does not remove or move itself; the container that handles these events must do
    ''' it.
    ''' </summary>
    Public Event RemoveChapterFromReport(sender As ReportChapterConfig)
    Public Event MoveChapterUp(sender As ReportChapterConfig)
    Public Event MoveChapterDown(sender As ReportChapterConfig)
    Public Event CopyCarSelectionToAllOtherChapters(sender As ReportChapterConfig)


    ReadOnly Property Chapter As ReportChapter
        Get
            Return myChapter
        End Get
    End Property

    Sub New(aChapter As ReportChapter, aListOfSessions As BindingListWithRemove(Of SessionProjectItem), aListOfCategories As BindingList(Of CategoryCorrelationItem), aCarProfileManager As BaseCarProfileManager, aListOfReportStructures As BindingList(Of ReportStructure))
        ' This call is required by the designer.
        InitializeComponent()
        myChapter = aChapter
        myListOfReportStructures = aListOfReportStructures
        myListOfSessions = aListOfSessions

        BuildBoundSessionListFromCoreList()

        ' Handlers are attached before DataSource is assigned, so nodes created by the binding
        ' also pass through HandleNodeCreated.
        AddHandler tre_SessionSelection.DataNodeCreated, AddressOf HandleNodeCreated

        AddHandler tre_SessionSelection.NodeDragFeedback, AddressOf HandleNodeDragFeedback
        AddHandler tre_SessionSelection.AfterCheck, AddressOf HandleSessionSelectionNodeCheck
        AddHandler tre_SessionSelection.AfterNodeDrop, AddressOf HandleDragDropCompleted
        tre_SessionSelection.DataSource = myListOfSessionsForBinding
        tre_SessionSelection.DisplayMembers = "SessionName"
        tre_SessionSelection.GridColumnLines = False
        tre_SessionSelection.ColumnsVisible = False
        tre_SessionSelection.ExpandWidth = 0
        tre_SessionSelection.Columns.Item(0).Width.AutoSize = True

        cmb_ReportStructure.DataSource = aListOfReportStructures
        cmb_ReportStructure.DisplayMember = "StructureName"
        cmb_ReportStructure.ValueMember = "StructureID"
        ' OnPropertyChanged pushes each edit into the chapter immediately, without waiting for
        ' validation.
        lbl_ChapterName.DataBindings.Add(New Binding("Text", myChapter, "ChapterName", False, DataSourceUpdateMode.OnPropertyChanged))
        tb_ChapterName.DataBindings.Add(New Binding("Text", myChapter, "ChapterName", False, DataSourceUpdateMode.OnPropertyChanged))
        chb_IncludeChapter.DataBindings.Add(New Binding("Checked", myChapter, "IncludeInReport", False, DataSourceUpdateMode.OnPropertyChanged))
        cmb_ReportStructure.DataBindings.Add(New Binding("SelectedValue", myChapter, "ReportStructureID", False, DataSourceUpdateMode.OnPropertyChanged))

        AddHandler tb_FocusCars.TextChanged, AddressOf HandleFocusCarsTextChanged
        AddHandler tb_FocusCars.Validated, AddressOf HandleFocusCarsTextValidated

        AddHandler myListOfSessions.ListChanged, AddressOf HandleSessionListChanged
        AddHandler myListOfSessions.BeforeRemove, AddressOf HandleSessionListBeforeRemove

        ' These two must be assigned before PopulateCarSelectionTree, which reads both.
        myListOfCategrories = aListOfCategories
        myCarProfileManager = aCarProfileManager
        PopulateCarSelectionTree()
        ' Restores the focus car text and the check states from the chapter's stored selection.
        RefreshCarSelectionFromSource()
        ' Setting SelectedItem flows through the SelectedValue binding, so the first structure's
        ' StructureID is written into the chapter.
        If myChapter.ReportStructureID = Guid.Empty AndAlso myListOfReportStructures.Count > 0 Then
            cmb_ReportStructure.SelectedItem = myListOfReportStructures(0)
        End If
    End Sub

    ''' <summary>
    ''' After a drop, the node positions are the new order. Each node's Index is copied into its
    ''' wrapper, and the chapter list is then rebuilt sorted by those indices. For example, dragging
    ''' the third node to the top gives it SessionIndex 0, and it becomes the chapter's first
    ''' session.
    ''' </summary>
    Private Sub HandleDragDropCompleted(sender As Object, e As DevComponents.AdvTree.TreeDragDropEventArgs)
        For Each lvi As DevComponents.AdvTree.Node In tre_SessionSelection.Nodes
            Dim lCI As ReportSessionConfigItem = DirectCast(lvi.Tag, ReportSessionConfigItem)
            lCI.SessionIndex = lvi.Index
        Next
        UpdateAllCoreSessionItems()
    End Sub

    Private Sub HandleSessionSelectionNodeCheck(sender As Object, e As DevComponents.AdvTree.AdvTreeCellEventArgs)
        ' The cell's parent is the node, whose Tag was set to the wrapper in HandleNodeCreated.
        Dim ltag As ReportSessionConfigItem = DirectCast(e.Cell.Parent.Tag, ReportSessionConfigItem)
        ltag.IsSelected = e.Cell.Checked
        ' Only IsSelected is changed in place; the order is left as it is.
        UpdateCoreSessionItem(ltag)
    End Sub

    ''' <summary>
    ''' Dropping onto a node would make the dragged node its child. Instead, the drop becomes an
    ''' insert at that node's position at root level, which keeps the list flat. For example,
    ''' dropping onto the node at index 2 inserts at position 2.
    ''' </summary>
    Private Sub HandleNodeDragFeedback(sender As Object, e As DevComponents.AdvTree.TreeDragFeedbackEventArgs)
        If e.ParentNode IsNot Nothing Then
            e.InsertPosition = e.ParentNode.Index
            e.ParentNode = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Links each created node to its wrapper through Tag, and copies the wrapper's selection into
    ''' the checkbox. It then records the node's position so that the rebuild follows the tree
    ''' order.
    ''' </summary>
    Private Sub HandleNodeCreated(sender As Object, e As DevComponents.DotNetBar.Controls.DataNodeEventArgs)

        e.Node.CheckBoxVisible = True
        e.Node.Tag = e.DataItem
        e.Node.Checked = DirectCast(e.DataItem, ReportSessionConfigItem).IsSelected
        DirectCast(e.DataItem, ReportSessionConfigItem).SessionIndex = e.Node.Index

        UpdateAllCoreSessionItems()
    End Sub

    ''' <summary>
    ''' Discards and recreates the chapter's session entries from the wrappers, carrying over only
    ''' SessionID and IsSelected. Sorting a copy leaves the bound list untouched. List.Sort is not
    ''' stable, so wrappers with equal SessionIndex have no guaranteed relative order.
    ''' </summary>
    Private Sub UpdateAllCoreSessionItems()
        myChapter.Sessions.Clear()
        Dim lListOfBoundItems As List(Of ReportSessionConfigItem) = myListOfSessionsForBinding.ToList
        lListOfBoundItems.Sort(Function(x, y) x.SessionIndex.CompareTo(y.SessionIndex))

        For Each lSessionItem As ReportSessionConfigItem In lListOfBoundItems
            myChapter.Sessions.Add(New ReportChapterSessionItem() With {.SessionID = lSessionItem.SessionID, .IsSelected = lSessionItem.IsSelected})
        Next
    End Sub

    ''' <summary>
    ''' Linear search by ID that updates the first match only. When the ID is not in the chapter,
    ''' nothing changes.
    ''' </summary>
    Private Sub UpdateCoreSessionItem(aBoundItem As ReportSessionConfigItem)
        For Each lCoreItem As ReportChapterSessionItem In myChapter.Sessions
            If lCoreItem.SessionID = aBoundItem.SessionID Then
                lCoreItem.IsSelected = aBoundItem.IsSelected
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when the ID is absent; callers check for it.
    ''' </summary>
    Private Function GetBoundSessionItemByID(anID As Guid) As ReportSessionConfigItem
        For Each lItem As ReportSessionConfigItem In myListOfSessionsForBinding
            If lItem.SessionID = anID Then
                Return lItem
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes the first wrapper with that ID and rebuilds the chapter list. When there is no
    ''' match, nothing happens and no rebuild occurs.
    ''' </summary>
    Private Sub RemoveBoundSessionItemByID(anID As Guid)
        For i As Integer = 0 To myListOfSessionsForBinding.Count - 1
            If myListOfSessionsForBinding(i).SessionID = anID Then
                myListOfSessionsForBinding.RemoveAt(i)
                UpdateAllCoreSessionItems()
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs while the item is still in the shared list, so its ID can still be read at e.NewIndex
    ''' before it disappears.
    ''' </summary>
    Private Sub HandleSessionListBeforeRemove(sender As Object, e As ComponentModel.ListChangedEventArgs)
        Select Case e.ListChangedType
            Case ListChangedType.ItemDeleted
                Dim lIndex As Integer = e.NewIndex
                Dim llItem As SessionProjectItem = myListOfSessions(lIndex)
                RemoveBoundSessionItemByID(llItem.SessionID)
        End Select
    End Sub

    Private Sub HandleSessionListChanged(sender As Object, e As ComponentModel.ListChangedEventArgs)

        Select Case e.ListChangedType
            ' A new project session is appended as a wrapper at the end of the bound list, and the
            ' chapter list is then rebuilt.
            Case ListChangedType.ItemAdded
                Dim lIndex As Integer = e.NewIndex
                Dim llItem As SessionProjectItem = myListOfSessions(lIndex)
                myListOfSessionsForBinding.Add(New ReportSessionConfigItem(llItem))
                UpdateAllCoreSessionItems()
            ' Only the name is propagated. Selection and order stay as they are, and IDs without a
            ' wrapper are ignored.
            Case ListChangedType.ItemChanged
                Dim lIndex As Integer = e.NewIndex
                Dim llItem As SessionProjectItem = myListOfSessions(lIndex)
                Dim lBoundItem = GetBoundSessionItemByID(llItem.SessionID)
                If lBoundItem IsNot Nothing Then
                    lBoundItem.SessionName = llItem.Name
                End If
        End Select
    End Sub

    Sub RefreshCarSelectionFromSource()
        ' Rewrites the focus car text from the model first.
        HandleFocusCarsTextValidated()
        ' Detached so that the check changes made in code below do not run HandleTreeCheck. That
        ' handler would write a half-restored tree back into the chapter.
        RemoveHandler tre_CarSelection2.AfterCheck, AddressOf HandleTreeCheck
        For Each llNode As DevComponents.AdvTree.Node In tre_CarSelection2.Nodes
            ' Category nodes are matched to stored entries by their text, which
            ' PopulateCarSelectionTree sets to the CategoryID.
            Dim lCategoryID As String = llNode.Text
            Dim lCategoryNode As ReportChapterCategoryNode = GetReportChapterCategoryNode(lCategoryID)
            If lCategoryNode IsNot Nothing Then
                If lCategoryNode.FullCategorySelected Then
                    llNode.CheckState = CheckState.Checked
                    For Each lChildNode As DevComponents.AdvTree.Node In llNode.Nodes
                        lChildNode.Checked = True
                    Next
                Else
                    ' If some cars are stored, the category is shown Indeterminate and only the
                    ' children whose text is in ListOfCars are checked. An empty list, or no
                    ' stored entry at all, leaves the category and all its cars unchecked.
                    If lCategoryNode.ListOfCars.Count > 0 Then
                        llNode.CheckState = CheckState.Indeterminate
                        For Each lChildNode As DevComponents.AdvTree.Node In llNode.Nodes
                            If lCategoryNode.ListOfCars.Contains(lChildNode.Text) Then
                                lChildNode.Checked = True
                            Else
                                lChildNode.Checked = False
                            End If
                        Next
                    Else
                        llNode.CheckState = CheckState.Unchecked
                        For Each lChildNode As DevComponents.AdvTree.Node In llNode.Nodes
                            lChildNode.Checked = False
                        Next
                    End If

                End If
            Else
                llNode.CheckState = CheckState.Unchecked
                For Each lChildNode As DevComponents.AdvTree.Node In llNode.Nodes
                    lChildNode.Checked = False
                Next
            End If
        Next
        AddHandler tre_CarSelection2.AfterCheck, AddressOf HandleTreeCheck
    End Sub
     
    ''' <summary>
    ''' Splits on commas, trims each part and removes duplicates before storing. For example, "A,
    ''' B,A" becomes A and B.
    ''' </summary>
    Private Sub HandleFocusCarsTextChanged()
        Dim lText As String = tb_FocusCars.Text

        myChapter.FocusCars.Clear()
        Dim lSplittedText As String() = lText.Split(",")
        For Each lItem In lSplittedText
            myChapter.FocusCars.Add(lItem.Trim)
        Next
        myChapter.FocusCars = myChapter.FocusCars.Distinct.ToList
    End Sub

    ''' <summary>
    ''' Joins the stored cars with commas and trims the outer commas. For example, A and B give
    ''' "A,B," and then "A,B". Setting Text raises TextChanged, so the list is parsed again from the
    ''' normalised text.
    ''' </summary>
    Private Sub HandleFocusCarsTextValidated()
        Dim lText As String = ""
        For Each lItem In myChapter.FocusCars
            lText = lText & lItem & ","

        Next
        lText = lText.Trim(","c)
        tb_FocusCars.Text = lText
    End Sub

    Private Sub HandleSessionSelectionChange(sender As Object, e As DevComponents.DotNetBar.ListBoxAdvItemCheckEventArgs)


        Select Case e.Item.CheckState
            Case CheckState.Checked
                e.Item.Tag.DataItem.IsSelected = True
            Case CheckState.Unchecked, CheckState.Indeterminate

                e.Item.Tag.DataItem.IsSelected = False
        End Select
    End Sub


    ''' <summary>
    ''' Builds a two-level tree: one node per category, and under it one node per car of that class.
    ''' The Tag strings "Category" and "Car" decide how HandleTreeCheck reacts. Node text holds the
    ''' IDs and names that the other methods match on.
    ''' </summary>
    Private Sub PopulateCarSelectionTree()

        tre_CarSelection2.DragDropEnabled = False
        tre_CarSelection2.Nodes.Clear()
        ' Refresh detaches and re-attaches this handler, so it stays subscribed once.
        AddHandler tre_CarSelection2.AfterCheck, AddressOf HandleTreeCheck
        For Each lCategoryItem As CategoryCorrelationItem In myListOfCategrories
            Dim lListOfAllCars As List(Of String) = myCarProfileManager.GetAllCarsForClass(lCategoryItem.CategoryID)
            Dim lParentCategoryNode As New DevComponents.AdvTree.Node(lCategoryItem.CategoryID)
            lParentCategoryNode.CheckBoxVisible = True
            lParentCategoryNode.Tag = "Category"
            tre_CarSelection2.Nodes.Add(lParentCategoryNode)
            For Each lCar In lListOfAllCars
                Dim lChildNode As New DevComponents.AdvTree.Node(lCar)
                lChildNode.CheckBoxVisible = True
                lChildNode.Tag = "Car"
                lParentCategoryNode.Nodes.Add(lChildNode)
            Next
        Next
    End Sub

    ''' <summary>
    ''' A category check cascades to all its cars. A car check recomputes the parent's tri-state.
    ''' For example, unchecking one car of a fully checked category with three cars leaves two
    ''' checked, so the parent becomes Indeterminate. The handler is detached meanwhile so that the
    ''' cascaded checks do not re-enter it.
    ''' </summary>
    Private Sub HandleTreeCheck(sender As Object, e As DevComponents.AdvTree.AdvTreeCellEventArgs)
        Dim lSelectedNode As DevComponents.AdvTree.Node = e.Cell.Parent
        If lSelectedNode IsNot Nothing Then
            RemoveHandler tre_CarSelection2.AfterCheck, AddressOf HandleTreeCheck
            Select Case lSelectedNode.Tag
                Case "Category"
                    For Each llChildNode As DevComponents.AdvTree.Node In lSelectedNode.Nodes
                        llChildNode.Checked = lSelectedNode.Checked
                    Next
                Case "Car"
                    If Not lSelectedNode.Checked Then
                        If AnyChildNodesChecked(lSelectedNode.Parent) Then
                            lSelectedNode.Parent.CheckState = CheckState.Indeterminate
                        Else
                            lSelectedNode.Parent.CheckState = CheckState.Unchecked
                        End If
                    Else
                        If AllChildNodesChecked(lSelectedNode.Parent) Then
                            lSelectedNode.Parent.CheckState = CheckState.Checked
                        Else
                            lSelectedNode.Parent.CheckState = CheckState.Indeterminate
                        End If
                    End If
            End Select
            AddHandler tre_CarSelection2.AfterCheck, AddressOf HandleTreeCheck
            ' The whole tree is written back after every check, not just the node that changed.
            UpdateReportChannelCarSelection()
        End If
    End Sub


    ''' <summary>
    ''' Returns False for a node with no children.
    ''' </summary>
    Private Function AnyChildNodesChecked(aNode As DevComponents.AdvTree.Node) As Boolean
        For Each lChildNode As DevComponents.AdvTree.Node In aNode.Nodes
            If lChildNode.Checked Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True for a node with no children.
    ''' </summary>
    Private Function AllChildNodesChecked(aNode As DevComponents.AdvTree.Node) As Boolean
        For Each lChildNode As DevComponents.AdvTree.Node In aNode.Nodes
            If Not lChildNode.Checked Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Each checked or partial category gets its entry found or created. FullCategorySelected is
    ''' set only when the category is fully Checked, and the car list is rebuilt from the checked
    ''' children. For an Unchecked category, the first stored entry with that ID is removed. Entries
    ''' whose category has no node in the tree are left alone.
    ''' </summary>
    Private Sub UpdateReportChannelCarSelection()
        For Each lNode As DevComponents.AdvTree.Node In tre_CarSelection2.Nodes
            If lNode.CheckState <> CheckState.Unchecked Then
                Dim lCategoryID = lNode.Text
                Dim lChapterNode As ReportChapterCategoryNode = GetReportChapterCategoryNode(lCategoryID)
                If lChapterNode Is Nothing Then
                    lChapterNode = New ReportChapterCategoryNode
                    lChapterNode.CategoryID = lNode.Text
                    myChapter.SelectedCategoriesAndCars.Add(lChapterNode)
                End If
                lChapterNode.FullCategorySelected = (lNode.CheckState = CheckState.Checked)
                lChapterNode.ListOfCars.Clear()
                For Each lchildnode As DevComponents.AdvTree.Node In lNode.Nodes
                    If lchildnode.Checked Then
                        lChapterNode.ListOfCars.Add(lchildnode.Text)
                    End If
                Next
            Else
                For lIndex As Integer = myChapter.SelectedCategoriesAndCars.Count - 1 To 0 Step -1
                    If myChapter.SelectedCategoriesAndCars(lIndex).CategoryID = lNode.Text Then
                        myChapter.SelectedCategoriesAndCars.RemoveAt(lIndex)
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matches by CategoryID string equality and returns the first match, or Nothing.
    ''' </summary>
    Private Function GetReportChapterCategoryNode(aCategoryID As String) As ReportChapterCategoryNode
        For Each lNode As ReportChapterCategoryNode In Me.myChapter.SelectedCategoriesAndCars
            If lNode.CategoryID = aCategoryID Then Return lNode
        Next
        Return Nothing
    End Function

    Private Sub btn_DeleteChapter_Click(sender As Object, e As EventArgs) Handles btn_DeleteChapter.Click
        ' The event is raised only when the user confirms with Yes.
        If MessageBox.Show("Are you sure you want to delete this chapter from the report?", "Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            RaiseEvent RemoveChapterFromReport(Me)
        End If
    End Sub

    Private Sub btn_MoveDown_Click(sender As Object, e As EventArgs) Handles btn_MoveDown.Click
        RaiseEvent MoveChapterDown(Me)
    End Sub

    Private Sub btn_MoveUp_Click(sender As Object, e As EventArgs) Handles btn_MoveUp.Click
        RaiseEvent MoveChapterUp(Me)
    End Sub

    ''' <summary>
    ''' The copying itself is done by the event's handler.
    ''' </summary>
    Private Sub btn_CopyCarSelection_Click(sender As Object, e As EventArgs) Handles btn_CopyCarSelection.Click

        RaiseEvent CopyCarSelectionToAllOtherChapters(Me)
    End Sub

    ''' <summary>
    ''' Chapter sessions come first, in their saved order and with their saved selection, skipping
    ''' IDs no longer in the project. Project sessions not yet in the chapter are then appended
    ''' unselected. For example, a chapter holding B and X, in a project holding A and B, gives
    ''' wrappers B and A. The final rebuild drops X from the chapter.
    ''' </summary>
    Sub BuildBoundSessionListFromCoreList()

        For Each lChapterSessionString As ReportChapterSessionItem In myChapter.Sessions
            Dim lSession As SessionProjectItem = GetSessionProjectItemByID(lChapterSessionString.SessionID)
            If lSession IsNot Nothing Then
                Dim lItem As ReportSessionConfigItem = New ReportSessionConfigItem(lSession)
                lItem.IsSelected = lChapterSessionString.IsSelected
                myListOfSessionsForBinding.Add(lItem)
            End If
        Next

        For Each lSession In myListOfSessions
            'Add all sessions to the bound session list, even if they have not been added to the chapter yet.
            Dim lCurrentSessionWorkshopItem As ReportChapterSessionItem = GetCoreSessionItemByID(lSession.SessionID)
            If lCurrentSessionWorkshopItem Is Nothing Then
                Dim lBoundItem As ReportSessionConfigItem = New ReportSessionConfigItem(lSession)
                lBoundItem.IsSelected = False
                myListOfSessionsForBinding.Add(lBoundItem)
            End If

        Next

        UpdateAllCoreSessionItems()
    End Sub

    ''' <summary>
    ''' Linear lookup in the shared list that returns Nothing when absent.
    ''' </summary>
    Private Function GetSessionProjectItemByID(aSessionId As Guid) As SessionProjectItem
        For Each lSession As SessionProjectItem In myListOfSessions
            If lSession.SessionID = aSessionId Then Return lSession
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks in the chapter's current entries, which can still hold stale IDs until the rebuild at
    ''' the end of BuildBoundSessionListFromCoreList.
    ''' </summary>
    Private Function GetCoreSessionItemByID(aSessionId As Guid) As ReportChapterSessionItem
        For Each lItem As ReportChapterSessionItem In myChapter.Sessions
            If lItem.SessionID = aSessionId Then Return lItem
        Next
        Return Nothing
    End Function


End Class
