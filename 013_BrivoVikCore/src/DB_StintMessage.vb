Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

''' <summary>
''' Per-stint statistics for one driver and car in a session, mapped to the Stint table.
''' </summary>
<DataTableAttribute("Stint")>
Public Class DB_StintMessage
  Inherits DB_AbstractInsertUpdateCheckMessage

#Region "Properties"

  ''' <summary>
  ''' Backing field for the stint's Guid text. It is one of the three columns both update commands
  ''' match on, so changing it after an insert makes a later update miss the stored row.
  ''' </summary>
  Private _StintID As String

  ''' <summary>
  ''' Holds Guid text, because the constructor takes a Guid and converts it once.
  ''' </summary>
  <DataColumnAttribute("StintID", GetType(String))>
  Public Property StintID() As String
    Get
      Return _StintID
    End Get
    Set(ByVal value As String)
      _StintID = value
    End Set
  End Property

  ''' <summary>
  ''' Lap counts are stored exactly as passed. Nothing in this class relates StartingLap,
  ''' TotalNumberOfLaps and NumberOfGreenLaps to each other or rejects negative values.
  ''' </summary>
  Private _StartingLap As Integer
  <DataColumnAttribute("StartingLap", GetType(Integer))>
  Public Property StartingLap() As Integer
    Get
      Return _StartingLap
    End Get
    Set(ByVal value As Integer)
      _StartingLap = value
    End Set
  End Property

  Private _TotalNumberOfLaps As Integer
  <DataColumnAttribute("TotalNumberOfLaps", GetType(Integer))>
  Public Property TotalNumberOfLaps() As Integer
    Get
      Return _TotalNumberOfLaps
    End Get
    Set(ByVal value As Integer)
      _TotalNumberOfLaps = value
    End Set
  End Property

  Private _NumberOfGreenLaps As Integer
  <DataColumnAttribute("NumberOfGreenLaps", GetType(Integer))>
  Public Property NumberOfGreenLaps() As Integer
    Get
      Return _NumberOfGreenLaps
    End Get
    Set(ByVal value As Integer)
      _NumberOfGreenLaps = value
    End Set
  End Property

  ''' <summary>
  ''' Lap-time values travel as Double, so AddWithValue binds them as float on SQL Server and as
  ''' REAL on SQLite with no conversion here.
  ''' </summary>
  Private _AverageLaptime As Double

  <DataColumnAttribute("AverageLaptime", GetType(Double))>
  Public Property AverageLaptime() As Double
    Get
      Return _AverageLaptime
    End Get
    Set(ByVal value As Double)
      _AverageLaptime = value
    End Set
  End Property

  ''' <summary>
  ''' Stored and written exactly as received; this class never derives it from AverageLaptime.
  ''' </summary>
  Private _SanitizedAverageLaptime As Double
  <DataColumnAttribute("SanitizedAverageLaptime", GetType(Double))>
  Public Property SanitizedAverageLaptime() As Double
    Get
      Return _SanitizedAverageLaptime
    End Get
    Set(ByVal value As Double)
      _SanitizedAverageLaptime = value
    End Set
  End Property

  ''' <summary>
  ''' Written as given, so its sign and unit are whatever the caller computed.
  ''' </summary>
  Private _LaptimeDegradation As Double
  <DataColumnAttribute("LaptimeDegradation", GetType(Double))>
  Public Property LaptimeDegradation() As Double
    Get
      Return _LaptimeDegradation
    End Get
    Set(ByVal value As Double)
      _LaptimeDegradation = value
    End Set
  End Property

  ''' <summary>
  ''' DriverID is plain text passed straight through. It is not part of the updates' WHERE clause,
  ''' so an update can reassign the driver of an existing stint row.
  ''' </summary>
  Private _DriverID As String
  <DataColumnAttribute("DriverID", GetType(String))>
  Public Property DriverID() As String
    Get
      Return _DriverID
    End Get
    Set(ByVal value As String)
      _DriverID = value
    End Set
  End Property

  ''' <summary>
  ''' Together with StintID and CarID, this forms the match key of both update commands.
  ''' </summary>
  Private _SessionID As String
  ''' <summary>
  ''' Holds Guid text, converted once in the constructor, like StintID.
  ''' </summary>
  <DataColumnAttribute("SessionID", GetType(String))>
  Public Property SessionID() As String
    Get
      Return _SessionID
    End Get
    Set(ByVal value As String)
      _SessionID = value
    End Set
  End Property

  ''' <summary>
  ''' StintNumber sits only in the SET list, so an update can renumber a stint without changing
  ''' which row is matched.
  ''' </summary>
  Private _StintNumber As Integer
  <DataColumnAttribute("StintNumber", GetType(Integer))>
  Public Property StintNumber() As Integer
    Get
      Return _StintNumber
    End Get
    Set(ByVal value As Integer)
      _StintNumber = value
    End Set
  End Property

  ''' <summary>
  ''' CarID is the third match key of the updates. It is copied without conversion, so its text must
  ''' equal the stored value for an update to find the row.
  ''' </summary>
  Private _CarID As String
  <DataColumnAttribute("CarID", GetType(String))>
  Public Property CarID() As String
    Get
      Return _CarID
    End Get
    Set(ByVal value As String)
      _CarID = value
    End Set
  End Property

  ''' <summary>
  ''' Start and end times are plain Doubles written as given. The constructor does not compare them,
  ''' so an EndTime before StartTime is stored unchanged.
  ''' </summary>
  Private _StartTime As Double
  <DataColumnAttribute("StartTime", GetType(Double))>
  Public Property StartTime() As Double
    Get
      Return _StartTime
    End Get
    Set(ByVal value As Double)
      _StartTime = value
    End Set
  End Property

  Private _EndTime As Double
  <DataColumnAttribute("EndTime", GetType(Double))>
  Public Property EndTime() As Double
    Get
      Return _EndTime
    End Get
    Set(ByVal value As Double)
      _EndTime = value
    End Set
  End Property

