''' <summary>
''' An item of the project as listed by ProjectTree.CreateProjectItemInfoList: its name and its path
''' made of the texts of its folder ancestors.
''' </summary>
Public Class ProjectItemInfo

    Public ReadOnly Property ItemName As String
    Public ReadOnly Property ItemPath As String

    Sub New(ByVal anItemName As String, ByVal anItemPath As String)
        ItemName = anItemName
        ItemPath = anItemPath
    End Sub

End Class
