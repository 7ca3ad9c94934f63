' Lets the user pick a JPEG or PNG file, scales it to fit within 770 pixels wide and 890 high
' while keeping its aspect ratio, and stores it as a PNG base64 string in a
' ReportCommentImageItem. The items are laid out in MainPanel by the up/down removable manager.
' Each item receives HandleAddComment as its callback, which raises InsertComment so the host can
' act on that image's name. GetImages and ClearImages read and reset the manager's list.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Imports DevComponents.DotNetBar
Imports BeldeVel.Core.WinForms.Helpers
Imports BeldeVel.Core.WinForms.UpDownItemManagement
Imports BrivoVik.Core.Definitions

Public Class ReportCommentsImagesControl
    Inherits UserControl

#Region "Member variables"
    ''' <summary>
    ''' Lays out each item in MainPanel as a 250 by 150 tile, with 5 pixels between tiles.
    ''' </summary>
    Private myUpDownRemovableParameterManager As UpDownRemovableParameterManager(Of ReportCommentImageItem)
#End Region

#Region "Constructor"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myUpDownRemovableParameterManager = New UpDownRemovableParameterManager(Of ReportCommentImageItem)(MainPanel, Nothing, New UpDownRemovableParameterOptions() With {
        .HeightPerElement = 150,
        .SpacingBetweenElements = 5,
        .WidthPerElements = 250,
        .UpDownRemovableParameterParentControlSizeOptions = eUpDownRemovableParameterParentControlSizeOptions.SpecifiedSize})
    End Sub

#End Region

#Region "Delegates"
    ''' <param name="imageName">The image to add the comment to</param>
    Public Delegate Sub AddComment(imageName As String)

#End Region


#Region "Event Handlers"
    Private Sub btn_AddNewImage_Click(sender As Object, e As EventArgs) Handles btn_AddNewImage.Click
        Dim aFilePath = FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("Images (*.jpeg, *.jpg, *.png)|*.jpeg;*.jpg;*.png", "")
        If (aFilePath <> "") Then
            Dim anImage As Image = Image.FromFile(aFilePath)
            ' Width is capped first and height second, so both limits hold. For example, 1540x1000
            ' becomes 770x500 and needs no height step, while 600x1780 keeps its width and becomes
            ' 300x890.
            If anImage.Width > 770 Then
                Dim aResizedImage = ResizeImage(anImage, 770, CInt(770 / anImage.Width * anImage.Height))
                ' The original is disposed as soon as it is replaced, so only the current image
                ' stays open.
                anImage.Dispose()
                anImage = aResizedImage
            End If
            If anImage.Height > 890 Then
                Dim aResizedImage = ResizeImage(anImage, CInt(890 / anImage.Height * anImage.Width), 890)
                anImage.Dispose()
                anImage = aResizedImage
            End If

            Dim aBase64Value = ImageHelpers.ImageToBase64(anImage, ImageFormat.Png)
            ' Spaces are stripped from the name, so "site photo.png" becomes "sitephoto".
            Dim aName = Path.GetFileNameWithoutExtension(aFilePath).Replace(" ", "")

            Me.AddImage(New ReportCommentImageItem(aName, aBase64Value, anImage.Width, anImage.Height, AddressOf HandleAddComment))
            ' After encoding, the item keeps only the base64 text and the size, so the Image can
            ' be released.
            anImage.Dispose()
        End If
    End Sub

    Private Function ResizeImage(anImage As Image, newWidth As Integer, newHeight As Integer) As Image
        Dim newImage As Bitmap = New Bitmap(newWidth, newHeight)

        Dim aGraphics As Graphics = Graphics.FromImage(newImage)

        'Set the properties of the new graphics (newImage)
        aGraphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        aGraphics.SmoothingMode = SmoothingMode.HighQuality
        aGraphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        aGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

        'Draw the resized image with the properties set above
        aGraphics.DrawImage(anImage, 0, 0, newWidth, newHeight)
        ' The caller owns the returned bitmap and must dispose it.
        aGraphics.Dispose()

        Dim imageEncoders() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders()
        Dim anEncoderParameters As EncoderParameters = New EncoderParameters(1)
        anEncoderParameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 100L)

        Return newImage
    End Function


#End Region
    ''' <summary>
    ''' Callback given to every item; it forwards the name to listeners of InsertComment.
    ''' </summary>
    Public Sub HandleAddComment(imageName As String)
        RaiseEvent InsertComment(imageName)
    End Sub

#Region "Events"


    Public Event InsertComment(imageName As String)

#End Region

    Public Sub AddImage(aParameter As ReportCommentImageItem)
        myUpDownRemovableParameterManager.AddElement(aParameter)
    End Sub

    Public Function GetImages() As List(Of ReportCommentImageItem)
        Return myUpDownRemovableParameterManager.GetElements()
    End Function

    Public Sub ClearImages()
        myUpDownRemovableParameterManager.ClearElements()
    End Sub
End Class
