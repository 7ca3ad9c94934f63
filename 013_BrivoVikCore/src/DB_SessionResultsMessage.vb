' Carries one car's result in one session and turns it into parameterised INSERT or UPDATE
' commands for either SQL Server or SQLite. The constructor fills the four properties, and each
' Generate function reads them again at call time, so a property changed after construction shows
' up in the next command built. Both dialects use the same SQL text and the same four named
' parameters. The update finds the row by the CarID and SessionID pair and rewrites only the two
' position values.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_SessionResultsMessage
  Inherits DB_AbstractInsertUpdateCheckMessage

#Region "Properties"

  Private _CarID As String

  Public Property CarID() As String
    Get
      Return _CarID
    End Get
    Set(ByVal value As String)
      _CarID = value
    End Set
  End Property

  Private _SessionID As String

  Public Property SessionID() As String
    Get
      Return _SessionID
    End Get
    Set(ByVal value As String)
      _SessionID = value
    End Set
  End Property

  Private _Position As Integer

  Public Property Position() As Integer
    Get
      Return _Position
    End Get
    Set(ByVal value As Integer)
      _Position = value
    End Set
  End Property

  Private _PositionInClass As Integer

  Public Property PositionInClass() As Integer
    Get
      Return _PositionInClass
    End Get
    Set(ByVal value As Integer)
      _PositionInClass = value
    End Set
  End Property

#End Region

  ''' <summary>
  ''' The string passed to the base constructor joins the car ID with a fixed suffix, so car "7"
  ''' gives "7sessionResults"; the session ID is not part of that string.
  ''' </summary>
  Public Sub New(ByVal aSessionID As String, ByVal aCarID As String, ByVal aPosition As Integer, ByVal aPositionInClass As Integer)
    MyBase.New(aCarID & "sessionResults")
    SessionID = aSessionID
    CarID = aCarID
    Position = aPosition
    PositionInClass = aPositionInClass
  End Sub

  Public Overrides Function GenerateInsertCommand_SQLServer() As Microsoft.Data.SqlClient.SqlCommand
    ' Parameters are added in a different order from the SQL text, which works because both
    ' providers bind by parameter name, so any new column needs a matching @name added here.
    Dim myCommand As New SqlCommand("INSERT INTO SessionResultsTable (SessionID, CarID, Position, PositionInClass) VALUES (@SessionID, @CarID, @Position, @PositionInClass)")
    myCommand.Parameters.AddWithValue("@CarID", CarID)
    myCommand.Parameters.AddWithValue("@SessionID", SessionID)
    myCommand.Parameters.AddWithValue("@Position", Position)
    myCommand.Parameters.AddWithValue("@PositionInClass", PositionInClass)
    Return myCommand
  End Function

  Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
    ' Only Position and PositionInClass change here; if no row has this CarID and SessionID pair,
    ' the statement affects zero rows rather than raising an error.
    Dim myCommand As New SqlCommand("UPDATE SessionResultsTable SET Position=@Position, PositionInClass=@PositionInClass WHERE (CarID=@CarID AND SessionID=@SessionID) ")
    myCommand.Parameters.AddWithValue("@CarID", CarID)
    myCommand.Parameters.AddWithValue("@SessionID", SessionID)
    myCommand.Parameters.AddWithValue("@Position", Position)
    myCommand.Parameters.AddWithValue("@PositionInClass", PositionInClass)
    Return myCommand
  End Function

  Public Overrides Function GenerateInsertCommand_SQLite() As Microsoft.Data.Sqlite.SqliteCommand
    Dim myCommand As New SqliteCommand("INSERT INTO SessionResultsTable (SessionID, CarID, Position, PositionInClass) VALUES (@SessionID, @CarID, @Position, @PositionInClass)")
    myCommand.Parameters.AddWithValue("@CarID", CarID)
    myCommand.Parameters.AddWithValue("@SessionID", SessionID)
    myCommand.Parameters.AddWithValue("@Position", Position)
    myCommand.Parameters.AddWithValue("@PositionInClass", PositionInClass)
    Return myCommand
  End Function

  Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
    Dim myCommand As New SqliteCommand("UPDATE SessionResultsTable SET Position=@Position, PositionInClass=@PositionInClass WHERE (CarID=@CarID AND SessionID=@SessionID) ")
    myCommand.Parameters.AddWithValue("@CarID", CarID)
    myCommand.Parameters.AddWithValue("@SessionID", SessionID)
    myCommand.Parameters.AddWithValue("@Position", Position)
    myCommand.Parameters.AddWithValue("@PositionInClass", PositionInClass)
    Return myCommand
  End Function

End Class
