' Describes one lap of one car in one session and turns it into an INSERT or UPDATE against
' LapTable, for SQL Server or SQLite. The constructor copies 21 values into public settable
' properties. Each Generate* method reads those properties at call time, so changing a property
' before generating changes the command. UPDATEs find the row by LapID, CarID and SessionID
' together and never change those three columns. The SQL Server commands write 17 columns, while
' the SQLite commands write 21, adding PowerMode, JokerLap, TimeOfDay and TrackLimits.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

''' <summary>
''' The attribute names "LapTable", which is the same table used in every SQL statement below.
''' </summary>
<DataTable("LapTable")>
Public Class DB_LapMessage
    Inherits DB_AbstractInsertUpdateCheckMessage

#Region "Properties"

    ''' <summary>
    ''' Each DataColumn attribute gives a column name and a .NET type. Several column names differ
    ''' from their property names (LapTime is "Laptime", IsPitLap is "Pit", PIC is
    ''' "PositionInClass", and the Is* flags drop the prefix). The column names, not the property
    ''' names, are the ones used in the SQL text.
    ''' </summary>
    <DataColumn("LapID", GetType(String))>
    Public Property LapID As String
    <DataColumn("SessionID", GetType(String))>
    Public Property SessionID As String
    <DataColumn("CarID", GetType(String))>
    Public Property CarID As String
    <DataColumn("DriverID", GetType(String))>
    Public Property DriverID As String
    <DataColumn("Laptime", GetType(Double))>
    Public Property LapTime As Double
    <DataColumn("TrackStatus", GetType(Integer))>
    Public Property TrackStatus As Integer
    <DataColumn("Pit", GetType(Boolean))>
    Public Property IsPitLap As Boolean
    <DataColumn("Position", GetType(Integer))>
    Public Property Position As Integer
    <DataColumn("PositionInClass", GetType(Integer))>
    Public Property PIC As Integer
    <DataColumn("ElapsedTime", GetType(Double))>
    Public Property ElapsedTime As Double
    <DataColumn("LapNumber", GetType(Integer))>
    Public Property LapNumber As Integer
    <DataColumn("NumberOfCarsPassed", GetType(Integer))>
    Public Property NumberOfCarsPassed As Integer
    <DataColumn("NumberOfCarsPassedBy", GetType(Integer))>
    Public Property NumberOfCarsPassedBy As Integer
    <DataColumn("InLap", GetType(Boolean))>
    Public Property IsInLap As Boolean
    <DataColumn("OutLap", GetType(Boolean))>
    Public Property IsOutLap As Boolean
    <DataColumn("TrackLimits", GetType(Boolean))>
    Public Property IsTrackLimits As Boolean
    ''' <summary>
    ''' StintID is held as a Guid. The SQL Server methods bind the Guid itself, which AddWithValue
    ''' maps to uniqueidentifier, whereas the SQLite methods bind StintID.ToString, so SQLite stores
    ''' the value as text.
    ''' </summary>
    <DataColumn("StintID", GetType(Guid))>
    Public Property StintID As Guid
    <DataColumn("EnabledForCalculations", GetType(Boolean))>
    Public Property EnabledForCalculations As Boolean

    ''' <summary>
    ''' This column and the next three (JokerLap, TimeOfDay, TrackLimits) are written only by the
    ''' SQLite methods. The SQL Server insert and update leave them out, so values set on these
    ''' properties never reach a SQL Server row.
    ''' </summary>
    <DataColumn("PowerMode", GetType(Integer))>
    Public Property PowerMode As Integer
    <DataColumn("JokerLap", GetType(Boolean))>
    Public Property IsJokerLap As Boolean
    <DataColumn("TimeOfDay", GetType(Double))>
    Public Property TimeOfDay As Double

#End Region

    ''' <summary>
    ''' Takes the lap ID as a Guid and stores its default string form, the 36-character hyphenated
    ''' layout, so a given Guid always yields the same LapID text. The same string is also passed to
    ''' the base constructor.
    ''' </summary>
    Public Sub New(ByVal aLapID As Guid, ByVal aSessionID As String, ByVal aCarID As String, ByVal aDriverID As String, _
                   ByVal aLaptime As Double, ByVal aTrackStatus As Integer, ByVal aPit As Boolean, _
                   ByVal aPosition As Integer, ByVal aPIC As Integer, _
                   ByVal anElapsedTime As Double, ByVal aLapNumber As Integer, _
                   ByVal aNumberOfCarsPassed As Integer, ByVal aNumberOfCarsPassedBy As Integer, _
                   ByVal aIsInLap As Boolean, ByVal aIsOutLap As Boolean, ByVal aStintID As Guid, _
                   ByVal anEnabledForCalculations As Boolean, ByVal aPowerMode As Integer, _
                   ByVal anIsJokerLap As Boolean, ByVal anIsTrackLimits As Boolean, ByVal aTimeOfDay As Double)
        MyBase.New(aLapID.ToString)

        LapID = aLapID.ToString
        SessionID = aSessionID
        CarID = aCarID
        DriverID = aDriverID
        LapTime = aLaptime
        TrackStatus = aTrackStatus
        IsPitLap = aPit
        Position = aPosition
        PIC = aPIC
        ElapsedTime = anElapsedTime
        LapNumber = aLapNumber
        NumberOfCarsPassed = aNumberOfCarsPassed
        NumberOfCarsPassedBy = aNumberOfCarsPassedBy
        IsInLap = aIsInLap
        IsOutLap = aIsOutLap
        StintID = aStintID
        EnabledForCalculations = anEnabledForCalculations
        PowerMode = aPowerMode
        IsJokerLap = anIsJokerLap
        IsTrackLimits = anIsTrackLimits
        TimeOfDay = aTimeOfDay

    End Sub

#Region "Command Generation"

    ''' <summary>
    ''' Writes 17 of the 21 properties. AddWithValue infers the SQL Server type from each .NET
    ''' value: for example, a Double LapTime such as 92.431 binds as float, an Integer Position as
    ''' int, and a Boolean flag as bit.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim aInsertCommand As New SqlCommand("INSERT INTO LapTable (LapID, SessionID, CarID, DriverID, Laptime, TrackStatus, Pit, Position, PositionInClass, ElapsedTime, LapNumber, NumberOfCarsPassed, NumberOfCarsPassedBy, InLap, OutLap, StintID, EnabledForCalculations) VALUES (@LapID, @SessionID, @CarID, @DriverID, @Laptime, @TrackStatus, @Pit, @Position, @PositionInClass, @ElapsedTime, @LapNumber, @NumberOfCarsPassed, @NumberOfCarsPassedBy, @InLap, @OutLap, @StintID, @EnabledForCalculations)")

        aInsertCommand.Parameters.AddWithValue("@LapID", LapID)
        aInsertCommand.Parameters.AddWithValue("@SessionID", SessionID)
        aInsertCommand.Parameters.AddWithValue("@CarID", CarID)
        aInsertCommand.Parameters.AddWithValue("@DriverID", DriverID)
        aInsertCommand.Parameters.AddWithValue("@Laptime", LapTime)
        aInsertCommand.Parameters.AddWithValue("@TrackStatus", TrackStatus)
        aInsertCommand.Parameters.AddWithValue("@Pit", IsPitLap)
        aInsertCommand.Parameters.AddWithValue("@Position", Position)
        aInsertCommand.Parameters.AddWithValue("@PositionInClass", PIC)
        aInsertCommand.Parameters.AddWithValue("@ElapsedTime", ElapsedTime)
        aInsertCommand.Parameters.AddWithValue("@LapNumber", LapNumber)
        aInsertCommand.Parameters.AddWithValue("@NumberOfCarsPassed", NumberOfCarsPassed)
        aInsertCommand.Parameters.AddWithValue("@NumberOfCarsPassedBy", NumberOfCarsPassedBy)
        aInsertCommand.Parameters.AddWithValue("@InLap", IsInLap)
        aInsertCommand.Parameters.AddWithValue("@OutLap", IsOutLap)
        aInsertCommand.Parameters.AddWithValue("@StintID", StintID)
        aInsertCommand.Parameters.AddWithValue("@EnabledForCalculations", EnabledForCalculations)

        Return aInsertCommand
    End Function

    ''' <summary>
    ''' Matches the row on LapID, CarID and SessionID together, so a row with the same lap ID under
    ''' another car or session is left untouched. Those three values appear only in the WHERE
    ''' clause, and the other 14 columns, DriverID included, are overwritten.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim aUpdateCommand As New SqlCommand("UPDATE LapTable SET DriverID=@DriverID, Laptime=@Laptime, TrackStatus=@TrackStatus, Pit=@Pit, Position=@Position, PositionInClass=@PositionInClass, ElapsedTime=@ElapsedTime, LapNumber=@LapNumber, NumberOfCarsPassed=@NumberOfCarsPassed, NumberOfCarsPassedBy=@NumberOfCarsPassedBy, InLap=@InLap, OutLap=@OutLap, StintID=@StintID, EnabledForCalculations=@EnabledForCalculations WHERE (LapID=@LapID AND CarID=@CarID AND SessionID=@SessionID) ")

        ' If no row has this LapID, CarID and SessionID combination, the UPDATE affects zero rows
        ' and changes nothing. It is not turned into an insert.
        aUpdateCommand.Parameters.AddWithValue("@LapID", LapID)
        aUpdateCommand.Parameters.AddWithValue("@SessionID", SessionID)
        aUpdateCommand.Parameters.AddWithValue("@CarID", CarID)
        aUpdateCommand.Parameters.AddWithValue("@DriverID", DriverID)
        aUpdateCommand.Parameters.AddWithValue("@Laptime", LapTime)
        aUpdateCommand.Parameters.AddWithValue("@TrackStatus", TrackStatus)
        aUpdateCommand.Parameters.AddWithValue("@Pit", IsPitLap)
        aUpdateCommand.Parameters.AddWithValue("@Position", Position)
        aUpdateCommand.Parameters.AddWithValue("@PositionInClass", PIC)
        aUpdateCommand.Parameters.AddWithValue("@ElapsedTime", ElapsedTime)
        aUpdateCommand.Parameters.AddWithValue("@LapNumber", LapNumber)
        aUpdateCommand.Parameters.AddWithValue("@NumberOfCarsPassed", NumberOfCarsPassed)
        aUpdateCommand.Parameters.AddWithValue("@NumberOfCarsPassedBy", NumberOfCarsPassedBy)
        aUpdateCommand.Parameters.AddWithValue("@InLap", IsInLap)
        aUpdateCommand.Parameters.AddWithValue("@OutLap", IsOutLap)
        aUpdateCommand.Parameters.AddWithValue("@StintID", StintID)
        aUpdateCommand.Parameters.AddWithValue("@EnabledForCalculations", EnabledForCalculations)

        Return aUpdateCommand
    End Function

    ''' <summary>
    ''' Writes the same 17 columns as the SQL Server insert plus PowerMode, JokerLap, TimeOfDay and
    ''' TrackLimits, for 21 columns in total. Any column added here needs both a placeholder in
    ''' VALUES and an AddWithValue with the same name below.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim aInsertCommand As New SqliteCommand("INSERT INTO LapTable (LapID, SessionID, CarID, DriverID, Laptime, TrackStatus, Pit, Position, PositionInClass, ElapsedTime, LapNumber, NumberOfCarsPassed, NumberOfCarsPassedBy, InLap, OutLap, StintID, EnabledForCalculations, PowerMode, JokerLap, TimeOfDay, TrackLimits) VALUES (@LapID, @SessionID, @CarID, @DriverID, @Laptime, @TrackStatus, @Pit, @Position, @PositionInClass, @ElapsedTime, @LapNumber, @NumberOfCarsPassed, @NumberOfCarsPassedBy, @InLap, @OutLap, @StintID, @EnabledForCalculations, @PowerMode, @JokerLap, @TimeOfDay, @TrackLimits)")

        aInsertCommand.Parameters.AddWithValue("@LapID", LapID)
        aInsertCommand.Parameters.AddWithValue("@SessionID", SessionID)
        aInsertCommand.Parameters.AddWithValue("@CarID", CarID)
        aInsertCommand.Parameters.AddWithValue("@DriverID", DriverID)
        aInsertCommand.Parameters.AddWithValue("@Laptime", LapTime)
        aInsertCommand.Parameters.AddWithValue("@TrackStatus", TrackStatus)
        aInsertCommand.Parameters.AddWithValue("@Pit", IsPitLap)
        aInsertCommand.Parameters.AddWithValue("@Position", Position)
        aInsertCommand.Parameters.AddWithValue("@PositionInClass", PIC)
        aInsertCommand.Parameters.AddWithValue("@ElapsedTime", ElapsedTime)
        aInsertCommand.Parameters.AddWithValue("@LapNumber", LapNumber)
        aInsertCommand.Parameters.AddWithValue("@NumberOfCarsPassed", NumberOfCarsPassed)
        aInsertCommand.Parameters.AddWithValue("@NumberOfCarsPassedBy", NumberOfCarsPassedBy)
        aInsertCommand.Parameters.AddWithValue("@InLap", IsInLap)
        aInsertCommand.Parameters.AddWithValue("@OutLap", IsOutLap)
        ' Binding the text form means SQLite stores StintID as a string. The update below binds
        ' the same text, so inserted rows and updated rows hold the same representation.
        aInsertCommand.Parameters.AddWithValue("@StintID", StintID.ToString)
        aInsertCommand.Parameters.AddWithValue("@EnabledForCalculations", EnabledForCalculations)
        aInsertCommand.Parameters.AddWithValue("@PowerMode", PowerMode)
        aInsertCommand.Parameters.AddWithValue("@JokerLap", IsJokerLap)
        aInsertCommand.Parameters.AddWithValue("@TimeOfDay", TimeOfDay)
        aInsertCommand.Parameters.AddWithValue("@TrackLimits", IsTrackLimits)

        Return aInsertCommand
    End Function

    ''' <summary>
    ''' Sets 18 columns: the 14 from the SQL Server update plus the four SQLite-only ones, again
    ''' keyed on LapID, CarID and SessionID. For example, changing PowerMode from 1 to 2 on this
    ''' object and then generating and running this command writes 2 into the existing row.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        Dim aUpdateCommand As New SqliteCommand("UPDATE LapTable SET DriverID=@DriverID, Laptime=@Laptime, TrackStatus=@TrackStatus, Pit=@Pit, Position=@Position, PositionInClass=@PositionInClass, ElapsedTime=@ElapsedTime, LapNumber=@LapNumber, NumberOfCarsPassed=@NumberOfCarsPassed, NumberOfCarsPassedBy=@NumberOfCarsPassedBy, InLap=@InLap, OutLap=@OutLap, StintID=@StintID, EnabledForCalculations=@EnabledForCalculations, PowerMode=@PowerMode, JokerLap=@JokerLap, TimeOfDay=@TimeOfDay,TrackLimits=@TrackLimits WHERE (LapID=@LapID AND CarID=@CarID AND SessionID=@SessionID) ")

        aUpdateCommand.Parameters.AddWithValue("@LapID", LapID)
        aUpdateCommand.Parameters.AddWithValue("@SessionID", SessionID)
        aUpdateCommand.Parameters.AddWithValue("@CarID", CarID)
        aUpdateCommand.Parameters.AddWithValue("@DriverID", DriverID)
        aUpdateCommand.Parameters.AddWithValue("@Laptime", LapTime)
        aUpdateCommand.Parameters.AddWithValue("@TrackStatus", TrackStatus)
        aUpdateCommand.Parameters.AddWithValue("@Pit", IsPitLap)
        aUpdateCommand.Parameters.AddWithValue("@Position", Position)
        aUpdateCommand.Parameters.AddWithValue("@PositionInClass", PIC)
        aUpdateCommand.Parameters.AddWithValue("@ElapsedTime", ElapsedTime)
        aUpdateCommand.Parameters.AddWithValue("@LapNumber", LapNumber)
        aUpdateCommand.Parameters.AddWithValue("@NumberOfCarsPassed", NumberOfCarsPassed)
        aUpdateCommand.Parameters.AddWithValue("@NumberOfCarsPassedBy", NumberOfCarsPassedBy)
        aUpdateCommand.Parameters.AddWithValue("@InLap", IsInLap)
        aUpdateCommand.Parameters.AddWithValue("@OutLap", IsOutLap)
        aUpdateCommand.Parameters.AddWithValue("@StintID", StintID.ToString)
        aUpdateCommand.Parameters.AddWithValue("@EnabledForCalculations", EnabledForCalculations)
        aUpdateCommand.Parameters.AddWithValue("@PowerMode", PowerMode)
        aUpdateCommand.Parameters.AddWithValue("@JokerLap", IsJokerLap)
        aUpdateCommand.Parameters.AddWithValue("@TimeOfDay", TimeOfDay)
        aUpdateCommand.Parameters.AddWithValue("@TrackLimits", IsTrackLimits)

        Return aUpdateCommand
    End Function

#End Region

End Class
