Imports Microsoft.Data.Sqlite
Imports Microsoft.Data.SqlClient

''' <summary>
''' Insert-only message with no update command, so each instance writes one new PitStopTable row.
''' </summary>
<DataTableAttribute("PitStopTable")> Public Class DB_PitStopMessage
    Inherits DB_AbstractInsertionMessage

    ''' <summary>
    ''' Each property carries a column name and .NET type through its attribute, but both INSERT
    ''' statements below spell the same column names out by hand, so renaming a column means editing
    ''' the attribute and both SQL strings together.
    ''' </summary>
    <DataColumnAttribute("CarID", GetType(String))> Public Property CarID As String
    <DataColumnAttribute("PitStopIndex", GetType(Integer))> Public Property PitStopIndex As Integer
    <DataColumnAttribute("SessionID", GetType(String))> Public Property SessionID As String
    <DataColumnAttribute("InLapID", GetType(String))> Public Property InLapID As String
    <DataColumnAttribute("OutLapID", GetType(String))> Public Property OutLapID As String
    <DataColumnAttribute("InStintID", GetType(String))> Public Property InStintID As String
    <DataColumnAttribute("OutStintID", GetType(String))> Public Property OutStintID As String
    <DataColumnAttribute("StopTime", GetType(Double))> Public Property StopTime As Double
    <DataColumnAttribute("StopSessionElapsedTime", GetType(Double))> Public Property StopSessionElapsedTime As Double
    <DataColumnAttribute("StopTimeOfDay", GetType(Double))> Public Property StopTimeOfDay As Double
    <DataColumnAttribute("FuelOnly", GetType(Boolean))> Public Property FuelOnly As Boolean

    ''' <summary>
    ''' Argument order differs from column order: the three times come before the lap IDs, and the
    ''' stint IDs come last. Swapping two String or two Double arguments still compiles.
    ''' </summary>
    Public Sub New(aCarID As String, aPitStopIndex As Integer, aStopTime As Double, aStopSessionElapsedTime As Double, aStopTimeOfDay As Double, anInLapID As String, anOutLapID As String, aSessionID As String, aIsFuelOnly As Boolean, anInStintID As String, anOutStintID As String)
        MyBase.New()
        ' Arguments are copied straight into the properties with no checks, so empty IDs, negative
        ' indexes or any Double value reach the insert unchanged.
        Me.CarID = aCarID
        Me.PitStopIndex = aPitStopIndex
        Me.StopTime = aStopTime
        Me.StopSessionElapsedTime = aStopSessionElapsedTime
        Me.StopTimeOfDay = aStopTimeOfDay
        Me.InLapID = anInLapID
        Me.OutLapID = anOutLapID
        Me.SessionID = aSessionID
        Me.FuelOnly = aIsFuelOnly
        Me.InStintID = anInStintID
        Me.OutStintID = anOutStintID
    End Sub

    ''' <summary>
    ''' InStintID and OutStintID are not written to SQL Server; only the SQLite insert carries them.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        ' The command is built without a connection or transaction, so the caller must attach both
        ' before executing it. The caller also owns the returned object and disposes it.
        Dim lSqlCommand As New SqlCommand("INSERT INTO PitStopTable (CarID, PitStopIndex, InLapID, OutLapID, StopTime, StopSessionElapsedTime, StopTimeOfDay, SessionID, FuelOnly) VALUES (@CarID, @PitStopIndex, @InLapID, @OutLapID, @StopTime, @StopSessionElapsedTime, @StopTimeOfDay, @SessionID, @FuelOnly)")
        ' Parameters bind by name, so the order of these AddWithValue calls does not have to
        ' follow the column list. AddWithValue infers the SQL type from the runtime value: String
        ' becomes NVarChar, Integer becomes Int, and Double becomes Float.
        lSqlCommand.Parameters.AddWithValue("@CarID", Me.CarID)
        lSqlCommand.Parameters.AddWithValue("@PitStopIndex", Me.PitStopIndex)
        lSqlCommand.Parameters.AddWithValue("@InLapID", Me.InLapID)
        lSqlCommand.Parameters.AddWithValue("@OutLapID", Me.OutLapID)
        lSqlCommand.Parameters.AddWithValue("@StopTime", Me.StopTime)
        lSqlCommand.Parameters.AddWithValue("@StopSessionElapsedTime", Me.StopSessionElapsedTime)
        lSqlCommand.Parameters.AddWithValue("@StopTimeOfDay", Me.StopTimeOfDay)
        lSqlCommand.Parameters.AddWithValue("@SessionID", Me.SessionID)
        ' A Boolean value is inferred as a bit parameter, so FuelOnly is stored as 1 or 0.
        lSqlCommand.Parameters.AddWithValue("@FuelOnly", Me.FuelOnly)
        Return lSqlCommand
    End Function

    ''' <summary>
    ''' Every VALUES placeholder needs a parameter of the same name here, or the command fails when
    ''' executed.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        ' The column list is the SQL Server one with InStintID and OutStintID appended. Each
        ' VALUES placeholder lines up by position with its column, so a column added in the middle
        ' needs its placeholder at the same spot.
        Dim lSqlCommand As New SqliteCommand("INSERT INTO PitStopTable (CarID, PitStopIndex, InLapID, OutLapID, StopTime, StopSessionElapsedTime, StopTimeOfDay, SessionID, FuelOnly, InStintID, OutStintID) VALUES (@CarID, @PitStopIndex, @InLapID, @OutLapID, @StopTime, @StopSessionElapsedTime, @StopTimeOfDay, @SessionID, @FuelOnly, @InStintID, @OutStintID)")
        lSqlCommand.Parameters.AddWithValue("@CarID", Me.CarID)
        lSqlCommand.Parameters.AddWithValue("@PitStopIndex", Me.PitStopIndex)
        lSqlCommand.Parameters.AddWithValue("@InLapID", Me.InLapID)
        lSqlCommand.Parameters.AddWithValue("@OutLapID", Me.OutLapID)
        lSqlCommand.Parameters.AddWithValue("@StopTime", Me.StopTime)
        lSqlCommand.Parameters.AddWithValue("@StopSessionElapsedTime", Me.StopSessionElapsedTime)
        lSqlCommand.Parameters.AddWithValue("@StopTimeOfDay", Me.StopTimeOfDay)
        lSqlCommand.Parameters.AddWithValue("@SessionID", Me.SessionID)
        lSqlCommand.Parameters.AddWithValue("@FuelOnly", Me.FuelOnly)
        ' These two parameters exist only in this command. A row written through the SQL Server
        ' path has no stint IDs to carry over.
        lSqlCommand.Parameters.AddWithValue("@InStintID", Me.InStintID)
        lSqlCommand.Parameters.AddWithValue("@OutStintID", Me.OutStintID)
        ' Like the SQL Server version, this command has no connection attached, so the caller
        ' supplies one before running it.
        Return lSqlCommand
    End Function
End Class
