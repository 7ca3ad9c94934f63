Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages

''' <summary>
''' Takes the messages a communication interface hands on, as the program's timing data queue does.
''' </summary>
Public Class CollectingReceiver
    Implements ITandSMessageRecevier

    ''' <summary>
    ''' Every message received, in arrival order. Messages are never removed. Each access locks the
    ''' list, because the interface adds from its own thread while the test reads.
    ''' </summary>
    Private ReadOnly myMessages As New List(Of BaseTimingMessage)

    Public Property ReplaySpeed As Integer Implements ITandSMessageRecevier.ReplaySpeed

    Public Sub AddMessagesToQueue(aListOfMessages As List(Of BaseTimingMessage)) Implements ITandSMessageRecevier.AddMessagesToQueue
        SyncLock myMessages
            myMessages.AddRange(aListOfMessages)
        End SyncLock
    End Sub

    Public Sub AddSingleMessageToQueue(aMessage As BaseTimingMessage) Implements ITandSMessageRecevier.AddSingleMessageToQueue
        SyncLock myMessages
            myMessages.Add(aMessage)
        End SyncLock
    End Sub

    Public Function GetInitializationFlag() As Boolean Implements ITandSMessageRecevier.GetInitializationFlag
        ' Always reports False, whatever has been queued.
        Return False
    End Function

    Public Function GetMessagesFromQueue() As List(Of BaseTimingMessage) Implements ITandSMessageRecevier.GetMessagesFromQueue
        SyncLock myMessages
            ' Hands out a copy taken under the lock, so a caller can enumerate it while further
            ' messages arrive.
            Return myMessages.ToList()
        End SyncLock
    End Function

    Public Function GetReplaySpeed() As Integer Implements ITandSMessageRecevier.GetReplaySpeed
        Return ReplaySpeed
    End Function

    ''' <summary>
    ''' Waits up to ten seconds for the messages to satisfy aCondition.
    ''' </summary>
    Public Function WaitFor(aCondition As Func(Of List(Of BaseTimingMessage), Boolean)) As Boolean
        ' Polls every 100 ms until ten seconds have passed, then checks once more so a condition
        ' met at the very end still counts. Otherwise it returns False.
        Dim deadline = Date.UtcNow.AddSeconds(10)
        While Date.UtcNow < deadline
            If aCondition(GetMessagesFromQueue()) Then Return True
            Threading.Thread.Sleep(100)
        End While
        Return aCondition(GetMessagesFromQueue())
    End Function
End Class
