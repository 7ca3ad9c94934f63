' Polls an HTML string source once a second, hands each page to a parser and queues every message
' the parser returns on the message receiver. StartInterface must run before ReadPage, because it
' creates the timer that ReadPage stops and restarts; it also marks the interface Connected.
' Connection status is kept under a lock, and an event is raised only when the status actually
' changes. StopInterface clears the continue flag and then disposes the timer, so polling ends
' after any read already in progress.
Imports NLog
Imports BeldeVel.Core.NETStandard.Logging
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.Timers
Imports BrivoVik.Core.Definitions.Communication
Imports Newtonsoft.Json

Public Class HTMLScrapingInterface
    Implements ICommunicationInterface
    Private ReadOnly myLockObject As New Object
    Private ReadOnly myMessageParser As IHTMLScrapeTSMessageParser
    Private ReadOnly myMessageReceiver As ITandSMessageRecevier
    Private ReadOnly myHTMLScrapeStringRecevier As IHTMLScrapeStringRecevier
    ''' <summary>
    ''' Read by ReadPage's Finally block to decide whether to restart the timer; set by
    ''' StartInterface and cleared by StopInterface.
    ''' </summary>
    Private myContinueTimer As Boolean = False
    Private myReadTimer As Timer
    Private myConnectionStatus As eCommunicationInterfaceStatus = eCommunicationInterfaceStatus.Disconnected
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    Private ReadOnly Property MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
        Get
            Return myMessageParser
        End Get
    End Property


    Public Sub New(aMessageReceiver As ITandSMessageRecevier, aMessageParser As IHTMLScrapeTSMessageParser, anHTMLStringReceiver As IHTMLScrapeStringRecevier)
        myHTMLScrapeStringRecevier = anHTMLStringReceiver
        myMessageParser = aMessageParser
        myMessageReceiver = aMessageReceiver
        myHTMLScrapeStringRecevier.GetLatestString()
    End Sub

    Private Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

    Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            Dim myLocalStatus As eCommunicationInterfaceStatus
            SyncLock myLockObject
                myLocalStatus = myConnectionStatus
            End SyncLock
            ' Returns a new one-item snapshot with empty strings for the two text fields, so
            ' callers don't see later status changes through it.
            Return New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {New CommunicationInterfaceConnectionStatusChangedItem(myLocalStatus, "", "")}
        End Get
    End Property


    Private Sub SetCommunicationStatus(aStatus As eCommunicationInterfaceStatus)
        ' Compared before the assignment so that setting the same status twice, such as calling
        ' StartInterface twice, raises no event.
        Dim myStateUnchanged As Boolean = myConnectionStatus = aStatus
        SyncLock myLockObject
            myConnectionStatus = aStatus
        End SyncLock
        If Not myStateUnchanged Then
            Dim myArgList As New List(Of CommunicationInterfaceConnectionStatusChangedItem)
            myArgList.Add(New CommunicationInterfaceConnectionStatusChangedItem(aStatus, "", ""))
            RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(myArgList, ""))
        End If
    End Sub

    Private Sub HandleTimerTick()
        ReadPage()

    End Sub

    Public Sub ReadPage()
        If myHTMLScrapeStringRecevier Is Nothing Then Return
        ' The timer is stopped for the whole read so that ticks don't pile up while a slow fetch
        ' or parse runs. Finally restarts it only while polling is still wanted, even if the fetch
        ' or parse throws.
        myReadTimer.Stop()
        Try
            Dim myHTMLString = myHTMLScrapeStringRecevier.GetLatestString()
            Dim myMessages = myMessageParser.ProcessHTMLPage(myHTMLString)
            ' A parser result of Nothing means no messages for this page; the timer is still
            ' restarted afterwards.
            If myMessages IsNot Nothing Then
                For Each myMessage In myMessages
                    Dim mySettings = New JsonSerializerSettings()
                    mySettings.TypeNameHandling = TypeNameHandling.Auto
                    myMessageReceiver.AddSingleMessageToQueue(myMessage)
                Next
            End If
        Finally
            If myContinueTimer Then myReadTimer.Start()
        End Try
    End Sub

    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
        SetCommunicationStatus(eCommunicationInterfaceStatus.Connected)
        myContinueTimer = True
        myReadTimer = New Timer(1000)
        AddHandler myReadTimer.Elapsed, AddressOf HandleTimerTick
        myReadTimer.Start()
        Return True
    End Function

    Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
        ' Cleared before the timer is stopped so that a read in progress does not restart the
        ' timer from its Finally block.
        myContinueTimer = False
        SetCommunicationStatus(eCommunicationInterfaceStatus.Disconnected)
        If myReadTimer IsNot Nothing Then
            myReadTimer.Stop()
            myReadTimer.Dispose()
        End If
    End Sub

End Class
