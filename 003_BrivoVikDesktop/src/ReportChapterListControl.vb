' Keeps a list of report chapters and a matching list of chapter editor controls in step, and
' stacks those editors vertically inside MainPanel. InitializeLists must run first, because every
' editor is built from the sessions, categories, car profile manager and report structures it
' stores. InitializeListOfChapters then rebuilds all editors from a chapter list, which this
' control edits in place. Each editor raises remove, move and copy events, which are handled here
' by changing both lists at the same index. RefreshUI then places every editor by its index.
Imports System.ComponentModel
Imports BrivoVik.Core
Imports DevComponents.DotNetBar
Imports System.Linq

Public Class ReportChapterListControl

    Private myListOfReportStructures As BindingList(Of ReportStructure)

    Private myListOfCategrories As BindingList(Of CategoryCorrelationItem)

    Private myCarProfileManager As BaseCarProfileManager

    Private myListOfSessions As BindingList(Of SessionProjectItem)
    ''' <summary>
    ''' The caller's list, reordered and shrunk in place; entry i must always match editor i in
    ''' myListOfChapterConfigControls, since the handlers use one list's index on the other.
    ''' </summary>
    Private myListOfChapters As List(Of ReportChapter)

    Private myListOfChapterConfigControls As New BindingList(Of ReportChapterConfig)

    ''' <summary>
    ''' Together with the spacing this gives a row pitch of 340 + 10 = 350 pixels per chapter.
    ''' </summary>
    Private Const CHAPTER_CONFIG_HEIGHT As Integer = 340
    Private Const VERTICAL_SPACING_BETWEEN_CHAPTERS As Integer = 10

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Stores references only; anything later added to these lists is seen by editors built
    ''' afterwards.
    ''' </summary>
    Public Sub InitializeLists(aListOfSessions As BindingList(Of SessionProjectItem),
                               aListOfCategories As BindingList(Of CategoryCorrelationItem),
                               aCarProfileManager As BaseCarProfileManager,
                               aListOfReportStructures As BindingList(Of ReportStructure))
        myListOfCategrories = aListOfCategories
        myCarProfileManager = aCarProfileManager
        myListOfSessions = aListOfSessions
        myListOfReportStructures = aListOfReportStructures

    End Sub

    Public Sub InitializeListOfChapters(aListOfChapters As List(Of ReportChapter))
        myListOfChapters = aListOfChapters

        MainPanel.Controls.Clear()
        ' Old editors are unhooked before disposal so they no longer call back into this control.
        For Each myControl As ReportChapterConfig In myListOfChapterConfigControls
            RemoveHandler myControl.RemoveChapterFromReport, AddressOf HandleRemoveChapterFromReport
            RemoveHandler myControl.MoveChapterUp, AddressOf HandleMoveChapterUp
            RemoveHandler myControl.MoveChapterDown, AddressOf HandleMoveChapterDown
            RemoveHandler myControl.CopyCarSelectionToAllOtherChapters, AddressOf HandleCopyCarSelectionToAllOtherChapters
            myControl.Dispose()
        Next
        myListOfChapterConfigControls.Clear()


        ' One editor per chapter in the same order, which sets up the index match between the two
        ' lists.
        For Each MyChapter As ReportChapter In myListOfChapters
            Dim myChapterControl As New ReportChapterConfig(MyChapter, myListOfSessions, myListOfCategrories, myCarProfileManager, myListOfReportStructures)
            myChapterControl.Width = MainPanel.Width
            myChapterControl.Height = CHAPTER_CONFIG_HEIGHT
            MainPanel.Controls.Add(myChapterControl)
            AddHandler myChapterControl.RemoveChapterFromReport, AddressOf HandleRemoveChapterFromReport
            AddHandler myChapterControl.MoveChapterUp, AddressOf HandleMoveChapterUp
            AddHandler myChapterControl.MoveChapterDown, AddressOf HandleMoveChapterDown
            AddHandler myChapterControl.CopyCarSelectionToAllOtherChapters, AddressOf HandleCopyCarSelectionToAllOtherChapters
            myListOfChapterConfigControls.Add(myChapterControl)
        Next

        RefreshUI()
    End Sub
    ''' <summary>
    ''' Overwrites the car selection of every other chapter with that of the sender's chapter, then
    ''' has each changed editor reload from its chapter.
    ''' </summary>
    Private Sub HandleCopyCarSelectionToAllOtherChapters(sender As ReportChapterConfig)
        Dim myModelChapter As ReportChapter = sender.Chapter

        For i As Integer = 0 To myListOfChapters.Count() - 1
            Dim currentChapter As ReportChapter = myListOfChapters.Item(i)
            ' Compared by identity, so only the sender's own chapter is skipped, even if another
            ' chapter holds the same values.
            If Not ReferenceEquals(currentChapter, myModelChapter) Then
                With currentChapter
                    .FocusCars.Clear()
                    .FocusCars.AddRange(myModelChapter.FocusCars)

                    .SelectedCategoriesAndCars.Clear()
                    For Each myItem As ReportChapterCategoryNode In myModelChapter.SelectedCategoriesAndCars
                        ' Each node is added as its Clone() result rather than as the model
                        ' chapter's own node.
                        .SelectedCategoriesAndCars.Add(myItem.Clone())
                    Next
                End With

                ' Uses index i from the chapter list on the editor list, relying on the two lists
                ' staying aligned.
                myListOfChapterConfigControls.Item(i).RefreshCarSelectionFromSource()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Removes the editor from the panel and both lists, unhooks it, disposes it, then closes the
    ''' gap by relaying out.
    ''' </summary>
    Private Sub HandleRemoveChapterFromReport(sender As ReportChapterConfig)
        Dim myChapterConfigControl As ReportChapterConfig = sender
        Dim myChapterToDelete As ReportChapter = myChapterConfigControl.Chapter

        MainPanel.Controls.Remove(myChapterConfigControl)
        myListOfChapterConfigControls.Remove(myChapterConfigControl)
        myListOfChapters.Remove(myChapterToDelete)

        RemoveHandler myChapterConfigControl.RemoveChapterFromReport, AddressOf HandleRemoveChapterFromReport
        RemoveHandler myChapterConfigControl.MoveChapterUp, AddressOf HandleMoveChapterUp
        RemoveHandler myChapterConfigControl.MoveChapterDown, AddressOf HandleMoveChapterDown
        RemoveHandler myChapterConfigControl.CopyCarSelectionToAllOtherChapters, AddressOf HandleCopyCarSelectionToAllOtherChapters
        myChapterConfigControl.Dispose()
        RefreshUI()
    End Sub

    Private Sub HandleMoveChapterUp(sender As ReportChapterConfig)
        Dim myChapterConfigControl As ReportChapterConfig = sender
        Dim myChapterControlIndex As Integer
        Dim myChapter As ReportChapter = myChapterConfigControl.Chapter
        myChapterControlIndex = myListOfChapterConfigControls.IndexOf(myChapterConfigControl)
        ' The first chapter cannot move up; otherwise an editor at index 2 is removed and
        ' reinserted at 1 in both lists.
        If myChapterControlIndex = 0 Then
            Exit Sub
        Else
            myListOfChapterConfigControls.Remove(myChapterConfigControl)
            myListOfChapters.Remove(myChapter)

            myListOfChapterConfigControls.Insert(myChapterControlIndex - 1, myChapterConfigControl)
            myListOfChapters.Insert(myChapterControlIndex - 1, myChapter)

            RefreshUI()
        End If
    End Sub
    Private Sub HandleMoveChapterDown(sender As ReportChapterConfig)
        Dim myChapterConfigControl As ReportChapterConfig = sender
        Dim myChapterControlIndex As Integer
        Dim myChapter As ReportChapter = myChapterConfigControl.Chapter
        myChapterControlIndex = myListOfChapterConfigControls.IndexOf(myChapterConfigControl)
        ' The last chapter cannot move down; an editor at index 1 of 4 is reinserted at 2.
        If myChapterControlIndex = myListOfChapterConfigControls.Count - 1 Then
            Exit Sub
        Else
            myListOfChapterConfigControls.Remove(myChapterConfigControl)
            myListOfChapters.Remove(myChapter)

            myListOfChapterConfigControls.Insert(myChapterControlIndex + 1, myChapterConfigControl)
            myListOfChapters.Insert(myChapterControlIndex + 1, myChapter)

            RefreshUI()
        End If
    End Sub
    Public Sub AddNewChapter()
        Dim myChapter As New ReportChapter
        ' The name comes from the current count, so with three chapters the new one is "Chapter
        ' 4"; names are not checked against existing ones.
        myChapter.ChapterName = "Chapter " & myListOfChapters.Count + 1

        Dim myChapterControl As New ReportChapterConfig(myChapter, myListOfSessions, myListOfCategrories, myCarProfileManager, myListOfReportStructures)
        myChapterControl.Width = MainPanel.Width
        myChapterControl.Height = CHAPTER_CONFIG_HEIGHT
        MainPanel.Controls.Add(myChapterControl)
        AddHandler myChapterControl.RemoveChapterFromReport, AddressOf HandleRemoveChapterFromReport
        AddHandler myChapterControl.MoveChapterUp, AddressOf HandleMoveChapterUp
        AddHandler myChapterControl.MoveChapterDown, AddressOf HandleMoveChapterDown
        AddHandler myChapterControl.CopyCarSelectionToAllOtherChapters, AddressOf HandleCopyCarSelectionToAllOtherChapters
        ' The chapter goes onto the caller's list and its editor onto the editor list at the same
        ' new last index.
        myListOfChapters.Add(myChapter)
        myListOfChapterConfigControls.Add(myChapterControl)

        RefreshUI()
    End Sub
    Private Sub RefreshUI()

        ' Height of the stacked editors without trailing spacing; for three editors, 3 * 350 - 10
        ' = 1040 pixels.
        Dim TotalHeight As Double = (myListOfChapterConfigControls.Count * (CHAPTER_CONFIG_HEIGHT + VERTICAL_SPACING_BETWEEN_CHAPTERS)) - VERTICAL_SPACING_BETWEEN_CHAPTERS

        Dim myShowScrollBar As Boolean = False
        ' Once the stack is taller than the panel, editors are narrowed so they fit beside the
        ' vertical scroll bar.
        If TotalHeight > Me.MainPanel.Height Then
            myShowScrollBar = True
        End If

        ' Layout is suspended so that moving many editors triggers one layout pass rather than one
        ' per change.
        SuspendLayout()
        For i As Integer = 0 To myListOfChapterConfigControls.Count - 1
            If myShowScrollBar Then
                ' Leaves 22 pixels on the right for the scroll bar.
                myListOfChapterConfigControls.Item(i).Width = MainPanel.Width - 22
            Else
                myListOfChapterConfigControls.Item(i).Width = MainPanel.Width
            End If

            ' AutoScrollPosition.Y is zero or negative, so the position is given relative to the
            ' scrolled view; for i = 2 scrolled down by 100, y = 700 - 100 = 600.
            myListOfChapterConfigControls.Item(i).Location = New Drawing.Point(0, (CHAPTER_CONFIG_HEIGHT + VERTICAL_SPACING_BETWEEN_CHAPTERS) * i + MainPanel.AutoScrollPosition.Y)
        Next
        ResumeLayout()

    End Sub

End Class
