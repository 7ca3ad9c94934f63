''' <summary>
''' Bundles the inbox, shared memory and database interface that report queries use.
''' </summary>
Public Class ReportDatabaseClassContainer
    Public Property DBInbox As SelectResultInbox
    Public Property SharedMem As DatabaseSharedMem
    Public Property DBInterface As BaseDatabaseInterface

    Public Sub New(ByVal anInbox As SelectResultInbox, ByVal aSharedMem As DatabaseSharedMem, ByVal aDBInterface As BaseDatabaseInterface)
        DBInbox = anInbox
        SharedMem = aSharedMem
        DBInterface = aDBInterface
    End Sub

    ''' <summary>
    ''' The receiver is registered with the inbox and given its transaction ID before the message is
    ''' queued, so it is already known when the statement enters the queue.
    ''' </summary>
    Public Sub SubmitSelectStatement(ByVal aMessage As DB_SubmitSelectMessage, ByVal aReceiver As ISelectStatementReceiver)
        DBInbox.RegisterSelectStatement(aReceiver)
        aReceiver.TransactionIDList.Add(aMessage.TransactionID)
        SharedMem.AddSQLStatementSubmissionMessageToQueue(aMessage)
    End Sub

    ''' <summary>
    ''' Processes pending database timing messages first, then has the inbox fetch results and try
    ''' to push them to registered receivers.
    ''' </summary>
    Public Sub FlushDBResults()
        DBInterface.ProcessAllDataBaseTimingMessages(Nothing, Nothing)
        DBInbox.FetchAndTryPushMessages()
    End Sub
End Class
