' Represents one comment image as a list-item control that shows its name in a text box and its
' Base64-encoded image in a picture box. The owning list works with it through the
' up/down-removable interface, which hands back this control itself. The remove button raises an
' event for the owner to act on, and the insert button calls a delegate supplied at construction
' with the current image name.
Imports BrivoVik.Core.Definitions
Imports BeldeVel.Core.WinForms.UpDownItemManagement
Imports System.ComponentModel
Imports BeldeVel.Core.WinForms
Imports BeldeVel.Core.WinForms.Helpers

Public Class ReportCommentImageItem
  Implements IUpDownRemovableParameter
  Implements IReportCommentImageItem


  Public Property ImageName As String Implements IReportCommentImageItem.ImageName
  Public Property ImageString As String Implements IReportCommentImageItem.ImageString
  Public Property ImageWidth As Double
  Public Property ImageHeight As Double
  ''' <summary>
  ''' Owner-supplied callback, called with the image name when the insert button is clicked.
  ''' </summary>
  Private AddFunction As ReportCommentsImagesControl.AddComment

  Public ReadOnly Property ParameterDisplayControl As Control Implements IUpDownRemovableParameter.ParameterDisplayControl
    Get
      Return Me
    End Get
  End Property

  Public Event RemoveParameter As EventHandler(Of UpDownRemovableParameterChangeEventArgs) Implements IUpDownRemovableParameter.RemoveParameter
  Public Event MoveParameterUp As EventHandler(Of UpDownRemovableParameterChangeEventArgs) Implements IUpDownRemovableParameter.MoveParameterUp
  Public Event MoveParameterDown As EventHandler(Of UpDownRemovableParameterChangeEventArgs) Implements IUpDownRemovableParameter.MoveParameterDown

  Public Sub New(ByVal anImageName As String,
                  ByVal anImageString As String,
                  ByVal anImageWidth As Double,
                  ByVal anImageHeight As Double,
                  ByVal anAddFunction As ReportCommentsImagesControl.AddComment)
    InitializeComponent()

    ' Assign the values before binding so the controls show them when the bindings are created.
    ImageName = anImageName
    ImageString = anImageString
    ImageWidth = anImageWidth
    ImageHeight = anImageHeight
    AddFunction = anAddFunction

    ' The default update mode writes text-box edits back to ImageName when the box validates.
    tb_ImageName.DataBindings.Add("Text", Me, "ImageName")

    PictureBox1.DataBindings.Add(New Base64ImageBinding("Image", Me, "ImageString"))
  End Sub

  Private Sub btn_Remove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Remove.Click
    ' Passes itself so the owner knows which item to drop.
    RaiseEvent RemoveParameter(Me, New UpDownRemovableParameterChangeEventArgs(Me))
  End Sub

  Private Sub btn_Insert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Insert.Click
    ' The name passed here includes any edits already written back by the binding.
    AddFunction(ImageName)
  End Sub

End Class
