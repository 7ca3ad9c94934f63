' Passes data between threads: timing messages go into a FIFO queue and are taken out in batches.
' Alongside the queue it holds a replay speed, a one-shot initialization flag and the most recent
' scraped string. All of this state is guarded by the single lock object. Reading the flag or the
' string also resets it, so a second read before a new write returns False or an empty string.
Imports BrivoVik.Core.Definitions
Imports GalveZa.Core.Definitions.Communication.Messages
Imports GalveZa.Core.Definitions.Communication
Public Class CommunicationInterfaceSharedMem
    Implements Communication.ITandSMessageRecevier
    Implements Communication.IHTMLScrapeStringRecevier

    ''' <summary>
    ''' FIFO order is kept across both add methods, so the consumer sees messages in the order they
    ''' arrived.
    ''' </summary>
    Private myQueueOfMessages As Queue(Of BaseTimingMessage)
    ''' <summary>
    ''' Starts at 1 until a caller assigns ReplaySpeed.
    ''' </summary>
    Private myReplaySpeed As Int32 = 1
    Private myLockObject As New Object
    Private myInitializationRequiredFlag As Boolean = False
    Private myLatestHTMLString As String = ""

    Public Sub New()
        myQueueOfMessages = New Queue(Of BaseTimingMessage)
    End Sub

    Public Sub AddMessagesToQueue(ByVal aListOfNewMessages As List(Of BaseTimingMessage)) Implements Communication.ITandSMessageRecevier.AddMessagesToQueue
        SyncLock (myLockObject)
            For count = 0 To aListOfNewMessages.Count - 1
                myQueueOfMessages.Enqueue(aListOfNewMessages.Item(count))
            Next
        End SyncLock
    End Sub

    Public Overridable Sub AddSingleMessageToQueue(ByVal aMessage As BaseTimingMessage) Implements Communication.ITandSMessageRecevier.AddSingleMessageToQueue
        SyncLock (myLockObject)
            myQueueOfMessages.Enqueue(aMessage)
        End SyncLock
    End Sub

    Public Function GetMessagesFromQueue() As List(Of BaseTimingMessage) Implements Communication.ITandSMessageRecevier.GetMessagesFromQueue
        Dim lMessages As List(Of BaseTimingMessage) = Nothing

        SyncLock myLockObject
            ' An empty queue makes this return Nothing, not an empty list, so callers must check
            ' for Nothing.
            If Me.myQueueOfMessages.Count > 0 Then
                lMessages = New List(Of BaseTimingMessage)
                ' The loop bound is read once before any dequeue, and the lock blocks producers
                ' meanwhile; with 3 queued messages it dequeues exactly 3 and leaves the queue
                ' empty.
                For count = 0 To Me.myQueueOfMessages.Count - 1
                    lMessages.Add(Me.myQueueOfMessages.Dequeue)
                Next
            End If
        End SyncLock

        Return lMessages
    End Function

    Public Function GetReplaySpeed() As Integer Implements Communication.ITandSMessageRecevier.GetReplaySpeed
        Dim lReplaySpeed As Integer = -1
        SyncLock myLockObject
            lReplaySpeed = myReplaySpeed
        End SyncLock

        Return lReplaySpeed
    End Function

    Public Property ReplaySpeed() As Integer Implements Communication.ITandSMessageRecevier.ReplaySpeed
        Get
            Return myReplaySpeed
        End Get
        Set(value As Integer)
            SyncLock myLockObject
                myReplaySpeed = value
            End SyncLock
        End Set
    End Property

    Public Sub SetInitializationFlag()
        SyncLock myLockObject
            myInitializationRequiredFlag = True
        End SyncLock
    End Sub

    Public Function GetInitializationFlag() As Boolean Implements Communication.ITandSMessageRecevier.GetInitializationFlag
        Dim lReturnFlag As Boolean
        SyncLock myLockObject
            lReturnFlag = myInitializationRequiredFlag
            ' The reset happens under the same lock as the read, so one SetInitializationFlag call
            ' is reported to exactly one caller.
            myInitializationRequiredFlag = False
        End SyncLock

        Return lReturnFlag
    End Function

    Public Function GetLatestString() As String Implements Communication.IHTMLScrapeStringRecevier.GetLatestString
        Dim lReturn As String
        SyncLock myLockObject
            lReturn = myLatestHTMLString
            myLatestHTMLString = ""
        End SyncLock
        Return lReturn
    End Function

    Public Sub ReceiveString(aString As String) Implements Communication.IHTMLScrapeStringRecevier.ReceiveString
        SyncLock myLockObject
            ' Each call overwrites the last value, so an unread earlier string is lost.
            myLatestHTMLString = aString
        End SyncLock

    End Sub
End Class
