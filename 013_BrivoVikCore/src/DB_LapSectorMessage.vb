' Holds one timing-sector record of a lap and turns it into parameterized INSERT or UPDATE
' commands for LapSectorTable, on either SQL Server or SQLite. The constructor sets every column
' value up front. After that, the four generator methods can be called in any order, and each
' builds a fresh command from the same properties. A row is identified by the lap GUID together
' with the sector name. That pair forms the key passed to the base class and is also the filter in
' both UPDATE statements.
Imports Microsoft.Data.Sqlite
Imports Microsoft.Data.SqlClient

''' <summary>
''' The attributes map the class to LapSectorTable and each property to a column name and .NET type.
''' The SQL text below names the columns again directly, so renaming a column means changing both
''' the attribute and every statement.
''' </summary>
<DataTableAttribute("LapSectorTable")> Public Class DB_LapSectorMessage
    Inherits DB_AbstractInsertUpdateCheckMessage

    <DataColumnAttribute("SectorName", GetType(String))> Public Property SectorName As String
    ''' <summary>
    ''' LapID keeps the GUID's string form, because the constructor calls ToString. As a result,
    ''' inserts and the UPDATE filters compare text.
    ''' </summary>
    <DataColumnAttribute("LapID", GetType(String))> Public Property LapID As String
    <DataColumnAttribute("SectorTime", GetType(Double))> Public Property SectorTime As Double
    <DataColumnAttribute("Pit", GetType(Boolean))> Public Property Pit As Boolean
    <DataColumnAttribute("SectorSpeed", GetType(Double))> Public Property SectorSpeed As Double = -1
    <DataColumnAttribute("TrackStatus", GetType(Integer))> Public Property TrackStatus As Integer
    <DataColumnAttribute("SectorExitTime", GetType(Double))> Public Property SectorExitTime As Double
    <DataColumnAttribute("SectorType", GetType(Integer))> Public Property SectorType As Integer
    <DataColumnAttribute("TimeOfDay", GetType(Double))> Public Property TimeOfDay As Double

    Public Sub New(aSectorName As String, aLapID As Guid, aSectorTime As Double, aIsPit As Boolean, aSectorSpeed As Double, aTrackStatus As Integer, aSectorExitTime As Double, aSectorType As Integer, aTimeOfDay As Double)
        ' The base key is the lap GUID text followed directly by the sector name, with no
        ' separator. For example, GUID text g and sector "S2" give g & "S2".
        MyBase.New(aLapID.ToString() & aSectorName)
        Me.SectorName = aSectorName
        Me.LapID = aLapID.ToString
        Me.SectorTime = aSectorTime
        Me.Pit = aIsPit
        Me.SectorSpeed = aSectorSpeed
        Me.TrackStatus = aTrackStatus
        Me.SectorExitTime = aSectorExitTime
        Me.SectorType = aSectorType
        Me.TimeOfDay = aTimeOfDay
    End Sub

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        ' Writes eight columns and leaves TimeOfDay out of the statement. AddWithValue infers each
        ' parameter type from its value: Double becomes float, Boolean becomes bit, Integer
        ' becomes int and String becomes nvarchar.
        Dim lSqlCommand As New SqlCommand("INSERT INTO LapSectorTable (SectorName, LapID, SectorTime, Pit, SectorSpeed, TrackStatus, SectorExitTime, SectorType) VALUES (@SectorName, @LapID, @SectorTime, @Pit, @SectorSpeed, @TrackStatus, @SectorExitTime, @SectorType)")
        lSqlCommand.Parameters.AddWithValue("@SectorName", Me.SectorName)
        lSqlCommand.Parameters.AddWithValue("@LapID", Me.LapID)
        lSqlCommand.Parameters.AddWithValue("@SectorTime", Me.SectorTime)
        lSqlCommand.Parameters.AddWithValue("@Pit", Me.Pit)
        lSqlCommand.Parameters.AddWithValue("@SectorSpeed", Me.SectorSpeed)
        lSqlCommand.Parameters.AddWithValue("@TrackStatus", Me.TrackStatus)
        lSqlCommand.Parameters.AddWithValue("@SectorExitTime", Me.SectorExitTime)
        lSqlCommand.Parameters.AddWithValue("@SectorType", Me.SectorType)
        Return lSqlCommand
    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        ' The SQLite insert writes the same columns as the SQL Server version plus TimeOfDay, nine
        ' in all, with matching parameter names.
        Dim lSqlCommand As New SqliteCommand("INSERT INTO LapSectorTable (SectorName, LapID, SectorTime, Pit, SectorSpeed, TrackStatus, SectorExitTime, SectorType, TimeOfDay) VALUES (@SectorName, @LapID, @SectorTime, @Pit, @SectorSpeed, @TrackStatus, @SectorExitTime, @SectorType, @TimeOfDay)")
        lSqlCommand.Parameters.AddWithValue("@SectorName", Me.SectorName)
        lSqlCommand.Parameters.AddWithValue("@LapID", Me.LapID)
        lSqlCommand.Parameters.AddWithValue("@SectorTime", Me.SectorTime)
        lSqlCommand.Parameters.AddWithValue("@Pit", Me.Pit)
        lSqlCommand.Parameters.AddWithValue("@SectorSpeed", Me.SectorSpeed)
        lSqlCommand.Parameters.AddWithValue("@TrackStatus", Me.TrackStatus)
        lSqlCommand.Parameters.AddWithValue("@SectorExitTime", Me.SectorExitTime)
        lSqlCommand.Parameters.AddWithValue("@SectorType", Me.SectorType)
        lSqlCommand.Parameters.AddWithValue("@TimeOfDay", Me.TimeOfDay)
        Return lSqlCommand
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        ' Overwrites every non-key column of the row whose LapID and SectorName match; the key
        ' columns themselves are never changed. If no row matches, zero rows are affected and
        ' nothing is inserted.
        Dim lSqlCommand As New SqlCommand("UPDATE LapSectorTable SET SectorTime=@SectorTime, Pit=@Pit, SectorSpeed=@SectorSpeed, TrackStatus=@TrackStatus, SectorExitTime=@SectorExitTime, SectorType=@SectorType WHERE (LapID=@LapID AND SectorName=@SectorName) ")
        lSqlCommand.Parameters.AddWithValue("@SectorName", Me.SectorName)
        lSqlCommand.Parameters.AddWithValue("@LapID", Me.LapID)
        lSqlCommand.Parameters.AddWithValue("@SectorTime", Me.SectorTime)
        lSqlCommand.Parameters.AddWithValue("@Pit", Me.Pit)
        lSqlCommand.Parameters.AddWithValue("@SectorSpeed", Me.SectorSpeed)
        lSqlCommand.Parameters.AddWithValue("@TrackStatus", Me.TrackStatus)
        lSqlCommand.Parameters.AddWithValue("@SectorExitTime", Me.SectorExitTime)
        lSqlCommand.Parameters.AddWithValue("@SectorType", Me.SectorType)
        Return lSqlCommand
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        ' Same as the SQL Server update, but it also sets TimeOfDay.
        Dim lSqlCommand As New SqliteCommand("UPDATE LapSectorTable SET SectorTime=@SectorTime, Pit=@Pit, SectorSpeed=@SectorSpeed, TrackStatus=@TrackStatus, SectorExitTime=@SectorExitTime, SectorType=@SectorType, TimeOfDay=@TimeOfDay WHERE (LapID=@LapID AND SectorName=@SectorName) ")
        lSqlCommand.Parameters.AddWithValue("@SectorName", Me.SectorName)
        lSqlCommand.Parameters.AddWithValue("@LapID", Me.LapID)
        lSqlCommand.Parameters.AddWithValue("@SectorTime", Me.SectorTime)
        lSqlCommand.Parameters.AddWithValue("@Pit", Me.Pit)
        lSqlCommand.Parameters.AddWithValue("@SectorSpeed", Me.SectorSpeed)
        lSqlCommand.Parameters.AddWithValue("@TrackStatus", Me.TrackStatus)
        lSqlCommand.Parameters.AddWithValue("@SectorExitTime", Me.SectorExitTime)
        lSqlCommand.Parameters.AddWithValue("@SectorType", Me.SectorType)
        lSqlCommand.Parameters.AddWithValue("@TimeOfDay", Me.TimeOfDay)
        Return lSqlCommand
    End Function
End Class
