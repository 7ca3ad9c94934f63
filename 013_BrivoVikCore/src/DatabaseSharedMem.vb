' Queues database messages between threads. There are five FIFO queues: inserts, submitted SQL
' statements, select results, select cancellations and updates. Producers call the Add methods. A
' consumer calls the matching Get method, which returns everything queued so far and empties that
' queue in one step. One lock guards all five queues, so no caller ever sees a queue while another
' thread is changing it.
Imports BrivoVik.Core.Messages


'Fully Synchronized DatabaseSharedMemory for communicating Database actions between different threads
Public Class DatabaseSharedMem
    ''' <summary>
    ''' One shared lock covers all five queues, so an enqueue on one queue waits for a drain or
    ''' clear on any other.
    ''' </summary>
    Private myLockObject As New Object

    Private myQueueOfInserts As New Queue(Of DB_AbstractInsertionMessage)()
    Private myQueueOfSQLStatementSubmissions As New Queue(Of DB_SubmitSQLStatement)()
    Private myQueueOfSelectResults As New Queue(Of DB_SelectStatementResultMessage)()
    Private myQueueOfCancelSelectSubmissions As New Queue(Of DB_CancelSelectSubmission)()
    Private myQueueOfUpdates As New Queue(Of DB_AbstractUpdateMessage)()


    Public Sub AddInsertMessageToQueue(ByVal aNewMessage As DB_AbstractInsertionMessage)
        SyncLock myLockObject
            myQueueOfInserts.Enqueue(aNewMessage)
        End SyncLock
    End Sub

    Public Sub AddSQLStatementSubmissionMessageToQueue(ByVal aNewMessage As DB_SubmitSQLStatement)
        SyncLock myLockObject
            myQueueOfSQLStatementSubmissions.Enqueue(aNewMessage)
        End SyncLock
    End Sub

    Public Sub AddSelectResultMessageToQueue(ByVal aNewMessage As DB_SelectStatementResultMessage)
        SyncLock myLockObject
            myQueueOfSelectResults.Enqueue(aNewMessage)
        End SyncLock
    End Sub

    Public Sub AddCancelSelectSubmissionMessageToQueue(ByVal aNewMessage As DB_CancelSelectSubmission)
        SyncLock myLockObject
            myQueueOfCancelSelectSubmissions.Enqueue(aNewMessage)
        End SyncLock
    End Sub

    Public Sub AddUpdateMessageToQueue(ByVal aNewMessage As DB_AbstractUpdateMessage)
        SyncLock myLockObject
            myQueueOfUpdates.Enqueue(aNewMessage)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The whole batch is enqueued under one lock, so a concurrent GetInsertMessagesFromQueue
    ''' returns either all of it or none of it, in list order. A Nothing list makes For Each throw,
    ''' and SyncLock releases the lock as the exception leaves.
    ''' </summary>
    Public Sub AddListOfInsertMessagesToQueue(ByVal aListOfNewMessages As List(Of DB_AbstractInsertionMessage))
        SyncLock myLockObject
            For Each curMessage As DB_AbstractInsertionMessage In aListOfNewMessages
                myQueueOfInserts.Enqueue(curMessage)
            Next
        End SyncLock
    End Sub

    Public Function GetInsertMessagesFromQueue() As List(Of DB_AbstractInsertionMessage)
        Dim ret As List(Of DB_AbstractInsertionMessage)
        SyncLock myLockObject
            ' Copy and clear happen under the same lock. A message enqueued by another thread
            ' therefore lands either in this list or in the next drain, and is never dropped
            ' between the two steps.
            ret = myQueueOfInserts.ToList
            myQueueOfInserts.Clear()
        End SyncLock
        ' The returned list is a new list in FIFO order, and is empty rather than Nothing when the
        ' queue held nothing.
        Return (ret)
    End Function

    Public Sub ClearSQLStatementSubmissionMessageQueue()
        SyncLock myLockObject
            myQueueOfSQLStatementSubmissions.Clear()
            ' Pending cancellations are dropped along with the submissions they would cancel.
            myQueueOfCancelSelectSubmissions.Clear()
        End SyncLock
    End Sub

    Public Function GetSQLStatementSubmissionMessagesFromQueue() As List(Of DB_SubmitSQLStatement)
        Dim ret As List(Of DB_SubmitSQLStatement)
        SyncLock myLockObject
            ret = myQueueOfSQLStatementSubmissions.ToList
            myQueueOfSQLStatementSubmissions.Clear()
        End SyncLock
        Return (ret)
    End Function

    Public Function GetSelectResultMessagesFromQueue() As List(Of DB_SelectStatementResultMessage)
        Dim ret As List(Of DB_SelectStatementResultMessage)
        SyncLock myLockObject
            ret = myQueueOfSelectResults.ToList
            myQueueOfSelectResults.Clear()
        End SyncLock
        Return (ret)
    End Function

    Public Function GetCancelSelectSubmissionMessagesFromQueue() As List(Of DB_CancelSelectSubmission)
        Dim ret As List(Of DB_CancelSelectSubmission)
        SyncLock myLockObject
            ret = myQueueOfCancelSelectSubmissions.ToList
            myQueueOfCancelSelectSubmissions.Clear()
        End SyncLock
        Return (ret)
    End Function

    Public Function GetUpdateMessagesFromQueue() As List(Of DB_AbstractUpdateMessage)
        Dim ret As List(Of DB_AbstractUpdateMessage)
        SyncLock myLockObject
            ret = myQueueOfUpdates.ToList
            myQueueOfUpdates.Clear()
        End SyncLock
        Return (ret)
    End Function


    ''' <summary>
    ''' Clears every outgoing queue but leaves select results in place, so results already produced
    ''' can still be collected with GetSelectResultMessagesFromQueue.
    ''' </summary>
    Public Sub ClearSubmissions()
        SyncLock myLockObject
            myQueueOfInserts.Clear()
            myQueueOfSQLStatementSubmissions.Clear()
            myQueueOfCancelSelectSubmissions.Clear()
            myQueueOfUpdates.Clear()
        End SyncLock
    End Sub

End Class
