Imports BrivoVik.WinFormsControls.Filtering

''' <summary>
''' The filter management dialog of a display's filter bar: lists the project's filters so one can
''' be applied to the display (ApplyProjectFilterObjectToControl), or adds the display's own filter
''' to the project (CloneControlFilterAndAddToProject).
''' </summary>
Public Class ControlBasedFilterControlOptions
    Inherits Form

    ''' <summary>
    ''' Neither event closes the dialog, because the Apply and Add buttons have no DialogResult.
    ''' Several filters can therefore be applied, or added, in one session.
    ''' </summary>
    Public Event ApplyProjectFilterObjectToControl(aFilterObject As FilterObject)
    Public Event CloneControlFilterAndAddToProject()

    Private myListBox As ListBox

    ''' <summary>
    ''' Items are the FilterObject instances themselves, listed by their ToString text. A Nothing
    ''' list leaves the box empty, so Apply can never become enabled.
    ''' </summary>
    Public Sub New(aListOfProjectFilters As List(Of FilterObject))
        Text = "Filter Management"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(360, 270)

        myListBox = New ListBox With {.Location = New Point(12, 12), .Size = New Size(336, 180)}
        If aListOfProjectFilters IsNot Nothing Then
            For Each aFilterObject As FilterObject In aListOfProjectFilters
                myListBox.Items.Add(aFilterObject)
            Next
        End If
        ' Apply starts disabled because no item is selected yet.
        Dim aApplyButton As New Button With {.Text = "Apply to display", .Location = New Point(12, 200), .Size = New Size(160, 25), .Enabled = False}
        Dim aAddButton As New Button With {.Text = "Add display filter to project", .Location = New Point(188, 200), .Size = New Size(160, 25)}
        Dim aCloseButton As New Button With {.Text = "Close", .DialogResult = DialogResult.Cancel, .Location = New Point(273, 235), .Size = New Size(75, 25)}
        Controls.Add(myListBox)
        Controls.Add(aApplyButton)
        Controls.Add(aAddButton)
        Controls.Add(aCloseButton)
        CancelButton = aCloseButton

        ' This is re-evaluated on every selection change, so Apply is enabled exactly while an
        ' item is selected. The Apply event therefore always carries a filter from the list.
        AddHandler myListBox.SelectedIndexChanged, Sub() aApplyButton.Enabled = myListBox.SelectedItem IsNot Nothing
        AddHandler aApplyButton.Click, Sub() RaiseEvent ApplyProjectFilterObjectToControl(CType(myListBox.SelectedItem, FilterObject))
        ' This event carries no argument, so its handler has to take the display's own filter
        ' itself.
        AddHandler aAddButton.Click, Sub() RaiseEvent CloneControlFilterAndAddToProject()
    End Sub

End Class
