Namespace Global.BrivoVik.Core

    ''' <summary>
    ''' Something that submits select statements to the session database and takes their results
    ''' back from the SelectResultInbox, keyed by its ClientID and the transactions still open.
    ''' Its results are DB_SelectStatementResultMessage.
    ''' </summary>
    Public Interface ISelectStatementReceiver
        ReadOnly Property ClientID As Guid
        ReadOnly Property TransactionIDList As List(Of Guid)
        Function ReceiveData(message As BrivoVik.Core.DB_SelectStatementResultMessage) As Boolean
        Sub HandleRecipientDeregistration()
    End Interface

End Namespace
