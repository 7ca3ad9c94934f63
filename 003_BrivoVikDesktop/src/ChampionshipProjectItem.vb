' Provides a desktop editor for a championship's settings: the communication protocol and its
' connection fields and options, allow and block filter strings, a points-per-position table, and
' whether tyre changes and refuelling may overlap. Grids, check boxes and the protocol combo box
' are data-bound to private lists and to properties that raise PropertyChanged. Selecting a
' protocol runs RefreshConnectionInformationControls, which makes sure the protocol's connection
' fields exist and rebinds both grids. Changes to the parallel flag or the points table broadcast
' a parameters message built from current state, and filter changes raise
' ChampionshipFilterChanged. Load and Save move the same state to and from an XML file, and the
' control acts as both its own project object and its own worksheet.
Imports System.ComponentModel
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports BeldeVel.Core
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.DAL
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Workbook
Imports Microsoft.AspNet.SignalR.Client.Infrastructure
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml
Imports EO.WebBrowser

''' <summary>
''' Implements the project-object and worksheet interfaces on one control, so a single instance
''' holds the settings, is shown as the worksheet and is persisted through Load and Save.
''' </summary>
Public Class ChampionshipProjectItem
    Implements IProjectObject
    Implements BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Load assigns this field directly rather than through the property, so loading a file raises
    ''' neither a PropertyChanged notification nor a filter event for it.
    ''' </summary>
    Private myChampionshipFilterEnabled As Boolean = False

    ''' <summary>
    ''' Both filter lists are bound to their grids in InitializeUI, so rows edited there land here.
    ''' Entries with a Nothing value are tolerated and are handled when the lists are read.
    ''' </summary>
    Private myChampionshipFilterAllowStringList As New BindingList(Of StringContainer)
    Private myChampionshipFilterBlockStringList As New BindingList(Of StringContainer)

    ''' <summary>
    ''' Named connection fields such as "Host", "Port 2", "URL" or "Password", each held as a
    ''' mutable key/value entry. RefreshConnectionInformationControls creates missing entries on
    ''' demand and does not remove entries when the protocol changes, so fields from earlier
    ''' protocols stay in the list and are saved with it.
    ''' </summary>
    Private myConnectionSettings As New List(Of KeyValuePair(Of String))
    ''' <summary>
    ''' Options shared by all protocols. They are seeded from each selected protocol's
    ''' DefaultOptions, and an entry's edited value is reused on later switches. When two entries
    ''' have the same key, the first one wins in AdditionalConnectionInformation.
    ''' </summary>
    Private myConnectionOptionsDictionary As New BindingList(Of KeyValuePair(Of String))
    ''' <summary>
    ''' User-added option entries, one list per protocol ID. RefreshConnectionInformationControls
    ''' creates an empty list the first time a protocol is shown, and HandleDgvOptionsListUpdated
    ''' indexes this dictionary directly on that basis.
    ''' </summary>
    Private myCustomConnectionOptionsDictionary As New Dictionary(Of Guid, List(Of KeyValuePair(Of String)))

    Private myCanChangeTyresAndRefuelInParallel As Boolean = False

    ''' <summary>
    ''' Rows of the points table. The list may hold several rows for the same PositionInClass, but
    ''' only the first of them reaches the broadcast message.
    ''' </summary>
    Private myChampionshipPointsStructure As New BindingList(Of ChampionshipPointStructureItem)

    ''' <summary>
    ''' Raised by DispatchUIUpdateMessage with a freshly built message. Any subscriber receives the
    ''' current tyre/refuel flag and points table.
    ''' </summary>
    Public Event ChampionshipParametersUIUpdateMessageBroadcastRequired As EventHandler(Of ChampionshipParametersUIUpdateMessage)

    ''' <summary>
    ''' Returns the bound list itself, so adding or removing rows here also updates the grid and
    ''' fires the ListChanged handler that broadcasts.
    ''' </summary>
    Public ReadOnly Property ChampionshipPointsStructure As BindingList(Of ChampionshipPointStructureItem)
        Get
            Return myChampionshipPointsStructure
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list rather than a copy, so changes made through it alter the state that
    ''' Save writes.
    ''' </summary>
    Public ReadOnly Property ConnectionSettings As List(Of KeyValuePair(Of String))
        Get
            Return myConnectionSettings
        End Get
    End Property

    ''' <summary>
    ''' Bound to the check box in InitializeUI. Setting the same value does nothing; a real change
    ''' first notifies the binding and then broadcasts the parameters message.
    ''' </summary>
    Public Property CanChangeTyresAndRefuelInParallel As Boolean
        Get
            Return myCanChangeTyresAndRefuelInParallel
        End Get
        Set(value As Boolean)
            If myCanChangeTyresAndRefuelInParallel <> value Then
                myCanChangeTyresAndRefuelInParallel = value
                NotifyPropertyChanged(New PropertyChangedEventArgs("CanChangeTyresAndRefuelInParallel"))
                DispatchUIUpdateMessage()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the message at call time, so repeated dispatches for one edit still carry identical,
    ''' current content.
    ''' </summary>
    Public Sub DispatchUIUpdateMessage()
        RaiseEvent ChampionshipParametersUIUpdateMessageBroadcastRequired(Me, GetChampionshipParametersUIUpdateMessage)
    End Sub

    ''' <summary>
    ''' Collapses the points rows into a position-to-points map, keeping the first row for each
    ''' position. For rows (1, 25), (2, 18), (1, 30) the map is {1: 25, 2: 18}. Both IDs passed to
    ''' the message are Guid.Empty.
    ''' </summary>
    Public Function GetChampionshipParametersUIUpdateMessage() As ChampionshipParametersUIUpdateMessage
        Dim myChampionshipPointsDictionary As New Dictionary(Of Integer, Double)

        For Each x In myChampionshipPointsStructure
            If Not myChampionshipPointsDictionary.ContainsKey(x.PositionInClass) Then
                myChampionshipPointsDictionary.Add(x.PositionInClass, x.Points)
            End If
        Next

        Return New ChampionshipParametersUIUpdateMessage(Guid.Empty, Guid.Empty, myCanChangeTyresAndRefuelInParallel, myChampionshipPointsDictionary)
    End Function

    ''' <summary>
    ''' Both ID parameters are ignored. The list always holds exactly one message, the same one
    ''' DispatchUIUpdateMessage sends.
    ''' </summary>
    Public Function GetUIInitializationMessages(aTargetControlID As Guid, aSourceID As Guid) As List(Of IUIUpdateMessage)
        Dim myList As New List(Of IUIUpdateMessage)
        myList.Add(GetChampionshipParametersUIUpdateMessage())
        Return myList
    End Function

    ''' <summary>
    ''' Two-way bound to the combo box's SelectedValue with OnPropertyChanged, so picking a protocol
    ''' runs this setter at once. AdditionalConnectionInformation is notified as well because its
    ''' result depends on the protocol ID. RefreshConnectionInformationControls then rebuilds both
    ''' grids for the new protocol.
    ''' </summary>
    <DisplayName("Protocol")>
    <Category("Network Connection")>
    Public Property ConnectionProtocolID As Guid
        Get
            Return myConnectionProtocolID
        End Get
        Set(value As Guid)
            If myConnectionProtocolID <> value Then
                myConnectionProtocolID = value
                NotifyPropertyChanged(New PropertyChangedEventArgs("AdditionalConnectionInformation"))
                NotifyPropertyChanged(New PropertyChangedEventArgs("ConnectionProtocolID"))
                RefreshConnectionInformationControls()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Merges the shared options with the selected protocol's custom options into a read-only map.
    ''' Keys already present win, and entries with a Nothing key are skipped. Example: shared
    ''' {Timeout=5} plus custom {Timeout=9, Mode=A} gives {Timeout=5, Mode=A}.
    ''' </summary>
    <DisplayName("Additional Connection Information")>
    <Category("Network Connection")>
    Public ReadOnly Property AdditionalConnectionInformation As BrivoVik.Core.CommunicationInterfaceOptions
        Get
            Dim myOptionsDictionary As New Dictionary(Of String, String)
            For Each x In myConnectionOptionsDictionary
                If x.Key IsNot Nothing Then
                    If Not myOptionsDictionary.ContainsKey(x.Key) Then
                        myOptionsDictionary.Add(x.Key, x.Value)
                    End If
                End If
            Next

            ' When the ID matches no known definition, only the shared options are returned.
            Dim myProtocolDefinition = CommunicationInterfaceFactory.GetProtocolDefinition(myConnectionProtocolID)
            If myProtocolDefinition IsNot Nothing Then
                If myCustomConnectionOptionsDictionary.ContainsKey(myProtocolDefinition.ID) Then
                    Dim myCustomOptions = myCustomConnectionOptionsDictionary.Item(myProtocolDefinition.ID)
                    For Each x In myCustomOptions
                        If x.Key IsNot Nothing Then
                            If Not myOptionsDictionary.ContainsKey(x.Key) Then
                                myOptionsDictionary.Add(x.Key, x.Value)
                            End If
                        End If
                    Next
                End If
            End If

            Return New BrivoVik.Core.CommunicationInterfaceOptions(myOptionsDictionary.AsReadOnly)
        End Get
    End Property

    ''' <summary>
    ''' A change notifies the check-box binding and then publishes the filter through
    ''' PushChampionshipFilter. The second constructor also goes through this setter, but at that
    ''' point the lists are still empty and no handler can have subscribed yet.
    ''' </summary>
    <DisplayName("Championship filter enabled")>
    <Category("Championship Filter")>
    Public Property ChampionshipFilterEnabled As Boolean
        Get
            Return myChampionshipFilterEnabled
        End Get
        Set(value As Boolean)
            If myChampionshipFilterEnabled <> value Then
                myChampionshipFilterEnabled = value
                NotifyPropertyChanged(New PropertyChangedEventArgs("ChampionshipFilterEnabled"))
                PushChampionshipFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps Nothing values to an empty string and trims all other values. PushChampionshipFilter
    ''' drops Nothing entries instead, so for entries " A " and Nothing this property gives {"A",
    ''' ""} while the event gets {"A"}.
    ''' </summary>
    <DisplayName("Championship filter string")>
    <Category("Championship Filter")>
    Public ReadOnly Property ChampionshipFilterString As String()
        Get
            Return myChampionshipFilterAllowStringList.Select(Function(x) If(x.Value Is Nothing, String.Empty, x.Value.Trim)).ToArray
        End Get
    End Property

    <DisplayName("Championship filter block string")>
    <Category("Championship Filter")>
    Public ReadOnly Property ChampionshipFilterBlockString As String()
        Get
            Return myChampionshipFilterBlockStringList.Select(Function(x) If(x.Value Is Nothing, String.Empty, x.Value.Trim)).ToArray
        End Get
    End Property

    ''' <summary>
    ''' Guid.Empty matches no protocol definition until a protocol is chosen or loaded, so the
    ''' connection grids stay unbound until then.
    ''' </summary>
    Private myConnectionProtocolID As Guid = Guid.Empty

    ''' <summary>
    ''' Leaves every list empty and does not call RefreshConnectionInformationControls, so the grids
    ''' fill only once a protocol is selected or Load runs.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Dock = DockStyle.Fill
        InitializeUI()

    End Sub

    ''' <summary>
    ''' Stores the caller's connection list by reference, so the fields
    ''' RefreshConnectionInformationControls adds also appear in the caller's list. Filter strings
    ''' are split on commas without trimming: "A, B" yields "A" and " B", and trimming happens only
    ''' when the lists are read.
    ''' </summary>
    Public Sub New(aConnectionProtocolID As Guid, aListOfConnectionOptions As List(Of KeyValuePair(Of String)), aChampionshipFilterEnabled As Boolean, aChampionshipFilterString As String, aChampionshipFilterBlockString As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myConnectionProtocolID = aConnectionProtocolID
        myConnectionSettings = aListOfConnectionOptions
        ' Uses the property rather than the field, so PropertyChanged and
        ' ChampionshipFilterChanged are raised here.
        ChampionshipFilterEnabled = aChampionshipFilterEnabled
        If aChampionshipFilterString IsNot Nothing Then
            ' Each comma-separated piece becomes one filter row, including empty pieces. For
            ' example, "A,,B" yields three rows, the middle one empty.
            Dim myList = aChampionshipFilterString.Split(",")
            For Each x In myList
                myChampionshipFilterAllowStringList.Add(New StringContainer With {.Value = x})
            Next
        End If
        If aChampionshipFilterBlockString IsNot Nothing Then
            Dim myList = aChampionshipFilterBlockString.Split(",")
            For Each x In myList
                myChampionshipFilterBlockStringList.Add(New StringContainer With {.Value = x})
            Next
        End If

        Me.Dock = DockStyle.Fill
        ' InitializeUI must run before the refresh. The refresh detaches and re-attaches the
        ' options-grid handler, and InitializeUI is what attaches it first; in the reverse order
        ' the handler would be attached twice.
        InitializeUI()
        RefreshConnectionInformationControls()
    End Sub

    ''' <summary>
    ''' Chooses the connection fields to show from the interfaces the protocol's InterfaceType
    ''' implements. The checks run in order, so the first matching branch wins. Existing entries are
    ''' reused by reference, which means grid edits write straight into myConnectionSettings. Field
    ''' keys for end point i carry no suffix for i = 0 and " i+1" after that, so three end points
    ''' give Host, Port, Host 2, Port 2, Host 3, Port 3.
    ''' </summary>
    Private Sub RefreshConnectionInformationControls()
        ' Depending on the connection type selected, change the display fields for the connection parameters
        Dim myProtocolDefinition = CommunicationInterfaceFactory.GetProtocolDefinition(myConnectionProtocolID)

        ' For an unknown protocol ID nothing is rebound, and both grids keep what they showed
        ' before.
        If myProtocolDefinition IsNot Nothing Then
            ' Handle the control definitions for each set of end points in here
            If GetType(BrivoVik.Core.Definitions.Communication.ISocketTSMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) OrElse
                GetType(BrivoVik.Core.Definitions.Communication.IByteArraySocketTSMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                ' The folder-browse button stays hidden in every branch except the FTP and WebDAV
                ' ones, and even there it appears only for one particular protocol ID.
                btn_selectFTPPath.Visible = False
                btn_selectFTPPath.Enabled = False
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                For i = 0 To myProtocolDefinition.NumberOfEndPoints - 1
                    ' Per-iteration copy of the index, captured by the Find lambda below.
                    Dim i1 = i
                    ' Matches the key exactly and is case-sensitive. For i = 1 it looks for "Host
                    ' 2".
                    Dim myHostItem = myConnectionSettings.Find(Function(x) x.Key = "Host" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myHostItem Is Nothing Then
                        myHostItem = New KeyValuePair(Of String) With {.Key = "Host" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myHostItem)
                    End If
                    myBindingList.Add(myHostItem)
                    Dim myPortItem = myConnectionSettings.Find(Function(x) x.Key = "Port" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myPortItem Is Nothing Then
                        myPortItem = New KeyValuePair(Of String) With {.Key = "Port" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myPortItem)
                    End If
                    myBindingList.Add(myPortItem)
                Next

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.Definitions.Communication.ISocketServerTSMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = False
                btn_selectFTPPath.Enabled = False
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                Dim myPortItem = myConnectionSettings.Find(Function(x) x.Key = "Port")
                If myPortItem Is Nothing Then
                    myPortItem = New KeyValuePair(Of String) With {.Key = "Port", .Value = ""}
                    myConnectionSettings.Add(myPortItem)
                End If
                myBindingList.Add(myPortItem)

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.Definitions.Communication.IWebSocketMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = False
                btn_selectFTPPath.Enabled = False
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                Dim myURLItem = myConnectionSettings.Find(Function(x) x.Key = "URL")
                If myURLItem Is Nothing Then
                    myURLItem = New KeyValuePair(Of String) With {.Key = "URL", .Value = ""}
                    myConnectionSettings.Add(myURLItem)
                End If
                myBindingList.Add(myURLItem)

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.Definitions.Communication.ISignalrMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = False
                btn_selectFTPPath.Enabled = False
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                Dim myURLItem = myConnectionSettings.Find(Function(x) x.Key = "URL")
                If myURLItem Is Nothing Then
                    myURLItem = New KeyValuePair(Of String) With {.Key = "URL", .Value = ""}
                    myConnectionSettings.Add(myURLItem)
                End If
                myBindingList.Add(myURLItem)

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.Definitions.Communication.IKafkaMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = False
                btn_selectFTPPath.Enabled = False
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                Dim myHostItem = myConnectionSettings.Find(Function(x) x.Key = "Host")
                If myHostItem Is Nothing Then
                    myHostItem = New KeyValuePair(Of String) With {.Key = "Host", .Value = ""}
                    myConnectionSettings.Add(myHostItem)
                End If
                myBindingList.Add(myHostItem)

                Dim myPortItem = myConnectionSettings.Find(Function(x) x.Key = "Port")
                If myPortItem Is Nothing Then
                    myPortItem = New KeyValuePair(Of String) With {.Key = "Port", .Value = ""}
                    myConnectionSettings.Add(myPortItem)
                End If
                myBindingList.Add(myPortItem)

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.Definitions.Communication.IHTMLScrapeTSMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = False
                btn_selectFTPPath.Enabled = False
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                For i = 0 To myProtocolDefinition.NumberOfEndPoints - 1
                    Dim i1 = i
                    Dim myWebsiteItem = myConnectionSettings.Find(Function(x) x.Key = "Website" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myWebsiteItem Is Nothing Then
                        myWebsiteItem = New KeyValuePair(Of String) With {.Key = "Website" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myWebsiteItem)
                    End If
                    myBindingList.Add(myWebsiteItem)
                Next

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.Definitions.Communication.IMySQLTSMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = False
                btn_selectFTPPath.Enabled = False
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                For i = 0 To myProtocolDefinition.NumberOfEndPoints - 1
                    Dim i1 = i
                    Dim myHostItem = myConnectionSettings.Find(Function(x) x.Key = "Host" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myHostItem Is Nothing Then
                        myHostItem = New KeyValuePair(Of String) With {.Key = "Host" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myHostItem)
                    End If
                    myBindingList.Add(myHostItem)
                    Dim myPortItem = myConnectionSettings.Find(Function(x) x.Key = "Port" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myPortItem Is Nothing Then
                        myPortItem = New KeyValuePair(Of String) With {.Key = "Port" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myPortItem)
                    End If
                    myBindingList.Add(myPortItem)
                    Dim myUsernameItem = myConnectionSettings.Find(Function(x) x.Key = "Username" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myUsernameItem Is Nothing Then
                        myUsernameItem = New KeyValuePair(Of String) With {.Key = "Username" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myUsernameItem)
                    End If
                    myBindingList.Add(myUsernameItem)
                    Dim myPasswordItem = myConnectionSettings.Find(Function(x) x.Key = "Password" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myPasswordItem Is Nothing Then
                        myPasswordItem = New KeyValuePair(Of String) With {.Key = "Password" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myPasswordItem)
                    End If
                    myBindingList.Add(myPasswordItem)
                Next

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.Definitions.Communication.IFtpTSMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = (myProtocolDefinition.ID = System.Guid.Parse("aefe3427-02cb-4818-aa14-f8c801193ca9"))
                btn_selectFTPPath.Enabled = (myProtocolDefinition.ID = System.Guid.Parse("aefe3427-02cb-4818-aa14-f8c801193ca9"))
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                For i = 0 To myProtocolDefinition.NumberOfEndPoints - 1
                    Dim i1 = i
                    Dim myHostItem = myConnectionSettings.Find(Function(x) x.Key = "Host" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myHostItem Is Nothing Then
                        myHostItem = New KeyValuePair(Of String) With {.Key = "Host" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myHostItem)
                    End If
                    myBindingList.Add(myHostItem)
                    Dim myPortItem = myConnectionSettings.Find(Function(x) x.Key = "Port" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myPortItem Is Nothing Then
                        myPortItem = New KeyValuePair(Of String) With {.Key = "Port" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myPortItem)
                    End If
                    myBindingList.Add(myPortItem)
                    Dim myUsernameItem = myConnectionSettings.Find(Function(x) x.Key = "Username" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myUsernameItem Is Nothing Then
                        myUsernameItem = New KeyValuePair(Of String) With {.Key = "Username" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myUsernameItem)
                    End If
                    myBindingList.Add(myUsernameItem)
                    Dim myPasswordItem = myConnectionSettings.Find(Function(x) x.Key = "Password" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myPasswordItem Is Nothing Then
                        myPasswordItem = New KeyValuePair(Of String) With {.Key = "Password" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myPasswordItem)
                    End If
                    myBindingList.Add(myPasswordItem)
                    Dim myFTPClientItem = myConnectionSettings.Find(Function(x) x.Key = "FTP Client" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myFTPClientItem Is Nothing Then
                        myFTPClientItem = New KeyValuePair(Of String) With {.Key = "FTP Client" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myFTPClientItem)
                    End If
                    myBindingList.Add(myFTPClientItem)
                Next

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.Definitions.Communication.IWebDAVTSMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = (myProtocolDefinition.ID = System.Guid.Parse("C3B32D0C-3B60-484E-A4DE-A9BA5D7F4528"))
                btn_selectFTPPath.Enabled = (myProtocolDefinition.ID = System.Guid.Parse("C3B32D0C-3B60-484E-A4DE-A9BA5D7F4528"))
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                For i = 0 To myProtocolDefinition.NumberOfEndPoints - 1
                    Dim i1 = i
                    Dim myHostItem = myConnectionSettings.Find(Function(x) x.Key = "Host" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myHostItem Is Nothing Then
                        myHostItem = New KeyValuePair(Of String) With {.Key = "Host" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myHostItem)
                    End If
                    myBindingList.Add(myHostItem)
                    Dim myUsernameItem = myConnectionSettings.Find(Function(x) x.Key = "Username" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myUsernameItem Is Nothing Then
                        myUsernameItem = New KeyValuePair(Of String) With {.Key = "Username" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myUsernameItem)
                    End If
                    myBindingList.Add(myUsernameItem)
                    Dim myPasswordItem = myConnectionSettings.Find(Function(x) x.Key = "Password" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myPasswordItem Is Nothing Then
                        myPasswordItem = New KeyValuePair(Of String) With {.Key = "Password" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myPasswordItem)
                    End If
                    myBindingList.Add(myPasswordItem)
                Next

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.X2MessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = False
                btn_selectFTPPath.Enabled = False
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                For i = 0 To myProtocolDefinition.NumberOfEndPoints - 1
                    Dim i1 = i
                    Dim myHostItem = myConnectionSettings.Find(Function(x) x.Key = "Host" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myHostItem Is Nothing Then
                        myHostItem = New KeyValuePair(Of String) With {.Key = "Host" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myHostItem)
                    End If
                    myBindingList.Add(myHostItem)
                Next

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.IndyCarRISMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = False
                btn_selectFTPPath.Enabled = False
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                For i = 0 To myProtocolDefinition.NumberOfEndPoints - 1
                    Dim i1 = i
                    Dim myHostItem = myConnectionSettings.Find(Function(x) x.Key = "Host" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myHostItem Is Nothing Then
                        myHostItem = New KeyValuePair(Of String) With {.Key = "Host" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myHostItem)
                    End If
                    myBindingList.Add(myHostItem)
                Next

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            ElseIf GetType(BrivoVik.Core.Definitions.Communication.IHttpEndPointMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) OrElse
                GetType(BrivoVik.Core.Definitions.Communication.IPerugiaMessageParser).IsAssignableFrom(myProtocolDefinition.InterfaceType) Then
                btn_selectFTPPath.Visible = False
                btn_selectFTPPath.Enabled = False
                Dim myBindingList As New BindingList(Of KeyValuePair(Of String))

                For i = 0 To myProtocolDefinition.NumberOfEndPoints - 1
                    Dim i1 = i
                    Dim myHostItem = myConnectionSettings.Find(Function(x) x.Key = "Host" & If(i1 > 0, " " & (i1 + 1).ToString, ""))
                    If myHostItem Is Nothing Then
                        myHostItem = New KeyValuePair(Of String) With {.Key = "Host" & If(i > 0, " " & (i + 1).ToString, ""), .Value = ""}
                        myConnectionSettings.Add(myHostItem)
                    End If
                    myBindingList.Add(myHostItem)
                Next

                dgv_ConnectionInformation.SetDataSource(myBindingList)
            End If

            ' Detaches the options-grid handler while a new list is bound. Otherwise the rows
            ' added while building the list would be recorded as custom options for this protocol.
            ' The handler is attached again once binding is done.
            RemoveHandler dgv_Options.ListUpdated, AddressOf HandleDgvOptionsListUpdated
            ' The options grid shows the protocol's default keys first, then its custom entries. A
            ' default key already in the shared list reuses that entry and keeps its edited value.
            ' A new key gets an entry with the default value, and that entry is also added to the
            ' shared list.
            Dim myFinalList As New BindingListWithRemove(Of KeyValuePair(Of String))
            If myProtocolDefinition.DefaultOptions IsNot Nothing Then
                For Each x In myProtocolDefinition.DefaultOptions.Keys
                    Dim y = myConnectionOptionsDictionary.FirstOrDefault(Function(a) a.Key = x)
                    If y Is Nothing Then
                        y = New KeyValuePair(Of String)
                        y.Key = x
                        y.Value = myProtocolDefinition.DefaultOptions.Item(x)
                        myConnectionOptionsDictionary.Add(y)
                        myFinalList.Add(y)
                    Else
                        myFinalList.Add(y)
                    End If
                Next
            End If
            ' The first visit to a protocol creates its empty custom list, which
            ' HandleDgvOptionsListUpdated indexes without checking.
            If myCustomConnectionOptionsDictionary.ContainsKey(myProtocolDefinition.ID) Then
                For Each x In myCustomConnectionOptionsDictionary(myProtocolDefinition.ID)
                    myFinalList.Add(x)
                Next
            Else
                myCustomConnectionOptionsDictionary.Add(myProtocolDefinition.ID, New List(Of KeyValuePair(Of String)))
            End If
            ' The strings passed here name the grid's two columns.
            dgv_Options.SetDataSource(myFinalList, "Name", "Value")
            AddHandler dgv_Options.ListUpdated, AddressOf HandleDgvOptionsListUpdated
        End If
    End Sub

    ''' <summary>
    ''' Reads only the unsuffixed Host, Username, Password and Port entries, matched
    ''' case-insensitively. It opens a web view at an address built from them, and on OK turns the
    ''' browsed URL into a directory path. That path is written into the "FTP Directory" option with
    ''' "&lt;NEWEST&gt;" appended.
    ''' </summary>
    Private Sub btn_selectFTPPath_Click(sender As Object, e As EventArgs) Handles btn_selectFTPPath.Click
        Using myFolderBrowserDialog As New FolderBrowserDialog
        Dim mySameDomainFolder As Boolean
        Dim myHost As String = ""
        Dim myPort As String = ""
        Dim myUsername As String = ""
        Dim myPassword As String = ""
        For Each x In myConnectionSettings
            If x.Key IsNot Nothing Then
                If x.Key.ToLower = "host" Then
                    myHost = x.Value
                End If
                If x.Key.ToLower = "username" Then
                    myUsername = x.Value
                End If
                If x.Key.ToLower = "password" Then
                    myPassword = x.Value
                End If
                If x.Key.ToLower = "port" Then
                    myPort = x.Value
                End If
            End If
        Next
        ' A port of "22" stops here with an information box, and no dialog is opened.
        If myPort = "22" Then
            MessageBox.Show("It isn't possible to get the directory using this method with SFTP. Please use FileZilla: https://help.example/article/131-swiss-timing#filezilla.", "Unable to select Directory", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim myFTPAddress As String = ""
        Dim myFTPPathPrefix As String = ""
        Dim myCommunicationDefinitionElement As BrivoVik.Core.CommunicationInterfaceDefinition = CommunicationInterfaceFactory.GetProtocolDefinition(myConnectionProtocolID)
        ' For this WebDAV protocol ID the address uses https, and the host is appended only when a
        ' username is set. The prefix adds the files-app path with a dir query, so the prefix can
        ' later be stripped from the browsed URL to leave just the folder. mySameDomainFolder
        ' selects the trailing-slash-only normalisation further down.
        If myCommunicationDefinitionElement.ID = System.Guid.Parse("C3B32D0C-3B60-484E-A4DE-A9BA5D7F4528") Then
            mySameDomainFolder = True
            myFTPAddress = "https://"
            If myUsername <> "" Then
                myFTPAddress = myFTPAddress & myHost
            End If
            myFTPPathPrefix = myFTPAddress & "/index.php/apps/files/?dir="
        Else
            myFTPAddress = "ftp://"
            If myUsername <> "" Then
                If myPassword <> "" Then
                    myFTPAddress = myFTPAddress & myUsername & ":" & myPassword & "@" & myHost
                Else
                    myFTPAddress = myFTPAddress & myUsername & "@" & myHost
                End If
            Else
                myFTPAddress = myFTPAddress & myHost
            End If
            myFTPPathPrefix = myFTPAddress
        End If
        Using myFTPWebView As New FTPWebView
        ' On a failed page load the browser shows its default error message.
        AddHandler myFTPWebView.WebView1.LoadFailed, AddressOf HandleLoadFailed
        myFTPWebView.WebView1.LoadUrl(myFTPAddress)
        If myFTPWebView.ShowDialog = DialogResult.OK Then
            Dim myFTPDirectory = System.Uri.UnescapeDataString(myFTPWebView.WebView1.Url).Replace(myFTPPathPrefix, "")
            ' For WebDAV, keeps only the leading part and drops the file-id query that follows the
            ' directory.
            If myCommunicationDefinitionElement.ID = System.Guid.Parse("C3B32D0C-3B60-484E-A4DE-A9BA5D7F4528") Then
                myFTPDirectory = myFTPDirectory.Split("&fileid=").First
            End If

            If myFTPDirectory IsNot Nothing Then
                ' FTP paths get both a leading and a trailing slash; WebDAV paths get only the
                ' trailing one. An empty path is left empty in both cases.
                If Not mySameDomainFolder Then
                    If myFTPDirectory.Length > 0 Then
                        If myFTPDirectory(0) <> "/" Then
                            myFTPDirectory = "/" & myFTPDirectory
                        End If
                    End If
                    If myFTPDirectory.Length > 0 Then
                        If myFTPDirectory(myFTPDirectory.Length - 1) <> "/" Then
                            myFTPDirectory = myFTPDirectory & "/"
                        End If
                    End If
                Else
                    If myFTPDirectory.Length > 0 Then
                        If myFTPDirectory(myFTPDirectory.Length - 1) <> "/" Then
                            myFTPDirectory = myFTPDirectory & "/"
                        End If
                    End If
                End If
                ' Decodes any %20 or %2B still present after unescaping, for example from a doubly
                ' encoded URL.
                myFTPDirectory = myFTPDirectory.Replace("%20", " ")
                myFTPDirectory = myFTPDirectory.Replace("%2B", "+")
                ' Writes to every option whose key is "ftp directory", compared
                ' case-insensitively. These entries are shared with the options grid. If no such
                ' option exists, the chosen folder is discarded.
                For Each x In myConnectionOptionsDictionary
                    If x.Key IsNot Nothing Then
                        If x.Key.ToLower = "ftp directory" Then
                            x.Value = myFTPDirectory & "<NEWEST>"
                        End If
                    End If
                Next
            End If
        End If
        End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lets the browser component show its built-in failure message.
    ''' </summary>
    Private Sub HandleLoadFailed(sender As Object, e As LoadFailedEventArgs)
        e.UseDefaultMessage()
    End Sub

    ''' <summary>
    ''' Mirrors row additions and deletions in the options grid into the current protocol's custom
    ''' list. Added rows are read from the grid's bound list at NewIndex. For deletions, the item at
    ''' NewIndex is removed from the custom list if present; List.Remove does nothing for entries
    ''' that are not in the list, such as default options.
    ''' </summary>
    Private Sub HandleDgvOptionsListUpdated(sender As Object, e As ListChangedEventArgs)
        Dim myCommunicationDefinitionElement As BrivoVik.Core.CommunicationInterfaceDefinition = CommunicationInterfaceFactory.GetProtocolDefinition(myConnectionProtocolID)
        If myCommunicationDefinitionElement IsNot Nothing Then
            Select Case e.ListChangedType
                Case ListChangedType.ItemAdded
                    myCustomConnectionOptionsDictionary(myCommunicationDefinitionElement.ID).Add(dgv_Options.BoundList(e.NewIndex))
                Case ListChangedType.ItemDeleted
                    Dim myItem = dgv_Options.BoundList(e.NewIndex)
                    If myItem IsNot Nothing Then
                        myCustomConnectionOptionsDictionary(myCommunicationDefinitionElement.ID).Remove(myItem)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Lists every known protocol definition sorted by name. Because the combo box and check boxes
    ''' bind with OnPropertyChanged, a selection writes back at once and runs the matching property
    ''' setter. The points list and row validation both trigger a broadcast.
    ''' </summary>
    Private Sub InitializeUI()
        cmb_Protocol.DataSource = CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values.OrderBy(Function(x) x.Name).ToList
        cmb_Protocol.DisplayMember = "Name"
        cmb_Protocol.ValueMember = "ID"

        ' The binding reads ConnectionProtocolID to set the initial selection and writes it back
        ' whenever the selection changes.
        cmb_Protocol.DataBindings.Add("SelectedValue", Me, "ConnectionProtocolID", False, DataSourceUpdateMode.OnPropertyChanged)

        dgv_ChampionshipFilterAllowStrings.SetDataSource(myChampionshipFilterAllowStringList, {"Allow String"})
        dgv_ChampionshipFilterBlockStrings.SetDataSource(myChampionshipFilterBlockStringList, {"Block String"})

        AddHandler dgv_Options.ListUpdated, AddressOf HandleDgvOptionsListUpdated
        ' Both filter grids share one handler, so an edit in either list republishes both arrays
        ' together with the enabled flag.
        AddHandler dgv_ChampionshipFilterAllowStrings.ListUpdated, AddressOf HandleChampionshipFilterListChanged
        AddHandler dgv_ChampionshipFilterBlockStrings.ListUpdated, AddressOf HandleChampionshipFilterListChanged

        chb_ChampionshipFilterEnabled.DataBindings.Add("Checked", Me, "ChampionshipFilterEnabled", False, DataSourceUpdateMode.OnPropertyChanged)
        chb_FuelTyresInParallel.DataBindings.Add("Checked", Me, "CanChangeTyresAndRefuelInParallel", False, DataSourceUpdateMode.OnPropertyChanged)

        ' New rows in the points grid start as position 0 with 0 points.
        dgv_ChampionshipPoints.SetDataSource(myChampionshipPointsStructure, Function() New ChampionshipPointStructureItem(0, 0))
        AddHandler myChampionshipPointsStructure.ListChanged, AddressOf HandleChampionshipPointsChanged
        ' Broadcasts happen both on list changes and on each validated row, so one edit can send
        ' several messages; each message is rebuilt from state and carries the same content.
        AddHandler dgv_ChampionshipPoints.RowValidated, AddressOf HandleRowValidated
    End Sub

    Private Sub HandleRowValidated(sender As Object, e As DataGridViewCellEventArgs)
        DispatchUIUpdateMessage()
    End Sub

    Private Sub HandleChampionshipPointsChanged(sender As Object, e As ListChangedEventArgs)
        DispatchUIUpdateMessage()
    End Sub

    ''' <summary>
    ''' The enabled parameter is typed String, so the Boolean is passed in its text form, "True" or
    ''' "False".
    ''' </summary>
    Public Event ChampionshipFilterChanged(ChampionshipFilterString As String(), ChampionshipFilterBlockString As String(), aChampionshipFilterEnabled As String)

    Private Sub HandleChampionshipFilterListChanged(sender As Object, e As EventArgs)
        PushChampionshipFilter()
    End Sub

    ''' <summary>
    ''' Drops entries whose value is Nothing and trims the rest. It is called from the enabled
    ''' setter, from both filter-grid handlers and by outside code.
    ''' </summary>
    Public Sub PushChampionshipFilter()
        Dim myChampionshipFilterString = myChampionshipFilterAllowStringList.Where(Function(x) x.Value IsNot Nothing).Select(Function(x) x.Value.Trim()).ToArray
        Dim myChampionshipFilterBlockString = myChampionshipFilterBlockStringList.Where(Function(x) x.Value IsNot Nothing).Select(Function(x) x.Value.Trim()).ToArray
        RaiseEvent ChampionshipFilterChanged(myChampionshipFilterString, myChampionshipFilterBlockString, myChampionshipFilterEnabled)
    End Sub


    ''' <summary>
    ''' Detaches the filter handlers so that clearing and refilling the lists raises no filter
    ''' events. State is cleared before the file is read, so if reading or parsing throws, the
    ''' exception propagates with the lists already empty and the filter handlers still detached.
    ''' Returns True whenever it completes.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        RemoveHandler dgv_ChampionshipFilterAllowStrings.ListUpdated, AddressOf HandleChampionshipFilterListChanged
        RemoveHandler dgv_ChampionshipFilterBlockStrings.ListUpdated, AddressOf HandleChampionshipFilterListChanged

        myConnectionSettings.Clear()
        myConnectionOptionsDictionary.Clear()
        myChampionshipFilterAllowStringList.Clear()
        myChampionshipFilterBlockStringList.Clear()
        ' The points list's ListChanged handler stays attached, so clearing and reloading rows
        ' broadcast parameters messages as they happen.
        myChampionshipPointsStructure.Clear()
        myCustomConnectionOptionsDictionary.Clear()

        Dim myXmlDocument As XmlDocument = New XmlDocument
        myXmlDocument.Load(filePath)

        Dim myChampionshipProjectItem = DirectCast(myXmlDocument.SelectSingleNode("ChampionshipProjectItem"), XmlElement)

        ' Expects every child of the root to be an element, because each node is cast to
        ' XmlElement. Unknown element names are ignored, and element order does not matter.
        For Each myElement As XmlElement In myChampionshipProjectItem.ChildNodes
            Select Case myElement.Name
                Case "ConnectionProtocolID"
                    ' The protocol ID, the parallel flag and the filter flag are assigned to their
                    ' fields, so their setters' side effects are bypassed; the protocol refresh is
                    ' done explicitly after the loop.
                    myConnectionProtocolID = System.Guid.Parse(myElement.InnerText)
                Case "FuelAndTyresInParallel"
                    myCanChangeTyresAndRefuelInParallel = Boolean.Parse(myElement.InnerText)
                Case "ChampionshipFilterEnabled"
                    ' CType accepts "True"/"False" and also numeric text, whereas the
                    ' Boolean.Parse used above accepts only true/false words.
                    myChampionshipFilterEnabled = CType(myElement.InnerText, Boolean)
                Case "ConnectionOptions"
                    XMLHelperFunctions.LoadISaveableList(myConnectionOptionsDictionary, myElement, "ConnectionOption")
                Case "ConnectionSettings"
                    XMLHelperFunctions.LoadISaveableList(myConnectionSettings, myElement, "ConnectionSetting")
                Case "ChampionshipPoints"
                    XMLHelperFunctions.LoadISaveableList(myChampionshipPointsStructure, myElement, "ChampionshipPoint")
                Case "ChampionshipFilterAllowStrings"
                    XMLHelperFunctions.LoadISaveableList(myChampionshipFilterAllowStringList, myElement, "ChampionshipFilterAllowString")
                Case "ChampionshipFilterBlockStrings"
                    XMLHelperFunctions.LoadISaveableList(myChampionshipFilterBlockStringList, myElement, "ChampionshipFilterBlockString")
                ' Each CustomOption element becomes one protocol's list. Elements with a missing
                ' or unparsable ID are skipped, and a repeated ID makes Dictionary.Add throw.
                Case "CustomOptionsDictionary"
                    ' Load dictionary storing different options depending on the protocol
                    For Each optionList As XmlElement In myElement.ChildNodes
                        If optionList.Name = "CustomOption" Then
                            If optionList.HasAttribute("ID") Then
                                Dim myID As Guid
                                If Guid.TryParse(optionList.GetAttribute("ID"), myID) Then
                                    Dim myList As New List(Of KeyValuePair(Of String))
                                    XMLHelperFunctions.LoadISaveableList(myList, optionList, "CustomOptionValue")
                                    myCustomConnectionOptionsDictionary.Add(myID, myList)
                                End If
                            End If
                        End If
                    Next
            End Select
        Next

        AddHandler dgv_ChampionshipFilterAllowStrings.ListUpdated, AddressOf HandleChampionshipFilterListChanged
        AddHandler dgv_ChampionshipFilterBlockStrings.ListUpdated, AddressOf HandleChampionshipFilterListChanged

        ' Rebuilds both grids for the loaded protocol, adds any connection fields the file lacked,
        ' and creates an empty custom list if the file had none for that protocol.
        RefreshConnectionInformationControls()

        ' Raised directly because the protocol field was set without the setter; this lets the
        ' combo-box binding read the loaded ID.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ConnectionProtocolID"))

        Return True
    End Function

    ''' <summary>
    ''' Writes the same element names Load reads, with the root built in memory and written out in
    ''' one pass. CloseOutput makes disposing the writer close the file.
    ''' </summary>
    Public Sub Save(filePath As String) Implements IProjectObject.Save
        Dim myXmlWriterSettings As New XmlWriterSettings
        myXmlWriterSettings.Indent = True
        myXmlWriterSettings.CloseOutput = True

        Using myXmlWriter As XmlWriter = XmlWriter.Create(filePath, myXmlWriterSettings)
            Dim myXmlDocument As XmlDocument = New XmlDocument
            Dim myChampionshipProjectItem As XmlElement = myXmlDocument.CreateElement("ChampionshipProjectItem")

            XMLHelperFunctions.WriteToXML(myXmlDocument, "ConnectionProtocolID", ConnectionProtocolID.ToString, myChampionshipProjectItem)
            ' This overload takes no document argument, unlike the calls either side of it.
            XMLHelperFunctions.WriteToXML("FuelAndTyresInParallel", myCanChangeTyresAndRefuelInParallel, myChampionshipProjectItem)
            ' CStr turns the Boolean into "True" or "False", which Load converts back with CType.
            XMLHelperFunctions.WriteToXML(myXmlDocument, "ChampionshipFilterEnabled", CStr(ChampionshipFilterEnabled), myChampionshipProjectItem)
            Dim myList As XmlElement = myXmlDocument.CreateElement("ConnectionOptions")
            myChampionshipProjectItem.AppendChild(myList)
            XMLHelperFunctions.SaveISaveableList(myConnectionOptionsDictionary, myList, "ConnectionOption")

            myList = myXmlDocument.CreateElement("ConnectionSettings")
            myChampionshipProjectItem.AppendChild(myList)
            XMLHelperFunctions.SaveISaveableList(myConnectionSettings, myList, "ConnectionSetting")

            myList = myXmlDocument.CreateElement("ChampionshipFilterAllowStrings")
            myChampionshipProjectItem.AppendChild(myList)
            XMLHelperFunctions.SaveISaveableList(myChampionshipFilterAllowStringList, myList, "ChampionshipFilterAllowString")

            myList = myXmlDocument.CreateElement("ChampionshipFilterBlockStrings")
            myChampionshipProjectItem.AppendChild(myList)
            XMLHelperFunctions.SaveISaveableList(myChampionshipFilterBlockStringList, myList, "ChampionshipFilterBlockString")

            myList = myXmlDocument.CreateElement("ChampionshipPoints")
            myChampionshipProjectItem.AppendChild(myList)
            XMLHelperFunctions.SaveISaveableList(myChampionshipPointsStructure, myList, "ChampionshipPoint")

            myList = myXmlDocument.CreateElement("CustomOptionsDictionary")
            myChampionshipProjectItem.AppendChild(myList)
            ' Writes one CustomOption element per protocol ID, with the ID as an attribute and its
            ' entries as CustomOptionValue children, which is the shape Load parses.
            For Each x In myCustomConnectionOptionsDictionary.Keys
                Dim myOptionList As XmlElement = myXmlDocument.CreateElement("CustomOption")
                myList.AppendChild(myOptionList)

                Dim myIDAttribute = myXmlDocument.CreateAttribute("ID")
                myOptionList.SetAttribute("ID", x.ToString)

                XMLHelperFunctions.SaveISaveableList(myCustomConnectionOptionsDictionary.Item(x), myOptionList, "CustomOptionValue")
            Next
            ' The root is attached last, after all of its children have been built.
            myXmlDocument.AppendChild(myChampionshipProjectItem)
            myXmlDocument.WriteTo(myXmlWriter)
        End Using
    End Sub

#Region " IWorksheetControl Interface "

#Region " Events "

    ''' <summary>
    ''' Drives the WinForms bindings set up in InitializeUI and is raised through
    ''' NotifyPropertyChanged and by Load.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControlInternal.RequestCloseWorksheet
    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControlInternal.WorksheetNameChanged
    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControlInternal.AddNewWorksheet

#End Region

#Region " IWorksheetControl Implementation "

    ''' <summary>
    ''' One object fills both roles, so the worksheet's project control is this instance.
    ''' </summary>
    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl, IProjectObject.GetWorksheetProjectControl
        ' We are the project control as well as the worksheet control so return ourselves
        Return Me
    End Function

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar, IProjectObject.GetRibbonBar
        ' We don't have any custom ribbon bars so we don't need to override this method and just return "Nothing"
        Return Nothing
    End Function

    Public Function CloseWorksheet() As Boolean Implements IWorksheetControlInternal.CloseWorksheet, IProjectObject.CloseWorksheet
        ' We have nothing custom to do when closing so just return True
        Return True
    End Function

    Public Sub SaveToXML(parentXMLElement As XmlElement) Implements IWorksheetControlInternal.SaveToXML, IProjectObject.SaveToXML
        ' We don't support being saved to the project XML - this is done internally for the connection information etc.
    End Sub

    Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements IWorksheetControlInternal.LoadFromXML, IProjectObject.LoadFromXML
        ' We don't support being loaded to the project XML - this is done internally for the connection information etc.
    End Sub

    Public Function GetRibbonBars() As BrivoVik.Desktop.Definitions.PlugInFramework.HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars
        ' We don't have any custom ribbon bars so we don't need to override this method and just return "Nothing"
        Return Nothing
    End Function

    ''' <summary>
    ''' Shares the base control's Name with the Name property below, so setting either one changes
    ''' both, but each raises only its own notification.
    ''' </summary>
    Public Property WorksheetName As String Implements IWorksheetControlInternal.WorksheetName, IProjectObject.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            If String.Equals(WorksheetName, value, StringComparison.Ordinal) Then Exit Property
            MyBase.Name = value
            NotifyPropertyChanged(New PropertyChangedEventArgs("WorksheetName"))
        End Set
    End Property

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed, IProjectObject.RenameAllowed
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout, IProjectObject.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property

    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject, IWorksheetControlInternal.IsAddedToProject
        Get
            Return True
        End Get
        Set(value As Boolean)
            If IsAddedToProject = value Then Exit Property
            NotifyPropertyChanged(New PropertyChangedEventArgs("IsAddedToProject"))
        End Set
    End Property

    Private _InMemoryId As Guid

    ''' <summary>
    ''' Generated once per instance and not saved, so each session and each new control gets a
    ''' different ID.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid

    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged

    ''' <summary>
    ''' MemberwiseClone is shallow, so the copy shares every list, dictionary and child control with
    ''' this instance, and edits through either one affect both.
    ''' </summary>
    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    ''' <summary>
    ''' Passes this control and its current Name as the object to add.
    ''' </summary>
    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub

    ''' <summary>
    ''' Hidden from property grids. It is held only in memory and is not written by Save.
    ''' </summary>
    <Browsable(False)>
    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID
        Get
            Return _InMemoryId
        End Get
        Set(value As Guid)
            If _InMemoryId = value Then Exit Property
            _InMemoryId = value
            NotifyPropertyChanged(New PropertyChangedEventArgs("InMemoryId"))
        End Set
    End Property

    ''' <summary>
    ''' Shadows the control's Name so that setting it through IProjectObject raises a change
    ''' notification. An unchanged value, compared ordinally, is ignored.
    ''' </summary>
    Public Shadows Property Name As String Implements IProjectObject.Name
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            If String.Equals(Name, value, StringComparison.Ordinal) Then Exit Property

            MyBase.Name = value

            NotifyPropertyChanged(New PropertyChangedEventArgs("Name"))
        End Set
    End Property

    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(value As Boolean)
            If UpdatedSinceOpen = value Then Exit Property
            NotifyPropertyChanged(New PropertyChangedEventArgs("UpdatedSinceOpen"))
        End Set
    End Property

    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements IWorksheetControlInternal.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            Return My.Resources.Championship_161
        End Get
    End Property

    ''' <summary>
    ''' The control itself is what gets hosted as the worksheet.
    ''' </summary>
    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ControlID As Guid Implements IWorksheetControlInternal.ControlID
        Get
            Return myControlID
        End Get
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Suppresses the grid's error whose message starts with the DBNull conversion text, as when a
    ''' numeric points cell is cleared. All other conversion errors are shown to the user. The check
    ''' depends on the exception's exact message text.
    ''' </summary>
    Private Sub dgv_ChampionshipPoints_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgv_ChampionshipPoints.DataError
        If Not e.Exception.Message.StartsWith("Object of type 'System.DBNull' cannot be converted") Then
            MessageBox.Show(e.Exception.Message, "Invalid input", MessageBoxButtons.OK)
        End If
    End Sub

    ''' <summary>
    ''' Central raise point for property notifications. The attribute makes the debugger step over
    ''' it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Sub NotifyPropertyChanged(eventArgs As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, eventArgs)
    End Sub
End Class
