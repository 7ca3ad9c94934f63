Imports BrivoVik.Core

''' <summary>
''' Takes select results back from the SelectResultInbox, the way the program's displays do, and
''' keeps the last one.
''' </summary>
Public Class LapReceiver
    Implements ISelectStatementReceiver

    ''' <summary>
    ''' Holds the transaction IDs that route results to this receiver. TransactionIDList hands out
    ''' this same list, so IDs that callers add to it are kept here.
    ''' </summary>
    Private ReadOnly myTransactionIDList As New List(Of Guid)
    ''' <summary>
    ''' ReceiveData sets this and nothing here resets it, so a test can wait once for the first
    ''' result. Later results only replace LastResult.
    ''' </summary>
    Public ReadOnly Received As New Threading.ManualResetEventSlim(False)
    Public Property LastResult As DB_SelectStatementResultMessage

    Public ReadOnly Property ClientID As Guid = Guid.NewGuid() Implements ISelectStatementReceiver.ClientID

    Public ReadOnly Property TransactionIDList As List(Of Guid) Implements ISelectStatementReceiver.TransactionIDList
        Get
            Return myTransactionIDList
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the newest message, signals the waiter and reports success for every message.
    ''' </summary>
    Public Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean Implements ISelectStatementReceiver.ReceiveData
        LastResult = message
        Received.Set()
        Return True
    End Function

    Public Sub HandleRecipientDeregistration() Implements ISelectStatementReceiver.HandleRecipientDeregistration
    End Sub
End Class
