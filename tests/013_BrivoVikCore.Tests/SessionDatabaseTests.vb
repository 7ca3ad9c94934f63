Imports System.Threading
Imports BrivoVik.Core
Imports Microsoft.Data.Sqlite
Imports Xunit

''' <summary>
''' The session database as a new project makes it: the shipped template copied, opened by
''' SQLiteDatabaseInterface, written and read through DatabaseSharedMem and SelectResultInbox.
''' </summary>
Public Class SessionDatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder under the temp
    ''' path, named by a GUID in "N" format (32 hex digits, no dashes), and tests never share a
    ''' database file.
    ''' </summary>
    Private ReadOnly myDirectory As String = Path.Combine(Path.GetTempPath(), "BrivoVikCore.Tests", Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Every database opened through Open is recorded here so that Dispose can call ExitDatabase on
    ''' each one before the folder is deleted.
    ''' </summary>
    Private ReadOnly myDatabases As New List(Of BaseDatabaseInterface)

    Public Sub New()
        Directory.CreateDirectory(myDirectory)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The databases are exited before the directory is deleted, so the delete runs after the
        ' stores are closed down.
        For Each lDatabase In myDatabases
            lDatabase.ExitDatabase()
        Next
        ' An IOException while deleting, such as a file still in use, is swallowed so that cleanup
        ' never fails a test.
        Try
            Directory.Delete(myDirectory, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' Copies the template next to the tests into a new file, as a new project does, and returns
    ''' its connection string.
    ''' </summary>
    Private Function CreateSessionDatabase() As String
        ' The template is expected in a "Data" folder next to the test assembly. File.Copy without
        ' overwrite throws if the target exists, so calling this twice in one test would fail.
        Dim lTemplate As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "HHDatabase_v24.ixberen2")
        Dim lFile As String = Path.Combine(myDirectory, "HHDatabase.ixberen2")
        File.Copy(lTemplate, lFile)
        Return SQLiteDatabaseInterface.GetDatabaseConnectionStringFromFilePath(lFile)
    End Function

    ''' <summary>
    ''' isNew is passed straight to the constructor: the tests below use True for a freshly copied
    ''' template and False for a store opened as existing.
    ''' </summary>
    Private Function Open(aSharedMem As DatabaseSharedMem, aConnectionString As String, isNew As Boolean) As SQLiteDatabaseInterface
        Dim lDatabase As New SQLiteDatabaseInterface(aSharedMem, aConnectionString, isNew)
        myDatabases.Add(lDatabase)
        Return lDatabase
    End Function

    ''' <summary>
    ''' Opens its own short-lived SqliteConnection, separate from SQLiteDatabaseInterface, to
    ''' inspect the file directly; ExecuteScalar returns the first column of the first row.
    ''' </summary>
    Private Shared Function Scalar(aConnectionString As String, aSql As String) As Object
        Using lConnection As New SqliteConnection(aConnectionString)
            lConnection.Open()
            Using lCommand As New SqliteCommand(aSql, lConnection)
                Return lCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Only the session, car, lap number, lap time, elapsed time and stint vary. The argument built
    ''' from aLapNumber = 1 is True only for lap 1, and the last argument is 36000 plus the elapsed
    ''' time, e.g. 36092.5 for 92.5.
    ''' </summary>
    Private Shared Function NewLap(aSessionID As Guid, aCarID As String, aLapNumber As Integer, aLapTime As Double, anElapsedTime As Double, aStintID As Guid) As DB_LapMessage
        Return New DB_LapMessage(Guid.NewGuid(), aSessionID.ToString(), aCarID, "D1", aLapTime, 1, False, 1, 1, anElapsedTime, aLapNumber, 0, 0, False, aLapNumber = 1, aStintID, True, -1, False, False, 36000 + anElapsedTime)
    End Function

    <Fact>
    Public Sub LapsRecordedIntoANewSessionDatabaseAreReadBack()
        Dim lConnectionString As String = CreateSessionDatabase()
        Dim lSharedMem As New DatabaseSharedMem
        Open(lSharedMem, lConnectionString, True)
        Dim lInbox As New SelectResultInbox(lSharedMem)
        Dim lSessionID As Guid = Guid.NewGuid()
        Dim lStintID As Guid = Guid.NewGuid()

        ' Two laps of car "7" go into the test session; the third goes into another random session
        ' and must be filtered out by the SessionID condition.
        lSharedMem.AddInsertMessageToQueue(NewLap(lSessionID, "7", 1, 92.5, 92.5, lStintID))
        lSharedMem.AddInsertMessageToQueue(NewLap(lSessionID, "7", 2, 90.25, 182.75, lStintID))
        lSharedMem.AddInsertMessageToQueue(NewLap(Guid.NewGuid(), "7", 1, 99.0, 99.0, lStintID))

        Dim lReceiver As New LapReceiver
        Dim lTransactionID As Guid = Guid.NewGuid()
        lReceiver.TransactionIDList.Add(lTransactionID)
        Dim lParameters As New List(Of GenericParameter) From {New GenericParameter("@SessionID", lSessionID.ToString())}
        ' Requests three LapTable columns with their .NET types, filtered by @SessionID and
        ' ordered by LapNumber ascending; the transaction id is registered with the receiver
        ' first, and the result is later checked to carry the same id.
        lInbox.SubmitSelectStatement(lReceiver, New DB_SubmitSelectMessage(lReceiver.ClientID, lTransactionID, "LapTable", {"LapNumber", "Laptime", "CarID"}, {GetType(Integer), GetType(Double), GetType(String)}, "SessionID = @SessionID", lReceiver, "LapNumber ASC", lParameters))

        ' Delivery depends on this loop: it calls FetchAndTryPushMessages every 100 ms until the
        ' receiver's Received is set or 20 seconds pass.
        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until lReceiver.Received.IsSet OrElse DateTime.Now > lDeadline
            lInbox.FetchAndTryPushMessages()
            Thread.Sleep(100)
        Loop

        Assert.True(lReceiver.Received.IsSet)
        Dim lResult As DB_SelectStatementResultMessage = lReceiver.LastResult
        Assert.True(lResult.IsSuccessful)
        Assert.Equal(lTransactionID, lResult.TransactionID)
        ' DataStruct holds one typed list per requested column, in request order: 0 is LapNumber
        ' as Integer, 1 is Laptime as Double, 2 is CarID as String. The two rows show ascending
        ' order and no trace of the other session's 99.0 lap.
        Assert.Equal(New Integer() {1, 2}, CType(lResult.DataStruct(0), List(Of Integer)).ToArray())
        Assert.Equal(New Double() {92.5, 90.25}, CType(lResult.DataStruct(1), List(Of Double)).ToArray())
        Assert.Equal(New String() {"7", "7"}, CType(lResult.DataStruct(2), List(Of String)).ToArray())
    End Sub

    <Fact>
    Public Sub TheTemplateIsTakenFromVersion24ToTheCurrentVersionOnce()
        Dim lConnectionString As String = CreateSessionDatabase()
        ' The copied template has no DatabaseInfo row yet.
        Assert.Equal(0L, CLng(Scalar(lConnectionString, "SELECT COUNT(*) FROM DatabaseInfo")))

        Open(New DatabaseSharedMem, lConnectionString, True)
        ' Opening as new writes the version "38", which is read back as text.
        Assert.Equal("38", CStr(Scalar(lConnectionString, "SELECT DatabaseVersion FROM DatabaseInfo")))
        ' Columns and tables that only the upgrade steps add.
        Assert.Equal(0L, CLng(Scalar(lConnectionString, "SELECT COUNT(TrackLimits) + COUNT(JokerLap) + COUNT(PowerMode) FROM LapTable")))
        ' Counting rows of TrackLoopTable likewise shows only that the upgrade created the table.
        Assert.Equal(0L, CLng(Scalar(lConnectionString, "SELECT COUNT(*) FROM TrackLoopTable")))

        ' Opened again as an existing store: the version is read, no step runs twice.
        Open(New DatabaseSharedMem, lConnectionString, False)
        ' DatabaseInfo still holds exactly one row after the second open.
        Assert.Equal(1L, CLng(Scalar(lConnectionString, "SELECT COUNT(*) FROM DatabaseInfo")))
        Assert.Equal("38", CStr(Scalar(lConnectionString, "SELECT DatabaseVersion FROM DatabaseInfo")))
    End Sub

    <Fact>
    Public Sub AStoreWithoutAVersionRowIsTreatedAsVersion23()
        Dim lConnectionString As String = CreateSessionDatabase()
        Using lConnection As New SqliteConnection(lConnectionString)
            lConnection.Open()
            ' Removing the StintNumericTags table and the SocketId column, in a template that has
            ' no version row, makes a store in the shape the test name calls version 23.
            Using lCommand As New SqliteCommand("DROP TABLE StintNumericTags; ALTER TABLE RawMessagesTable DROP COLUMN SocketId;", lConnection)
                lCommand.ExecuteNonQuery()
            End Using
        End Using

        ' Opened as an existing store, with isNew False, so the missing version row is what
        ' selects the starting point of the upgrade.
        Open(New DatabaseSharedMem, lConnectionString, False)

        Assert.Equal("38", CStr(Scalar(lConnectionString, "SELECT DatabaseVersion FROM DatabaseInfo")))
        ' These queries succeed only if the upgrade re-created the dropped table and column; the
        ' stored version ends at "38" as well.
        Assert.Equal(0L, CLng(Scalar(lConnectionString, "SELECT COUNT(*) FROM StintNumericTags")))
        Assert.Equal(0L, CLng(Scalar(lConnectionString, "SELECT COUNT(SocketId) FROM RawMessagesTable")))
    End Sub
End Class
