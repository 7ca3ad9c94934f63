' Wraps an engine-specific DbCommand behind the DbCommand API. The inner command is chosen in the
' constructor, and every member forwards to it unchanged: text, timeout, parameters, transaction,
' execution and disposal. Only SQLite is built; any other engine throws NotImplementedException at
' construction. The command is bound to the SqliteConnection held by an IxbeRenConnection, so the
' caller must open that connection before executing.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Public Class IxbeRenCommand
    Inherits DbCommand

    Private myCommand As DbCommand

    ''' <summary>
    ''' The command is created on conn.SQLLiteConnection itself, so this command and the
    ''' IxbeRenConnection wrapper share one underlying connection; opening or closing either one
    ''' affects both.
    ''' </summary>
    Public Sub New(ByVal commandText As String, ByVal conn As IxbeRenConnection)
        If (conn.IsSQLite) Then
            myCommand = New SqliteCommand(commandText, conn.SQLLiteConnection)
        Else
            Throw New NotImplementedException
        End If
    End Sub

    ''' <summary>
    ''' Here the engine comes from the string alone, and conn.IsSQLite is not consulted; any string
    ''' other than "sqlite" throws.
    ''' </summary>
    Public Sub New(ByVal commandText As String, ByVal conn As IxbeRenConnection, ByVal overrideDatabaseEngine As String)
        If (overrideDatabaseEngine = "sqlite") Then
            myCommand = New SqliteCommand(commandText, conn.SQLLiteConnection)
        Else
            Throw New NotImplementedException
        End If
    End Sub


    Public Overrides Property CommandText() As String
        Get
            Return (myCommand.CommandText)
        End Get
        Set(ByVal value As String)
            myCommand.CommandText = value
        End Set
    End Property

    Public Overrides Property CommandTimeout() As Integer
        Get
            Return (myCommand.CommandTimeout)
        End Get
        Set(ByVal value As Integer)
            myCommand.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType() As CommandType
        Get
            Return (myCommand.CommandType)
        End Get
        Set(ByVal value As CommandType)
            myCommand.CommandType = value
        End Set
    End Property

    Public Overrides Property DesignTimeVisible() As Boolean
        Get
            Return (myCommand.DesignTimeVisible)
        End Get
        Set(ByVal value As Boolean)
            myCommand.DesignTimeVisible = value
        End Set
    End Property

    Public Overrides Property UpdatedRowSource() As UpdateRowSource
        Get
            Return (myCommand.UpdatedRowSource)
        End Get
        Set(ByVal value As UpdateRowSource)
            myCommand.UpdatedRowSource = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the inner command's connection, which is the SqliteConnection, not the
    ''' IxbeRenConnection wrapper given to the constructor.
    ''' </summary>
    Protected Overrides Property DbConnection() As DbConnection
        Get
            Return (myCommand.Connection)
        End Get
        Set(ByVal value As DbConnection)
            myCommand.Connection = value
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection() As System.Data.Common.DbParameterCollection
        Get
            ' Parameters added through the wrapper go straight into the inner command's
            ' collection, so the inner command binds them when it executes.
            Return (myCommand.Parameters)
        End Get
    End Property

    Protected Overrides Property DbTransaction() As DbTransaction
        Get
            Return (myCommand.Transaction)
        End Get
        Set(ByVal value As DbTransaction)
            myCommand.Transaction = value
        End Set
    End Property

    Public Overrides Sub Cancel()
        myCommand.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        myCommand.Prepare()
    End Sub

    Public Overrides Function ExecuteNonQuery() As Integer
        Return (myCommand.ExecuteNonQuery())
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return (myCommand.ExecuteScalar())
    End Function

    Protected Overrides Function CreateDbParameter() As System.Data.Common.DbParameter
        ' Returns the inner engine's parameter type, so it matches the collection it will be added
        ' to.
        Return (myCommand.CreateParameter())
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As System.Data.CommandBehavior) As System.Data.Common.DbDataReader
        ' The caller receives the inner engine's reader directly, not a wrapped one.
        Return (myCommand.ExecuteReader(behavior))
    End Function

    ''' <summary>
    ''' Only the inner command is disposed; the connection it uses belongs to the IxbeRenConnection
    ''' and stays open.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso myCommand IsNot Nothing Then
            myCommand.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
