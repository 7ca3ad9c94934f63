' Provides a ribbon panel for adjusting how a scoreboard looks. Its check boxes are two-way bound
' to a view model, and its buttons forward clicks to that model's Execute methods. The constructor
' sets up the bindings and reads the visibility flags once, so the model must be fully configured
' before the view is built. The font and column dialogs update the model only when they return OK.
' Disposal clears every binding the constructor created.
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class ScoreboardAppearanceView


    ''' <summary>
    ''' Gives a host direct access to the ribbon bar that the designer built.
    ''' </summary>
    Public ReadOnly Property RibbonBar As DevComponents.DotNetBar.RibbonBar
        Get
            Return rbn_2
        End Get
    End Property


    ''' <summary>
    ''' Replacing this after construction does not rebind the check boxes, which stay bound to the
    ''' original instance, but the click handlers will use the new one.
    ''' </summary>
    Public Property ScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel

    Public Sub New(aScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.ScoreboardAppearanceViewModel = aScoreboardAppearanceViewModel

        ' OnPropertyChanged writes each toggle to the model at once rather than on validation, and
        ' passing False turns off formatting for these Boolean values.
        chb_LaptimeInSeconds.DataBindings.Add("CheckedBindable", Me.ScoreboardAppearanceViewModel, "LaptimeInSeconds", False, DataSourceUpdateMode.OnPropertyChanged)
        chb_BlackBackground.DataBindings.Add("CheckedBindable", Me.ScoreboardAppearanceViewModel, "BlackBackground", False, DataSourceUpdateMode.OnPropertyChanged)
        chb_AutoSizeColumns.DataBindings.Add("CheckedBindable", Me.ScoreboardAppearanceViewModel, "AutoSizeColumnsToggle", False, DataSourceUpdateMode.OnPropertyChanged)

        chb_ShowHeaderRow.DataBindings.Add("CheckedBindable", Me.ScoreboardAppearanceViewModel, "ShowHeaderRow", False, DataSourceUpdateMode.OnPropertyChanged)
        chb_ShowRowNumber.DataBindings.Add("CheckedBindable", Me.ScoreboardAppearanceViewModel, "ShowRowNumber", False, DataSourceUpdateMode.OnPropertyChanged)
        ' The speeds check box drives the model's LaptimeInSpeed property, not a property named
        ' after speeds.
        chb_ShowSpeeds.DataBindings.Add("CheckedBindable", Me.ScoreboardAppearanceViewModel, "LaptimeInSpeed", False, DataSourceUpdateMode.OnPropertyChanged)

        chb_ColorWithTrackStatus.DataBindings.Add("CheckedBindable", Me.ScoreboardAppearanceViewModel, "ColorWithTrackStatus", False, DataSourceUpdateMode.OnPropertyChanged)

        ' These values are copied only here, so later changes to the model's visibility flags are
        ' not reflected; the Hide methods below can only turn items off afterwards.
        chb_AutoSizeColumns.Visible = Me.ScoreboardAppearanceViewModel.AutoSizeColumnsCheckboxVisible
        btn_AutosizeColumns.Visible = Me.ScoreboardAppearanceViewModel.AutoSizeColumnsButtonVisible
        btn_AutosizeRows.Visible = Me.ScoreboardAppearanceViewModel.AutoSizeRowsButtonVisible
        btn_SelectColumns.Visible = Me.ScoreboardAppearanceViewModel.ColumnConfigVisible
        btn_HighlightAllRows.Visible = Me.ScoreboardAppearanceViewModel.HighlightAllRowsVisible
        btn_UnhighlightAllRows.Visible = Me.ScoreboardAppearanceViewModel.UnhighlightAllRowsVisible
        btn_CopyToClipboard.Visible = Me.ScoreboardAppearanceViewModel.CopyToClipboardVisible
        chb_ColorWithTrackStatus.Visible = Me.ScoreboardAppearanceViewModel.ColorWithTrackStatusVisible

    End Sub

    ''' <summary>
    ''' Clears all seven bindings added in the constructor so that no binding still refers to the
    ''' model once the view is gone.
    ''' </summary>
    Private Sub ScoreboardAppearance_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

        chb_LaptimeInSeconds.DataBindings.Clear()
        chb_BlackBackground.DataBindings.Clear()
        chb_AutoSizeColumns.DataBindings.Clear()
        chb_ShowHeaderRow.DataBindings.Clear()
        chb_ShowRowNumber.DataBindings.Clear()
        chb_ShowSpeeds.DataBindings.Clear()
        chb_ColorWithTrackStatus.DataBindings.Clear()


    End Sub

    Private Sub btn_AutosizeColumns_Click(sender As Object, e As EventArgs) Handles btn_AutosizeColumns.Click

        ScoreboardAppearanceViewModel.ExecuteAutoSizeColumns()

    End Sub

    Private Sub btn_AutosizeRows_Click(sender As Object, e As EventArgs) Handles btn_AutosizeRows.Click
        ScoreboardAppearanceViewModel.ExecuteAutoSizeRows()
    End Sub

    Private Sub btn_font_Click(sender As Object, e As EventArgs) Handles btn_font.Click
        Dim fontForm = New FontDialog() With {
            .Font = ScoreboardAppearanceViewModel.Font
        }

        If fontForm.ShowDialog() = DialogResult.OK Then

            ' Skips the assignment when the chosen font equals the current one, which avoids a
            ' redundant set on the model.
            If Not ScoreboardAppearanceViewModel.Font.Equals(fontForm.Font) Then
                ScoreboardAppearanceViewModel.Font = fontForm.Font
            End If

        End If
        fontForm.Dispose()

    End Sub

    Private Sub btn_HighlightAllRows_Click(sender As Object, e As EventArgs) Handles btn_HighlightAllRows.Click
        ScoreboardAppearanceViewModel.ExecuteHighlightAllRows()
    End Sub

    Private Sub btn_CopyToClipboard_Click(sender As Object, e As EventArgs) Handles btn_CopyToClipboard.Click
        ScoreboardAppearanceViewModel.ExecuteCopyToClipboard()
    End Sub

    Private Sub btn_UnhighlightAllRows_Click(sender As Object, e As EventArgs) Handles btn_UnhighlightAllRows.Click
        ScoreboardAppearanceViewModel.ExecuteUnhighlightAllRows()
    End Sub

    ''' <summary>
    ''' Clears only two of the seven bindings, so the other check boxes stay bound to the model.
    ''' </summary>
    Sub Tidy()

        chb_LaptimeInSeconds.DataBindings.Clear()
        chb_BlackBackground.DataBindings.Clear()

    End Sub

    Public Event OpenColumnConfigForm()

    Private Sub btn_SelectColumns_Click(sender As Object, e As EventArgs) Handles btn_SelectColumns.Click
        ' The parameters come from an optional delegate on the model, so if none is set, clicking
        ' does nothing.
        If ScoreboardAppearanceViewModel.GetColumnOptionsFormParameters IsNot Nothing Then

            Dim params = ScoreboardAppearanceViewModel.GetColumnOptionsFormParameters.Invoke()
            Dim f As OptionsForm = New OptionsForm(params.ScoreboardColumnOptions, params.CarNumbers.ToArray)

            If f.ShowDialog() = DialogResult.OK Then
                ' The same params object that was given to the dialog is handed back to the model,
                ' rather than anything read from the form.
                ScoreboardAppearanceViewModel.ExecuteUpdateScoreboardColumns(params)
            End If
            f.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' These Hide methods only ever set Visible to False, so they can narrow what the constructor
    ''' showed but never reveal anything.
    ''' </summary>
    Public Sub HideColumnConfig()
        btn_SelectColumns.Visible = False
    End Sub

    Public Sub HideFont()
        btn_font.Visible = False
    End Sub

    Public Sub HideColumnSizeOptions()
        ' Hides the whole ItemContainer3 group as well as the auto-size check box, which sits
        ' outside that container's visibility.
        ItemContainer3.Visible = False
        chb_AutoSizeColumns.Visible = False
    End Sub

    Public Sub HideRowHighlightOptions()
        btn_HighlightAllRows.Visible = False
        btn_UnhighlightAllRows.Visible = False
    End Sub

    Private Sub CheckBoxItem1_Click(sender As Object, e As EventArgs) Handles chb_ShowSpeeds.Click

    End Sub
End Class
