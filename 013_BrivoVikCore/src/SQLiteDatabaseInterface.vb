' Runs the SQLite side of the database interface. The constructor switches the file to WAL
' journaling, then either seeds the DatabaseInfo row or reads the stored version, and runs ordered
' upgrade steps up to version 38. The constructor, maintenance and select paths each open and
' dispose their own connection through GetConnection. Inserts and updates run on the connection of
' a transaction passed in by the caller, and the message objects build their SQL. Beginning and
' committing a transaction are retried with a growing pause before an exception is thrown.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Public Class SQLiteDatabaseInterface
    Inherits BaseDatabaseInterface

    ''' <summary>
    ''' Shared by BeginTransaction and CommitTransaction: with 5 attempts the pauses after failures
    ''' one to four are 2, 4, 6 and 8 seconds, and the fifth failure throws.
    ''' </summary>
    Private Const MAX_TXN_RETRY_ATTEMPTS As Integer = 5

    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))
    ''' <summary>
    ''' InitializationRequired chooses between seeding a new DatabaseInfo row and reading the stored
    ''' version. Both paths then fall into the same upgrade chain on one connection, and that
    ''' connection is disposed before the status is set.
    ''' </summary>
    Public Sub New(aSharedMem As DatabaseSharedMem, aConnectionString As String, InitializationRequired As Boolean)
        MyBase.New(aSharedMem, aConnectionString)

        Dim DBVersion As String = Nothing
        Using _Connection As DbConnection = GetConnection(myConnectionString)
            ' SQLite stores journal_mode=WAL in the database file, so it persists for later
            ' connections. Issuing it on every construction keeps it set whatever mode the file
            ' had before.
            Using command As New SqliteCommand("PRAGMA journal_mode=WAL;", _Connection)
                command.ExecuteNonQuery()
            End Using

            If InitializationRequired Then
                ' Expects the DatabaseInfo table to exist already. A newly initialised file is
                ' recorded as version 24, and the chain below then carries it on to 38 in the same
                ' constructor call.
                Using _command As New SqliteCommand("INSERT INTO DatabaseInfo (ConnectionProtocol,DatabaseVersion) VALUES (@ConnectionProtocol,@DatabaseVersion)", _Connection)
                    _command.Parameters.AddWithValue("@ConnectionProtocol", 1)
                    _command.Parameters.AddWithValue("@DatabaseVersion", "24")
                    _command.ExecuteNonQuery()
                End Using
                DBVersion = "24"
            Else
                Using command As New SqliteCommand("SELECT DatabaseVersion FROM DatabaseInfo", _Connection)
                    DBVersion = CStr(command.ExecuteScalar)
                    ' ExecuteScalar returns Nothing when DatabaseInfo has no rows. Such a file is
                    ' treated as version 23, so every upgrade step from 23To24 onward runs.
                    If DBVersion Is Nothing Then
                        DBVersion = "23"    'force database version 23->24
                    End If
                End Using
            End If

            ' The checks run in ascending order and each one reassigns DBVersion, so one pass
            ' climbs from any stored version up to 38. For example, a stored '30' skips the first
            ' seven blocks and then runs 30To31 through 37To38. A value of '38', or any string
            ' outside 23 to 37, matches no block and changes nothing.
            If DBVersion = "23" Then
                UpdateVersion23To24(_Connection)
                DBVersion = "24"
            End If

            If DBVersion = "24" Then
                UpdateVersion24To25(_Connection)
                DBVersion = "25"
            End If

            If DBVersion = "25" Then
                UpdateVersion25To26(_Connection)
                DBVersion = "26"
            End If

            If DBVersion = "26" Then
                UpdateVersion26To27(_Connection)
                DBVersion = "27"
            End If

            If DBVersion = "27" Then
                UpdateVersion27To28(_Connection)
                DBVersion = "28"
            End If

            If DBVersion = "28" Then
                UpdateVersion28To29(_Connection)
                DBVersion = "29"
            End If

            If DBVersion = "29" Then
                UpdateVersion29To30(_Connection)
                DBVersion = "30"
            End If

            If DBVersion = "30" Then
                UpdateVersion30To31(_Connection)
                DBVersion = "31"
            End If

            If DBVersion = "31" Then
                UpdateVersion31To32(_Connection)
                DBVersion = "32"
            End If

            If DBVersion = "32" Then
                UpdateVersion32To33(_Connection)
                DBVersion = "33"
            End If

            If DBVersion = "33" Then
                UpdateVersion33To34(_Connection)
                DBVersion = "34"
            End If

            If DBVersion = "34" Then
                UpdateVersion34To35(_Connection)
                DBVersion = "35"
            End If

            If DBVersion = "35" Then
                UpdateVersion35To36(_Connection)
                DBVersion = "36"
            End If

            If DBVersion = "36" Then
                UpdateVersion36To37(_Connection)
                DBVersion = "37"
            End If

            If DBVersion = "37" Then
                UpdateVersion37To38(_Connection)
                DBVersion = "38"
            End If

        End Using

        ' Reached only if every upgrade step succeeded. An exception from any step leaves the
        ' constructor before the status is set to Connected.
        DatabaseStatus = Core.Globals.DatabaseConnectionStatus.Connected

    End Sub

    ''' <summary>
    ''' Runs VACUUM on its own short-lived connection. SQLite rebuilds the file to reclaim free
    ''' pages and refuses VACUUM while a transaction is open on that connection.
    ''' </summary>
    Public Sub PerformDatabaseMaintenance()
        'This doesn't seem to do much when the WAL is enabled

        Using _Connection As DbConnection = GetConnection(myConnectionString)
            Using command As New SqliteCommand("VACUUM;", _Connection)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns a connection that is already open, so callers need not call Open. The caller owns it
    ''' and must dispose it, as every caller here does with Using. DefaultTimeout is set after Open
    ''' and, in Microsoft.Data.Sqlite, is measured in seconds.
    ''' </summary>
    Protected Overrides Function GetConnection(aConnectionString As String) As DbConnection

        Dim _Con As New SqliteConnection(aConnectionString)
        _Con.Open()
        _Con.DefaultTimeout = 10000
        Return _Con

    End Function

    ''' <summary>
    ''' Unlike the later steps, this one runs three separate statements with no BEGIN/COMMIT around
    ''' them. A failure partway through leaves the earlier statements applied.
    ''' </summary>
    Private Sub UpdateVersion23To24(connection As DbConnection)


        Dim commandText As String
        ' The column names are used exactly as spelled here, SintID included. Value is NOT NULL
        ' with no default, so every insert must supply it.
        commandText = "CREATE TABLE StintNumericTags (
                                        ID        NVARCHAR (36) PRIMARY KEY NOT NULL,
                                        SintID    NVARCHAR (36),
                                        TagTypeID NVARCHAR (36),
                                        Value     FLOAT    NOT NULL
                                    );"

        Using command As New SqliteCommand(commandText, connection)
            command.ExecuteNonQuery()
        End Using

        '20221013
        commandText = "ALTER TABLE RawMessagesTable ADD COLUMN SocketId NTEXT (100);"
        Using command As New SqliteCommand(commandText, connection)
            command.ExecuteNonQuery()
        End Using

        ' Inserts the version row with the fixed ID '1'. Every later step updates DatabaseInfo by
        ' matching that ID.
        Using command As New SqliteCommand("INSERT INTO DatabaseInfo (ID,ConnectionProtocol,DatabaseVersion) VALUES ('1','1','24')", connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion24To25(connection As DbConnection)

        Dim stSQL As String
        ' The whole batch runs in one ExecuteNonQuery, so the column additions and the version
        ' bump commit together. SQLite only adds a NOT NULL column to a filled table when it has a
        ' non-null default, so existing rows get StartLap and EndLap of -1.
        stSQL = "BEGIN;   
                       ALTER TABLE YellowFlagSegmentsTable ADD COLUMN StartLap INT NOT NULL DEFAULT -1;
                       ALTER TABLE YellowFlagSegmentsTable ADD COLUMN EndLap INT NOT NULL DEFAULT -1;
                       UPDATE DatabaseInfo SET DatabaseVersion = '25' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion25To26(connection As DbConnection)

        Dim stSQL As String
        ' Same batch pattern as 24To25: laps that already exist receive PowerMode -1 from the
        ' default.
        stSQL = "BEGIN;   
                       ALTER TABLE LapTable ADD COLUMN PowerMode INT NOT NULL DEFAULT -1;
                       UPDATE DatabaseInfo SET DatabaseVersion = '26' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion26To27(connection As DbConnection)

        Dim stSQL As String
        ' Existing race control messages get DayTime -1, the same value the NOT NULL default gives
        ' newly inserted rows that omit it.
        stSQL = "BEGIN;   
                       ALTER TABLE RaceControlMessagesTable ADD COLUMN DayTime FLOAT NOT NULL DEFAULT -1;
                       UPDATE DatabaseInfo SET DatabaseVersion = '27' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion27To28(connection As DbConnection)

        Dim stSQL As String
        ' SQLite stores boolean as an integer, so existing laps read JokerLap as 0, which is
        ' false.
        stSQL = "BEGIN;   
                       ALTER TABLE LapTable ADD COLUMN JokerLap boolean NOT NULL DEFAULT 0;
                       UPDATE DatabaseInfo SET DatabaseVersion = '28' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion28To29(connection As DbConnection)

        Dim stSQL As String
        ' The column is nullable with no default, so drivers already stored have Categorisation
        ' NULL.
        stSQL = "BEGIN;   
                       ALTER TABLE DriverTable ADD COLUMN Categorisation NVARCHAR (20);
                       UPDATE DatabaseInfo SET DatabaseVersion = '29' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion29To30(connection As DbConnection)

        Dim stSQL As String
        ' Five columns and an index are added in one batch. The index on (SessionId, CarId) serves
        ' lookups filtered by session and then by car, and it commits together with the columns it
        ' covers.
        stSQL = "BEGIN;   
                       ALTER TABLE CarTrackGpsPoints ADD COLUMN OtherData TEXT;
                       ALTER TABLE CarTrackGpsPoints ADD COLUMN CarId TEXT;
                       ALTER TABLE CarTrackGpsPoints ADD COLUMN SessionId TEXT;
                       ALTER TABLE LapTable ADD COLUMN TimeOfDay FLOAT;
                       ALTER TABLE LapSectorTable ADD COLUMN TimeOfDay FLOAT;
                       CREATE INDEX IX_CarTrackGpsPoints_SessionId_CarId ON CarTrackGpsPoints (SessionId, CarId);
                       UPDATE DatabaseInfo SET DatabaseVersion = '30' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion30To31(connection As DbConnection)

        Dim stSQL As String
        ' GPSType is nullable, so GPS points already stored read NULL.
        stSQL = "BEGIN;   
                       ALTER TABLE CarTrackGpsPoints ADD COLUMN GPSType TEXT;
                       UPDATE DatabaseInfo SET DatabaseVersion = '31' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion31To32(connection As DbConnection)

        Dim stSQL As String
        ' Creates a new empty table, so no existing rows need backfilling. SessionTime and DayTime
        ' default to -1 when an insert omits them.
        stSQL = "BEGIN;
                                    CREATE TABLE TLWsTable (
                                        ID          NVARCHAR (36) PRIMARY KEY NOT NULL,
                                        SessionID   NVARCHAR (36),
                                        CarID       NVARCHAR (36),
                                        LapNumber   INT,
                                        SessionTime FLOAT NOT NULL DEFAULT -1,
                                        DayTime     FLOAT NOT NULL DEFAULT -1,
                                        WarningType NVARCHAR (36),
                                        Location    NVARCHAR (36)
                                    );
                       UPDATE DatabaseInfo SET DatabaseVersion = '32' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion32To33(connection As DbConnection)

        Dim stSQL As String
        ' TrackLimits has neither NOT NULL nor a default, so existing laps read NULL here, whereas
        ' JokerLap reads 0.
        stSQL = "BEGIN;   
                       ALTER TABLE LapTable ADD COLUMN TrackLimits boolean;
                       UPDATE DatabaseInfo SET DatabaseVersion = '33' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion33To34(connection As DbConnection)

        Dim stSQL As String
        ' The composite key allows the same LoopName on different tracks but rejects a duplicate
        ' within one TrackID.
        stSQL = "BEGIN;
                                    CREATE TABLE TrackLoopTable (
                                        LoopName        NVARCHAR (36) NOT NULL,
                                        TrackID         NVARCHAR (36) NOT NULL,
                                        LoopStartOffset FLOAT NOT NULL DEFAULT -1,
                                        LoopIndex       INT NOT NULL DEFAULT -1,
                                        LoopType        INT NOT NULL DEFAULT 0,
                                        PRIMARY KEY (LoopName, TrackID)
                                    );
                       UPDATE DatabaseInfo SET DatabaseVersion = '34' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion34To35(connection As DbConnection)

        Dim stSQL As String
        ' UTCOffset is nullable, so sessions already stored have no offset (NULL).
        stSQL = "BEGIN;   
                       ALTER TABLE SessionTable ADD COLUMN UTCOffset FLOAT;
                       UPDATE DatabaseInfo SET DatabaseVersion = '35' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion35To36(connection As DbConnection)

        Dim stSQL As String
        ' Alters two tables in one batch: existing pit stops get StopTimeOfDay -1, and existing
        ' sessions get SessionTimeOfDayMode 0.
        stSQL = "BEGIN;
                       ALTER TABLE PitStopTable ADD COLUMN StopTimeOfDay FLOAT NOT NULL DEFAULT -1;
                       ALTER TABLE SessionTable ADD COLUMN SessionTimeOfDayMode INT NOT NULL DEFAULT 0;
                       UPDATE DatabaseInfo SET DatabaseVersion = '36' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion36To37(connection As DbConnection)

        Dim stSQL As String
        ' Existing GPS points get Validity -1 from the NOT NULL default.
        stSQL = "BEGIN;
                       ALTER TABLE CarTrackGpsPoints ADD COLUMN Validity INT NOT NULL DEFAULT -1;
                       UPDATE DatabaseInfo SET DatabaseVersion = '37' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub UpdateVersion37To38(connection As DbConnection)

        Dim stSQL As String
        ' Adds four age columns, one per tyre position, each defaulting to 0 for existing rows so
        ' the NOT NULL rule holds.
        stSQL = "BEGIN;
                       ALTER TABLE StintTyre ADD COLUMN FLAge INT NOT NULL DEFAULT 0;
                       ALTER TABLE StintTyre ADD COLUMN FRAge INT NOT NULL DEFAULT 0;
                       ALTER TABLE StintTyre ADD COLUMN RLAge INT NOT NULL DEFAULT 0;
                       ALTER TABLE StintTyre ADD COLUMN RRAge INT NOT NULL DEFAULT 0;
                       UPDATE DatabaseInfo SET DatabaseVersion = '38' WHERE ID = '1';
                       COMMIT;"

        Using command As New SqliteCommand(stSQL, connection)
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Left empty: this class keeps no connection between calls, because every method here opens
    ''' one in a Using block or borrows the transaction's connection.
    ''' </summary>
    Protected Overrides Sub CloseDatabaseConnection()
    End Sub

    Public Shared Function GetDatabaseConnectionStringFromFilePath(aDatabasePath As String) As String
        ' Doubling each single quote keeps the whole path inside the quoted Data Source value. For
        ' example, C:\it's\race.db becomes Data Source='C:\it''s\race.db';
        Return "Data Source='" & aDatabasePath.Replace("'", "''") & "';"
    End Function

    ''' <summary>
    ''' The message must really be a DB_SubmitSelectMessage, or the casts below throw
    ''' InvalidCastException. The result has one list per column in ListOfColumns, and the lists
    ''' share row indexes, so element i of each list belongs to row i.
    ''' </summary>
    Protected Overrides Function ProcessSingleSelectStatement(aMessage As DB_SubmitSQLStatement) As DB_SelectStatementResultMessage

        Using conn As DbConnection = GetConnection(myConnectionString)

            Using sqlCommand As SqliteCommand = aMessage.ConstructSQLStatement_SQLite

                sqlCommand.Connection = conn

                Using sqlReader As SqliteDataReader = sqlCommand.ExecuteReader

                    Dim _toReturn As DB_SelectStatementResultMessage

                    ' The first Read decides between a result carrying data and an empty result.
                    ' The Do/Loop While below then handles the row already read before reading on.
                    If sqlReader.Read Then

                        Dim columns As Integer = CType(aMessage, DB_SubmitSelectMessage).ListOfColumns.Length

                        Dim resultsList As New ArrayList()

                        'create a list for each column type
                        For idx As Integer = 0 To columns - 1

                            Dim _colType As Type = CType(aMessage, DB_SubmitSelectMessage).ListOfColumnTypes(idx)
                            ' Builds a List(Of T) for each column's declared type through
                            ' reflection. For example, a Double column gets a List(Of Double), and
                            ' it is used through the non-generic IList interface.
                            Dim _result As IList = CType(Activator.CreateInstance(GetType(List(Of)).MakeGenericType(_colType)), IList)

                            resultsList.Add(_result)

                        Next

                        'only process value if present
                        Do
                            'Add all of the elements to the correct list type
                            For idx As Integer = 0 To columns - 1


                                ' Values are looked up by column name through GetOrdinal, so the
                                ' row must contain every name in ListOfColumns, though in any
                                ' order.
                                Dim RawResult As Object = sqlReader.GetValue(sqlReader.GetOrdinal(CType(aMessage, DB_SubmitSelectMessage).ListOfColumns(idx)))


                                ' Database NULLs become sentinels so that every list stays the
                                ' same length as the others.
                                If IsDBNull(RawResult) Then

                                    'add value
                                    If CType(aMessage, DB_SubmitSelectMessage).ListOfColumnTypes(idx) = GetType(Integer) Then
                                        ' An Integer column stores Integer.MaxValue for NULL, and
                                        ' a Double column stores Double.MaxValue. Readers of the
                                        ' result must treat those values as missing.
                                        resultsList(idx).add(Integer.MaxValue)
                                    ElseIf CType(aMessage, DB_SubmitSelectMessage).ListOfColumnTypes(idx) = GetType(Double) Then
                                        resultsList(idx).add(Double.MaxValue)
                                    Else
                                        resultsList(idx).add(Nothing)
                                    End If
                                Else
                                    'handle GUID
                                    If resultsList(idx).GetType.ToString.Contains("Guid") AndAlso RawResult.GetType.ToString <> "System.Guid" Then
                                        ' A column declared as Guid whose stored value comes back
                                        ' as something other than a Guid is parsed with
                                        ' Guid.Parse. A value that is not valid Guid text throws
                                        ' here.
                                        resultsList(idx).add(Guid.Parse(RawResult))
                                    Else
                                        ' Any other value is added exactly as the reader returned
                                        ' it, with no conversion to the column's declared type.
                                        resultsList(idx).add(RawResult)
                                    End If

                                End If


                            Next
                        Loop While sqlReader.Read

                        ' Passes the typed lists along with the column names and the routing tag
                        ' taken from the request, so the client can match the lists to its
                        ' columns.
                        _toReturn = New DB_SelectStatementResultMessage(aMessage.ClientID, True, aMessage.TransactionID, resultsList, CType(aMessage, DB_SubmitSelectMessage).ListOfColumns, CType(aMessage, DB_SubmitSelectMessage).RoutingTagObject)

                    Else
                        ' No rows matched, so the shorter constructor is used and no column lists
                        ' are built.
                        _toReturn = New DB_SelectStatementResultMessage(aMessage.ClientID, aMessage.TransactionID)
                    End If


                    Return _toReturn

                End Using
            End Using

        End Using

    End Function


    ''' <summary>
    ''' The transaction's connection must be a SqliteConnection for the cast to succeed. The message
    ''' writes through that connection within txn.
    ''' </summary>
    Protected Overrides Sub ForceInsert(aMessage As DB_AbstractInsertionMessage, txn As DbTransaction)

        'Gets called if a record already exists with same key
        'you need to configure the update function for if this occurs.
        'this is database provider dependent

        'SQLite specifics
        aMessage.ForceInsert_SQLite(CType(txn.Connection, SqliteConnection), txn)

    End Sub

    ''' <summary>
    ''' Runs on the caller's transaction, so the insert commits or rolls back with the rest of that
    ''' transaction.
    ''' </summary>
    Protected Overrides Sub ProcessSingleInsertMessage(aMessage As DB_AbstractInsertionMessage, txn As DbTransaction)

        'Insertion carried out directly on database
        aMessage.CarryOutInsert_SQLite(CType(txn.Connection, SqliteConnection), txn)

    End Sub

    Protected Overrides Sub ProcessSingleUpdateMessage(aMessage As DB_AbstractUpdateMessage, txn As DbTransaction)

        'SQLite has available OR REPLACE
        'This does not work on foreign keys

        Dim sqlstmnt As String = String.Empty

        ' Any failure is logged at Debug level and swallowed. The caller's transaction goes on and
        ' is not told that this update did not apply.
        Try
            Using cmd As SqliteCommand = aMessage.GenerateUpdateCommand_SQLite
                ' A message that builds no command leads to no statement being executed.
                If cmd IsNot Nothing Then
                    ' The SQL text is captured before execution so that the log entry shows the
                    ' statement that failed.
                    sqlstmnt = cmd.CommandText
                    cmd.Connection = CType(txn.Connection, SqliteConnection)
                    cmd.Transaction = CType(txn, SqliteTransaction)

                    cmd.ExecuteNonQuery()
                End If
            End Using
        Catch ex As Exception
            'Defensive catch
            'Preventing SQL exception crashing program
            logger.Debug(ex, "{8786C99C-0D26-4B60-9E53-4E6F7F257D80}", "Error processing SQLite UPDATE statement: " & sqlstmnt)

        End Try
    End Sub

    ''' <summary>
    ''' Catches any exception from BeginTransaction. The loop ends either when a transaction is
    ''' returned or when the fifth failed attempt throws with the last error as its inner exception.
    ''' </summary>
    Protected Overrides Function BeginTransaction(aConnection As DbConnection) As DbTransaction

        Dim txnBeginAttempt As Integer = 0
        Dim _txn As DbTransaction = Nothing

        'Exit if error due to retries
        While _txn Is Nothing
            Try
                _txn = aConnection.BeginTransaction()
            Catch ex As Exception
                txnBeginAttempt += 1
                logger.Debug(ex, "{F016A1EB-B2B3-43BC-BF2D-311D0CE36939}", "Error beginning transaction: attempt " & txnBeginAttempt.ToString)
                If txnBeginAttempt >= MAX_TXN_RETRY_ATTEMPTS Then
                    Throw New System.Exception("Could not start database transaction", ex)
                End If

                ' The pause grows linearly: 2 seconds after the first failure and 8 seconds after
                ' the fourth, about 20 seconds in total before giving up.
                System.Threading.Thread.Sleep(txnBeginAttempt * 2000)
            End Try


        End While

        Return _txn

    End Function

    ''' <summary>
    ''' Retries Commit on the same transaction object with the same attempt limit and pauses as
    ''' BeginTransaction.
    ''' </summary>
    Protected Overrides Sub CommitTransaction(txn As DbTransaction)

        Dim commitAtt As Integer = 0

        While True
            Try
                txn.Commit()

                Exit While
            Catch ex As SqliteException
                commitAtt += 1
                logger.Debug(ex, "{E68A5036-1493-469C-A9A4-B0C5CA1754B1}", "Error committing transaction: attempt " & commitAtt.ToString)
                If commitAtt >= MAX_TXN_RETRY_ATTEMPTS Then
                    Throw New System.Exception("Could not commit database transaction", ex)
                End If

                System.Threading.Thread.Sleep(commitAtt * 2000)
            End Try

        End While

    End Sub

End Class
