' Runs queued database work in batches and sends select results back to a shared message store.
' The work is inserts, updates and select statements read from that store, run on connections and
' transactions that a derived class supplies. Derived classes write the per-message SQL. This base
' class reads the queues, wraps each group of writes in one transaction, applies select
' cancellations and logs failures. A one-shot System.Threading.Timer drives the background loop:
' HandleTimerTick reads the queues under myLockObject, runs inserts, then updates, then selects,
' and re-arms itself for 2 s later. Two BackgroundWorker DoWork handlers do the same work with
' progress reports, ClearDBSharedMem flushes pending writes, and ExitDatabase stops the loop
' before closing the connection.
Imports System.Data.Common
Imports System.Threading
Imports BrivoVik.Core.Definitions
Imports BrivoVik.DAL
Imports Microsoft.Data.Sqlite

Public MustInherit Class BaseDatabaseInterface

    ''' <summary>
    ''' Every batch method reads each queue once and works on the returned list. A Nothing list is
    ''' treated as "nothing to do".
    ''' </summary>
    Protected mySharedMem As DatabaseSharedMem
    ''' <summary>
    ''' Shared, so there is one value for all instances: each constructor overwrites it, and the
    ''' Shared GetDBContext reads it without any instance.
    ''' </summary>
    Protected Shared myConnectionString As String

    ''' <summary>
    ''' Holds TransactionIDs of cancelled selects that have not yet matched a statement. Entries
    ''' persist between batches, so a cancel that arrives before its select still suppresses that
    ''' select later.
    ''' </summary>
    Protected myListOfCancelledTransactionIDs As New List(Of Guid)

    ''' <summary>
    ''' A period of -1 (Timeout.Infinite) makes this timer one-shot. It fires once, 2000 ms after
    ''' the instance is created, and runs again only when HandleTimerTick or StartTimer calls
    ''' Change.
    ''' </summary>
    Private myThreadTimer As New Timer(AddressOf HandleTimerTick, Nothing, 2000, -1)


    ''' <summary>
    ''' Keeps a timer tick and ExitDatabase from running together. It is Protected so derived
    ''' classes can take the same lock.
    ''' </summary>
    Protected myLockObject As New Object
    ''' <summary>
    ''' Set before ExitDatabase takes the lock, so a tick already in progress sees it between phases
    ''' and between selects and finishes early. While it is True the timer is never re-armed.
    ''' </summary>
    Private myIsExiting As Boolean = False
    ''' <summary>
    ''' When True, the next tick returns at once without re-arming, which halts the background loop
    ''' until StartTimer.
    ''' </summary>
    Private myDoNotStopTimer As Boolean = False

    ReadOnly Property ConnectionString As String
        Get
            Return myConnectionString
        End Get
    End Property

    Sub New(aSharedMem As DatabaseSharedMem, aConnectionString As String)


        mySharedMem = aSharedMem
        myConnectionString = aConnectionString

        ' The property initializer runs first and sets NotConnected. This line then sets
        ' Connected, although no connection is opened here.
        DatabaseStatus = Globals.DatabaseConnectionStatus.Connected

    End Sub


    ''' <summary>
    ''' Hooks for derived classes. Each batch calls GetConnection, then BeginTransaction, passes
    ''' that transaction to every per-message call and commits in a Finally. ForceInsert is used
    ''' only by the bulk path; ProcessSingleInsertMessage is used by the timer and ClearDBSharedMem.
    ''' </summary>
    Protected MustOverride Function ProcessSingleSelectStatement(aMessage As DB_SubmitSQLStatement) As DB_SelectStatementResultMessage
    Protected MustOverride Sub ProcessSingleInsertMessage(aMessage As DB_AbstractInsertionMessage, txn As DbTransaction)
    Protected MustOverride Sub ForceInsert(aMessage As DB_AbstractInsertionMessage, txn As DbTransaction)
    Protected MustOverride Sub ProcessSingleUpdateMessage(aMessage As DB_AbstractUpdateMessage, txn As DbTransaction)
    Protected MustOverride Function GetConnection(aConnectionString As String) As DbConnection
    Protected MustOverride Function BeginTransaction(aConnection As DbConnection) As DbTransaction
    Protected MustOverride Sub CommitTransaction(txn As DbTransaction)
    Protected MustOverride Sub CloseDatabaseConnection()

    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))

    ''' <summary>
    ''' DoWork handler that runs only the queued select statements. When sender is Nothing no
    ''' progress is reported. Progress is sent every 5th statement and maps the index into the 50–75
    ''' band: with 20 statements, index 10 gives 10/20*100/4+50 = 62.5.
    ''' </summary>
    Sub ProcessAllSelectStatements(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs)

        Dim backgroundWorker As System.ComponentModel.BackgroundWorker = Nothing
        If Not IsNothing(sender) Then
            backgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        End If
        Dim myStatementCount = 0
        Dim SelectStatements = mySharedMem.GetSQLStatementSubmissionMessagesFromQueue()

        If Not SelectStatements Is Nothing Then
            Dim myStatementListSize = SelectStatements.Count

            For Each StatementMessage In SelectStatements
                If Not backgroundWorker Is Nothing AndAlso
                            backgroundWorker.WorkerReportsProgress() And myStatementCount Mod 5 = 0 Then
                    Dim ratio1 As Double = 1.0 * myStatementCount
                    Dim ratio As Double = ratio1 / myStatementListSize * 100 / 4 + 50
                    backgroundWorker.ReportProgress(ratio)
                End If

                myStatementCount += 1

                'Check if there are select statements that need to be cancelled
                Dim selectsToCancel = mySharedMem.GetCancelSelectSubmissionMessagesFromQueue
                ' Cancels are read again before every statement, so a cancel sent during a long
                ' batch still applies to the statements not yet reached.
                If Not selectsToCancel Is Nothing Then
                    For Each selectToCancel In selectsToCancel
                        myListOfCancelledTransactionIDs.Add(selectToCancel.TransactionID)
                    Next
                End If

                ' A match uses up one cancel entry, because Remove takes only the first
                ' occurrence, and skips the statement. IDs that match nothing stay listed for
                ' later batches.
                If myListOfCancelledTransactionIDs.Contains(StatementMessage.TransactionID) Then
                    If myListOfCancelledTransactionIDs.Remove(StatementMessage.TransactionID) Then
                        'Yay just removed
                    End If
                Else
                    ' Only DB_SubmitSelectMessage is executed. Other statement types are dropped
                    ' and produce no result message.
                    If TypeOf StatementMessage Is DB_SubmitSelectMessage Then
                        Dim resultMessage = ProcessSingleSelectStatement(StatementMessage)
                        mySharedMem.AddSelectResultMessageToQueue(resultMessage)
                    End If
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Bulk insert path: one connection, one transaction, and ForceInsert for every message. A
    ''' failing message is logged at Debug and skipped while the rest continue in the same
    ''' transaction. The Finally commits whatever succeeded, even if the loop itself throws. count
    ''' is the total across all queued work, so these inserts fill only their share of the 50–75
    ''' band.
    ''' </summary>
    Protected Overridable Sub ProcessListOfInsertStatements(aList As List(Of DB_AbstractInsertionMessage), aWorker As System.ComponentModel.BackgroundWorker, count As Integer)
        Using connection As DbConnection = GetConnection(myConnectionString)
            Using transaction As DbTransaction = AttemptToBeginTransaction(connection)

                'Now go through the queue of insert statements
                Try
                    For i = 0 To aList.Count - 1


                        Try
                            Dim message = aList(i)
                            ForceInsert(message, transaction)

                            If Not aWorker Is Nothing AndAlso
                                aWorker.WorkerReportsProgress() And i Mod 10000 = 0 Then
                                Dim ratio1 As Double = 1.0 * i
                                Dim ratio As Double = ratio1 / count * 100 / 4 + 50
                                aWorker.ReportProgress(ratio)
                            End If
                        Catch ex As Exception
                            logger.Debug(ex, "{BA0F89D6-285E-4DAA-A457-501E83469614}", "Error processing INSERT statements")

                        End Try

                    Next

                Finally
                    If Not transaction Is Nothing Then
                        CommitTransaction(transaction)
                    End If
                End Try
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' DoWork handler that runs inserts, then updates, then selects, timing each phase. numInserts
    ''' ends up as the total of all three lists and is the denominator for all progress. Example:
    ''' 100 inserts, 50 updates and 50 selects give 200. The first update reports (0+100)/200*25+50
    ''' = 62.5, and the first select reports 150/200*25+50 = 68.75.
    ''' </summary>
    Sub ProcessAllDataBaseTimingMessages(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs)

        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

        Dim allInserts = mySharedMem.GetInsertMessagesFromQueue()
        Dim allUpdates = mySharedMem.GetUpdateMessagesFromQueue()
        Dim allSelects = mySharedMem.GetSQLStatementSubmissionMessagesFromQueue()

        Dim numInserts As Integer = 0
        Dim numPreviousInserts As Integer = 0
        Dim numPreviousUpdates As Integer = 0
        Dim numPreviousSelects As Integer = 0
        If Not allInserts Is Nothing Then
            logger.Trace("Number Of insert statements: " & allInserts.Count)
            numInserts += allInserts.Count
            numPreviousInserts = allInserts.Count
        End If
        If Not allUpdates Is Nothing Then
            logger.Trace("Number Of update statements: " & allUpdates.Count)
            numInserts += allUpdates.Count
            numPreviousUpdates = allUpdates.Count
        End If
        If Not allSelects Is Nothing Then
            logger.Trace("Number Of select statements: " & allSelects.Count)
            numInserts += allSelects.Count
            numPreviousSelects = allSelects.Count
        End If

        Dim startTime As Date = Date.Now

        Dim settleListIDHash As New HashSet(Of String)

        'SOMETIMES LAPTIMES ARRIVE OUT OF SEQUENCE!!!
        'this is a fix to prevent multiple inserts of the same message
        'It removes any subsequent inserts

        If Not allInserts Is Nothing Then
        ' Walks the list backwards so RemoveAt does not shift the indexes still to be visited. The
        ' last queued copy of each MessageID survives: IDs [A,B,A] become [B,A].
        For i = allInserts.Count - 1 To 0 Step -1

            ' Only messages derived from DB_AbstractInsertUpdateCheckMessage carry a MessageID.
            ' Other insert types are never removed here.
            If GetType(DB_AbstractInsertUpdateCheckMessage).IsAssignableFrom(allInserts(i).GetType()) Then

                Dim myMessageID As String = DirectCast(allInserts(i), DB_AbstractInsertUpdateCheckMessage).MessageID
                If settleListIDHash.Contains(myMessageID) Then
                    allInserts.RemoveAt(i)
                Else
                    settleListIDHash.Add(myMessageID)
                End If

            End If

        Next
        End If

        If Not allInserts Is Nothing Then
            ' numInserts is passed here so the insert progress shares one scale with the update
            ' and select phases.
            ProcessListOfInsertStatements(allInserts, worker, numInserts)

        End If


        Dim timeAfterInserts As Date = Date.Now
        If Not allInserts Is Nothing Then
            logger.Trace("Number Of insert statements: " & allInserts.Count)
            logger.Trace("time for inserts is: " & (timeAfterInserts - startTime).TotalSeconds)
            logger.Trace("avg time for inserts is: " & ((timeAfterInserts - startTime).TotalSeconds / allInserts.Count))
        End If

        startTime = Date.Now
        If Not allUpdates Is Nothing Then


            ' Updates get their own connection and transaction, separate from the inserts.
            ' Per-message failures are logged at Error here, where the other paths use Debug.
            Using connection As DbConnection = GetConnection(myConnectionString)
                Using transaction As DbTransaction = AttemptToBeginTransaction(connection)
                    Try


                        For i = 0 To allUpdates.Count - 1

                            If Not worker Is Nothing AndAlso
                                worker.WorkerReportsProgress() And i Mod 100 = 0 Then
                                ' Offsetting by the insert count makes update progress continue
                                ' from where the inserts stopped.
                                Dim ratio1 As Double = 1.0 * i + numPreviousInserts
                                Dim ratio As Double = ratio1 / numInserts * 100 / 4 + 50
                                worker.ReportProgress(ratio)
                            End If

                            Try
                                Dim message = allUpdates(i)
                                ProcessSingleUpdateMessage(message, transaction)
                            Catch ex As Exception
                                logger.Error(ex, "{D2410224-D1F6-44F2-A6B5-AA47099AC4ED}", "Error processing UPDATE statements")
                            End Try

                        Next

                    Finally
                        If Not transaction Is Nothing Then
                            CommitTransaction(transaction)
                        End If
                    End Try
                End Using
            End Using

        End If
        timeAfterInserts = Date.Now
        If Not allUpdates Is Nothing Then
            logger.Trace("Number Of update statements: " & allUpdates.Count)
            logger.Trace("time for updates is: " & (timeAfterInserts - startTime).TotalSeconds)
            logger.Trace("avg time for updates is: " & ((timeAfterInserts - startTime).TotalSeconds / allUpdates.Count))
        End If

        ' Cancels are read once for the whole select phase, unlike the per-statement check in
        ' ProcessAllSelectStatements.
        Dim allCancels = mySharedMem.GetCancelSelectSubmissionMessagesFromQueue()
        startTime = Date.Now
        If Not allSelects Is Nothing Then

            'Now remove any cancelled select statements
            If Not allCancels Is Nothing AndAlso Not allCancels Is Nothing Then
                ' Clearing drops IDs left from earlier batches. Every select in this batch with a
                ' listed ID is then removed, not just one per cancel.
                myListOfCancelledTransactionIDs.Clear()
                For Each cancel In allCancels
                    myListOfCancelledTransactionIDs.Add(cancel.TransactionID)
                Next

                ' Iterates backwards so that removals do not disturb the indexes still to be
                ' visited.
                For i = allSelects.Count - 1 To 0 Step -1
                    If myListOfCancelledTransactionIDs.Contains(allSelects(i).TransactionID) Then
                        allSelects.RemoveAt(i)
                    End If
                Next

            End If

            For i = 0 To allSelects.Count - 1

                If Not worker Is Nothing AndAlso
                    worker.WorkerReportsProgress() And i Mod 100 = 0 Then
                    ' Offsets by both earlier phases, so select progress runs up toward 75.
                    Dim ratio1 As Double = 1.0 * i + numPreviousInserts + numPreviousUpdates
                    Dim ratio As Double = ratio1 / numInserts * 100 / 4 + 50
                    worker.ReportProgress(ratio)
                End If

                Dim StatementMessage = allSelects(i)

                If TypeOf StatementMessage Is DB_SubmitSelectMessage Then
                    Dim resultMessage = ProcessSingleSelectStatement(StatementMessage)
                    mySharedMem.AddSelectResultMessageToQueue(resultMessage)

                End If

            Next

        End If

        Dim timeAfterSelects As Date = Date.Now
        ' Logged even when allSelects is Nothing, in which case it only measures the empty phase.
        logger.Trace("time for selects is: " & (timeAfterSelects - startTime).TotalSeconds)
        If Not allSelects Is Nothing Then
            logger.Trace("avg time for selects is: " & ((timeAfterSelects - startTime).TotalSeconds / allSelects.Count))
        End If

    End Sub

#Region "Database status"

    Public Property DatabaseStatus As Globals.DatabaseConnectionStatus = Globals.DatabaseConnectionStatus.NotConnected
    Public Property DatabaseStatusString As String = "No Problems"

#End Region

    ''' <summary>
    ''' Only sets the flag. A tick already running finishes its work; neither it nor the next tick
    ''' re-arms the timer.
    ''' </summary>
    Public Sub StopTimer()
        myDoNotStopTimer = True
    End Sub
    Public Sub StartTimer()
        myDoNotStopTimer = False
        ' Re-arms the one-shot timer. If the timer is already pending, Change just resets its due
        ' time, so only one chain of ticks exists.
        myThreadTimer.Change(2000, -1)
    End Sub

    ''' <summary>
    ''' Setting the flag before taking the lock makes a running tick wind down. The lock then waits
    ''' for that tick to release before closing. Because myIsExiting is never reset, the timer is
    ''' not re-armed afterwards.
    ''' </summary>
    Public Sub ExitDatabase()
        myIsExiting = True
        SyncLock myLockObject
            CloseDatabaseConnection()
            DatabaseStatus = Globals.DatabaseConnectionStatus.NotConnected
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads all five queues and writes only the pending inserts and updates. Selects, cancels and
    ''' select results are read and then discarded. One connection serves both write transactions in
    ''' sequence. The method does not take myLockObject.
    ''' </summary>
    Public Sub ClearDBSharedMem()
        'Clear the sharedmem
        Dim allInserts = mySharedMem.GetInsertMessagesFromQueue()
        Dim allUpdates = mySharedMem.GetUpdateMessagesFromQueue()
        Dim allSelects = mySharedMem.GetSQLStatementSubmissionMessagesFromQueue()
        Dim allCancels = mySharedMem.GetCancelSelectSubmissionMessagesFromQueue()
        Dim allSelectResults = mySharedMem.GetSelectResultMessagesFromQueue()

        'Need to send all remaining inserts & updates or need to write out the current lists of messages to a file
        Using connection As DbConnection = GetConnection(myConnectionString)

            If Not allInserts Is Nothing Then
                Using Transaction As DbTransaction = AttemptToBeginTransaction(connection)
                    Try
                        For Each InsertMessage As DB_AbstractInsertionMessage In allInserts
                            Try
                                ' Uses ProcessSingleInsertMessage, not ForceInsert. A failure is
                                ' logged and the loop moves on to the next insert in the same
                                ' transaction.
                                ProcessSingleInsertMessage(InsertMessage, Transaction)
                            Catch ex As Exception
                                logger.Debug(ex, "{925BADFE-DD8A-43E0-9195-4C9FE82F99E1}", "Error processing INSERT statement")
                            End Try

                        Next
                    Finally
                        If Not Transaction Is Nothing Then
                            CommitTransaction(Transaction)
                        End If
                    End Try
                End Using
            End If

            If Not allUpdates Is Nothing Then
                Using Transaction As DbTransaction = AttemptToBeginTransaction(connection)
                    Try
                        For Each UpdateMessage As DB_AbstractUpdateMessage In allUpdates
                            Try
                                ProcessSingleUpdateMessage(UpdateMessage, Transaction)
                            Catch ex As Exception
                                logger.Debug(ex, "{EC4216DC-192F-446C-90F9-AB5AF47FB7A2}", "Error processing UPDATE statement")
                            End Try

                        Next
                    Finally
                        If Not Transaction Is Nothing Then
                            CommitTransaction(Transaction)
                        End If
                    End Try
                End Using
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Single place where every batch opens its transaction, so all paths go through the derived
    ''' BeginTransaction.
    ''' </summary>
    Private Function AttemptToBeginTransaction(connection As DbConnection) As DbTransaction
        Return BeginTransaction(connection)
    End Function

    ''' <summary>
    ''' Body of the timer loop. The early return when myDoNotStopTimer is set also skips the re-arm
    ''' at the end, which is how StopTimer halts the loop.
    ''' </summary>
    Private Sub HandleTimerTick(state As Object)

        If myDoNotStopTimer Then
            Exit Sub
        End If

        Dim currentStep = "HandleTimerTick"
        Try

            'Lock the db until we are done
            currentStep = "SyncLock"
            ' The queues are read inside the lock. If exiting is already flagged, the messages
            ' just read are not processed.
            SyncLock myLockObject

                currentStep = "GetInsertMessagesFromQueue"
                Dim allInserts = mySharedMem.GetInsertMessagesFromQueue()

                currentStep = "GetUpdateMessagesFromQueue"
                Dim allUpdates = mySharedMem.GetUpdateMessagesFromQueue()

                currentStep = "GetSQLStatementSubmissionMessagesFromQueue"
                Dim allSelects = mySharedMem.GetSQLStatementSubmissionMessagesFromQueue()

                If Not myIsExiting Then
                    currentStep = "Inserts"
                    'NEED TO BEGIN OUR transaction here - use using block to ensure that the transaction is correctly closed.
                    If Not allInserts Is Nothing AndAlso allInserts.Count > 0 Then

                        ' A fresh connection is opened per phase and disposed by Using after the
                        ' commit in the Finally.
                        Using connection As DbConnection = GetConnection(myConnectionString)
                            Using Transaction As DbTransaction = AttemptToBeginTransaction(connection)
                                Try

                                    For Each InsertMessage As DB_AbstractInsertionMessage In allInserts
                                        Try
                                            ProcessSingleInsertMessage(InsertMessage, Transaction)
                                        Catch ex As Exception
                                            logger.Debug(ex, "{9777790F-0B90-485C-B788-B43BC9E165A9}", "Error processing INSERT statement")
                                        End Try

                                    Next
                                Finally
                                    If Not Transaction Is Nothing Then
                                        currentStep = "Commit Inserts"
                                        CommitTransaction(Transaction)
                                    End If
                                End Try
                            End Using
                        End Using
                    End If
                End If


                If Not myIsExiting Then

                    currentStep = "Updates"
                    'NEED TO BEGIN OUR transaction here - use using block to ensure that the transaction is correctly closed.
                    If Not allUpdates Is Nothing AndAlso allUpdates.Count > 0 Then
                        Using connection As DbConnection = GetConnection(myConnectionString)
                            Using Transaction As DbTransaction = AttemptToBeginTransaction(connection)
                                Try

                                    For Each UpdateMessage As DB_AbstractUpdateMessage In allUpdates
                                        Try
                                            ProcessSingleUpdateMessage(UpdateMessage, Transaction)
                                        Catch ex As Exception
                                            logger.Debug(ex, "{EC4216DC-192F-446C-90F9-AB5AF47FB7A2}", "Error processing UPDATE statement")
                                        End Try

                                    Next
                                Finally
                                    If Not Transaction Is Nothing Then
                                        currentStep = "Commit Updates"
                                        CommitTransaction(Transaction)
                                    End If
                                End Try
                            End Using
                        End Using
                    End If
                End If


                If Not myIsExiting Then
                    currentStep = "Selects"
                    If Not allSelects Is Nothing AndAlso allSelects.Count > 0 Then
                        For Each StatementMessage In allSelects
                            Try
                                ' Checked per statement, so an ExitDatabase call during a long
                                ' select batch stops the loop after the current select.
                                If myIsExiting Then
                                    Exit For
                                End If
                                'Check if there are select statements that need to be cancelled
                                Dim selectsToCancel = mySharedMem.GetCancelSelectSubmissionMessagesFromQueue
                                If Not selectsToCancel Is Nothing Then
                                    For Each selectToCancel In selectsToCancel
                                        myListOfCancelledTransactionIDs.Add(selectToCancel.TransactionID)
                                    Next
                                End If

                                ' Same consume-one-cancel rule as in ProcessAllSelectStatements,
                                ' using the same persistent list.
                                If myListOfCancelledTransactionIDs.Contains(StatementMessage.TransactionID) Then
                                    If myListOfCancelledTransactionIDs.Remove(StatementMessage.TransactionID) Then
                                        'Yay just removed
                                    End If
                                Else
                                    If TypeOf StatementMessage Is DB_SubmitSelectMessage Then
                                        Dim dtStart = Date.Now
                                        Dim resultMessage = ProcessSingleSelectStatement(StatementMessage)
                                        mySharedMem.AddSelectResultMessageToQueue(resultMessage)
                                        Dim dtEnd = Date.Now
                                        ' Logs each select's duration with its WhereCondition, to
                                        ' trace slow queries.
                                        logger.TraceExt("{4E0F35D4-02F3-461B-BA2A-F927E3BC9CEA}", $"{(dtEnd - dtStart).TotalSeconds} for select {DirectCast(StatementMessage, DB_SubmitSelectMessage).WhereCondition}")
                                    End If
                                End If

                            Catch ex As Exception
                                logger.Debug(ex, "{92770482-4E01-4369-8DB6-20C085C7C930}", "Error processing SELECT statement")

                            End Try
                        Next
                    End If
                End If

                currentStep = "End SyncLock"
            End SyncLock

        Catch ex As Exception
            ' currentStep names the phase that threw. Only exceptions outside the per-message
            ' catches reach here, such as opening a connection or committing.
            logger.Debug(ex, "{9A2ED3A8-933F-4490-9B58-FB930A4E5A2D}", "Error in database thread. CurrentStep = " & currentStep)
        End Try

        ' The timer is re-armed only after the work is done, so the next tick starts 2 s after
        ' this one ends and ticks never overlap.
        If Not myIsExiting And Not myDoNotStopTimer Then
            myThreadTimer.Change(2000, -1)
        End If

    End Sub

    ''' <summary>
    ''' Depends on myConnectionString having been set by a constructor. Local mode needs "ixberen2" in
    ''' the string, otherwise NotImplementedException; Remote and any other mode return Nothing.
    ''' </summary>
    Public Shared Function GetDBContext(aContextType As BrivoVikCoreGlobals.eSoftwareMode) As IBrivoVikContext
        Select Case aContextType
            Case BrivoVikCoreGlobals.eSoftwareMode.Local

                ' Relies on the Shared connection string set by the most recent constructor;
                ' calling this before any instance exists leaves myConnectionString as Nothing.
                If myConnectionString.Contains("ixberen2") Then

                    Dim dbConnection As SqliteConnection = New SqliteConnection(myConnectionString)

                    Return New BrivoVikContext_Local(myConnectionString)
                Else
                    Throw New NotImplementedException
                End If

            Case BrivoVikCoreGlobals.eSoftwareMode.Remote

        End Select

        Return Nothing


    End Function


End Class
