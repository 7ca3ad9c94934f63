' Lists recently used projects as tiles. MRUProjectItem derives a display name from a project
' path. MRUProjectTree shows each data-bound node with the project image and a gray second cell.
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar.Controls

Public Class MRUProjectItem
    Dim myProjectName As String
    Dim myProjectPath As String

    Public ReadOnly Property ProjectName As String
        Get
            Return myProjectName
        End Get
    End Property

    Public ReadOnly Property ProjectPath As String
        Get
            Return myProjectPath
        End Get
    End Property

    Public Sub New(aProjectPath As String)
        myProjectPath = aProjectPath
        ' For a path ending in "Alpha.prj" the display name is "Alpha".
        myProjectName = IO.Path.GetFileNameWithoutExtension(aProjectPath)
    End Sub
End Class

Partial Public Class MRUProjectTree
    Inherits AdvTree
    Dim subItemStyle As DevComponents.DotNetBar.ElementStyle

    Public Sub New()
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.TileSize = New Size(553, 30)
        Me.View = DevComponents.AdvTree.eView.Tile
        ' Define the subitem style
        subItemStyle = New DevComponents.DotNetBar.ElementStyle()
        subItemStyle.TextColor = Color.Gray
        subItemStyle.Name = "subitemstyle"
        ' Add style to the list of styles so it can be used by XML
        MyBase.Styles.Add(subItemStyle)
        ' DataNodeCreated fires for each node built from bound data, which is where the image and
        ' style are applied.
        AddHandler Me.DataNodeCreated, AddressOf HandleDataNodeCreated
    End Sub

    Private Sub HandleAfterNodeInsert(sender As Object, e As TreeNodeCollectionEventArgs)
        ' Does the same work as HandleDataNodeCreated for nodes inserted into the collection.
        e.Node.Image = My.Resources.HHProject_48
        ' Apply style to subitem
        If e.Node.Cells.Count > 1 Then e.Node.Cells(1).StyleNormal = subItemStyle
    End Sub

    Private Sub HandleDataNodeCreated(sender As Object, e As DataNodeEventArgs)
        e.Node.Image = My.Resources.HHProject_48
        ' Nodes with only one cell have no subitem to gray out.
        If e.Node.Cells.Count > 1 Then e.Node.Cells(1).StyleNormal = subItemStyle
    End Sub
End Class
