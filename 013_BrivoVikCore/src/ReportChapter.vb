''' <summary>
''' Models one report chapter: its name, whether it is included, its sessions with their selection
''' flags, and the chosen categories with their cars. Clone gives a category node its own car list.
''' </summary>
Public Class ReportChapter
    Property ChapterName As String
    Property IncludeInReport As Boolean = True
    Property ReportStructureID As Guid
    Property Sessions As New List(Of ReportChapterSessionItem)
    Property SelectedCategoriesAndCars As New List(Of ReportChapterCategoryNode)

    Property FocusCars As New List(Of String)

    ''' <summary>
    ''' Counts only the sessions whose IsSelected is True. An empty list gives 0.
    ''' </summary>
    Public Function NumberOfSelectedSessions() As Integer
        Dim counter As Integer = 0
        For Each session In Me.Sessions
            If session.IsSelected Then
                counter = counter + 1
            End If
        Next
        Return counter
    End Function
End Class

Public Class ReportChapterCategoryNode
    Property CategoryID As String
    Property FullCategorySelected As Boolean
    Property ListOfCars As New List(Of String)

    ''' <summary>
    ''' The copy gets its own car list, so adding or removing cars on it leaves the original node
    ''' unchanged.
    ''' </summary>
    Public Function Clone() As ReportChapterCategoryNode
        Dim CatNode As New ReportChapterCategoryNode
        CatNode.CategoryID = Me.CategoryID
        CatNode.FullCategorySelected = Me.FullCategorySelected
        CatNode.ListOfCars.AddRange(Me.ListOfCars)

        Return catNode
    End Function

End Class

Public Class ReportChapterSessionItem
    Property SessionID As Guid
    Property IsSelected As Boolean

End Class
