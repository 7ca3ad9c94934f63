' Runs the subclass's update command first and falls back to the insert command only when the
' update changed no rows, giving an update-or-insert write for SQL Server and SQLite. The forced
' variants skip the update and run the insert directly. Subclasses supply both command factories,
' and a factory that returns Nothing is simply skipped. The SQLite paths bind the caller's
' transaction to every command, so the update and the fallback insert commit or roll back
' together. Unlike the base SQLite insert, these overrides have no catch, so any database error
' reaches the caller.
Imports System.Data.Common
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public MustInherit Class DB_AbstractInsertUpdateCheckMessage
    Inherits DB_AbstractInsertionMessage

    ''' <summary>
    ''' Set once by the constructor and exposed through MessageID; the update and insert logic in
    ''' this class does not read it.
    ''' </summary>
    Private myID As String

    Public MustOverride Function GenerateUpdateCommand_SQLServer() As SqlCommand
    Public MustOverride Function GenerateUpdateCommand_SQLite() As SqliteCommand

    Public ReadOnly Property MessageID As String
        Get
            Return myID
        End Get
    End Property

    Public Sub New(anID As String)
        myID = anID
    End Sub

    Public Overrides Sub ForceInsert_SQLServer(aDatabaseConnection As SqlConnection)

        Using sqlcmd As SqlCommand = GenerateInsertCommand_SQLServer()
            If Not sqlcmd Is Nothing Then
                sqlcmd.Connection = aDatabaseConnection
                sqlcmd.ExecuteNonQuery()
            End If
        End Using

    End Sub

    ''' <summary>
    ''' res starts at 0, so if the update factory returns Nothing the insert still runs. For
    ''' example, an update that touches 1 row skips the insert, and one that touches 0 rows falls
    ''' through to it.
    ''' </summary>
    Public Overrides Sub CarryOutInsert_SQLServer(aDatabaseConnection As SqlConnection)
        Dim res As Integer

        Using sqlcmd As SqlCommand = GenerateUpdateCommand_SQLServer()
            If Not sqlcmd Is Nothing Then
                sqlcmd.Connection = aDatabaseConnection
                res = sqlcmd.ExecuteNonQuery()
            End If
        End Using
        ' Zero affected rows is the only signal that the target row is absent; any positive count
        ' leaves the insert unrun.
        If res = 0 Then
            Using sqlcmd As SqlCommand = GenerateInsertCommand_SQLServer()
                If Not sqlcmd Is Nothing Then
                    sqlcmd.Connection = aDatabaseConnection
                    sqlcmd.ExecuteNonQuery()
                End If
            End Using
        End If

    End Sub

    Public Overrides Sub ForceInsert_SQLite(aDatabaseConnection As SqliteConnection, txn As DbTransaction)

        Using sqlcmd As SqliteCommand = GenerateInsertCommand_SQLite()
            If Not sqlcmd Is Nothing Then
                sqlcmd.Connection = aDatabaseConnection
                sqlcmd.Transaction = txn
                sqlcmd.ExecuteNonQuery()
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Follows the same update-then-insert order as the SQL Server version. Both commands share
    ''' txn, so a rollback also undoes a fallback insert.
    ''' </summary>
    Public Overrides Sub CarryOutInsert_SQLite(aDatabaseConnection As SqliteConnection, txn As DbTransaction)
        Dim res As Integer

        Using sqlcmd As SqliteCommand = GenerateUpdateCommand_SQLite()
            If Not sqlcmd Is Nothing Then
                sqlcmd.Connection = aDatabaseConnection
                sqlcmd.Transaction = txn
                res = sqlcmd.ExecuteNonQuery()
            End If
        End Using
        If res = 0 Then
            Using sqlcmd As SqliteCommand = GenerateInsertCommand_SQLite()
                If Not sqlcmd Is Nothing Then
                    sqlcmd.Connection = aDatabaseConnection
                    sqlcmd.Transaction = txn
                    sqlcmd.ExecuteNonQuery()
                End If
            End Using
        End If

    End Sub

End Class
