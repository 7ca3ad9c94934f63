' Connects to a SignalR server, listens for every hub method the parser expects, and passes each
' received JSON object through the parser into the receiver's message queue. StartInterface tears
' down any earlier connection, builds a new one, registers the hub handlers and then blocks until
' the connection is up. Incoming data may be one object, an array of objects or an array of
' arrays. Each object is rewritten into a pipe-delimited line with a timestamp, the hub name and
' the method name before ProcessWebSocketData parses it. If starting fails, the connection is torn
' down again and the call returns False.
Imports System.Net
Imports System.Text
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BeldeVel.Core.NETStandard.Logging
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NLog


Public Class SignalrCommunicationInterface
	Implements ICommunicationInterface

	Public ReadOnly Property MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
		Get
			Return _myMessageParser
		End Get
	End Property


	''' <summary>
	''' The host is not used until StartInterface, which passes it to the new HubConnection.
	''' </summary>
	Public Sub New(aTandSMessageReceiver As ITandSMessageRecevier, aMessageParser As ISignalrMessageParser, anOptions As CommunicationInterfaceOptions, aHost As String)
		_tandSMessageReceiver = aTandSMessageReceiver
		_myMessageParser = aMessageParser
		myHost = aHost
	End Sub

	Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
		Get
			Return New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {New CommunicationInterfaceConnectionStatusChangedItem(eCommunicationInterfaceStatus.Active, "", "")}
		End Get
	End Property

	Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

	''' <summary>
	''' Clearing the field after Dispose makes repeated calls do nothing; StartInterface relies on
	''' this to reset safely.
	''' </summary>
	Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
		If _hubConnection IsNot Nothing Then
			_hubConnection.Stop()
			_hubConnection.Dispose()
			_hubConnection = Nothing
			_communicationInterfaceStatus = eCommunicationInterfaceStatus.Inactive
		End If
	End Sub

	Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
		Try
			' Starting always begins from no connection, so calling it twice replaces the old
			' connection instead of leaking it.
			StopInterface()
			_communicationInterfaceStatus = eCommunicationInterfaceStatus.Waiting
			_hubConnection = New HubConnection(myHost)

			_hubConnection.Headers.Add("Accept-Encoding", "gzip, identity")
			' Proxies and their handlers must exist before Start, because the SignalR client does
			' not allow creating hub proxies on a started connection.
			SubscribeProxies()


			_hubConnection.CookieContainer = New CookieContainer()

			' The call blocks the caller; a failed start comes back as an exception that the Catch
			' below handles.
			_hubConnection.Start().Wait()
			_communicationInterfaceStatus = eCommunicationInterfaceStatus.Active
			Return True
		Catch ex As Exception
			logger.Debug(ex, "{3CDC7A13-F56B-40C3-9A50-0E6113FEC98F}", "Error connecting to signalr interface")
			StopInterface()
			_communicationInterfaceStatus = eCommunicationInterfaceStatus.Error
			Return False
		End Try
	End Function


	''' <summary>
	''' Each hub name returned by the parser gets one proxy, and each of that hub's methods gets one
	''' handler.
	''' </summary>
	Private Sub SubscribeProxies()
		Dim methodsPerHub = _myMessageParser.GetExpectedMethodsPerHub()
		Dim myProxies As New Dictionary(Of String, IHubProxy)
		For Each aHubName In methodsPerHub.Keys
			myProxies(aHubName) = _hubConnection.CreateHubProxy(aHubName)
		Next

		For Each aHubName In myProxies.Keys
			Dim proxy = myProxies(aHubName)
			Dim expectedMethods = methodsPerHub(aHubName)

			For Each methodName In expectedMethods
				' Flattening example: [{a}, [{b}, {c}], 5] handles a, b and c in order. Non-object
				' tokens, and anything nested deeper than two arrays, are skipped.
				proxy.On(Of JToken)(methodName, Sub(data)
					Try
						If TypeOf data Is JArray Then
							Dim payloadArray As JArray = DirectCast(data, JArray)
							For Each element As JToken In payloadArray
								If TypeOf element Is JArray Then
									For Each innerElement As JToken In element
										Dim innerToken As JObject = TryCast(innerElement, JObject)
										If innerToken IsNot Nothing Then
											HandleParsedObject(aHubName, methodName, innerToken)
										End If
									Next
								ElseIf TypeOf element Is JObject Then
									Dim elementObject As JObject = TryCast(element, JObject)
									HandleParsedObject(aHubName, methodName, elementObject)
								End If
							Next
						ElseIf TypeOf data Is JObject Then
							Dim payloadObj As JObject = DirectCast(data, JObject)
							HandleParsedObject(aHubName, methodName, payloadObj)
						End If
					Catch ex As Exception
						' Errors are logged and not rethrown, so a bad message never reaches the
						' connection.
						logger.Error(ex, $"[SignalR] Error processing message for {methodName}")
					End Try
				End Sub)
			Next
		Next


	End Sub

	''' <summary>
	''' For example, time 1000, hub H, method M and {"x":1} become 1000|H|M|[{"x":1}].
	''' </summary>
	Private Sub HandleParsedObject(hubName As String, methodName As String, objPayload As JObject)
		' add time and hubname to allow multiple endpoints to be handled
		Dim unixTimestamp As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
		' No formatting keeps the JSON on one line inside the delimited payload.
		Dim jsonString As String = objPayload.ToString(Formatting.None)
		Dim payload As String = $"{unixTimestamp}|{hubName}|{methodName}|[{jsonString}]"


		Dim parsedMessages As BaseTimingMessage() = _myMessageParser.ProcessWebSocketData(hubName, payload)
		_tandSMessageReceiver.AddMessagesToQueue(parsedMessages.ToList())
	End Sub

	Private _hubConnection As HubConnection
	Private _tandSMessageReceiver As ITandSMessageRecevier
	Private _myMessageParser As ISignalrMessageParser
	Private myHost As String
	''' <summary>
	''' Moves from Waiting to Active or Error on start, and back to Inactive on stop.
	''' </summary>
	Private _communicationInterfaceStatus As eCommunicationInterfaceStatus = eCommunicationInterfaceStatus.Inactive


	Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
End Class
