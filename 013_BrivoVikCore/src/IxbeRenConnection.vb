' Wraps an engine-specific DbConnection behind the DbConnection API. Each constructor either
' creates a SqliteConnection or throws, so every instance is SQLite and IsSQLite is true. The
' inner connection is also exposed as SQLLiteConnection, which is how IxbeRenCommand binds its
' SqliteCommand. All other members forward to the inner connection. Example: "Data
' Source=app.ixberen2" selects SQLite.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Public Class IxbeRenConnection
    Inherits DbConnection

    Private myConnection As DbConnection
    Public ReadOnly Property SQLLiteConnection As SqliteConnection = Nothing

    Public Sub New(ByVal connString As String)
        ' The engine is chosen by ".ixberen2" appearing anywhere in the connection string.
        ' String.Contains is ordinal, so ".IXBEREN2" throws.
        If (connString.Contains(".ixberen2")) Then
            _SQLLiteConnection = New SqliteConnection(connString)
            ' The field and the property now point to the same object, so a state change made
            ' through either one is seen by both.
            myConnection = Me.SQLLiteConnection
        Else
            Throw New NotImplementedException
        End If
    End Sub

    Public Sub New(ByVal connString As String, ByVal overrideDatabaseEngine As String)
        ' Only an exact "sqlite" is accepted, and the connection string is not checked for
        ' ".ixberen2".
        If (overrideDatabaseEngine = "sqlite") Then
            _SQLLiteConnection = New SqliteConnection(connString)
            myConnection = Me.SQLLiteConnection
        Else
            Throw New NotImplementedException
        End If
    End Sub

    ''' <summary>
    ''' Tests the runtime type of the inner connection rather than remembering which constructor
    ''' ran.
    ''' </summary>
    Public ReadOnly Property IsSQLite()
        Get
            Return TypeOf myConnection Is SqliteConnection
        End Get
    End Property


    Public Overrides Property ConnectionString() As String
        Get
            Return (myConnection.ConnectionString)
        End Get
        Set(ByVal value As String)
            ' Only the inner connection's string changes; the engine is not chosen again, so a new
            ' string without ".ixberen2" still runs on SQLite.
            myConnection.ConnectionString = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database() As String
        Get
            Return (myConnection.Database)
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource() As String
        Get
            Return (myConnection.DataSource)
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion() As String
        Get
            Return (myConnection.ServerVersion)
        End Get
    End Property

    Public Overrides ReadOnly Property State() As System.Data.ConnectionState
        Get
            Return (myConnection.State)
        End Get
    End Property

    Public Overrides Sub Close()
        myConnection.Close()
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        myConnection.ChangeDatabase(databaseName)
    End Sub

    Public Overrides Sub Open()
        myConnection.Open()
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As System.Data.IsolationLevel) As System.Data.Common.DbTransaction
        ' Returns the engine's own transaction object, which can be assigned to an IxbeRenCommand
        ' because that command forwards Transaction to a command of the same engine.
        Return (myConnection.BeginTransaction(isolationLevel))
    End Function


    ''' <summary>
    ''' Commands made here are plain engine commands on the inner connection, not IxbeRenCommand
    ''' wrappers.
    ''' </summary>
    Protected Overrides Function CreateDbCommand() As System.Data.Common.DbCommand
        Return (myConnection.CreateCommand())
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso myConnection IsNot Nothing Then
            ' This disposes the same object that SQLLiteConnection exposes, so commands built on
            ' it can no longer execute afterward.
            myConnection.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
