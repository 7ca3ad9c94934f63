' Holds one speed-trap reading for a lap and produces parameterised INSERT and UPDATE commands
' against SpeedTrapTable for both SQL Server and SQLite. The table and column attributes carry the
' same names that the SQL text uses, so a renamed column has to be changed in both places. The
' constructor sets all six values and derives the string passed to the base from the lap and the
' trap name. Each Generate function then reads the current property values, and the update finds a
' row by LapID plus SpeedTrapName and rewrites the other four columns.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

<DataTableAttribute("SpeedTrapTable")>
Public Class DB_SpeedTrapMessage
  Inherits DB_AbstractInsertUpdateCheckMessage

#Region "Properties"

  Private _SpeedTrapName As String
  <DataColumnAttribute("SpeedTrapName", GetType(String))>
  Public Property SpeedTrapName() As String
    Get
      Return _SpeedTrapName
    End Get
    Set(ByVal value As String)
      _SpeedTrapName = value
    End Set
  End Property

  Private _LapID As String
  <DataColumnAttribute("LapID", GetType(String))>
  Public Property LapID() As String
    Get
      Return _LapID
    End Get
    Set(ByVal value As String)
      _LapID = value
    End Set
  End Property

  Private _Speed As Double
  <DataColumnAttribute("Speed", GetType(Double))>
  Public Property Speed() As Double
    Get
      Return _Speed
    End Get
    Set(ByVal value As Double)
      _Speed = value
    End Set
  End Property

  Private _TrackStatus As Integer
  <DataColumnAttribute("TrackStatus", GetType(Integer))>
  Public Property TrackStatus() As Integer
    Get
      Return _TrackStatus
    End Get
    Set(ByVal value As Integer)
      _TrackStatus = value
    End Set
  End Property

  Private _CrossingTime As Double
  ''' <summary>
  ''' The column is named SpeedTrapCrossingTime although the property is CrossingTime, and the SQL
  ''' parameter uses the column name.
  ''' </summary>
  <DataColumnAttribute("SpeedTrapCrossingTime", GetType(Double))>
  Public Property CrossingTime() As Double
    Get
      Return _CrossingTime
    End Get
    Set(ByVal value As Double)
      _CrossingTime = value
    End Set
  End Property

  Private _SectorType As Integer
  <DataColumnAttribute("SectorType", GetType(Integer))>
  Public Property SectorType() As Integer
    Get
      Return _SectorType
    End Get
    Set(ByVal value As Integer)
      _SectorType = value
    End Set
  End Property

#End Region

  ''' <summary>
  ''' LapID arrives as a Guid but is kept as its default hyphenated string, so the LapID column
  ''' holds text. The base string is that text, then the trap name, then "b": a lap whose Guid text
  ''' is G and trap "ST1" give G followed by "ST1b".
  ''' </summary>
  Public Sub New(ByVal aSpeedTrapName As String, ByVal aLapID As Guid, ByVal aSpeed As Double, ByVal aTrackStatus As Integer, ByVal aCrossingTime As Double, aSectorType As Integer)
    MyBase.New(aLapID.ToString + aSpeedTrapName + "b")
    SpeedTrapName = aSpeedTrapName
    LapID = aLapID.ToString
    Speed = aSpeed
    TrackStatus = aTrackStatus
    CrossingTime = aCrossingTime
    SectorType = aSectorType
  End Sub

  Public Overrides Function GenerateInsertCommand_SQLServer() As Microsoft.Data.SqlClient.SqlCommand
    ' Binding is by name, so the order of the AddWithValue calls need not match the column list.
    ' Speed and CrossingTime are bound as Double, and TrackStatus and SectorType as Integer.
    Dim myCommand As New SqlCommand("INSERT INTO SpeedTrapTable (SpeedTrapName, LapID, Speed, TrackStatus, SpeedTrapCrossingTime, SectorType) VALUES (@SpeedTrapName, @LapID, @Speed, @TrackStatus, @SpeedTrapCrossingTime, @SectorType)")
    myCommand.Parameters.AddWithValue("@SpeedTrapName", SpeedTrapName)
    myCommand.Parameters.AddWithValue("@LapID", LapID)
    myCommand.Parameters.AddWithValue("@Speed", Speed)
    myCommand.Parameters.AddWithValue("@TrackStatus", TrackStatus)
    myCommand.Parameters.AddWithValue("@SpeedTrapCrossingTime", CrossingTime)
    myCommand.Parameters.AddWithValue("@SectorType", SectorType)
    Return myCommand
  End Function

  Public Overrides Function GenerateInsertCommand_SQLite() As Microsoft.Data.Sqlite.SqliteCommand
    ' The statement text and parameters match the SQL Server insert exactly, so a schema change
    ' has to touch both.
    Dim myCommand As New SqliteCommand("INSERT INTO SpeedTrapTable (SpeedTrapName, LapID, Speed, TrackStatus, SpeedTrapCrossingTime, SectorType) VALUES (@SpeedTrapName, @LapID, @Speed, @TrackStatus, @SpeedTrapCrossingTime, @SectorType)")
    myCommand.Parameters.AddWithValue("@SpeedTrapName", SpeedTrapName)
    myCommand.Parameters.AddWithValue("@LapID", LapID)
    myCommand.Parameters.AddWithValue("@Speed", Speed)
    myCommand.Parameters.AddWithValue("@TrackStatus", TrackStatus)
    myCommand.Parameters.AddWithValue("@SpeedTrapCrossingTime", CrossingTime)
    myCommand.Parameters.AddWithValue("@SectorType", SectorType)
    Return myCommand
  End Function

  Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
    ' LapID and SpeedTrapName form the match condition and are never changed here; a reading for a
    ' lap and trap that has no existing row updates nothing.
    Dim myCommand As New SqlCommand("UPDATE SpeedTrapTable SET Speed=@Speed, TrackStatus=@TrackStatus, SpeedTrapCrossingTime=@SpeedTrapCrossingTime, SectorType=@SectorType WHERE (LapID=@LapID AND SpeedTrapName=@SpeedTrapName) ")
    myCommand.Parameters.AddWithValue("@SpeedTrapName", SpeedTrapName)
    myCommand.Parameters.AddWithValue("@LapID", LapID)
    myCommand.Parameters.AddWithValue("@Speed", Speed)
    myCommand.Parameters.AddWithValue("@TrackStatus", TrackStatus)
    myCommand.Parameters.AddWithValue("@SpeedTrapCrossingTime", CrossingTime)
    myCommand.Parameters.AddWithValue("@SectorType", SectorType)
    Return myCommand
  End Function

  Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
    ' Mirrors the SQL Server update, and the WHERE-clause parameters are bound the same way as
    ' those in SET.
    Dim myCommand As New SqliteCommand("UPDATE SpeedTrapTable SET Speed=@Speed, TrackStatus=@TrackStatus, SpeedTrapCrossingTime=@SpeedTrapCrossingTime, SectorType=@SectorType WHERE (LapID=@LapID AND SpeedTrapName=@SpeedTrapName) ")
    myCommand.Parameters.AddWithValue("@SpeedTrapName", SpeedTrapName)
    myCommand.Parameters.AddWithValue("@LapID", LapID)
    myCommand.Parameters.AddWithValue("@Speed", Speed)
    myCommand.Parameters.AddWithValue("@TrackStatus", TrackStatus)
    myCommand.Parameters.AddWithValue("@SpeedTrapCrossingTime", CrossingTime)
    myCommand.Parameters.AddWithValue("@SectorType", SectorType)
    Return myCommand
  End Function

End Class
