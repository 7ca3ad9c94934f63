' Builds DotNetBar ribbon bars from plugin-supplied HHRibbonBar descriptions, with one ButtonItem
' for each HHRibbonButton. Each button's Tag holds the plugin's click delegate and the workbook.
' All buttons share one click handler, which reads that tag and calls the delegate with the
' workbook.
Imports DevComponents.DotNetBar
Imports BrivoVik.Desktop.Definitions.PlugInFramework

Public Class PlugInRibbonBarHelpers

#Region "Private Functions"

    ''' <summary>
    ''' Returns Nothing for Nothing input and an empty array for an empty one, and keeps the input
    ''' order. Two bars with three and one buttons yield two RibbonBars holding three and one items.
    ''' </summary>
    Public Shared Function ConvertHHRibbonBarsToRibbonBars(aListOfHHRibbonBars As HHRibbonBar(), aParentWorkbook As Workbook) As RibbonBar()
        If aListOfHHRibbonBars Is Nothing Then Return Nothing
        Dim ToReturn As New List(Of RibbonBar)
        For Each Bar As HHRibbonBar In aListOfHHRibbonBars
            Dim NewRibbonBar As New RibbonBar() With {.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY"}
            NewRibbonBar.Text = Bar.BarName
            ToReturn.Add(NewRibbonBar)

            'Build buttons
            For Each Button As HHRibbonButton In Bar.Buttons
                ' The button text serves as both the item's name and its caption.
                Dim NewButtonItem As New ButtonItem(Button.ButtonText, Button.ButtonText)
                NewButtonItem.ImagePosition = eImagePosition.Top
                ' The tag carries everything the shared handler needs, so no per-button closure is
                ' built.
                NewButtonItem.Tag = New RibbonBarPlugInButtonTag() With {.ButtonCklickDelegate = Button.Command, .ParentWorkbook = aParentWorkbook}
                If Button.ButtonImage IsNot Nothing Then
                    NewButtonItem.Image = Button.ButtonImage
                End If
                AddHandler NewButtonItem.Click, AddressOf HandlePlugInRibbonButtonClick
                NewRibbonBar.Items.Add(NewButtonItem)
            Next

        Next

        Return ToReturn.ToArray()
    End Function

    ''' <summary>
    ''' Clicks are ignored unless they come from a ButtonItem whose tag has this type and a delegate
    ''' set.
    ''' </summary>
    Public Shared Sub HandlePlugInRibbonButtonClick(sender As Object, e As EventArgs)
        If TypeOf sender Is ButtonItem Then
            Dim casted As ButtonItem = sender
            If casted.Tag IsNot Nothing AndAlso TypeOf casted.Tag Is RibbonBarPlugInButtonTag Then
                Dim MyTag As RibbonBarPlugInButtonTag = casted.Tag
                If MyTag.ButtonCklickDelegate IsNot Nothing Then
                    MyTag.ButtonCklickDelegate.Invoke(MyTag.ParentWorkbook)
                End If
            End If
        End If
    End Sub

#End Region

End Class

Public Class RibbonBarPlugInButtonTag
    Property ButtonCklickDelegate As HandleButtonClick
    Property ParentWorkbook As Workbook
End Class
