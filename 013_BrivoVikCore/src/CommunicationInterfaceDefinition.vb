' Builds a process-wide registry that maps a protocol Guid to a definition, found by reflection
' over parser classes that carry TSMessageParserAttribute. The IsProtocolValid…, Is…Protocol and
' flag methods answer from the registered class type or the attribute values, without creating a
' parser. The Get…Interface methods call the definition's creator delegate for a new parser and
' wrap it in a transport chosen by which parser interface the instance implements. An unknown ID
' gives False, Nothing or "Unknown" rather than an exception, so registration must run before
' lookups. CommunicationInterfaceOptions carries connection settings into parsers and transports.
Imports BeldeVel.Core.NETStandard
Imports BrivoVik.Core.CS.CommunicationInterfaces
Imports BrivoVik.Core.Definitions.Communication

Public Class CommunicationInterfaceFactory
    ''' <summary>
    ''' This is a single shared instance. Every lookup below reads whatever dictionary it holds, so
    ''' assigning a new one through the setter replaces all earlier registrations.
    ''' </summary>
    Private Shared _CommunicationInterfaceDefinitions As New Dictionary(Of Guid, CommunicationInterfaceDefinition)
    Public Shared Property CommunicationInterfaceDefinitions() As Dictionary(Of Guid, CommunicationInterfaceDefinition)
        Get
            Return _CommunicationInterfaceDefinitions
        End Get
        Set(ByVal value As Dictionary(Of Guid, CommunicationInterfaceDefinition))
            _CommunicationInterfaceDefinitions = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the registry from every concrete class of anAssembly that carries TSMessageParserAttribute,
    ''' as the program's start does for its own assemblies and plug-ins. A later class with an ID already
    ''' registered replaces the earlier one, unless the earlier one derives from it (the derived class
    ''' is kept). The parser is made with its constructor that takes the
    ''' connection options where it has one, else with its parameterless constructor.
    ''' </summary>
    Public Shared Sub RegisterMessageParsers(ByVal anAssembly As Reflection.Assembly)
        ' If any type in the assembly fails to load, GetTypes throws ReflectionTypeLoadException,
        ' and no type from that assembly is registered by this call.
        For Each lType As Type In anAssembly.GetTypes()
            ' Interfaces count as abstract, so only concrete classes that implement IMessageParser
            ' go on.
            If lType.IsAbstract OrElse Not GetType(IMessageParser).IsAssignableFrom(lType) Then Continue For
            ' Because inherit is False, the attribute must be declared on the class itself. A
            ' subclass that carries no attribute of its own is not registered, even when its base
            ' class is.
            Dim lAttribute = CType(Attribute.GetCustomAttribute(lType, GetType(TSMessageParserAttribute), False), TSMessageParserAttribute)
            If lAttribute Is Nothing Then Continue For
            ' For example, suppose Base and Derived both carry ID X. If Derived comes first, Base
            ' is skipped here. If Base comes first, Derived overwrites it below. Either way
            ' Derived wins, and this also holds across separate calls, because the registry
            ' persists.
            If CommunicationInterfaceDefinitions.ContainsKey(lAttribute.ID) AndAlso CommunicationInterfaceDefinitions(lAttribute.ID).InterfaceType.IsSubclassOf(lType) Then Continue For

            Dim lParserType As Type = lType
            ' This looks for a public instance constructor whose single parameter is exactly
            ' CommunicationInterfaceOptions. It is resolved once here, and the lambda captures the
            ' result, so each creator call only invokes it.
            Dim lOptionsConstructor = lParserType.GetConstructor({GetType(CommunicationInterfaceOptions)})
            Dim lDefinition As New CommunicationInterfaceDefinition With {
                .ID = lAttribute.ID,
                .Name = lAttribute.Name,
                .InterfaceType = lParserType,
                .HTMLRequiresRefresh = lAttribute.HTMLRequiresRefresh,
                .HTMLRequiresIFrameRead = lAttribute.HTMLRequiresIFrameRead,
                .IsResetScoreboardRequiredWhenReadHistory = lAttribute.IsResetScoreboardRequiredWhenReadHistory,
                .NumberOfEndPoints = lAttribute.NumberOfEndPoints,
                .SocketUseSsl = lAttribute.IsSocketSslRequired,
                .ErrorRetryAttempts = lAttribute.ErrorRetryAttempts,
                .CustomExternalReplayLogic = lAttribute.CustomExternalReplayLogic,
                .MessageParserCreator = Function(anOptions As CommunicationInterfaceOptions) As IMessageParser
                                            ' Each call builds a new parser instance, so two
                                            ' transports for the same protocol never share one.
                                            If lOptionsConstructor IsNot Nothing Then
                                                Return CType(lOptionsConstructor.Invoke({anOptions}), IMessageParser)
                                            End If
                                            ' Without a public parameterless constructor, this
                                            ' throws when a parser is created, not when the class
                                            ' is registered.
                                            Return CType(Activator.CreateInstance(lParserType), IMessageParser)
                                        End Function
            }
            ' This always adds at least one endpoint. NumberOfEndPoints 0 or below gives a single
            ' entry with index 0, and 3 gives indexes 0, 1 and 2.
            For i As Integer = 0 To Math.Max(lAttribute.NumberOfEndPoints, 1) - 1
                lDefinition.SocketConnectionDefinitions.Add(New SocketConnectionDefinition(i))
            Next
            ' The indexer adds a new key or overwrites an existing one, whereas Add would throw on
            ' a repeated ID.
            CommunicationInterfaceDefinitions(lAttribute.ID) = lDefinition
        Next
    End Sub

    Public Shared Function IsProtocolValidForDatabaseReplay(ByVal aProtocolID As Guid) As Boolean
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        ' This checks the registered class and creates no parser, so it is cheap to call before
        ' GetDatabaseReplayInterface.
        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return False
        End If

        If Not GetType(IDatabaseReplayTSMessageParser).IsAssignableFrom(lcidi.InterfaceType) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Function GetDatabaseReplayInterface(ByVal aTandSMessageReceiver As ITandSMessageRecevier, ByVal aDBConectionString As String, ByVal aProtocolID As Guid, ByVal aSessionID As Guid, ByVal anOptions As CommunicationInterfaceOptions, ByVal aDatabaseEngine As String) As IReplayInterface
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return Nothing
        End If

        ' An unknown ID returns Nothing, but a known protocol whose parser lacks the replay
        ' interface throws. This lets callers tell the two cases apart.
        Dim lParser As IMessageParser = lcidi.MessageParserCreator.Invoke(anOptions)
        If Not GetType(IDatabaseReplayTSMessageParser).IsAssignableFrom(lParser.GetType) Then
            Throw New InvalidOperationException("The interface type " & lParser.GetType.ToString() & " is not valid for replaying database files.")
        End If

        Return New DatabaseReplayInterface(aTandSMessageReceiver, CType(lParser, IDatabaseReplayTSMessageParser), aDBConectionString, aSessionID, aDatabaseEngine)
    End Function

    Public Shared Function GetDatabaseTextFileReplayInterface(ByVal aTandSMessageReceiver As ITandSMessageRecevier, ByVal aDBConectionString As String, ByVal aProtocolID As Guid, ByVal anOptions As CommunicationInterfaceOptions) As IReplayInterface
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return Nothing
        End If

        ' This applies the same parser check as the database replay above, but the wrapper takes
        ' no session ID or database engine.
        Dim lParser As IMessageParser = lcidi.MessageParserCreator.Invoke(anOptions)
        If Not GetType(IDatabaseReplayTSMessageParser).IsAssignableFrom(lParser.GetType) Then
            Throw New InvalidOperationException("The interface type " & lParser.GetType.ToString() & " is not valid for replaying database files.")
        End If

        Return New DatabaseTextFileReplayInterface(aTandSMessageReceiver, CType(lParser, IDatabaseReplayTSMessageParser), aDBConectionString)
    End Function

    Public Shared Function IsProtocolValidForExternalFileReplay(ByVal aProtocolID As Guid) As Boolean
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return False
        End If

        ' External-file replay needs ITextReplayTSMessageParser, a different interface from the
        ' one database replay needs, so a protocol may support one kind of replay and not the
        ' other.
        If Not GetType(ITextReplayTSMessageParser).IsAssignableFrom(lcidi.InterfaceType) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Function GetExternalFileReplayInterface(ByVal aTandSMessageReceiver As ITandSMessageRecevier, ByVal aFilePath As String, ByVal aProtocolID As Guid, ByVal anOptions As CommunicationInterfaceOptions) As IReplayInterface
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return Nothing
        End If

        Dim lParser As IMessageParser = lcidi.MessageParserCreator.Invoke(anOptions)
        If Not GetType(ITextReplayTSMessageParser).IsAssignableFrom(lParser.GetType) Then
            Throw New InvalidOperationException("The interface type " & lParser.GetType.ToString() & " is not valid for replaying external files.")
        End If

        Return New ExternalFileReplayInterface(aTandSMessageReceiver, CType(lParser, ITextReplayTSMessageParser), aFilePath)
    End Function

    Public Shared Function IsProtocolValidForLiveConnection(ByVal aProtocolID As Guid) As Boolean
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return False
        End If

        ' X2MessageParser is absent from the list below, so this branch alone makes X2 classes
        ' valid. Together with the list, this accepts the same seventeen types that
        ' GetCommunicationInterfaceForLiveConnection branches on, so the two must be kept in step.
        If GetType(X2MessageParser).IsAssignableFrom(lcidi.InterfaceType) Then
            Return True
        ElseIf Not GetType(ISocketTSMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IByteArraySocketTSMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(ISocketServerTSMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IHTMLScrapeTSMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IFtpTSMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IMySQLTSMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IWebDAVTSMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IWebSocketMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IndyCarRISMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IRacingMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(rF2MessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(ISignalrMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IChromeCDPMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IHttpEndPointMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IKafkaMessageParser).IsAssignableFrom(lcidi.InterfaceType) AndAlso
        Not GetType(IPerugiaMessageParser).IsAssignableFrom(lcidi.InterfaceType) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Function GetCommunicationInterfaceForLiveConnection(ByVal aTandSMessageReceiver As ITandSMessageRecevier, ByVal anHTMLStringReceiver As IHTMLScrapeStringRecevier, ByVal aListOfSocketConnectionInformation As List(Of Communication.SocketConnectionInformation), ByVal aProtocolID As Guid, ByVal anOptions As CommunicationInterfaceOptions) As ICommunicationInterface
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return Nothing
        End If

        ' This writes into the caller's options object before the parser is created, so a parser
        ' built with the options constructor sees the first endpoint's host. Only entry 0 is used
        ' for this.
        If aListOfSocketConnectionInformation IsNot Nothing AndAlso aListOfSocketConnectionInformation.Count > 0 Then
            anOptions.ConnectionUrl = aListOfSocketConnectionInformation(0).Host
        End If

        Dim lParser As IMessageParser
        ' A CDP parser that the caller already placed in the options, for example one made by
        ' CreateCDPMessageParser, is reused instead of creating a second instance.
        If anOptions.CDPMessageParser IsNot Nothing AndAlso GetType(IChromeCDPMessageParser).IsAssignableFrom(lcidi.InterfaceType) Then
            lParser = anOptions.CDPMessageParser
        Else
            lParser = lcidi.MessageParserCreator.Invoke(anOptions)
        End If


        Dim lProtocolName As String = lcidi.Name

        ' The transport is chosen from the runtime type of the parser instance, and the first
        ' matching branch wins. A parser that implements several of these interfaces therefore
        ' gets the earliest one listed here.
        If GetType(ISocketTSMessageParser).IsAssignableFrom(lParser.GetType) OrElse
        GetType(IByteArraySocketTSMessageParser).IsAssignableFrom(lParser.GetType) Then
            ' Only the socket transport receives the whole endpoint list, and the definition's SSL
            ' flag and retry count. Most later branches read entry 0, while the HTML-scrape,
            ' IRacing, rF2 and CDP branches do not read the list.
            Return New SocketCommunicationInterface(aTandSMessageReceiver, CType(lParser, IBaseSocketTSMessageParser), aListOfSocketConnectionInformation, lcidi.SocketUseSsl, lProtocolName, lcidi.ErrorRetryAttempts)
        ElseIf GetType(ISocketServerTSMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New SocketServerCommunicationInterface(aTandSMessageReceiver, CType(lParser, ISocketServerTSMessageParser), aListOfSocketConnectionInformation(0))
        ElseIf GetType(IHTMLScrapeTSMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New HTMLScrapingInterface(aTandSMessageReceiver, CType(lParser, IHTMLScrapeTSMessageParser), anHTMLStringReceiver)
        ElseIf GetType(IMySQLTSMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New MySQLInterface(aTandSMessageReceiver, CType(lParser, IMySQLTSMessageParser), aListOfSocketConnectionInformation(0))
        ElseIf GetType(IFtpTSMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New FtpInterface(aTandSMessageReceiver, CType(lParser, IFtpTSMessageParser), aListOfSocketConnectionInformation(0))
        ElseIf GetType(IWebDAVTSMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New WebDavInterface(aTandSMessageReceiver, CType(lParser, IWebDAVTSMessageParser), aListOfSocketConnectionInformation(0))
        ElseIf GetType(X2MessageParser).IsAssignableFrom(lParser.GetType) Then
            ' The X2 and RIS transports also receive the options object, and are passed the parser
            ' untyped.
            Return New ValraViaX2Interface(aTandSMessageReceiver, lParser, aListOfSocketConnectionInformation(0), anOptions)
        ElseIf GetType(IndyCarRISMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New ValraViaRISInterface(aTandSMessageReceiver, lParser, aListOfSocketConnectionInformation(0), anOptions)
        ElseIf GetType(IWebSocketMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New WebSocketClientInterface(aTandSMessageReceiver, CType(lParser, IWebSocketMessageParser), aListOfSocketConnectionInformation(0).Host)
        ElseIf GetType(IPerugiaMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New PerugiaCommunicationInterface(aTandSMessageReceiver, aListOfSocketConnectionInformation(0), CType(lParser, IPerugiaMessageParser), anOptions)
        ElseIf GetType(IHttpEndPointMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New HttpEndPointCommunicationInterface(aTandSMessageReceiver, aListOfSocketConnectionInformation(0), CType(lParser, IHttpEndPointMessageParser))
        ElseIf GetType(IRacingMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New IRacingInterface(aTandSMessageReceiver, lParser, anOptions)
        ElseIf GetType(rF2MessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New rF2Interface(aTandSMessageReceiver, lParser, anOptions)
        ElseIf GetType(IChromeCDPMessageParser).IsAssignableFrom(lParser.GetType) Then
            ' The CDP transport receives only the parser, not the message receiver.
            Return New ChromeCDPInterface(CType(lParser, IChromeCDPMessageParser))
        ElseIf GetType(ISignalrMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New SignalrCommunicationInterface(aTandSMessageReceiver, CType(lParser, ISignalrMessageParser), anOptions, aListOfSocketConnectionInformation(0).Host)
        ElseIf GetType(IKafkaMessageParser).IsAssignableFrom(lParser.GetType) Then
            Return New SwissTimingKafkaInterface(aTandSMessageReceiver, CType(lParser, IKafkaMessageParser), aListOfSocketConnectionInformation(0).Host, aListOfSocketConnectionInformation(0).Port)
        Else
            ' A registered parser reaches this only if it matches none of the branches above.
            ' IsProtocolValidForLiveConnection accepts the same set, so checking it first avoids
            ' this exception.
            Throw New InvalidOperationException("The interface type " & lParser.GetType.ToString() & " is not valid for live connections.")
        End If
    End Function

    Public Shared Function IsHTMLScrapeProtocol(ByVal aProtocolID As Guid) As Boolean
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return False
        End If

        If GetType(IHTMLScrapeTSMessageParser).IsAssignableFrom(lcidi.InterfaceType) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function IsChromeCDPProtocol(ByVal aProtocolID As Guid) As Boolean
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return False
        End If

        Return GetType(IChromeCDPMessageParser).IsAssignableFrom(lcidi.InterfaceType)
    End Function

    Public Shared Function CreateCDPMessageParser(ByVal aProtocolID As Guid, ByVal anOptions As CommunicationInterfaceOptions) As IChromeCDPMessageParser
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return Nothing
        End If

        ' CType throws InvalidCastException when the protocol's parser is not a CDP parser, so
        ' IsChromeCDPProtocol should be checked first.
        Return CType(lcidi.MessageParserCreator.Invoke(anOptions), IChromeCDPMessageParser)
    End Function

    Public Shared Function GetProtocolDefinition(ByVal aProtocolID As Guid) As CommunicationInterfaceDefinition
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return Nothing
        End If

        ' This returns the registry's own object, so any change the caller makes to it is seen by
        ' later lookups.
        Return lcidi
    End Function

    Public Shared Function HTMLScrapeProtocolRequiresRefresh(ByVal aProtocolID As Guid) As Boolean
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return False
        End If

        ' This value was copied from the attribute at registration. An unknown ID gives False.
        Return lcidi.HTMLRequiresRefresh

    End Function

    Public Shared Function HTMLScrapeProtocolRequiresIFrameRead(ByVal aProtocolID As Guid) As Boolean
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return False
        End If

        Return lcidi.HTMLRequiresIFrameRead
    End Function

    Public Shared Function IsResetScoreboardRequiredWhenReadHistory(ByVal aProtocolID As Guid) As Boolean
        Dim lcidi As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(aProtocolID, lcidi) Then
            Return False
        End If

        Return lcidi.IsResetScoreboardRequiredWhenReadHistory
    End Function

    Public Shared Function ShouldForceResetOnConnect(ByVal aProtocolID As Guid, ByVal anOptions As CommunicationInterfaceOptions) As Boolean
        Dim lVal As String = Nothing

        If anOptions.AdditionalConnectionInformation.TryGetValue("Read History", lVal) Then
            ' "Read History" forces a reset only when the protocol's attribute asks for it. The
            ' value is lowercased first, so "True" matches but "yes" does not, and a Nothing value
            ' compares as not equal.
            If lVal?.ToLower() = "true" AndAlso IsResetScoreboardRequiredWhenReadHistory(aProtocolID) Then Return True
        End If

        Dim lSessionVal As String = Nothing
        If anOptions.AdditionalConnectionInformation.TryGetValue("Read Session History", lSessionVal) Then
            ' "Read Session History" set to true forces a reset whatever the protocol.
            If lSessionVal?.ToLower() = "true" Then Return True
        End If

        Return False
    End Function

    Public Shared Function GetProtocolNameFromID(ByVal anID As Guid) As String
        Dim lcid As CommunicationInterfaceDefinition = Nothing

        If Not CommunicationInterfaceDefinitions.TryGetValue(anID, lcid) Then
            Return "Unknown"
        End If

        Return lcid.Name
    End Function

End Class

''' <summary>
''' Holds one protocol's attribute values as copied at registration, together with the creator
''' delegate. InterfaceType is the concrete parser class that the Is… checks test.
''' </summary>
Public Class CommunicationInterfaceDefinition
    Private _ID As Guid
    Public Property ID() As Guid
        Get
            Return _ID
        End Get
        Set(ByVal value As Guid)
            _ID = value
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _InterfaceType As Type
    Public Property InterfaceType() As Type
        Get
            Return _InterfaceType
        End Get
        Set(ByVal value As Type)
            _InterfaceType = value
        End Set
    End Property

    Private _HTMLRequiresRefresh As Boolean
    Public Property HTMLRequiresRefresh() As Boolean
        Get
            Return _HTMLRequiresRefresh
        End Get
        Set(ByVal value As Boolean)
            _HTMLRequiresRefresh = value
        End Set
    End Property

    Private _HTMLRequiresIFrameRead As Boolean
    Public Property HTMLRequiresIFrameRead() As Boolean
        Get
            Return _HTMLRequiresIFrameRead
        End Get
        Set(ByVal value As Boolean)
            _HTMLRequiresIFrameRead = value
        End Set
    End Property

    Private _IsResetScoreboardRequiredWhenReadHistory As Boolean
    Public Property IsResetScoreboardRequiredWhenReadHistory() As Boolean
        Get
            Return _IsResetScoreboardRequiredWhenReadHistory
        End Get
        Set(ByVal value As Boolean)
            _IsResetScoreboardRequiredWhenReadHistory = value
        End Set
    End Property

    ''' <summary>
    ''' This keeps the raw attribute value, so it can be 0 while SocketConnectionDefinitions holds
    ''' one entry.
    ''' </summary>
    Private _NumberOfEndPoints As Integer
    Public Property NumberOfEndPoints() As Integer
        Get
            Return _NumberOfEndPoints
        End Get
        Set(ByVal value As Integer)
            _NumberOfEndPoints = value
        End Set
    End Property

    ''' <summary>
    ''' Each invocation returns a new parser. It uses the options constructor when the class has
    ''' one, else the parameterless one.
    ''' </summary>
    Private _MessageParserCreator As Func(Of CommunicationInterfaceOptions, IMessageParser)
    Public Property MessageParserCreator() As Func(Of CommunicationInterfaceOptions, IMessageParser)
        Get
            Return _MessageParserCreator
        End Get
        Set(ByVal value As Func(Of CommunicationInterfaceOptions, IMessageParser))
            _MessageParserCreator = value
        End Set
    End Property


    ''' <summary>
    ''' RegisterMessageParsers never sets this, so it stays Nothing on registered definitions unless
    ''' set elsewhere.
    ''' </summary>
    Private _DefaultOptions As Dictionary(Of String, String)
    Public Property DefaultOptions() As Dictionary(Of String, String)
        Get
            Return _DefaultOptions
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _DefaultOptions = value
        End Set
    End Property

    ''' <summary>
    ''' This is read only when the socket transport is built.
    ''' </summary>
    Private _SocketUseSsl As Boolean = False
    Public Property SocketUseSsl() As Boolean
        Get
            Return _SocketUseSsl
        End Get
        Set(ByVal value As Boolean)
            _SocketUseSsl = value
        End Set
    End Property

    ''' <summary>
    ''' This is read only when the socket transport is built.
    ''' </summary>
    Private _ErrorRetryAttempts As Integer = 0
    Public Property ErrorRetryAttempts() As Integer
        Get
            Return _ErrorRetryAttempts
        End Get
        Set(ByVal value As Integer)
            _ErrorRetryAttempts = value
        End Set
    End Property

    ''' <summary>
    ''' One entry per endpoint, in endpoint order: the setting keys that endpoint reads.
    ''' </summary>
    Public ReadOnly Property SocketConnectionDefinitions As New List(Of SocketConnectionDefinition)

    Private _CustomExternalReplayLogic As Boolean = False
    Public Property CustomExternalReplayLogic() As Boolean
        Get
            Return _CustomExternalReplayLogic
        End Get
        Set(ByVal value As Boolean)
            _CustomExternalReplayLogic = value
        End Set
    End Property
End Class

''' <summary>
''' Wraps the read-only settings dictionary in the base options. The live factory writes
''' ConnectionUrl and reads CDPMessageParser on it, and parsers receive it through their options
''' constructor.
''' </summary>
Public Class CommunicationInterfaceOptions
    Inherits CS.CommunicationInterfaces.BaseCommunicationInterfaceOptions
    Public Sub New(ByVal additionalConnectionInformation As System.Collections.ObjectModel.ReadOnlyDictionary(Of String, String))
        MyBase.New(additionalConnectionInformation)
    End Sub


End Class
