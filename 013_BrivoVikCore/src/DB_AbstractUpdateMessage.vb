' Base type for messages that each build one update command, for either SQL Server or SQLite.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public MustInherit Class DB_AbstractUpdateMessage
    Protected Sub New()
    End Sub
    Public MustOverride Function GenerateUpdateCommand_SQLServer() As SqlCommand
    Public MustOverride Function GenerateUpdateCommand_SQLite() As SqliteCommand

End Class
