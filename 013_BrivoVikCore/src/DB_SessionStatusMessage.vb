' Records a session's processing status, stamped with the current UTC time, through a
' parameterised SQL Server INSERT built from the two values given to the constructor.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_SessionStatusMessage
  Inherits DB_AbstractInsertionMessage

#Region "Properties"

  Private _SessionID As Guid

  Public Property SessionID() As Guid
    Get
      Return _SessionID
    End Get
    Set(ByVal value As Guid)
      _SessionID = value
    End Set
  End Property

  Private _SessionProcessingStatus As Globals.SessionProcessingStatus
  Public Property SessionProcessingStatus() As Globals.SessionProcessingStatus
    Get
      Return _SessionProcessingStatus
    End Get
    Set(ByVal value As Globals.SessionProcessingStatus)
      _SessionProcessingStatus = value
    End Set
  End Property

#End Region

  Public Sub New(ByVal aSesssionID As Guid, ByVal aSessionProcessingStatus As Globals.SessionProcessingStatus)
    SessionID = aSesssionID
    SessionProcessingStatus = aSessionProcessingStatus
  End Sub

  ''' <summary>
  ''' Builds an INSERT only, so nothing here updates an existing status row. The timestamp comes
  ''' from DateTime.UtcNow when this command is built, not when the object was constructed or the
  ''' command run.
  ''' </summary>
  Public Overrides Function GenerateInsertCommand_SQLServer() As Microsoft.Data.SqlClient.SqlCommand
    Dim myCommand As New SqlCommand("INSERT INTO SessionStatusTable (SessionID, SessionStatus, TimeOfLastStatusUpdate) VALUES (@SessionID, @SessionStatus, @TimeOfLastStatusUpdate)")
    ' The Guid is bound as its default 36-character hyphenated text rather than as a Guid value.
    myCommand.Parameters.AddWithValue("@SessionID", SessionID.ToString)
    ' AddWithValue infers the parameter type of the enum from its underlying integer type.
    myCommand.Parameters.AddWithValue("@SessionStatus", SessionProcessingStatus)
    myCommand.Parameters.AddWithValue("@TimeOfLastStatusUpdate", DateTime.UtcNow)
    Return myCommand
  End Function

  Public Overrides Function GenerateInsertCommand_SQLite() As Microsoft.Data.Sqlite.SqliteCommand

  End Function

End Class
