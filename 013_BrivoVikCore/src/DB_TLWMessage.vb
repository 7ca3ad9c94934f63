' Records one warning row for a car on a given lap, with session time, day time, warning type and
' location, and builds the matching INSERT into TLWsTable for SQL Server or SQLite. Only insert
' commands are produced and there is no update path, so each instance stands for a new row. A
' fresh Guid made at construction becomes the row's ID. Two instances with identical data
' therefore still get distinct IDs, while repeated Generate calls on one instance all reuse the
' same ID.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_TLWMessage
    Inherits DB_AbstractInsertionMessage

    ''' <summary>
    ''' The initializer runs once per instance, before the constructor body, so the ID stays fixed
    ''' for the object's lifetime.
    ''' </summary>
    Private myID As Guid = Guid.NewGuid
    Private mySessionID As String
    Private myCarID As String
    Private myLapNumber As Integer
    ''' <summary>
    ''' Both times are Doubles and go to SQL Server as float; nothing here sets or converts their
    ''' units.
    ''' </summary>
    Private mySessionTime As Double
    Private myDayTime As Double
    Private myWarningType As String
    Private myLocation As String

    ''' <summary>
    ''' Values are stored as given; nothing is validated, and no argument is passed to the base
    ''' constructor.
    ''' </summary>
    Public Sub New(aSessionID As String, aCarID As String, aLapNumber As Integer, aSessionTime As Double, aDayTime As Double, aWarningType As String, aLocation As String)
        mySessionID = aSessionID
        myCarID = aCarID
        myLapNumber = aLapNumber
        mySessionTime = aSessionTime
        myDayTime = aDayTime
        myWarningType = aWarningType
        myLocation = aLocation
    End Sub

    ''' <summary>
    ''' The Guid field is passed as a Guid value, so SqlClient sends it as uniqueidentifier, and
    ''' LapNumber is sent as int.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim aCOmmand As SqlCommand = New SqlCommand("INSERT INTO TLWsTable (ID, SessionID, CarID, LapNumber, SessionTime, DayTime, WarningType, Location) VALUES (@ID, @SessionID, @CarID, @LapNumber, @SessionTime, @DayTime, @WarningType, @Location)")
        aCOmmand.Parameters.AddWithValue("@ID", Me.myID)
        aCOmmand.Parameters.AddWithValue("@SessionID", Me.mySessionID)
        aCOmmand.Parameters.AddWithValue("@CarID", Me.myCarID)
        aCOmmand.Parameters.AddWithValue("@LapNumber", Me.myLapNumber)
        aCOmmand.Parameters.AddWithValue("@SessionTime", Me.mySessionTime)
        aCOmmand.Parameters.AddWithValue("@DayTime", Me.myDayTime)
        aCOmmand.Parameters.AddWithValue("@WarningType", Me.myWarningType)
        aCOmmand.Parameters.AddWithValue("@Location", Me.myLocation)
        Return aCOmmand
    End Function

    ''' <summary>
    ''' The SQL is identical to the SQL Server insert and is bound by parameter name through
    ''' Microsoft.Data.Sqlite.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim aCOmmand As SqliteCommand = New SqliteCommand("INSERT INTO TLWsTable (ID, SessionID, CarID, LapNumber, SessionTime, DayTime, WarningType, Location) VALUES (@ID, @SessionID, @CarID, @LapNumber, @SessionTime, @DayTime, @WarningType, @Location)")
        aCOmmand.Parameters.AddWithValue("@ID", Me.myID)
        aCOmmand.Parameters.AddWithValue("@SessionID", Me.mySessionID)
        aCOmmand.Parameters.AddWithValue("@CarID", Me.myCarID)
        aCOmmand.Parameters.AddWithValue("@LapNumber", Me.myLapNumber)
        aCOmmand.Parameters.AddWithValue("@SessionTime", Me.mySessionTime)
        aCOmmand.Parameters.AddWithValue("@DayTime", Me.myDayTime)
        aCOmmand.Parameters.AddWithValue("@WarningType", Me.myWarningType)
        aCOmmand.Parameters.AddWithValue("@Location", Me.myLocation)
        Return aCOmmand
    End Function

End Class
