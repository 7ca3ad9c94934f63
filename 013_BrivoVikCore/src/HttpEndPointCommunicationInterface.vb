' Connects a message parser to HTTP endpoints. The constructor gives the parser a callback that
' turns each request into a blocking GET or POST on one HttpClient, and it forwards the parser's
' timing messages into the receiver's queue. Every HTTP reply passes through FinishRequest, which
' updates the single connection status item in place. It raises ConnectionStatusChanged on a
' failure or when a status other than Connected recovers. StartInterface and StopInterface only
' hand off to the parser, and parser error events become a separate ErrorFromServer notification
' that leaves the stored status unchanged.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication

Public Class HttpEndPointCommunicationInterface
    Implements BrivoVik.Core.Definitions.Communication.ICommunicationInterface
    Friend _TandSMessageReceiver As BrivoVik.Core.Definitions.Communication.ITandSMessageRecevier
    Private _parser As IHttpEndPointMessageParser
    Friend ReadOnly _host As String
    Friend _timerCounter As Integer = 0
    ''' <summary>
    ''' Starts as Connected, so the first successful request raises no event. Later code changes
    ''' this item's fields instead of replacing it.
    ''' </summary>
    Private _connectionStatus As New CommunicationInterfaceConnectionStatusChangedItem(eCommunicationInterfaceStatus.Connected, "1", "")
    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
    ''' <summary>
    ''' One client serves the instance's whole lifetime, so any default header set on it applies to
    ''' every later request.
    ''' </summary>
    Private _client As New Http.HttpClient()
    Private ReadOnly Property ICommunicationInterface_MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
        Get
            Return _parser
        End Get
    End Property
    ''' <summary>
    ''' The parser is both the source of both events and the caller of HandleHttpRequest. Nothing in
    ''' this class removes these handlers.
    ''' </summary>
    Public Sub New(ByVal aTandSMessageReceiver As BrivoVik.Core.Definitions.Communication.ITandSMessageRecevier, aSocketConnectionInformation As BeldeVel.Core.NETStandard.Communication.SocketConnectionInformation, messageParser As IHttpEndPointMessageParser)
        _TandSMessageReceiver = aTandSMessageReceiver
        _parser = messageParser
        _host = aSocketConnectionInformation.Host
        AddHandler _parser.SendTimingMessagesEvent, AddressOf HandleSendTimingMessagesEvent
        AddHandler messageParser.ErrorReceivedFromHttpEndPointServer, AddressOf HandleErrorReceivedFromHttpEndPoint
        _parser.Initialize(Function(x)
                               Return HandleHttpRequest(x)
                           End Function)
    End Sub

    Private Sub HandleSendTimingMessagesEvent(sender As Object, e As SendTimingMessagesEventArgs)

        ' ToList copies the sequence into a new list before it is queued.
        _TandSMessageReceiver.AddMessagesToQueue(e.TimingMessages.ToList)
    End Sub

    ''' <summary>
    ''' Leaves the receiver, parser and host at Nothing. Only the other constructor wires the
    ''' handlers and the parser callback.
    ''' </summary>
    Public Sub New()

    End Sub
    Private Sub HandleErrorReceivedFromHttpEndPoint(sender As Object, e As ErrorReceivedFromHttpEndPointEventArgs)
        ' Builds a new one-item list rather than using _connectionStatus, so the status that
        ' ConnectionStatus reports is not changed by this notification.
        Dim list As New List(Of CommunicationInterfaceConnectionStatusChangedItem)
        list.Add(New CommunicationInterfaceConnectionStatusChangedItem(eCommunicationInterfaceStatus.ErrorFromServer, "", e.MessageFromServer))

        Dim args As New CommunicationInterfaceConnectionChangedEventArgs(list, "ITS")
        RaiseEvent ConnectionStatusChanged(Me, args)
    End Sub

    Private Function HandleHttpRequest(baseHttpRequest As BaseHttpRequest) As BaseHttpResponse
        ' Result blocks the calling thread until the request completes. Both request methods catch
        ' their own exceptions, so a network failure comes back as an HttpFailureResponse. Any
        ' other request type gets Nothing.
        If TypeOf (baseHttpRequest) Is HttpGetRequestInfo Then
            Return PerformGetRequest(DirectCast(baseHttpRequest, HttpGetRequestInfo)).Result
        ElseIf TypeOf (baseHttpRequest) Is HttpPostRequestInfo Then
            Return PerformPostRequest(DirectCast(baseHttpRequest, HttpPostRequestInfo)).Result
        Else
            Return Nothing
        End If
    End Function

    Public ReadOnly Property ConnectionStatus As System.Collections.Generic.List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            ' Each call wraps the one shared status item in a new list. A caller that keeps the
            ' item will see later in-place changes.
            Return {_connectionStatus}.ToList
        End Get
    End Property

    Private Sub RaiseConnectionChanged(e As CommunicationInterfaceConnectionChangedEventArgs)
        RaiseEvent ConnectionStatusChanged(Me, e)
    End Sub

    Public Event ConnectionStatusChanged(ByVal sender As Object, ByVal e As BrivoVik.Core.Definitions.Communication.CommunicationInterfaceConnectionChangedEventArgs) Implements BrivoVik.Core.Definitions.Communication.ICommunicationInterface.ConnectionStatusChanged

    Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
        _parser.Stop()
    End Sub

    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
        _parser.Start()
        Return True
    End Function

    Private Sub HandleReconnect()
        ' Only a move out of a status other than Connected raises the event, so repeated successes
        ' stay silent.
        If _connectionStatus.ConnectionStatus <> eCommunicationInterfaceStatus.Connected Then
            _connectionStatus.ConnectionStatus = eCommunicationInterfaceStatus.Connected
            _connectionStatus.Message = "Reconnected"

            RaiseConnectionChanged(
                New CommunicationInterfaceConnectionChangedEventArgs(
                    ConnectionStatus, "ITS"))
        End If

    End Sub
    Protected Function HandleError(ByVal errorObject As Object, ByVal errorContentString As String) As HttpFailureResponse
        Try
            ' Exceptions and deserialized error bodies that implement IErrorDescriptionProvider
            ' supply their own message. Anything else, including Nothing, becomes "Unknown", and
            ' so does an exception thrown while reading ErrorMessage.
            If errorObject IsNot Nothing AndAlso GetType(IErrorDescriptionProvider).IsAssignableFrom(errorObject.GetType) Then
                _connectionStatus.ConnectionStatus = eCommunicationInterfaceStatus.Failed
                _connectionStatus.Message = DirectCast(errorObject, IErrorDescriptionProvider).ErrorMessage
            Else
                _connectionStatus.ConnectionStatus = eCommunicationInterfaceStatus.Failed
                _connectionStatus.Message = "Unknown"
            End If
        Catch ex As Exception
            _connectionStatus.ConnectionStatus = eCommunicationInterfaceStatus.Failed
            _connectionStatus.Message = "Unknown"

        End Try

        ' Unlike HandleReconnect, this raises on every failure, even when the status was already
        ' Failed.
        RaiseConnectionChanged(
             New CommunicationInterfaceConnectionChangedEventArgs(
                 ConnectionStatus, "ITS"))

        ' When no error object exists, errorObject?.ToString() gives Nothing and the response
        ' carries only the message and the raw content.
        Return New HttpFailureResponse(errorObject?.ToString(), _connectionStatus.Message, errorContentString)
    End Function



    Private Async Function PerformGetRequest(getRequestInfo As HttpGetRequestInfo) As Task(Of BaseHttpResponse)
        Try
            If Not String.IsNullOrEmpty(getRequestInfo.Token) Then

                ' The client belongs to this instance, so this token stays as the default
                ' header for its later GETs and POSTs. An empty token leaves the previous header
                ' in place.
                _client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", getRequestInfo.Token)
            End If

            Dim response = Await _client.GetAsync($"{_host}{getRequestInfo.ApiPath}")


            Return Await FinishRequest(response, getRequestInfo)

        Catch ex As Exception
            logger.Error(ex, "{18586415-5FA0-4422-A5F8-D641E2CCB017}", "Error performing GET request")
            ' Any exception, including a JSON error from FinishRequest, is logged, marks the
            ' status Failed, raises the event and gives a failure response.
            Return HandleError(ex, ex.Message)
        End Try
    End Function

    Private Async Function PerformPostRequest(postRequestInfo As HttpPostRequestInfo) As Task(Of BaseHttpResponse)
        Try
            ' No token is set for POSTs; they carry whatever Authorization header an earlier GET
            ' left on this instance's client.
            Dim stringContent As StringContent = New StringContent(JsonConvert.SerializeObject(postRequestInfo.PostObject), System.Text.Encoding.UTF8, "application/json")

            Dim s As Http.HttpResponseMessage = Await _client.PostAsync($"{_host}{postRequestInfo.ApiPath}", stringContent)
            Return Await FinishRequest(s, postRequestInfo)
        Catch ex As Exception
            logger.Error(ex, "{DECDEBE3-88D0-4FA5-9CA7-99257D602E28}", "Error performing POST request")
            Return HandleError(ex, ex.Message)
        End Try
    End Function
    Private Async Function FinishRequest(ByVal response As System.Net.Http.HttpResponseMessage, requestInfo As BaseHttpRequest) As Task(Of BaseHttpResponse)
        ' Only 200 counts as success. Other 2xx codes, such as 201 or 204, go to the error branch
        ' and try to parse the body as a failure object.
        If response.StatusCode = System.Net.HttpStatusCode.OK Then
            HandleReconnect()

            Dim details As String = Await response.Content.ReadAsStringAsync()
            Dim successResponse As Object = Nothing
            ' The check ignores case and matches anywhere in the path, so "/export/Data.CSV?x=1"
            ' matches. The success object stays Nothing and the raw text is the only payload.
            If requestInfo.ApiPath.ToLower.Contains(".csv") Then
                Return New HttpSuccessResponse(successResponse, details)
            Else
                ' A JSON error here is not caught locally. It reaches the caller's Catch, which
                ' marks the status Failed even though HandleReconnect has just reported Connected.
                successResponse = JsonConvert.DeserializeObject(details, requestInfo.SuccessResponseType)

                Return New HttpSuccessResponse(successResponse, details)
            End If
        ElseIf response.StatusCode = HttpStatusCode.NotFound Then
            ' A 404 skips reading the body and gives a fixed message, so the failure response
            ' carries no error object and no content.
            _connectionStatus.ConnectionStatus = eCommunicationInterfaceStatus.Failed
            _connectionStatus.Message = "Resource not found - please check the host name is correct and you are connected to the internet"
            RaiseConnectionChanged(New CommunicationInterfaceConnectionChangedEventArgs(ConnectionStatus, "ITS"))
            Return New HttpFailureResponse(Nothing, "Resource not found - please check the host name is correct and you are connected to the internet", Nothing)
        Else


            Dim content As String = Await response.Content.ReadAsStringAsync()
            Dim errorObject As Object = Nothing
            Try
                ' If the body is not valid JSON for FailureResponseType, errorObject stays Nothing
                ' and HandleError reports "Unknown" while still returning the raw content.
                errorObject = JsonConvert.DeserializeObject(content, requestInfo.FailureResponseType)
            Catch ex As Exception
                logger.Error(ex, "{C26EE959-4FE4-4242-BF4B-F853156551A1}", $"Not able to deserialize {content}")
            End Try
            Return HandleError(errorObject, content)
        End If
    End Function

End Class
