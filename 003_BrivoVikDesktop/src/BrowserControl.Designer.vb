<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BrowserControl
    Inherits System.Windows.Forms.UserControl

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        webView2 = New Microsoft.Web.WebView2.WinForms.WebView2()
        rbn_2 = New DevComponents.DotNetBar.RibbonBar()
        btn_Back = New DevComponents.DotNetBar.ButtonItem()
        btn_Forward = New DevComponents.DotNetBar.ButtonItem()
        btn_Refresh = New DevComponents.DotNetBar.ButtonItem()
        btn_Favourites = New DevComponents.DotNetBar.ButtonItem()
        btn_AddToFavourites = New DevComponents.DotNetBar.ButtonItem()
        ItemContainer2 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer3 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer5 = New DevComponents.DotNetBar.ItemContainer()
        LabelItem1 = New DevComponents.DotNetBar.LabelItem()
        ItemContainer6 = New DevComponents.DotNetBar.ItemContainer()
        tb_Address = New DevComponents.DotNetBar.TextBoxItem()
        btn_LoadingImage = New DevComponents.DotNetBar.ButtonItem()
        ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer4 = New DevComponents.DotNetBar.ItemContainer()
        ItemContainer7 = New DevComponents.DotNetBar.ItemContainer()
        LabelItem2 = New DevComponents.DotNetBar.LabelItem()
        ItemContainer8 = New DevComponents.DotNetBar.ItemContainer()
        tb_Search = New DevComponents.DotNetBar.TextBoxItem()
        CType(webView2, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' webView2
        ' 
        webView2.CreationProperties = Nothing
        webView2.DefaultBackgroundColor = Color.White
        webView2.Dock = DockStyle.Fill
        webView2.Location = New Point(0, 0)
        webView2.Name = "webView2"
        webView2.Size = New Size(820, 355)
        webView2.TabIndex = 0
        webView2.ZoomFactor = 1R
        ' 
        ' rbn_2
        ' 
        rbn_2.AutoOverflowEnabled = True
        rbn_2.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        rbn_2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        rbn_2.ContainerControlProcessDialogKey = True
        rbn_2.DragDropSupport = True
        rbn_2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {btn_Back, btn_Forward, btn_Refresh, btn_Favourites, btn_AddToFavourites, ItemContainer2})
        rbn_2.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        rbn_2.Dock = DockStyle.Top
        rbn_2.Location = New Point(0, 0)
        rbn_2.Name = "rbn_2"
        rbn_2.Size = New Size(764, 100)
        rbn_2.Style = DevComponents.DotNetBar.eDotNetBarStyle.VS2010
        rbn_2.TabIndex = 6
        rbn_2.Text = "Appearance"
        rbn_2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        rbn_2.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ' 
        ' btn_Back
        ' 
        btn_Back.Image = My.Resources.Resources.Back_48
        btn_Back.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        btn_Back.Name = "btn_Back"
        btn_Back.SubItemsExpandWidth = 14
        btn_Back.Text = "Back"
        ' 
        ' btn_Forward
        ' 
        btn_Forward.Image = My.Resources.Resources.Next_48
        btn_Forward.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        btn_Forward.Name = "btn_Forward"
        btn_Forward.SubItemsExpandWidth = 14
        btn_Forward.Text = "Forward"
        ' 
        ' btn_Refresh
        ' 
        btn_Refresh.Image = My.Resources.Resources.Refresh_48
        btn_Refresh.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        btn_Refresh.Name = "btn_Refresh"
        btn_Refresh.SubItemsExpandWidth = 14
        btn_Refresh.Text = "Refresh"
        ' 
        ' btn_Favourites
        ' 
        btn_Favourites.AutoExpandOnClick = True
        btn_Favourites.Image = My.Resources.Resources.Favorites_48
        btn_Favourites.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        btn_Favourites.Name = "btn_Favourites"
        btn_Favourites.PopupType = DevComponents.DotNetBar.ePopupType.Container
        btn_Favourites.SplitButton = True
        btn_Favourites.SubItemsExpandWidth = 14
        btn_Favourites.Text = "Favourites"
        ' 
        ' btn_AddToFavourites
        ' 
        btn_AddToFavourites.Image = My.Resources.Resources.Favorites_48
        btn_AddToFavourites.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        btn_AddToFavourites.Name = "btn_AddToFavourites"
        btn_AddToFavourites.SubItemsExpandWidth = 14
        btn_AddToFavourites.Text = "Add To Favourites"
        ' 
        ' ItemContainer2
        ' 
        ItemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer2.ItemSpacing = 4
        ItemContainer2.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        ItemContainer2.Name = "ItemContainer2"
        ItemContainer2.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {ItemContainer3, ItemContainer1})
        ItemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ' 
        ' ItemContainer3
        ' 
        ItemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer3.FixedSize = New Size(380, 0)
        ItemContainer3.Name = "ItemContainer3"
        ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {ItemContainer5, ItemContainer6, btn_LoadingImage})
        ItemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ' 
        ' ItemContainer5
        ' 
        ItemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer5.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        ItemContainer5.Name = "ItemContainer5"
        ItemContainer5.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {LabelItem1})
        ItemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer5.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        ' 
        ' LabelItem1
        ' 
        LabelItem1.Name = "LabelItem1"
        LabelItem1.Text = "Address"
        ' 
        ' ItemContainer6
        ' 
        ItemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer6.Name = "ItemContainer6"
        ItemContainer6.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {tb_Address})
        ItemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ' 
        ' tb_Address
        ' 
        tb_Address.GlobalItem = False
        tb_Address.Name = "tb_Address"
        tb_Address.Text = ""
        tb_Address.TextBoxWidth = 300
        tb_Address.WatermarkColor = SystemColors.GrayText
        ' 
        ' btn_LoadingImage
        ' 
        btn_LoadingImage.EnableImageAnimation = True
        btn_LoadingImage.Image = My.Resources.Resources.loader_16
        btn_LoadingImage.Name = "btn_LoadingImage"
        ' 
        ' ItemContainer1
        ' 
        ItemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer1.ItemSpacing = 4
        ItemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical
        ItemContainer1.Name = "ItemContainer1"
        ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {ItemContainer4})
        ItemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ' 
        ' ItemContainer4
        ' 
        ItemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer4.FixedSize = New Size(380, 0)
        ItemContainer4.Name = "ItemContainer4"
        ItemContainer4.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {ItemContainer7, ItemContainer8})
        ItemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ' 
        ' ItemContainer7
        ' 
        ItemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer7.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center
        ItemContainer7.Name = "ItemContainer7"
        ItemContainer7.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {LabelItem2})
        ItemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer7.VerticalItemAlignment = DevComponents.DotNetBar.eVerticalItemsAlignment.Middle
        ' 
        ' LabelItem2
        ' 
        LabelItem2.Name = "LabelItem2"
        LabelItem2.Text = "Search"
        ' 
        ' ItemContainer8
        ' 
        ItemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ItemContainer8.Name = "ItemContainer8"
        ItemContainer8.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {tb_Search})
        ItemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        ' 
        ' tb_Search
        ' 
        tb_Search.GlobalItem = False
        tb_Search.Name = "tb_Search"
        tb_Search.TextBoxWidth = 300
        tb_Search.WatermarkColor = SystemColors.GrayText
        ' 
        ' BrowserControl
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(webView2)
        Controls.Add(rbn_2)
        Name = "BrowserControl"
        Size = New Size(820, 355)
        CType(webView2, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Private WithEvents rbn_2 As DevComponents.DotNetBar.RibbonBar
    Private WithEvents btn_Back As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_Forward As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_Refresh As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_Favourites As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btn_AddToFavourites As DevComponents.DotNetBar.ButtonItem
    Private WithEvents ItemContainer2 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents ItemContainer3 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents ItemContainer5 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents LabelItem1 As DevComponents.DotNetBar.LabelItem
    Private WithEvents ItemContainer6 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents tb_Address As DevComponents.DotNetBar.TextBoxItem
    Private WithEvents btn_LoadingImage As DevComponents.DotNetBar.ButtonItem
    Private WithEvents ItemContainer1 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents ItemContainer4 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents ItemContainer7 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents LabelItem2 As DevComponents.DotNetBar.LabelItem
    Private WithEvents ItemContainer8 As DevComponents.DotNetBar.ItemContainer
    Private WithEvents tb_Search As DevComponents.DotNetBar.TextBoxItem
End Class
