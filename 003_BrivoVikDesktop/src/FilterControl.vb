' Hosts a FilterTree inside the popup of a dropdown button and turns the tree's FilterChanged into
' UpdateFilterRequired, so the parent form can reload its plot. The same tree instance is attached
' to the popup container each time it opens and detached when it closes. Both constructors and
' AddNewFilterEditorControl wire the same three handlers. InitializeFilterControl supplies the
' project filter lists and tree nodes. Toolbar buttons forward to the tree's FilterObject, and
' Save/Load persist that object as a "FilterObject" child element.
Imports DevComponents.DotNetBar
Imports DevComponents.AdvTree
Imports BrivoVik.WinFormsControls.Filtering

Public Class FilterControl
#Region " ------------------------------ Declarations ------------------------------ "
#Region "     ------------------------------ Properties and Fields "

    ''' <summary>
    ''' A fresh Guid per control instance, exposed read-only through InstanceID.
    ''' </summary>
    Private myInstanceID As Guid = Guid.NewGuid
    Protected classFilter As Control
    Protected myHideClassLeaderCheckbox As Boolean = False
    Protected myHideCarFilterButton As Boolean = False
    Protected myClassLeaderCheckbox As CheckBox
    Protected myListOfCategoryCheckboxes As New List(Of CheckBox)
    Protected myFilterTree As FilterTree
    ''' <summary>
    ''' Nothing after the parameterless constructor until InitializeFilterControl runs; it is handed
    ''' to the filter management dialog.
    ''' </summary>
    Private myListOfProjectfilters As List(Of BrivoVik.WinFormsControls.Filtering.FilterObject)
    Private myListOfIFilterableObjects As List(Of BrivoVik.WinFormsControls.Filtering.IFilterableControl)
#End Region
#Region "    ------------------------------ Events "
    ''' <summary>
    ''' Event emitted to ask the parent form to reload the current plot
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    Public Event UpdateFilterRequired()
    Public ReadOnly Property InstanceID() As Guid
        Get
            Return myInstanceID
        End Get
    End Property
    Public ReadOnly Property FilterTree() As FilterTree
        Get
            Return myFilterTree
        End Get
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myFilterTree = New FilterTree(New BrivoVik.WinFormsControls.Filtering.FilterObject)
        myFilterTree.Dock = DockStyle.Fill

        AddHandler btn_FilterTree.PopupContainerLoad, AddressOf HandlePopupContainerLoad
        AddHandler btn_FilterTree.PopupContainerUnload, AddressOf HandlePopupContainerUnLoad
        ' UpdateFilter only raises UpdateFilterRequired, so every tree change reaches the parent
        ' form.
        AddHandler myFilterTree.FilterChanged, AddressOf UpdateFilter
    End Sub
    Public Sub New(ByVal aFilterEditorControl As FilterTree, ByVal aListOfProjectfilters As List(Of BrivoVik.WinFormsControls.Filtering.FilterObject), ByVal aListOfIFilterableObjects As List(Of BrivoVik.WinFormsControls.Filtering.IFilterableControl))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.myFilterTree = aFilterEditorControl
        Me.myFilterTree.Dock = DockStyle.Fill
        Me.myListOfProjectfilters = aListOfProjectfilters
        Me.myListOfIFilterableObjects = aListOfIFilterableObjects

        AddHandler btn_FilterTree.PopupContainerLoad, AddressOf HandlePopupContainerLoad
        AddHandler btn_FilterTree.PopupContainerUnload, AddressOf HandlePopupContainerUnLoad
        AddHandler myFilterTree.FilterChanged, AddressOf UpdateFilter
    End Sub
    Public Overridable Sub AddNewFilterEditorControl(ByVal aFilterEditorControl As FilterTree)
        ' Detach the old tree first so that it no longer raises UpdateFilterRequired once
        ' replaced.
        If myFilterTree IsNot Nothing Then RemoveHandler myFilterTree.FilterChanged, AddressOf UpdateFilter
        myFilterTree = aFilterEditorControl
        myFilterTree.Dock = DockStyle.Fill

        ' Removing before adding keeps exactly one subscription per popup event, because
        ' RemoveHandler on a handler that was never added does nothing.
        RemoveHandler btn_FilterTree.PopupContainerLoad, AddressOf HandlePopupContainerLoad
        RemoveHandler btn_FilterTree.PopupContainerUnload, AddressOf HandlePopupContainerUnLoad
        AddHandler btn_FilterTree.PopupContainerLoad, AddressOf HandlePopupContainerLoad
        AddHandler btn_FilterTree.PopupContainerUnload, AddressOf HandlePopupContainerUnLoad
        AddHandler myFilterTree.FilterChanged, AddressOf UpdateFilter
    End Sub

    Public Sub HandlePopupContainerLoad(ByVal sender As Object, ByVal e As EventArgs)
        ' The sender must be a ButtonItem; any other sender makes CType throw
        ' InvalidCastException.
        Dim Container As PopupContainerControl = CType(sender, ButtonItem).PopupContainerControl
        Container.Controls.Add(myFilterTree)
        myFilterTree.Location = Container.ClientRectangle.Location
        ' The popup has a fixed 200 x 300 size, and the container's client area is matched to the
        ' tree.
        myFilterTree.Size = New Size(200, 300)
        Container.Size = New Size(200, 300)
        Container.ClientSize = myFilterTree.Size
    End Sub
    Public Sub HandlePopupContainerUnLoad(ByVal sender As Object, ByVal e As EventArgs)
        ' Clear only detaches the tree without disposing it, so the same instance can be re-added
        ' the next time the popup opens.
        CType(sender, ButtonItem).PopupContainerControl.Controls.Clear()
    End Sub
    Protected Overridable Sub UpdateFilter()
        RaiseEvent UpdateFilterRequired()
    End Sub
    Private Sub btn_FilterManagement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_FilterManagement.Click
        ' The dialog works on the project filter list, which is still Nothing if neither the
        ' second constructor nor InitializeFilterControl has set it.
        Dim aform As New ControlBasedFilterControlOptions(myListOfProjectfilters) With {.StartPosition = FormStartPosition.CenterParent}
        AddHandler aform.ApplyProjectFilterObjectToControl, AddressOf Me.ApplyFilterProjectObjectToControl
        AddHandler aform.CloneControlFilterAndAddToProject, AddressOf Me.HandleOptionsFormAddFilterEvent
        aform.ShowDialog()
        ' A form shown with ShowDialog is not disposed on close, so it is released here.
        aform.Dispose()
    End Sub

    Public Sub ApplyFilterProjectObjectToControl(ByVal aFilterObject As BrivoVik.WinFormsControls.Filtering.FilterObject)
        myFilterTree.FilterObject.ApplyFilterProjectObjectToControl(aFilterObject)
    End Sub

    Public Event AddFilterToProjectAsGlobalFilter(ByVal aFilterObject As BrivoVik.WinFormsControls.Filtering.FilterObject)


    Private Sub HandleOptionsFormAddFilterEvent()
        ' Passes the tree's current FilterObject reference; any copying is left to the handler of
        ' AddFilterToProjectAsGlobalFilter.
        RaiseEvent AddFilterToProjectAsGlobalFilter(myFilterTree.FilterObject)
    End Sub

    Private Sub ButtonItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonItem1.Click
        myFilterTree.FilterObject.RaiseAddFilterToProject()
    End Sub

    Private Sub btn_ApplyFilterToAllControls_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_ApplyFilterToAllControls.Click
        Me.RaiseApplyFilterToAllControls()
    End Sub

    Private Sub RaiseApplyFilterToAllControls()
        myFilterTree.FilterObject.RaiseApplyFilterToAllControls()
    End Sub

    ''' <summary>
    ''' Call this after the parameterless constructor, which leaves both lists unset; the nodes go
    ''' to the current tree, so it must already be assigned.
    ''' </summary>
    Public Sub InitializeFilterControl(ByVal aNodeCollection As NodeCollection, ByVal aListOfProjectfilters As List(Of BrivoVik.WinFormsControls.Filtering.FilterObject), ByVal aListOfIFilterableObjects As List(Of BrivoVik.WinFormsControls.Filtering.IFilterableControl))
        Me.myListOfProjectfilters = aListOfProjectfilters
        Me.myListOfIFilterableObjects = aListOfIFilterableObjects
        Me.myFilterTree.UpdateNodeCollection(aNodeCollection)
    End Sub

    ''' <summary>
    ''' Saves the filter into the project file
    ''' </summary>
    ''' <param name="parentXMLElement">Root element to which the node should be added.</param>
    ''' <remarks></remarks>
    Public Sub Save(ByVal parentXMLElement As Xml.XmlElement)
        ' Nothing is written when there is no tree or filter object, and Load then finds no
        ' matching child.
        If Not myFilterTree Is Nothing AndAlso Not myFilterTree.FilterObject Is Nothing Then
            Dim aFilterNode As Xml.XmlElement = parentXMLElement.OwnerDocument.CreateElement("FilterObject")
            myFilterTree.FilterObject.SaveXML(aFilterNode)
            parentXMLElement.AppendChild(aFilterNode)
        End If
    End Sub

    ''' <summary>
    ''' Loads the Filter Object from a project file and updates the Filter control
    ''' </summary>
    ''' <param name="parentXMLElement">XMLElement of the plotcontrol</param>
    ''' <remarks></remarks>
    Public Sub Load(ByVal parentXMLElement As Xml.XmlElement)
        If Not myFilterTree Is Nothing AndAlso Not myFilterTree.FilterObject Is Nothing Then
            ' Each direct child named "FilterObject" is passed to LoadXML in document order;
            ' nested elements are not searched.
            For i As Integer = 0 To parentXMLElement.ChildNodes.Count - 1
                If parentXMLElement.ChildNodes(i).Name = "FilterObject" Then
                    myFilterTree.FilterObject.LoadXML(parentXMLElement.ChildNodes(i))
                End If
            Next
            ' The tree is refreshed and the parent is asked to reload even if no matching child
            ' was found.
            myFilterTree.UpdateTreeNodes()
            RaiseEvent UpdateFilterRequired()
        End If
    End Sub
#End Region

#End Region ' Declarations

End Class
