' Links a user to a session by building a parameterised SQL Server INSERT into the link table from
' the two values set in the constructor.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_SessionUserMessage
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

  Private _UserID As String

  Public Property UserID() As String
    Get
      Return _UserID
    End Get
    Set(ByVal value As String)
      _UserID = value
    End Set
  End Property

#End Region

  Public Sub New(ByVal aSesssionID As Guid, ByVal aUserID As String)
    SessionID = aSesssionID
    UserID = aUserID
  End Sub

  Public Overrides Function GenerateInsertCommand_SQLServer() As Microsoft.Data.SqlClient.SqlCommand
    Dim myCommand As New SqlCommand("INSERT INTO SessionUserLinkTable (SessionID, UserID) VALUES (@SessionID, @UserID)")
    ' The session Guid is bound as its default hyphenated text, so anything matching rows on
    ' SessionID has to compare against that same string form.
    myCommand.Parameters.AddWithValue("@SessionID", SessionID.ToString)
    myCommand.Parameters.AddWithValue("@UserID", UserID)
    Return myCommand
  End Function

  Public Overrides Function GenerateInsertCommand_SQLite() As Microsoft.Data.Sqlite.SqliteCommand

  End Function

End Class
