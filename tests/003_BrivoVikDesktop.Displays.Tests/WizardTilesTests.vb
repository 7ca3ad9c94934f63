Imports System.Drawing
Imports BeldeVel.Core.WinForms.Controls
Imports BrivoVik.Core
Imports BrivoVik.Desktop
Imports Xunit

''' <summary>
''' The new-project wizard's tiles as a new project shows them in a workbook.
''' </summary>
Public Class WizardTilesTests

    ''' <summary>
    ''' Walks the control tree depth first, each control followed by all of its descendants, so tile
    ''' titles nested in panels at any depth are found; a control with no children adds nothing.
    ''' </summary>
    Private Shared Function ControlsOf(aControl As Control) As IEnumerable(Of Control)
        Return aControl.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(ControlsOf(c)))
    End Function

    <Fact>
    Public Sub EveryTileOfTheNewProjectWizardShowsItsTitle()
        ' User options are set up first, as at the program's start, since the wizard is built
        ' after them.
        UserOptions.Initialize(UserOptions.UserOptionsMode.Server)
        Using lForm As New Form With {.ClientSize = New Size(1230, 750)}
            Dim lWizard As New NewProjectWelcomeScreen()
            lForm.Controls.Add(lWizard)
            lForm.Show()
            ' Lets pending window messages run so the form is shown and laid out before any title
            ' is drawn to a bitmap.
            Application.DoEvents()

            ' Each title is drawn in dark letters on its tile's light ground.
            For Each lTitle In ControlsOf(lWizard).OfType(Of LabelWithAutoSizeText)()
                Using lPicture As New Bitmap(lTitle.Width, lTitle.Height)
                    lTitle.DrawToBitmap(lPicture, New Rectangle(0, 0, lTitle.Width, lTitle.Height))
                    ' Counts the pixels darker than half brightness as ink; more than 100 are
                    ' needed, so a title drawn in light letters, or too small to show, fails.
                    Dim lInk = Enumerable.Range(0, lTitle.Width).Sum(Function(x) Enumerable.Range(0, lTitle.Height).Count(Function(y) lPicture.GetPixel(x, y).GetBrightness() < 0.5))
                    Assert.True(lInk > 100, $"{lTitle.Text}: {lInk} dark pixels")
                End Using
            Next
        End Using
    End Sub
End Class
