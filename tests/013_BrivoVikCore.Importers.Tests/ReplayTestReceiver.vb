Imports System.Threading
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages

''' <summary>
''' Collects what a replay hands on, in the order it arrives, where the program's race model
''' would queue it.
''' </summary>
Friend Class ReplayTestReceiver
    Implements ITandSMessageRecevier

    ''' <summary>
    ''' Every member that touches Received locks on the list itself, so adds from the replay and
    ''' reads from the test do not run into each other.
    ''' </summary>
    Public ReadOnly Received As New List(Of BaseTimingMessage)
    ''' <summary>
    ''' Set by the ReplayFinished handler that ReplayTests.Replay attaches; the test waits on it.
    ''' </summary>
    Public ReadOnly Finished As New ManualResetEventSlim(False)

    ''' <summary>
    ''' GetReplaySpeed hands this value to the replay.
    ''' </summary>
    Public Property ReplaySpeed As Integer = 1000 Implements ITandSMessageRecevier.ReplaySpeed

    Public Sub AddMessagesToQueue(aListOfMessages As List(Of BaseTimingMessage)) Implements ITandSMessageRecevier.AddMessagesToQueue
        SyncLock Received
            Received.AddRange(aListOfMessages)
        End SyncLock
    End Sub

    Public Sub AddSingleMessageToQueue(aMessage As BaseTimingMessage) Implements ITandSMessageRecevier.AddSingleMessageToQueue
        SyncLock Received
            Received.Add(aMessage)
        End SyncLock
    End Sub

    Public Function GetInitializationFlag() As Boolean Implements ITandSMessageRecevier.GetInitializationFlag
        ' The receiver never asks for initialization messages.
        Return False
    End Function

    Public Function GetMessagesFromQueue() As List(Of BaseTimingMessage) Implements ITandSMessageRecevier.GetMessagesFromQueue
        SyncLock Received
            ' Returns a copy taken under the lock, so callers can enumerate it freely; nothing is
            ' removed from Received.
            Return Received.ToList()
        End SyncLock
    End Function

    Public Function GetReplaySpeed() As Integer Implements ITandSMessageRecevier.GetReplaySpeed
        Return ReplaySpeed
    End Function

    ''' <summary>
    ''' Session times of the received messages that carry one, in arrival order; other messages are
    ''' skipped.
    ''' </summary>
    Public Function SessionTimes() As List(Of Double)
        SyncLock Received
            Return Received.OfType(Of ISessionTimeMessage)().Select(Function(m) m.SessionTime).ToList()
        End SyncLock
    End Function
End Class
