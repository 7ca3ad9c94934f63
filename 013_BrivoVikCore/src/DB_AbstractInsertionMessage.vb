' Base for messages that turn themselves into a single database write for SQL Server or SQLite.
' Subclasses build the command, and the base attaches the connection (plus the transaction for
' SQLite) and executes it, skipping the write when the factory returns Nothing. Here the Force
' methods just delegate to CarryOut, so subclasses can give forced writes a different path. A
' failing SQLite write is logged at debug level and swallowed, while SQL Server errors propagate
' to the caller.
Imports System.Data.Common
Imports BeldeVel.Core.NETStandard.Logging
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite
Imports NLog
Public MustInherit Class DB_AbstractInsertionMessage

    Private Shared logger As ExtendedLogger = DirectCast(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    Public MustOverride Function GenerateInsertCommand_SQLServer() As SqlCommand

    Public MustOverride Function GenerateInsertCommand_SQLite() As SqliteCommand

    Public Overridable Sub ForceInsert_SQLServer(aDatabaseConnection As SqlConnection)
        CarryOutInsert_SQLServer(aDatabaseConnection)
    End Sub

    Public Overridable Sub CarryOutInsert_SQLServer(aDatabaseConnection As SqlConnection)
        Using sqlcmd As SqlCommand = GenerateInsertCommand_SQLServer()
            If Not sqlcmd Is Nothing Then
                sqlcmd.Connection = aDatabaseConnection
                sqlcmd.ExecuteNonQuery()
            End If
        End Using
    End Sub

    Public Overridable Sub ForceInsert_SQLite(aDatabaseConnection As SqliteConnection, txn As DbTransaction)
        CarryOutInsert_SQLite(aDatabaseConnection, txn)
    End Sub

    Public Overridable Sub CarryOutInsert_SQLite(aDatabaseConnection As SqliteConnection, txn As DbTransaction)
        ' Captured before execution so the catch block can log the failing statement. It stays
        ' empty if the command factory itself throws.
        Dim sqlCommand As String = String.Empty
        Try
            Using sqlcmd As SqliteCommand = GenerateInsertCommand_SQLite()
                If Not sqlcmd Is Nothing Then
                    sqlCommand = sqlcmd.CommandText
                    sqlcmd.Connection = aDatabaseConnection
                    sqlcmd.Transaction = txn
                    sqlcmd.ExecuteNonQuery()
                End If
            End Using
        Catch ex As Exception
            ' The exception is not rethrown, so a bad row is dropped and the caller carries on
            ' with the rest of its transaction.
            logger.Debug(ex, "{4C38DD92-8B53-4828-BF73-99DD44D825BC}", "Error processing SQLite INSERT statement: " & sqlCommand)
            ' skip this insert. We want go just insert correct data to the database.
        End Try
    End Sub

End Class
