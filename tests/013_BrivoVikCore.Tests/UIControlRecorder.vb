Imports System.Collections.Concurrent
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces

''' <summary>
''' A display as the program registers one with DataDistribution: it runs outside the UI thread
''' and keeps every message it receives.
''' </summary>
Public Class UIControlRecorder
    Implements IUIUpdateControl

    ''' <summary>
    ''' A ConcurrentQueue, because messages arrive on a thread other than the UI thread while a test
    ''' may read the queue at the same time.
    ''' </summary>
    Public ReadOnly Received As New ConcurrentQueue(Of IUIUpdateMessage)

    Public ReadOnly Property ControlID As Guid = Guid.NewGuid() Implements IUIUpdateControl.ControlID

    ''' <summary>
    ''' This returns a constant False, just like UseBulkInitialization and RequiresPaint below.
    ''' </summary>
    Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A plain auto-property with no logic, left for the caller to set and read.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean Implements IUIUpdateControl.ReinitializationFlag

    ''' <summary>
    ''' The only member with an effect: every message is queued in arrival order and nothing is
    ''' filtered.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        Received.Enqueue(anUpdateMessage)
    End Sub

    ''' <summary>
    ''' The recorder offers nothing back: broadcast, initialization and database members all return
    ''' empty, non-null collections, so callers iterating them find nothing.
    ''' </summary>
    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return New List(Of IUIUpdateMessage)
    End Function

    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages
        Return New List(Of IUIUpdateMessage)
    End Function

    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        Return New DatabaseRequest() {}
    End Function

    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return New List(Of IUIDbMessage)
    End Function

    ''' <summary>
    ''' Left empty, as RequiresPaint is False.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
    End Sub
End Class
