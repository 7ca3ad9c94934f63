' Contract for a query request: it identifies its client and transaction, builds a
' provider-specific command for SQL Server or SQLite, and reports debug text.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public MustInherit Class DB_SubmitSQLStatement

    Public MustOverride ReadOnly Property ClientID As Guid
    Public MustOverride ReadOnly Property TransactionID As Guid

    Public MustOverride Function ConstructSQLStatement_SQLServer() As SqlCommand

    Public MustOverride Function ConstructSQLStatement_SQLite() As SqliteCommand

    Public MustOverride Function GetDebugInfo() As String

End Class
