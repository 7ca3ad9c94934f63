Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Desktop.Definitions
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Microsoft.Web.WebView2.Core
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports BrivoVik.WinFormsControls.Workbook
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.Core.Definitions.Communication

''' <summary>
''' Hosts a WebView2 browser as a worksheet in one of three modes chosen by the constructor: a plain
''' browser, an HTML scrape browser that pushes page markup to a receiver every second, or a CDP
''' browser that taps the page's WebSocket traffic through the DevTools protocol and turns SignalR
''' invocations into timing messages. Every constructor ends in SetupWebView2, which starts
''' InitializeAsync without waiting for it, so anything that needs CoreWebView2 before then is
''' parked in myTempURL or skipped.
''' </summary>
Public Class BrowserControl : Implements IWorksheetControlInternal, Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl

    ''' <summary>
    ''' Raises PropertyChanged only when a value really changes. BindingList forwards an item's
    ''' PropertyChanged as a ListChanged ItemChanged notification, so a rename reaches
    ''' HandleFavouritesListChanged and is written to disk, while setting the same name again writes
    ''' nothing.
    ''' </summary>
    Public Class FavouriteItem : Implements INotifyPropertyChanged
        Private myName As String
        Private myURL As String

        Public Property Name As String
            Get
                Return myName
            End Get
            Set(value As String)
                If myName <> value Then
                    myName = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
                End If
            End Set
        End Property

        Public Property URL As String
            Get
                Return myURL
            End Get
            Set(value As String)
                If myURL <> value Then
                    myURL = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("URL"))
                End If
            End Set
        End Property

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    End Class

    ''' <summary>
    ''' Shared by every BrowserControl in the process, so a bookmark added in one browser appears in
    ''' every tree. Each control subscribes to the instance that is current when it is built;
    ''' LoadFavourites replaces the instance, so controls built before such a call stay bound to the
    ''' old list.
    ''' </summary>
    Private Shared FavouritesList As BindingList(Of FavouriteItem) = New BindingList(Of FavouriteItem)
    Private Shared logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger(GetType(BrowserControl))
    ''' <summary>
    ''' Address waiting to be opened. It is kept until CoreWebView2 exists, then navigated by
    ''' InitializeAsync, LoadFromXML or the URL setter and set to Nothing; the parameterless
    ''' constructor leaves this default in place as the start page.
    ''' </summary>
    Private myTempURL As String = "https://homepage.example"
    ''' <summary>
    ''' Read by CanBeSavedInLayout; no code shown sets it to False.
    ''' </summary>
    Private myAllowSaveInLayout As Boolean = True
    ' Indicates if this browser control is being used to scrape HTML
    Public Property IsScrapeBrowser As Boolean
    ' Indicates if this browser control is connected to a CDP websocket
    Public Property IsCDPBrowser As Boolean


    ' Scrape Browser
    Dim myScrapeStringReceiver As IHTMLScrapeStringRecevier
    ''' <summary>
    ''' Drives HandleScrapeTick once a second. The handler stops it while it awaits the page and
    ''' restarts it afterwards, so scrapes never overlap and each second is counted from the end of
    ''' the previous scrape.
    ''' </summary>
    Private myHTMLScrapeTimer As New Windows.Forms.Timer With {.Interval = 1000}
    ''' <summary>
    ''' When True, the page is reloaded after each scrape so the next tick reads fresh markup.
    ''' </summary>
    Dim myRefreshRequired As Boolean
    ''' <summary>
    ''' Read synchronously by InitializeAsync to choose browser arguments and the data folder, and
    ''' by HandleScrapeTick to read from an iframe instead of the top document.
    ''' </summary>
    Dim myIFrameReadRequired As Boolean
    Dim myIFrameId As String
    ' end scrape browser

    ' Favourites support
    Private myFavouritesTree As New DevComponents.AdvTree.AdvTree
    Private myBookmarkTreeContextMenu As ContextMenuStrip

    Private WithEvents webView2 As New WebView2()

    Public Event RequestCloseWorksheet(obj As IWorksheetControl) Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged(obj As IWorksheetControl, aNewName As String) Implements IWorksheetControl.WorksheetNameChanged
    Public Event AddNewWorksheet(parentObj As IWorksheetControl, newObj As IWorksheetControl) Implements IWorksheetControl.AddNewWorksheet

    ' CDP Browser
    Private myCDPMessageParser As IChromeCDPMessageParser
    ''' <summary>
    ''' Receives the parsed messages; HandleCDPWebSocketFrame hands the parser one SignalR record at
    ''' a time.
    ''' </summary>
    Private myCDPMessageReceiver As ITandSMessageRecevier
    ''' <summary>
    ''' Credentials for the auto-login in HandleNavCompleted, which only runs when both are
    ''' non-empty.
    ''' </summary>
    Private myCDPUsername As String
    Private myCDPPassword As String
    ''' <summary>
    ''' Hub names to accept. Nothing means frames from every hub are passed on, while an empty array
    ''' accepts none.
    ''' </summary>
    Private myCDPHubFilter As String()
    ' Tracks requestId → websocket URL
    Private myCDPWsByRequestId As New Dictionary(Of String, String)
    ' Hub name pattern: matches "/hubName?" in the WS URL path
    Private Shared ReadOnly myCDPHubNameRegex As New Regex("/([^/?]+)\?", RegexOptions.Compiled)
    ' After reconnect, Reload triggers a full re-login flow
    Private myCDPReconnectTimer As New Windows.Forms.Timer With {.Interval = 10000}
    ' end CDP Browser

    Shared Sub New()
        ' Runs once, before the class is first used; the list starts empty and stays empty when
        ' the favourites file is missing.
        FavouritesList = New BindingList(Of FavouriteItem)
        LoadFavourites()
    End Sub

    Public Sub New()
        MyBase.New()
        ' This call is required by the designer to initialize InitializeComponent.

        InitializeComponent()

        Me.Dock = DockStyle.Fill
        ' Adds the WebView2 and starts its asynchronous initialisation; the favourites tree is set
        ' up straight after, before the browser is ready.
        SetupWebView2()
        InitializeFavouritesTree()
    End Sub

    Public Sub New(aURL As String)
        MyBase.New()
        ' This call is required by the designer to initialize InitializeComponent.

        InitializeComponent()

        Me.Dock = DockStyle.Fill

        ' Held until the browser is ready. This constructor is also the one used for pages that
        ' ask to open in a new window.
        Me.myTempURL = aURL
        SetupWebView2()
        InitializeFavouritesTree()
    End Sub

    Public Sub New(aURL As String, aName As String, receiver As IHTMLScrapeStringRecevier,
                   refreshRequired As Boolean, iframeReadRequired As Boolean, iframeId As String)
        MyBase.New()
        InitializeComponent()
        Me.Dock = DockStyle.Fill
        ' Set Control Name
        Me.Name = aName

        Me.myTempURL = aURL
        ' Scrape Browser Vars
        myScrapeStringReceiver = receiver
        myRefreshRequired = refreshRequired
        ' These must be set before SetupWebView2, since InitializeAsync reads myIFrameReadRequired
        ' before its first await.
        myIFrameReadRequired = iframeReadRequired
        myIFrameId = iframeId

        SetupWebView2()
        InitializeFavouritesTree()
        ' Scrape Browser
        AddHandler myHTMLScrapeTimer.Tick, AddressOf HandleScrapeTick
        ' Ticks that come before CoreWebView2 exists skip the scrape and just restart the timer.
        myHTMLScrapeTimer.Start()


        ' set before return            
        Me.myAllowSaveInLayout = True
        ' Makes CloseWorksheet refuse to close until a caller sets this back to False.
        IsScrapeBrowser = True
    End Sub

    ''' <summary>
    ''' Username and password are optional; without both, the page is shown but no login is
    ''' attempted.
    ''' </summary>
    Public Sub New(aURL As String, aParser As IChromeCDPMessageParser, aReceiver As ITandSMessageRecevier,
                   Optional aUsername As String = Nothing,
                   Optional aPassword As String = Nothing,
                   Optional hubFilter As String() = Nothing)
        MyBase.New()
        InitializeComponent()
        Me.Dock = DockStyle.Fill
        Me.myTempURL = aURL
        Me.myCDPMessageParser = aParser
        Me.myCDPMessageReceiver = aReceiver
        Me.myCDPUsername = aUsername
        Me.myCDPPassword = aPassword
        Me.myCDPHubFilter = hubFilter
        ' Set before SetupWebView2 so InitializeAsync sees it and calls SetupCDPAsync before the
        ' first navigation.
        Me.IsCDPBrowser = True
        SetupWebView2()
        InitializeFavouritesTree()
    End Sub

    Private Sub SetupWebView2()
        Me.Controls.Add(webView2)
        webView2.Dock = DockStyle.Fill
        AddHandler webView2.CoreWebView2InitializationCompleted,
                   AddressOf HandleWebView2InitCompleted
        ' InitializeAsync is not awaited. The continuation runs only when the task faults, and it
        ' logs the exception instead of leaving it unobserved.
        InitializeAsync().ContinueWith(Sub(t) logger.Error(t.Exception, "Error initializing browser"),
                                       System.Threading.Tasks.TaskContinuationOptions.OnlyOnFaulted)
    End Sub

    Private Sub HandleWebView2InitCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2InitializationCompletedEventArgs)
        ' On failure none of the page handlers are attached, so title, address box and new-window
        ' handling stay inactive for this control.
        If e.IsSuccess Then
            AddHandler webView2.CoreWebView2.NavigationCompleted, AddressOf HandleNavCompleted
            AddHandler webView2.CoreWebView2.DocumentTitleChanged, AddressOf HandleTitleChanged
            AddHandler webView2.CoreWebView2.ServerCertificateErrorDetected, AddressOf HandleCertificateError
            AddHandler webView2.CoreWebView2.NewWindowRequested, AddressOf HandleNewWindowRequested
        End If
    End Sub

    Private Sub HandleCertificateError(sender As Object, e As CoreWebView2ServerCertificateErrorDetectedEventArgs)
        e.Action = CoreWebView2ServerCertificateErrorAction.Default
    End Sub

    Private Sub HandleNewWindowRequested(sender As Object, e As CoreWebView2NewWindowRequestedEventArgs)
        ' Marking the request handled stops WebView2 from opening its own window. The page opens
        ' instead in a new plain BrowserControl, which is neither a scrape nor a CDP browser, and
        ' the host receives it through AddNewWorksheet.
        e.Handled = True ' we're handling this
        Dim newbrowserHandler As New BrowserControl(e.Uri)
        RaiseEvent AddNewWorksheet(Me, newbrowserHandler)
    End Sub

    ''' <summary>
    ''' Each control has one tree, which is moved into the popup container when the favourites
    ''' button opens it. Adding it there takes it out of this control's Controls, and it is sized to
    ''' a fixed 200 by 300.
    ''' </summary>
    Public Sub HandlePopupContainerLoad(sender As Object, e As EventArgs)
        myFavouritesTree.Visible = True
        Dim aContainer As DevComponents.DotNetBar.PopupContainerControl = CType(sender, DevComponents.DotNetBar.ButtonItem).PopupContainerControl
        aContainer.Controls.Add(myFavouritesTree)
        myFavouritesTree.Location = aContainer.ClientRectangle.Location
        myFavouritesTree.Size = New Size(200, 300)
        aContainer.Size = New Size(200, 300)
        aContainer.ClientSize = myFavouritesTree.Size
    End Sub

    Public Sub HandlePopupContainerUnLoad(sender As Object, e As EventArgs)
        ' Clearing the container detaches the tree, so the next load can add it again.
        CType(sender, DevComponents.DotNetBar.ButtonItem).PopupContainerControl.Controls.Clear()
        ' we must set it to false otherwise the popupcontainer is opened
        ' with the tree control showing - not good
        myFavouritesTree.Visible = False
    End Sub

    Private Sub InitializeFavouritesTree()
        Dim nodestyle2 As New DevComponents.DotNetBar.ElementStyle
        nodestyle2.CornerType = DevComponents.DotNetBar.eCornerType.Square
        nodestyle2.TextColor = SystemColors.ControlText
        myFavouritesTree.Styles.Add(nodestyle2)
        myFavouritesTree.NodeStyle = nodestyle2
        myFavouritesTree.Dock = DockStyle.Fill
        myFavouritesTree.ExpandWidth = 0
        myFavouritesTree.ColumnsVisible = False
        myFavouritesTree.Visible = False
        ' Needed otherwise tree structure has border
        myFavouritesTree.BackgroundStyle.Class = "TreeBorderKey"
        myFavouritesTree.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        myFavouritesTree.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        ' Create the ContextMenuStrip
        myBookmarkTreeContextMenu = BuildBookmarkContextMenu()
        ' Every open control subscribes, so one change to the shared list writes the favourites
        ' file once per open control. Unsubscribing on Dispose stops the shared list from holding
        ' and calling disposed controls.
        AddHandler FavouritesList.ListChanged, AddressOf HandleFavouritesListChanged
        AddHandler Me.Disposed, Sub() RemoveHandler FavouritesList.ListChanged, AddressOf HandleFavouritesListChanged
        ' Each node gets its bound FavouriteItem as its Tag, which the click, edit and context
        ' menu handlers read back.
        AddHandler myFavouritesTree.DataNodeCreated, AddressOf HandleDataNodeCreated

        ' add handlers for tree
        AddHandler myFavouritesTree.NodeClick, AddressOf HandleFavouritesTreeNodeClick
        AddHandler myFavouritesTree.CellEditEnding, AddressOf HandleNodeEndEdit

        ' Bound after the DataNodeCreated handler is attached, so the nodes made for existing
        ' favourites also get their Tag and menu.
        myFavouritesTree.DataSource = FavouritesList

        ' popup handlers
        AddHandler btn_Favourites.PopupContainerLoad, AddressOf HandlePopupContainerLoad
        AddHandler btn_Favourites.PopupContainerUnload, AddressOf HandlePopupContainerUnLoad

        Me.Controls.Add(myFavouritesTree)
        myFavouritesTree.DisplayMembers = "Name"
    End Sub

    ''' <summary>
    ''' One menu per control, shared by all its nodes. Its handlers find the tree through
    ''' SourceControl and act on the tree's selected node.
    ''' </summary>
    Private Function BuildBookmarkContextMenu() As ContextMenuStrip
        Dim ctxMenu As New ContextMenuStrip()

        ' Add Open Item
        Dim openItem As New ToolStripMenuItem("Open", Nothing, AddressOf HandleContextMenuOpenBookmark)
        ctxMenu.Items.Add(openItem)

        ' Add Rename Item
        Dim renameItem As New ToolStripMenuItem("Rename", Nothing, AddressOf HandleContextMenuRenameBookmark)
        ctxMenu.Items.Add(renameItem)

        ' Add Delete Item
        Dim deleteItem As New ToolStripMenuItem("Delete", Nothing, AddressOf HandleContextMenuDeleteBookmark)
        ctxMenu.Items.Add(deleteItem)

        Return ctxMenu
    End Function

    Private Sub btn_Refresh_Click(sender As Object, e As EventArgs) Handles btn_Refresh.Click
        webView2.Reload()
    End Sub

    ''' <summary>
    ''' Only a real change renames the worksheet, so the name follows the page title. For a scrape
    ''' browser, the first title the page sets replaces the name given to the constructor.
    ''' </summary>
    Private Sub HandleTitleChanged(sender As Object, e As Object)
        Dim NewTitleText As String = webView2.CoreWebView2.DocumentTitle
        If NewTitleText <> Name Then
            Name = NewTitleText
            RaiseEvent WorksheetNameChanged(Me, NewTitleText)
        End If
    End Sub

    ''' <summary>
    ''' Attached only after EnsureCoreWebView2Async has finished, so CoreWebView2 is set whenever
    ''' this runs.
    ''' </summary>
    Private Sub HandleAddressKeyUp_Address(sender As Object, e As KeyEventArgs)

        If e.KeyCode = Keys.Enter Then
            Dim sAddress As String = tb_Address.Text.Trim()
            If Not String.IsNullOrEmpty(sAddress) Then
                If Not sAddress.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                    sAddress = "https://" & sAddress
                End If

                Try
                    Dim uri As New Uri(sAddress)
                    webView2.CoreWebView2.Navigate(uri.ToString())
                Catch ex As Exception
                    ' Text that Uri cannot parse shows the error instead of navigating, and the
                    ' box keeps what was typed.
                    MessageBox.Show("Adresse invalide : " & ex.Message, "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

            e.Handled = True
        End If

    End Sub

    Private Sub HandleAddressKeyUp_Search(sender As Object, e As KeyEventArgs)

        If e.KeyCode = Keys.Enter Then
            ' The text is escaped as one query value, so a b&c becomes a%20b%26c; an empty box
            ' searches for an empty string.
            webView2.CoreWebView2.Navigate(String.Format("https://www.google.com/search?q={0}", Uri.EscapeDataString(If(tb_Search.Text, ""))))
            e.Handled = True
        End If

    End Sub

    Private Sub HandleFavouritesListChanged(sender As Object, e As ListChangedEventArgs)
        ' Fires for additions, removals and item renames alike, and each time rewrites the whole
        ' file.
        SaveFavourites()
    End Sub

    Private Sub HandleDataNodeCreated(sender As Object, e As DevComponents.DotNetBar.Controls.DataNodeEventArgs)
        e.Node.Tag = e.DataItem
        e.Node.ContextMenu = myBookmarkTreeContextMenu
    End Sub

    Private Sub HandleFavouritesTreeNodeClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs)
        ' Nodes without a FavouriteItem tag are ignored.
        Dim aFavourite As FavouriteItem = TryCast(e.Node.Tag, FavouriteItem)
        If aFavourite IsNot Nothing Then
            webView2.CoreWebView2.Navigate(aFavourite.URL)
        End If
    End Sub

    Private Sub HandleNodeEndEdit(sender As Object, e As DevComponents.AdvTree.CellEditEventArgs)
        Dim aFavourite As FavouriteItem = TryCast(e.Cell.Parent.Tag, FavouriteItem)
        If aFavourite IsNot Nothing Then
            ' Goes through the Name setter, so an unchanged name raises no event and saves
            ' nothing.
            aFavourite.Name = e.NewText
        End If
    End Sub

    Private Sub HandleContextMenuOpenBookmark(sender As Object, e As EventArgs)
        Dim menuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim aMenu As ContextMenuStrip = CType(menuItem.Owner, ContextMenuStrip)
        Dim tree As DevComponents.AdvTree.AdvTree = CType(aMenu.SourceControl, DevComponents.AdvTree.AdvTree)
        Dim node As DevComponents.AdvTree.Node = tree.SelectedNode
        Dim aFavourite As FavouriteItem = TryCast(node.Tag, FavouriteItem)
        If aFavourite IsNot Nothing Then
            webView2.CoreWebView2.Navigate(aFavourite.URL)
        End If
    End Sub

    Private Sub HandleContextMenuRenameBookmark(sender As Object, e As EventArgs)
        Dim menuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim aMenu As ContextMenuStrip = CType(menuItem.Owner, ContextMenuStrip)
        Dim tree As DevComponents.AdvTree.AdvTree = CType(aMenu.SourceControl, DevComponents.AdvTree.AdvTree)
        Dim node As DevComponents.AdvTree.Node = tree.SelectedNode
        ' Only starts the edit; HandleNodeEndEdit later copies the new text into the
        ' FavouriteItem.
        node.BeginEdit()
    End Sub

    Private Sub HandleContextMenuDeleteBookmark(sender As Object, e As EventArgs)
        Dim menuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim aMenu As ContextMenuStrip = CType(menuItem.Owner, ContextMenuStrip)
        Dim tree As DevComponents.AdvTree.AdvTree = CType(aMenu.SourceControl, DevComponents.AdvTree.AdvTree)
        Dim node As DevComponents.AdvTree.Node = tree.SelectedNode
        Dim aFavourite As FavouriteItem = TryCast(node.Tag, FavouriteItem)
        If aFavourite IsNot Nothing Then
            ' Removing the item from the bound list updates every tree and, through ListChanged,
            ' the file.
            FavouritesList.Remove(aFavourite)
        End If
    End Sub

    Public Shared Sub LoadFavourites()
        ' The file name is appended directly, so APP_DATA_FOLDER must end with a path separator
        ' for the file to land inside that folder.
        Dim path As String = Globals.APP_DATA_FOLDER & "Favourites.json"
        If File.Exists(path) Then
            Try
                Dim json As String = File.ReadAllText(path)
                ' Replaces the list object itself rather than filling the existing one.
                FavouritesList = JsonConvert.DeserializeObject(Of BindingList(Of FavouriteItem))(json)
            Catch ex As Exception
                logger.Error(ex, "Error loading favourites")
                ' If an error occurs, initialize with an empty list.
                FavouritesList = New BindingList(Of FavouriteItem)
            End Try
        End If
    End Sub

    Public Shared Sub SaveFavourites()
        Try
            ' The whole list is serialised every time. Errors are logged and not passed to the
            ' caller.
            Dim json As String = JsonConvert.SerializeObject(FavouritesList)
            File.WriteAllText(Globals.APP_DATA_FOLDER & "Favourites.json", json)
        Catch ex As Exception
            logger.Error(ex, "Error saving favourites")
        End Try
    End Sub

    Private Sub btn_AddToFavourites_Click(sender As Object, e As EventArgs) Handles btn_AddToFavourites.Click
        Try
            ' Nothing is added before the browser is ready.
            If webView2.CoreWebView2 IsNot Nothing Then
                Dim pageTitle As String = webView2.CoreWebView2.DocumentTitle
                ' The URL comes from the address box text rather than webView2.Source, so an
                ' address typed but not yet opened is what gets stored.
                Dim pageURL As String = tb_Address.Text
                If Not String.IsNullOrWhiteSpace(pageURL) Then
                    FavouritesList.Add(New FavouriteItem() With {.Name = pageTitle, .URL = pageURL})
                Else
                    MessageBox.Show("Cannot add to favourites: URL is empty.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
        Catch ex As Exception
            logger.Error(ex, "Error while adding to favourites")
            MessageBox.Show("An error occurred while adding to favourites.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout
        Get
            Return myAllowSaveInLayout
        End Get
    End Property

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControl.GetRibbonBar
        Return New DevComponents.DotNetBar.RibbonBar() {rbn_2}
    End Function

    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl
        Return Nothing
    End Function

    ''' <summary>
    ''' Browser worksheets never join a project: the getter always returns False and the setter
    ''' ignores its value.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements IWorksheetControlInternal.LoadFromXML
        ' Each URL child is handled in turn, so when there are several, the last valid one is the
        ' page left open or pending.
        For Each childXElement As XmlElement In parentXMLElement.ChildNodes.OfType(Of XmlElement)()
            If childXElement.Name = "URL" Then
                Dim URL As String = childXElement.InnerText?.Trim()
                If Not String.IsNullOrWhiteSpace(URL) Then
                    Me.myTempURL = URL
                    ' When the browser is ready, the address opens now; otherwise it stays in
                    ' myTempURL for InitializeAsync.
                    If webView2.CoreWebView2 IsNot Nothing Then
                        Dim aUri As Uri = Nothing
                        If Uri.TryCreate(URL, UriKind.Absolute, aUri) Then
                            webView2.CoreWebView2.Navigate(aUri.ToString())
                            Me.myTempURL = Nothing
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    Public Sub SaveToXML(parentXMLElement As XmlElement) Implements IWorksheetControlInternal.SaveToXML
        ' Saves the address currently loaded, or an empty string when nothing has loaded.
        ' LoadFromXML skips an empty value, so restoring such a layout leaves myTempURL as the
        ' constructor set it.
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "URL",
                                      If(webView2.Source IsNot Nothing, webView2.Source.ToString(), String.Empty),
                                      parentXMLElement)
    End Sub

    Public Property WorksheetName As String Implements IWorksheetControl.WorksheetName
        Get
            ' The same value as the control's Name, which HandleTitleChanged overwrites whenever
            ' the page title changes.
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property

    Private Sub HandleCDPWebSocketCreated(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            ' The map filled here is the only way frame events learn which hub a socket belongs
            ' to.
            Using doc = JsonDocument.Parse(e.ParameterObjectAsJson)
                Dim root = doc.RootElement
                Dim requestId = root.GetProperty("requestId").GetString()
                Dim urlEl As JsonElement
                ' A missing url stores an empty string, which never matches the hub pattern, so
                ' that socket's frames are dropped.
                Dim url = If(root.TryGetProperty("url", urlEl), urlEl.GetString(), "")
                ' A repeated requestId overwrites the earlier URL.
                myCDPWsByRequestId(requestId) = url
            End Using
        Catch ex As Exception

            logger.Error(ex, "CDP webSocketCreated error")
        End Try
    End Sub

    ''' <summary>
    ''' Turns one WebSocket frame into queued timing messages. It finds the hub from the socket URL,
    ''' checks the filter, splits the payload into SignalR records, keeps invocation records and
    ''' passes each one to the parser as a pipe-separated string.
    ''' </summary>
    Private Sub HandleCDPWebSocketFrame(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            Using doc = JsonDocument.Parse(e.ParameterObjectAsJson)
                Dim root = doc.RootElement
                Dim requestId = root.GetProperty("requestId").GetString()
                ' Determine hub name from the WebSocket URL registered at creation
                Dim wsUrl As String = Nothing
                ' Frames from a socket whose creation was not recorded are dropped.
                If Not myCDPWsByRequestId.TryGetValue(requestId, wsUrl) Then Return
                ' Takes the first path segment that runs up to a question mark, so a socket whose
                ' path is /signalr/live?id=7 gives the hub name live.
                Dim hubMatch = myCDPHubNameRegex.Match(wsUrl)
                If Not hubMatch.Success Then Return
                Dim hubName = hubMatch.Groups(1).Value
                ' Respect hub filter if configured
                If myCDPHubFilter IsNot Nothing AndAlso Not myCDPHubFilter.Contains(hubName) Then Return
                ' response.payloadData holds the raw SignalR data
                Dim payloadData = root.GetProperty("response").GetProperty("payloadData").GetString()
                ' Frames with no text payload are ignored.
                If String.IsNullOrEmpty(payloadData) Then Return
                ' Read once per frame, so every record from this frame carries the same Unix time
                ' in seconds.
                Dim unixNow = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
                ' Split on SignalR record separator (ASCII 30) - a single frame may contain multiple records
                For Each rawRecord In payloadData.Split({ChrW(30)}, StringSplitOptions.RemoveEmptyEntries)
                    Dim recordObj As JsonElement = Nothing
                    ' A record that is not valid JSON is skipped without affecting the other
                    ' records.
                    If Not TryParseJsonElement(rawRecord, recordObj) Then Continue For
                    ' type 1 = Invocation
                    Dim typeEl As JsonElement
                    ' Only invocation records pass, so pings (type 6) and other kinds are skipped.
                    ' A non-numeric type makes GetInt32 throw, which ends the whole frame in the
                    ' catch below.
                    If Not recordObj.TryGetProperty("type", typeEl) OrElse typeEl.GetInt32() <> 1 Then Continue For
                    ' target = method name
                    Dim targetEl As JsonElement
                    Dim target = If(recordObj.TryGetProperty("target", targetEl), targetEl.GetString(), "")
                    ' arguments[0] = the payload object
                    Dim argsEl As JsonElement
                    ' Records without a non-empty arguments array are skipped. Only the first
                    ' argument is forwarded; any later arguments are dropped.
                    If Not recordObj.TryGetProperty("arguments", argsEl) OrElse
                       argsEl.ValueKind <> JsonValueKind.Array OrElse argsEl.GetArrayLength() = 0 Then Continue For
                    ' ToString on the element gives its raw JSON text.
                    Dim payloadJson = argsEl(0).ToString()
                    ' Build the message string in the format expected by all parsers:
                    '   unixtime|hubName|target|jsonPayload
                    Dim messageString = $"{unixNow}|{hubName}|{target}|[{payloadJson}]"
                    ' Example: the record {"type":1,"target":"feed","arguments":[{"a":1}]} on hub
                    ' live yields T|live|feed|[{"a":1}], where T is the current Unix seconds.
                    Dim messages As BaseTimingMessage() = myCDPMessageParser.ProcessChromeCDPData(hubName, messageString)
                    ' Copies the returned array into a new list for the receiver's queue.
                    myCDPMessageReceiver.AddMessagesToQueue(New List(Of BaseTimingMessage)(messages))
                Next
            End Using
        Catch ex As Exception

            ' An exception anywhere, such as a missing response.payloadData, drops the rest of
            ' this frame.
            logger.Error(ex, "CDP webSocketFrame error")
        End Try
    End Sub

    Private Sub HandleCDPWebSocketClosed(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            Dim requestId As String
            Using doc = JsonDocument.Parse(e.ParameterObjectAsJson)
                requestId = doc.RootElement.GetProperty("requestId").GetString()
            End Using
            ' Forgetting the requestId means any late frames from this socket are no longer
            ' parsed.
            myCDPWsByRequestId.Remove(requestId)
            ' Calling Start on a Forms timer that is already running leaves its countdown as it
            ' is. Several sockets closing within ten seconds therefore lead to one reload, counted
            ' from the first close, and a socket of any hub, filtered or not, schedules it.
            myCDPReconnectTimer.Start()
        Catch ex As Exception

            logger.Error(ex, "CDP webSocketClosed error")
        End Try
    End Sub

    Private Sub HandleCDPReconnectTick(sender As Object, e As EventArgs)
        ' Stopped first so the timer acts once per close rather than reloading every ten seconds.
        myCDPReconnectTimer.Stop()
        If webView2.CoreWebView2 IsNot Nothing Then
            ' Reloading triggers JS that re-enters credentials and logs in,
            ' causing webSocketCreated to fire again for the new connection
            webView2.Reload()
        End If
    End Sub

    ''' <summary>
    ''' Parses one JSON string without throwing; invalid input returns False and resets root.
    ''' </summary>
    Private Shared Function TryParseJsonElement(s As String, ByRef root As JsonElement) As Boolean
        Try
            Using doc = JsonDocument.Parse(s)
                ' Clone gives an element that outlives the JsonDocument. The document is disposed
                ' when the Using block ends, and that would otherwise invalidate root.
                root = doc.RootElement.Clone()
                Return True
            End Using
        Catch ex As Exception
            root = Nothing
            Return False
        End Try
    End Function

    Public Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet
        ' Refusal depends only on the public mode flags, so whatever disconnects a scrape or CDP
        ' browser must clear its flag before the worksheet can close.
        If IsScrapeBrowser Then
            ' Scrape browser must be disconnected before it can be closed.
            MessageBox.Show("This browser is being used for HTML scraping. To close it you must disconnect first.",
                            "Cannot close browser", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        ElseIf IsCDPBrowser Then
            MessageBox.Show("This browser is being used for live timing. To close it you must disconnect first.",
                            "Cannot close browser", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        Else
            ' Not connected to anything, close timer
            myHTMLScrapeTimer.Stop()
            Return True
        End If

    End Function

    Public Function GetRibbonBars() As PlugInFramework.HHRibbonBar() Implements IWorksheetControl.GetRibbonBars
        Return Nothing
    End Function

    Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControl.WorksheetIcon
        Get
            Return My.Resources.WebBrowser_161
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Windows.Forms.Control Implements IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Created new for each instance and not written by SaveToXML, so a reloaded layout gets new
    ''' IDs.
    ''' </summary>
    Private ReadOnly myControlID As Guid = Guid.NewGuid()

    Public ReadOnly Property ControlID As Guid Implements IWorksheetControl.ControlID
        Get
            Return myControlID
        End Get
    End Property

    ''' <summary>
    ''' Read by the address box binding, which never writes back; later updates to the box come from
    ''' HandleNavCompleted setting its text.
    ''' </summary>
    Public Property URL As String
        Get
            If webView2.Source Is Nothing Then
                Return String.Empty
            Else
                Return webView2.Source.ToString()
            End If
        End Get
        Set(value As String)
            Dim sUrl As String = value?.Trim()
            If Not String.IsNullOrEmpty(sUrl) Then
                myTempURL = sUrl
                ' Opens only well-formed absolute addresses, and only once the browser is ready;
                ' before that, the value waits in myTempURL for InitializeAsync.
                If webView2.CoreWebView2 IsNot Nothing AndAlso Uri.IsWellFormedUriString(sUrl, UriKind.Absolute) Then
                    webView2.CoreWebView2.Navigate(sUrl)
                    myTempURL = Nothing
                End If
            End If
        End Set
    End Property


    Private Async Function InitializeAsync() As Task
        ' Options stay Nothing for every browser except scrape browsers that read an iframe.
        Dim options As CoreWebView2EnvironmentOptions = Nothing
        Dim aUserDataFolder As String = "WebViewDataFolder"
        If Me.myIFrameReadRequired = True Then
            options = New CoreWebView2EnvironmentOptions() With {.AdditionalBrowserArguments = "--disable-site-isolation-trials --disable-web-security"}
            ' Browsers that share a user data folder share one browser process and its arguments, so the
            ' browser without web security gets a folder of its own and the other browsers keep theirs.
            aUserDataFolder = "WebViewDataFolderIFrameRead"
        End If

        ' The data folder lives under APP_DATA_FOLDER. EnsureCoreWebView2Async then raises
        ' CoreWebView2InitializationCompleted, which attaches the navigation, title and new-window
        ' handlers.
        Dim Env As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(userDataFolder:=IO.Path.Combine(Globals.APP_DATA_FOLDER, aUserDataFolder), options:=options)
        Await webView2.EnsureCoreWebView2Async(Env)

        ' Bind the Text property of tb_Address to the URL property of this control
        tb_Address.DataBindings.Add("Text", Me, "URL", False, DataSourceUpdateMode.Never)

        ' Bind the Enabled property of btn_Back to the CanGoBack property of webView2
        btn_Back.DataBindings.Add("Enabled", webView2, "CanGoBack")

        ' Bind the Enabled property of btn_Forward to the CanGoForward property of webView2
        btn_Forward.DataBindings.Add("Enabled", webView2, "CanGoForward")

        ' Add event handlers:
        AddHandler tb_Address.KeyUp, AddressOf HandleAddressKeyUp_Address
        ' Bindings and key handlers are added only now, because CanGoBack, CanGoForward and
        ' Navigate need CoreWebView2 to exist.
        AddHandler tb_Search.KeyUp, AddressOf HandleAddressKeyUp_Search

        ' Wire up CDP message handling if this is a CDP browser
        If IsCDPBrowser Then
            ' Awaited before the first navigation so Network events are enabled and
            ' webSocketCreated is recorded before the page opens its sockets; otherwise frames
            ' would arrive with no known hub and be dropped.
            Await SetupCDPAsync()
        End If

        ' An address that fails TryCreate is not opened but is still cleared, so nothing is
        ' loaded.
        If Not String.IsNullOrWhiteSpace(myTempURL) Then
            Dim sUrl As String = myTempURL.Trim()
            Dim aURI As Uri = Nothing
            If Uri.TryCreate(sUrl, UriKind.Absolute, aURI) Then
                webView2.CoreWebView2.Navigate(aURI.ToString)
            End If

            myTempURL = Nothing
        End If

    End Function

    Private Async Sub HandleNavCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' The address box follows every completed navigation, including redirects and link clicks.
        btn_LoadingImage.Visible = False
        tb_Address.Text = Me.URL
        ' Auto-fill and submit the login form when a CDP browser navigates to the login page.
        ' userNameInput/passwordInput exist in the login form but not the dashboard, so this
        ' is a no-op after login completes.
        If IsCDPBrowser AndAlso Not String.IsNullOrEmpty(myCDPUsername) AndAlso Not String.IsNullOrEmpty(myCDPPassword) Then
            ' Serialising to JSON turns each value into a quoted, escaped JavaScript string
            ' literal, so a value such as a"b reaches the script as one string with its quote
            ' escaped.
            Dim escapedU = System.Text.Json.JsonSerializer.Serialize(myCDPUsername)
            Dim escapedP = System.Text.Json.JsonSerializer.Serialize(myCDPPassword)
            ' The !u.value check means a field the page has already filled is not overwritten and
            ' the form is not submitted twice. The page itself must define
            ' Login.submitLoginRequest.
            Await webView2.ExecuteScriptAsync(
                "(function(){" &
                "  var u=document.getElementById('userNameInput');" &
                "  var p=document.getElementById('passwordInput');" &
                $"  if(u&&p&&!u.value){{u.value={escapedU};p.value={escapedP};Login.submitLoginRequest();}}" &
                "})();")
        End If
    End Sub


    ' Scrape Html If feedback required
    Private Async Sub HandleScrapeTick(sender As Object, e As EventArgs)
        ' Stopped first so no tick fires while the script is awaited; the timer is restarted at
        ' the end even after an error.
        myHTMLScrapeTimer.Stop()
        If webView2.CoreWebView2 IsNot Nothing Then
            Try

                Dim script As String
                ' The iframe id is serialised as a JavaScript string literal. If the frame is
                ' absent or its document cannot be read, the script falls back to the top
                ' document.
                If myIFrameReadRequired AndAlso Not String.IsNullOrEmpty(myIFrameId) Then
                    Dim iframeIdLiteral As String = System.Text.Json.JsonSerializer.Serialize(myIFrameId)
                    script = $"(function() {{
                            try {{
                                var f = document.getElementById({iframeIdLiteral});
                                if (f && f.contentDocument && f.contentDocument.documentElement) {{
                                    return f.contentDocument.documentElement.outerHTML;
                                }}
                            }} catch (e) {{
                                console.warn('Iframe access denied:', e);
                            }}
                            return document.documentElement.outerHTML;
                        }})()"

                Else
                    script = "document.documentElement.outerHTML;"
                End If

                ' ExecuteScriptAsync returns the result as JSON text, so the markup arrives quoted
                ' and escaped and is decoded in the next step.
                Dim html As String = Await webView2.ExecuteScriptAsync(script)

                ' Nettoyage des guillemets et formattage
                Dim htmlString As String = System.Text.Json.JsonSerializer.Deserialize(Of String)(html)

                ' Extraire le contenu <html>...</html>
                Dim match = Regex.Match(htmlString, "<html[^>]*>(.*?)</html>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ' Keeps only what lies between the opening html tag and the first closing one,
                ' dropping the tags themselves: for <html lang=x><body>1</body></html> the
                ' receiver gets <body>1</body>. When there is no match, the whole string is sent.
                If match.Success Then
                    htmlString = match.Groups(1).Value
                End If

                ' On transmet le HTML au récepteur
                myScrapeStringReceiver?.ReceiveString(htmlString)

                ' The reload is started but not awaited, so the next tick, one second after this
                ' one ends, reads whatever the page has loaded by then.
                If myRefreshRequired = True Then
                    webView2.Reload()
                End If


            Catch ex As Exception
                logger.[Error](ex, "Error during scraping")
            End Try
        End If

        myHTMLScrapeTimer.Start()
    End Sub

    ' Setup CDP Browser
    Private Async Function SetupCDPAsync() As Task
        ' Network.enable must come first; without it the Network.webSocket events below are not
        ' raised.
        Await webView2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.enable", "{}")
        Dim wsCreatedReceiver = webView2.CoreWebView2.GetDevToolsProtocolEventReceiver("Network.webSocketCreated")
        Dim wsFrameReceivedReceiver = webView2.CoreWebView2.GetDevToolsProtocolEventReceiver("Network.webSocketFrameReceived")
        Dim wsFrameSentReceiver = webView2.CoreWebView2.GetDevToolsProtocolEventReceiver("Network.webSocketFrameSent")
        Dim wsClosedReceiver = webView2.CoreWebView2.GetDevToolsProtocolEventReceiver("Network.webSocketClosed")
        AddHandler wsCreatedReceiver.DevToolsProtocolEventReceived, AddressOf HandleCDPWebSocketCreated
        AddHandler wsFrameReceivedReceiver.DevToolsProtocolEventReceived, AddressOf HandleCDPWebSocketFrame
        ' Sent frames go through the same handler, so the page's own outgoing invocations are
        ' parsed and queued too.
        AddHandler wsFrameSentReceiver.DevToolsProtocolEventReceived, AddressOf HandleCDPWebSocketFrame
        ' This method runs once per control, from InitializeAsync, so each of these handlers and
        ' the reconnect tick handler are attached only once.
        AddHandler wsClosedReceiver.DevToolsProtocolEventReceived, AddressOf HandleCDPWebSocketClosed
        ' On reconnect, reload the page so JS re-enters credentials and logs in fresh
        AddHandler myCDPReconnectTimer.Tick, AddressOf HandleCDPReconnectTick
    End Function
End Class
