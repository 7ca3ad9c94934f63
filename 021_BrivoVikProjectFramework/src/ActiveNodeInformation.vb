''' <summary>
''' One activity flag of a project tree item: whether the item is the active one for the activity
''' named by ActivityID. ProjectTreeNodeItem keeps a list of these and writes them as ActiveList.
''' </summary>
Public Class ActiveNodeInformation

    Public Property IsActive As Boolean
    Public Property ActivityID As String

    Sub New(ByVal anIsActive As Boolean, ByVal anActivityID As String)
        IsActive = anIsActive
        ActivityID = anActivityID
    End Sub

End Class
