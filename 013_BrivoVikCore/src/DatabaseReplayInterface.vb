' Loads a session's stored raw messages from a database table while the object is being built, so
' the base class can replay them later. Each row's message string goes through the parser, which
' can turn it into any number of timing messages, and these are appended to the base list in
' receive-time order. The constructor marks the interface connected, queues the parser's
' initialization messages and then reads the table. Replay only begins when the base class's
' StartInterface is called.
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports NLog

Public Class DatabaseReplayInterface
  Inherits BaseReplayInterface

  Private myDatabaseConnectionString As String
  Private myDatabaseConnection As IxbeRenConnection
  Private myDatabaseName As String = ""
  Private myDatabaseEngine As String

  Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

  ''' <summary>
  ''' A session ID of Guid.Empty loads every row, whatever its session. The engine string is passed
  ''' to both the connection and the command.
  ''' </summary>
  Public Sub New(aMessageReceiver As ITandSMessageRecevier, aMessageParser As IDatabaseReplayTSMessageParser, aDatabaseConnectionString As String, aSessionID As Guid, aDatabaseEngine As String)
    MyBase.New(aMessageReceiver, aMessageParser)
    myDatabaseConnectionString = aDatabaseConnectionString
    myDatabaseEngine = aDatabaseEngine

    SetCommunicationStatus(eCommunicationInterfaceStatus.Connected)

    Dim InitMessages As BaseTimingMessage() = myMessageParser.GetInitializationMessages
    If Not InitMessages Is Nothing Then
      myMessageReceiver.AddMessagesToQueue(InitMessages.ToList)
    End If

    OpenDatabaseAndReadRawMessages(aSessionID)
  End Sub

  Public ReadOnly Property DatabaseName As String
    Get
      Return myDatabaseName
    End Get
  End Property

  ''' <summary>
  ''' Any failure while opening or reading is logged and swallowed, so the list keeps whatever rows
  ''' were parsed before it, possibly none; Using disposes the connection either way.
  ''' </summary>
  Private Sub OpenDatabaseAndReadRawMessages(aSessionID As Guid)
    'Open the database and try and load in all the messages:
    Using LocalConnection As New IxbeRenConnection(myDatabaseConnectionString, myDatabaseEngine)
      Try
        LocalConnection.Open()
        ReadInTable(aSessionID, LocalConnection)
        LocalConnection.Close()
      Catch ex As Exception
        logger.Error(ex, "{02B8C10C-C39D-4141-B389-F4FB81D01702}", "Error connecting to database")
      End Try
    End Using
  End Sub

  Private Sub ReadInTable(aSessionID As Guid, aConnection As IxbeRenConnection)
    Dim sqlString As String
    ' Ordering by ReceiveTime makes the list index follow receive order, which is the order the
    ' base class replays in.
    If aSessionID = Guid.Empty Then
      sqlString = "SELECT * FROM RawMessagesTable ORDER BY ReceiveTime ASC"
    Else
      sqlString = "SELECT * FROM RawMessagesTable WHERE SessionID='" + aSessionID.ToString + "' ORDER BY ReceiveTime ASC"
    End If
    Using Command As New IxbeRenCommand(sqlString, aConnection, myDatabaseEngine)
      Using DbReader = Command.ExecuteReader()
        ' The SocketId column is looked up once per reader, so tables without it still load; the
        ' ID is an empty string when the column is absent or holds DBNull.
        Dim DatabaseContainsSocketId As Boolean = False
        If HasColumn(DbReader, "SocketId") Then
          DatabaseContainsSocketId = True
        End If
        Do While DbReader.Read
          Dim RecTime As Date = CDate(DbReader.GetValue(DbReader.GetOrdinal("ReceiveTime")))
          Dim MessageString As String = CStr(DbReader.GetValue(DbReader.GetOrdinal("MessageString")))
          Dim SocketId As String = ""


          If DatabaseContainsSocketId Then
            Dim ColumnValue As Object = DbReader.GetValue(DbReader.GetOrdinal("SocketId"))
            If IsDBNull(ColumnValue) = False Then
              SocketId = ColumnValue.ToString
            End If
          End If

          ' One row may yield zero, one or several messages; Nothing entries are dropped.
          Dim NewMessages = CType(myMessageParser, IDatabaseReplayTSMessageParser).ProcessDatabaseStream(MessageString, SocketId)
          If Not NewMessages Is Nothing AndAlso NewMessages.Count > 0 Then
            For Each NewMessage In NewMessages
              If Not NewMessage Is Nothing Then
                myBaseTimingMessageList.Add(NewMessage)
              End If
            Next
          End If
        Loop
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Compares column names ignoring case under the invariant culture.
  ''' </summary>
  Private Function HasColumn(dr As IDataRecord, columnName As String) As Boolean
    For i = 0 To dr.FieldCount - 1
      If dr.GetName(i).Equals(columnName, StringComparison.InvariantCultureIgnoreCase) Then
        Return True
      End If
    Next
    Return False
  End Function

End Class