#End Region

  ''' <summary>
  ''' The stint and session arrive as Guids and are stored as hyphenated text, so every command
  ''' binds them as strings. Assignment order does not matter, because each setter only stores its
  ''' value.
  ''' </summary>
  Public Sub New(ByVal aStintID As Guid, ByVal aStartingLap As Integer, ByVal aTotalNumberOfLaps As Integer, ByVal aNumberOfGreenLaps As Integer,
                 ByVal anAverageLaptime As Double, ByVal aSanitizedAverageLaptime As Double, ByVal aLaptimeDegradation As Double, ByVal aDriverID As String,
                 ByVal aSessionID As Guid, ByVal aStintNumber As Integer, ByVal aCarID As String, ByVal aStartTime As Double, ByVal anEndTime As Double)
    ' The base receives only the 36-character stint Guid text, with no suffix, unlike the other
    ' messages here.
    MyBase.New(aStintID.ToString)
    CarID = aCarID
    ' Guid.ToString uses the default "D" format, 36 characters of lowercase hex with hyphens, so
    ' the same Guid always yields the same key text for the insert and any later update.
    StintID = aStintID.ToString
    StartingLap = aStartingLap
    TotalNumberOfLaps = aTotalNumberOfLaps
    NumberOfGreenLaps = aNumberOfGreenLaps
    AverageLaptime = anAverageLaptime
    SanitizedAverageLaptime = aSanitizedAverageLaptime
    LaptimeDegradation = aLaptimeDegradation
    ' Unlike the two Guid arguments, the driver and car identifiers arrive as strings and are kept
    ' without reformatting.
    DriverID = aDriverID
    SessionID = aSessionID.ToString
    StintNumber = aStintNumber
    StartTime = aStartTime
    EndTime = anEndTime
  End Sub

  ''' <summary>
  ''' The command is created with its text only, with no connection or transaction. The caller must
  ''' attach those, execute the command and dispose it.
  ''' </summary>
  Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
    ' Thirteen columns need thirteen named parameters. Adding a column means changing the
    ' statement, the parameter list and the three other commands.
    Dim myCommand As New SqlCommand("INSERT INTO Stint (StintID, StartingLap, TotalNumberOfLaps, NumberOfGreenLaps, AverageLaptime, SanitizedAverageLaptime, LaptimeDegradation, DriverID, SessionID, StintNumber, CarID, StartTime, EndTime) VALUES (@StintID, @StartingLap, @TotalNumberOfLaps, @NumberOfGreenLaps, @AverageLaptime, @SanitizedAverageLaptime, @LaptimeDegradation, @DriverID, @SessionID, @StintNumber, @CarID, @StartTime, @EndTime)")
    ' AddWithValue infers each parameter type from the value: String becomes NVarChar, Integer
    ' becomes Int and Double becomes Float.
    myCommand.Parameters.AddWithValue("@StintID", StintID)
    myCommand.Parameters.AddWithValue("@StartingLap", StartingLap)
    myCommand.Parameters.AddWithValue("@TotalNumberOfLaps", TotalNumberOfLaps)
    myCommand.Parameters.AddWithValue("@NumberOfGreenLaps", NumberOfGreenLaps)
    myCommand.Parameters.AddWithValue("@AverageLaptime", AverageLaptime)
    myCommand.Parameters.AddWithValue("@SanitizedAverageLaptime", SanitizedAverageLaptime)
    myCommand.Parameters.AddWithValue("@LaptimeDegradation", LaptimeDegradation)
    myCommand.Parameters.AddWithValue("@DriverID", DriverID)
    myCommand.Parameters.AddWithValue("@SessionID", SessionID)
    myCommand.Parameters.AddWithValue("@StintNumber", StintNumber)
    myCommand.Parameters.AddWithValue("@CarID", CarID)
    myCommand.Parameters.AddWithValue("@StartTime", StartTime)
    myCommand.Parameters.AddWithValue("@EndTime", EndTime)
    ' Returned undisposed, so ownership of the command passes to the caller.
    Return myCommand
  End Function

  ''' <summary>
  ''' SQL Server lets one named parameter appear several times in a statement, so thirteen
  ''' parameters cover all sixteen placeholders (thirteen in SET plus three in WHERE).
  ''' </summary>
  Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
    ' StintID, CarID and SessionID appear in both SET and WHERE, each bound to a single
    ' parameter, so the matched row keeps those values and only the other ten columns change. If
    ' no row matches all three, nothing is updated.
    Dim myCommand As New SqlCommand("UPDATE Stint SET StintID=@StintID, StartingLap=@StartingLap, TotalNumberOfLaps=@TotalNumberOfLaps, NumberOfGreenLaps=@NumberOfGreenLaps, AverageLaptime=@AverageLaptime, SanitizedAverageLaptime=@SanitizedAverageLaptime, LaptimeDegradation=@LaptimeDegradation, DriverID=@DriverID, SessionID=@SessionID, StintNumber=@StintNumber, CarID=@CarID, StartTime=@StartTime, EndTime=@EndTime WHERE (StintID=@StintID AND CarID=@CarID AND SessionID=@SessionID)")
    ' This single @StintID value feeds both the SET assignment and the WHERE comparison, so this
    ' command cannot change a stint's ID.
    myCommand.Parameters.AddWithValue("@StintID", StintID)
    myCommand.Parameters.AddWithValue("@StartingLap", StartingLap)
    myCommand.Parameters.AddWithValue("@TotalNumberOfLaps", TotalNumberOfLaps)
    myCommand.Parameters.AddWithValue("@NumberOfGreenLaps", NumberOfGreenLaps)
    myCommand.Parameters.AddWithValue("@AverageLaptime", AverageLaptime)
    myCommand.Parameters.AddWithValue("@SanitizedAverageLaptime", SanitizedAverageLaptime)
    myCommand.Parameters.AddWithValue("@LaptimeDegradation", LaptimeDegradation)
    ' DriverID is outside the WHERE clause, so its new value simply overwrites the stored one on
    ' the matched row.
    myCommand.Parameters.AddWithValue("@DriverID", DriverID)
    myCommand.Parameters.AddWithValue("@SessionID", SessionID)
    myCommand.Parameters.AddWithValue("@StintNumber", StintNumber)
    myCommand.Parameters.AddWithValue("@CarID", CarID)
    myCommand.Parameters.AddWithValue("@StartTime", StartTime)
    myCommand.Parameters.AddWithValue("@EndTime", EndTime)
    ' The affected-row count from ExecuteNonQuery tells the caller whether a row matched; zero
    ' means no stint is stored under these three key values.
    Return myCommand
  End Function

  ''' <summary>
  ''' Mirrors the SQL Server insert column for column. Microsoft.Data.Sqlite accepts the same
  ''' @-prefixed names, so the statement text is identical.
  ''' </summary>
  Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
    Dim myCommand As New SqliteCommand("INSERT INTO Stint (StintID, StartingLap, TotalNumberOfLaps, NumberOfGreenLaps, AverageLaptime, SanitizedAverageLaptime, LaptimeDegradation, DriverID, SessionID, StintNumber, CarID, StartTime, EndTime) VALUES (@StintID, @StartingLap, @TotalNumberOfLaps, @NumberOfGreenLaps, @AverageLaptime, @SanitizedAverageLaptime, @LaptimeDegradation, @DriverID, @SessionID, @StintNumber, @CarID, @StartTime, @EndTime)")
    ' StintID is already text, so ToString yields the same value the SQL Server commands bind.
    myCommand.Parameters.AddWithValue("@StintID", StintID.ToString)
    ' Integer values bind as SQLite INTEGER and Double values as REAL.
    myCommand.Parameters.AddWithValue("@StartingLap", StartingLap)
    myCommand.Parameters.AddWithValue("@TotalNumberOfLaps", TotalNumberOfLaps)
    myCommand.Parameters.AddWithValue("@NumberOfGreenLaps", NumberOfGreenLaps)
    myCommand.Parameters.AddWithValue("@AverageLaptime", AverageLaptime)
    myCommand.Parameters.AddWithValue("@SanitizedAverageLaptime", SanitizedAverageLaptime)
    myCommand.Parameters.AddWithValue("@LaptimeDegradation", LaptimeDegradation)
    myCommand.Parameters.AddWithValue("@DriverID", DriverID)
    ' SessionID is bound as the same hyphenated text on both backends, so a session's key text is
    ' identical whichever database holds the row.
    myCommand.Parameters.AddWithValue("@SessionID", SessionID)
    myCommand.Parameters.AddWithValue("@StintNumber", StintNumber)
    myCommand.Parameters.AddWithValue("@CarID", CarID)
    myCommand.Parameters.AddWithValue("@StartTime", StartTime)
    myCommand.Parameters.AddWithValue("@EndTime", EndTime)
    ' As with the SQL Server commands, the caller supplies the connection and disposes the
    ' command.
    Return myCommand
  End Function

  Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
    ' Same keying as the SQL Server update: the three identifying columns are rewritten with the
    ' values they were matched on.
    Dim myCommand As New SqliteCommand("UPDATE Stint SET StintID=@StintID, StartingLap=@StartingLap, TotalNumberOfLaps=@TotalNumberOfLaps, NumberOfGreenLaps=@NumberOfGreenLaps, AverageLaptime=@AverageLaptime, SanitizedAverageLaptime=@SanitizedAverageLaptime, LaptimeDegradation=@LaptimeDegradation, DriverID=@DriverID, SessionID=@SessionID, StintNumber=@StintNumber, CarID=@CarID, StartTime=@StartTime, EndTime=@EndTime WHERE (StintID=@StintID AND CarID=@CarID AND SessionID=@SessionID)")
    ' StintID is already text, so ToString yields the same value the SQL Server update binds.
    myCommand.Parameters.AddWithValue("@StintID", StintID.ToString)
    myCommand.Parameters.AddWithValue("@StartingLap", StartingLap)
    myCommand.Parameters.AddWithValue("@TotalNumberOfLaps", TotalNumberOfLaps)
    myCommand.Parameters.AddWithValue("@NumberOfGreenLaps", NumberOfGreenLaps)
    myCommand.Parameters.AddWithValue("@AverageLaptime", AverageLaptime)
    myCommand.Parameters.AddWithValue("@SanitizedAverageLaptime", SanitizedAverageLaptime)
    myCommand.Parameters.AddWithValue("@LaptimeDegradation", LaptimeDegradation)
    myCommand.Parameters.AddWithValue("@DriverID", DriverID)
    myCommand.Parameters.AddWithValue("@SessionID", SessionID)
    myCommand.Parameters.AddWithValue("@StintNumber", StintNumber)
    ' CarID is one of the WHERE keys; if it differs from the stored text, the update changes no
    ' row.
    myCommand.Parameters.AddWithValue("@CarID", CarID)
    myCommand.Parameters.AddWithValue("@StartTime", StartTime)
    myCommand.Parameters.AddWithValue("@EndTime", EndTime)
    Return myCommand
  End Function

End Class
