''' <remarks>It's the reponsibility of ISelectStatement recipients (SQLEngine, ProCould upload engine, etc) to do something with the message or else poison the
''' message - they can't just take the message and do nothing with it (because they MIGHT need something - it doesn't make sense to then fetch the message later.</remarks>
Public Class SelectResultInbox

    ''' <summary>
    ''' Routes select results from the shared queue to the recipient registered under each
    ''' message's ClientID.
    ''' </summary>
    Private myDbSharedMem As DatabaseSharedMem
    Private myInboxList As New List(Of DB_SelectStatementResultMessage)

    Private myListOfRecipients As New Dictionary(Of Guid, ISelectStatementReceiver)
    Private myLockObject As New Object()


    Public Sub New(aDbSharedMem As DatabaseSharedMem)

        myDbSharedMem = aDbSharedMem
    End Sub

    Public Sub FetchAndTryPushMessages()
        FetchAndTryPushMessages(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Matches the BackgroundWorker DoWork signature. With no sender, no progress is reported.
    ''' Nothing happens if the shared memory is Nothing or the queue returns no messages.
    ''' </summary>
    Public Sub FetchAndTryPushMessages(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Dim myBGWorker As System.ComponentModel.BackgroundWorker

        If myDbSharedMem IsNot Nothing Then
            If sender IsNot Nothing Then
                myBGWorker = sender
            Else
                myBGWorker = Nothing
            End If

            Dim NewMessagesList = myDbSharedMem.GetSelectResultMessagesFromQueue()
            If NewMessagesList IsNot Nothing AndAlso NewMessagesList.Count > 0 Then
                myInboxList.AddRange(NewMessagesList)
                'We're going to iterate over the list in reverse order
                'This means it's easier to remove / poison messages because there's no need to adjust the index
                myInboxList.Reverse()

                Dim totalToProcess As Integer = myInboxList.Count
                For i = myInboxList.Count - 1 To 0 Step -1
                    If myBGWorker IsNot Nothing AndAlso myBGWorker.WorkerReportsProgress And i Mod 5 = 0 Then
                        ' Progress is reported at every fifth index and scaled into 75-100.
                        ' For example, with 20 messages, i=15 gives 5/20*25+75 = 81.25, stored
                        ' as 81, and i=0 gives 100.
                        Dim UIIncrement As Integer = ((totalToProcess - i) / totalToProcess) * 100 / 4 + 75
                        myBGWorker.ReportProgress(UIIncrement)
                    End If

                    Dim DataWasSentToProcessor As Boolean = False
                    Dim myWorker As ISelectStatementReceiver = Nothing

                    ' The lock covers only the lookup, so it is not held while ReceiveData
                    ' runs.
                    SyncLock myLockObject
                        If myListOfRecipients.ContainsKey(myInboxList(i).ClientID) Then
                            myWorker = myListOfRecipients(myInboxList(i).ClientID)
                        End If
                    End SyncLock

                    If myWorker IsNot Nothing Then
                        DataWasSentToProcessor = myWorker.ReceiveData(myInboxList(i))
                        ' Zero or one outstanding transaction ID marks this as the recipient's
                        ' last result, so the recipient is deregistered. Otherwise only this
                        ' message's TransactionID is dropped.
                        If myWorker.TransactionIDList.Count <= 1 Then
                            myWorker.TransactionIDList.Clear()
                            myWorker.HandleRecipientDeregistration()

                            SyncLock myLockObject
                                myListOfRecipients.Remove(myWorker.ClientID)     'This frees us to re-accept select statements for that recipient later on
                            End SyncLock
                        Else
                            myWorker.TransactionIDList.Remove(myInboxList(i).TransactionID)
                        End If


                        myInboxList.RemoveAt(i)
                    ElseIf DataWasSentToProcessor = False Then
                        myInboxList.RemoveAt(i)             'The data isn't important enough to preserve past other select statements, so no poisoning
                    End If
                Next
            End If
        End If
    End Sub

    Public Sub RegisterSelectStatement(ByVal aRecipient As ISelectStatementReceiver)
        'Ensures that a recipient is registered for messages even before a select statement is submitted
        'Useful for e.g. anything reading data for display animation, which persists across sessions and just needs to swap out the data source
        SyncLock myLockObject
            ' A later recipient with an already registered ClientID is ignored until the first
            ' one is removed.
            If myListOfRecipients.ContainsKey(aRecipient.ClientID) = False Then
                myListOfRecipients.Add(aRecipient.ClientID, aRecipient)
            End If
        End SyncLock
    End Sub

    Public Sub SubmitSelectStatement(ByVal aRecipient As ISelectStatementReceiver, ByVal aSelectStatement As DB_SubmitSelectMessage)
        ' Registering before queuing means a quickly arriving result is not discarded for
        ' lacking a recipient.
        RegisterSelectStatement(aRecipient)

        myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(aSelectStatement)
    End Sub

    Public Sub CancelSelectSubmissionMessage(ByVal aTransactionID As Guid)
        myDbSharedMem.AddCancelSelectSubmissionMessageToQueue(New DB_CancelSelectSubmission(aTransactionID))
    End Sub
End Class
