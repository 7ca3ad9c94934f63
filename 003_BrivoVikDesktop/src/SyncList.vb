Imports System.ComponentModel
Imports System.Threading

Public Class SyncList(Of T)
    Inherits BindingList(Of T)
    ''' <summary>
    ''' The object through which calls to events are being synchronized (marshalled to the thread of the control).
    ''' </summary>
    ''' <remarks>When this property is set to Nothing (default then the calls are done directly</remarks>
    Public Property SyncObject As ISynchronizeInvoke
    Private myFireEventAction As Action(Of ListChangedEventArgs)
    Public Sub New()
        Me.New(Nothing)
    End Sub
    Public Sub New(aSyncObject As ISynchronizeInvoke)
        MyBase.New()
        Me.SyncObject = aSyncObject
        ' The delegate is created once here so each list change does not allocate a new one.
        myFireEventAction = AddressOf FireEvent
    End Sub
    Protected Overrides Sub OnListChanged(args As ListChangedEventArgs)
        'Check if we need to sync the calls
        If Me.SyncObject Is Nothing Then
            FireEvent(args)
        Else
            ' Invoke blocks until the control's thread has raised the event, so handlers always
            ' see the list in its current state.
            Me.SyncObject.Invoke(myFireEventAction, {args})
        End If
    End Sub
    Private Sub FireEvent(args As ListChangedEventArgs)
        ' Calls the base class directly; calling the override here would dispatch again.
        MyBase.OnListChanged(args)
    End Sub
End Class
