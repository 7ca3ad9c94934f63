' Wraps SQL text and name/value parameter lists supplied by the caller, so that any statement can
' be passed around like the fixed-table messages and turned into a SQL Server or SQLite command on
' demand. DB_GenericInsertMessage holds a single statement, while DB_GenericInsertUpdateMessage
' holds an insert and an update, each with its own list. Every Generate* call builds a new command
' with no connection from the stored text. It then adds one parameter per list entry, in list
' order.
Imports System.Collections.Generic
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_GenericInsertMessage
    Inherits DB_AbstractInsertionMessage

#Region "Properties"

    Private myStatement As String
    ''' <summary>
    ''' The caller's list is kept by reference rather than copied. Entries added or changed after
    ''' construction therefore appear in commands generated later.
    ''' </summary>
    Private myParameters As List(Of KeyValuePair(Of String, Object))

#End Region

    Public Sub New(ByVal aStatement As String, ByVal aParameters As List(Of KeyValuePair(Of String, Object)))
        MyBase.New()

        myStatement = aStatement
        myParameters = aParameters
    End Sub

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim aCommand As New SqlCommand(myStatement)

        ' A Nothing list yields a command with no parameters. Keys are used exactly as given and
        ' must match the placeholders in the statement: for example, text ending "VALUES (@A)"
        ' with the pair ("@A", 5) gives one parameter @A bound to 5.
        If (myParameters IsNot Nothing) Then
            For Each aPair In myParameters
                aCommand.Parameters.AddWithValue(aPair.Key, aPair.Value)
            Next
        End If

        Return aCommand
    End Function

    ''' <summary>
    ''' Builds from the same text and list as the SQL Server version, using the SQLite command and
    ''' parameter types.
    ''' </summary>
    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim aCommand As New SqliteCommand(myStatement)

        If (myParameters IsNot Nothing) Then
            For Each aPair In myParameters
                aCommand.Parameters.AddWithValue(aPair.Key, aPair.Value)
            Next
        End If

        Return aCommand
    End Function
End Class

''' <summary>
''' The insert and update halves are independent. Each Generate method reads only its own statement
''' and its own list, so the two lists may share keys or differ entirely.
''' </summary>
Public Class DB_GenericInsertUpdateMessage
    Inherits DB_AbstractInsertUpdateCheckMessage

#Region "Properties"

    Private myInsertStatement As String
    Private myInsertParameters As List(Of KeyValuePair(Of String, Object))

    Private myUpdateStatement As String
    Private myUpdateParameters As List(Of KeyValuePair(Of String, Object))

#End Region

    Public Sub New(ByVal anInsertStatement As String, ByVal anInsertParameters As List(Of KeyValuePair(Of String, Object)), _
                   ByVal anUpdateStatement As String, ByVal anUpdateParameters As List(Of KeyValuePair(Of String, Object)))
        MyBase.New("")

        myInsertStatement = anInsertStatement
        myInsertParameters = anInsertParameters

        myUpdateStatement = anUpdateStatement
        myUpdateParameters = anUpdateParameters
    End Sub

#Region "Command Generation"

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        Dim aCommand As New SqlCommand(myInsertStatement)

        If (myInsertParameters IsNot Nothing) Then
            For Each aPair In myInsertParameters
                aCommand.Parameters.AddWithValue(aPair.Key, aPair.Value)
            Next
        End If

        Return aCommand
    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        Dim aCommand As New SqliteCommand(myInsertStatement)

        If (myInsertParameters IsNot Nothing) Then
            For Each aPair In myInsertParameters
                aCommand.Parameters.AddWithValue(aPair.Key, aPair.Value)
            Next
        End If

        Return aCommand
    End Function

    ''' <summary>
    ''' Follows the same pattern as the insert methods, but draws on the update statement and the
    ''' update parameter list.
    ''' </summary>
    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim aCommand As New SqlCommand(myUpdateStatement)

        If (myUpdateParameters IsNot Nothing) Then
            For Each aPair In myUpdateParameters
                aCommand.Parameters.AddWithValue(aPair.Key, aPair.Value)
            Next
        End If

        Return aCommand
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        Dim aCommand As New SqliteCommand(myUpdateStatement)

        If (myUpdateParameters IsNot Nothing) Then
            For Each aPair In myUpdateParameters
                aCommand.Parameters.AddWithValue(aPair.Key, aPair.Value)
            Next
        End If

        Return aCommand
    End Function

#End Region
End Class
