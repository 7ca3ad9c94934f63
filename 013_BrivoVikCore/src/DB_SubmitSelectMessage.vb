' Builds a SELECT from a table name, a column list, optional aliases, WHERE text, ORDER BY text
' and a row limit. It emits SQL Server syntax (TOP) or SQLite syntax (LIMIT) and binds
' caller-supplied named parameters. The table, column, WHERE and ORDER BY text is spliced into the
' statement verbatim; only parameter values are bound separately. The overloaded constructors each
' set a subset of the options, and those without a row limit store -1, meaning no limit. Client
' and transaction IDs, the column names (aliases preferred) and the column types are exposed so
' the result handler can match, label and type the returned rows.
Imports System.Collections.Generic
Imports BeldeVel.Core.NETStandard.Core
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_SubmitSelectMessage
    Inherits DB_SubmitSQLStatement

    Private myClientID As Guid
    Private myTransactionID As Guid
    Private myTableName As String = ""
    ''' <summary>
    ''' Kept index-aligned with the alias and type arrays: alias i and type i describe column i.
    ''' </summary>
    Private myListOfColumns As String()
    Private myListOfColumnAliases As String()
    Private myListOfColumnTypes As Type()
    Private myWhereCondition As String = ""
    ''' <summary>
    ''' Any value of 0 or below adds no row limit.
    ''' </summary>
    Private myTopNumber As Integer
    ''' <summary>
    ''' Stored by every constructor but never read within this class.
    ''' </summary>
    Private myOwner As ISelectStatementReceiver

    ''' <summary>
    ''' "" means no ORDER BY. Under VB string comparison Nothing = "" is True, so a Nothing order or
    ''' WHERE value is also skipped.
    ''' </summary>
    Private myOrderBy As String = ""
    Protected myParameters As List(Of GenericParameter)

    Private myRoutingTagObject As Object

    Public ReadOnly Property ListOfColumns As String()
        Get
            ' When any aliases are given, the alias array is returned whole. For columns {"A","B"}
            ' and aliases {"X"}, the result is {"X"}, while the SQL selects "A AS X, B".
            If myListOfColumnAliases Is Nothing OrElse myListOfColumnAliases.Count() = 0 Then
                Return myListOfColumns
            Else
                Return myListOfColumnAliases
            End If
        End Get
    End Property

    Public ReadOnly Property ListOfColumnTypes As Type()
        Get
            Return myListOfColumnTypes
        End Get
    End Property

    Public Overrides ReadOnly Property TransactionID As Guid
        Get
            Return myTransactionID
        End Get
    End Property

    Public ReadOnly Property RoutingTagObject As Object
        Get
            Return myRoutingTagObject
        End Get
    End Property

    Public Overrides ReadOnly Property ClientID As Guid
        Get
            Return myClientID
        End Get
    End Property

    Public ReadOnly Property WhereCondition As String
        Get
            Return myWhereCondition
        End Get
    End Property

    ''' <summary>
    ''' Minimal form: no aliases, ordering or routing tag, and no row limit.
    ''' </summary>
    Public Sub New(aClientID As Guid, aTransactionID As Guid, aTableName As String, aListOfColumns As String(), aListOfColumnTypes As Type(), aWhereCondition As String, anOwner As ISelectStatementReceiver, aListOfParams As List(Of GenericParameter))
        myClientID = aClientID
        myTransactionID = aTransactionID
        myTableName = aTableName
        myListOfColumns = aListOfColumns
        myListOfColumnTypes = aListOfColumnTypes
        myWhereCondition = aWhereCondition
        myOwner = anOwner
        myTopNumber = -1
        myParameters = aListOfParams
    End Sub

    ''' <summary>
    ''' Sets every option. A nonpositive aTopNumber still means no limit.
    ''' </summary>
    Public Sub New(aClientID As Guid, aTransactionID As Guid, aTableName As String, aListOfColumns As String(), aListOfColumnTypes As Type(), aWhereCondition As String, anOwner As ISelectStatementReceiver, aTopNumber As Integer, anOrderBy As String, aListOfColumnAliases As String(), aRoutingTagObject As Object, aListOfParams As List(Of GenericParameter))
        myClientID = aClientID
        myTransactionID = aTransactionID
        myTableName = aTableName
        myListOfColumns = aListOfColumns
        myListOfColumnTypes = aListOfColumnTypes
        myWhereCondition = aWhereCondition
        myOwner = anOwner
        myListOfColumnAliases = aListOfColumnAliases
        myRoutingTagObject = aRoutingTagObject
        myTopNumber = aTopNumber
        myOrderBy = anOrderBy
        myParameters = aListOfParams
    End Sub

    Public Sub New(aClientID As Guid, aTransactionID As Guid, aTableName As String, aListOfColumns As String(), aListOfColumnTypes As Type(), aWhereCondition As String, anOwner As ISelectStatementReceiver, aListOfColumnAliases As String(), aRoutingTagObject As Object, aListOfParams As List(Of GenericParameter))
        myClientID = aClientID
        myTransactionID = aTransactionID
        myTableName = aTableName
        myListOfColumns = aListOfColumns
        myListOfColumnTypes = aListOfColumnTypes
        myWhereCondition = aWhereCondition
        myOwner = anOwner
        myListOfColumnAliases = aListOfColumnAliases
        myRoutingTagObject = aRoutingTagObject
        myTopNumber = -1
        myParameters = aListOfParams
    End Sub

    Public Sub New(aClientID As Guid, aTransactionID As Guid, aTableName As String, aListOfColumns As String(), aListOfColumnTypes As Type(), aWhereCondition As String, anOwner As ISelectStatementReceiver, anOrderBy As String, aListOfParams As List(Of GenericParameter))
        myClientID = aClientID
        myTransactionID = aTransactionID
        myTableName = aTableName
        myListOfColumns = aListOfColumns
        myListOfColumnTypes = aListOfColumnTypes
        myWhereCondition = aWhereCondition
        myOwner = anOwner
        myTopNumber = -1
        myOrderBy = anOrderBy
        myParameters = aListOfParams
    End Sub

    Public Sub New(aClientID As Guid, aTransactionID As Guid, aTableName As String, aListOfColumns As String(), aListOfColumnTypes As Type(), aWhereCondition As String, anOwner As ISelectStatementReceiver, aTopNumber As Integer, anOrderBy As String, aListOfParams As List(Of GenericParameter))
        myClientID = aClientID
        myTransactionID = aTransactionID
        myTableName = aTableName
        myListOfColumns = aListOfColumns
        myListOfColumnTypes = aListOfColumnTypes
        myWhereCondition = aWhereCondition
        myOwner = anOwner
        myTopNumber = aTopNumber
        myOrderBy = anOrderBy
        myParameters = aListOfParams
    End Sub

    Public Overrides Function GetDebugInfo() As String
        Dim lsRetVal As String = myTableName + " " + myWhereCondition + " "
        ' For table "Laps", WHERE "x=1" and columns {"a","b"}, this returns "Laps x=1 a b ".
        ' Aliases are not included.
        For i As Integer = 0 To myListOfColumns.Length - 1
            lsRetVal += myListOfColumns(i) + " "
        Next
        Return lsRetVal
    End Function

    Public Overrides Function ConstructSQLStatement_SQLServer() As SqlCommand
        'construct the command
        Dim sql As String = "SELECT "
        ' SQL Server puts the limit right after SELECT, for example "SELECT TOP(5) a, b"; the
        ' SQLite builder adds LIMIT at the end instead.
        If myTopNumber > 0 Then
            sql += "TOP(" + myTopNumber.ToString() + ") "
        End If
        ' Requires at least one column; an empty array throws IndexOutOfRangeException here.
        sql += myListOfColumns(0)
        ' For columns {"Name","Speed*2"} and aliases {"Name","Fast"}, the first alias is skipped
        ' as identical and the result is "Name, Speed*2 AS Fast". The " as " test is
        ' case-insensitive, because of ToLower, and includes the surrounding spaces.
        If myListOfColumnAliases IsNot Nothing AndAlso myListOfColumnAliases.Count > 0 AndAlso myListOfColumnAliases(0) <> myListOfColumns(0) Then
            'we only add an alias when there is one and it's different from the original column name and 
            'the column name doesn't already contain an alias reference (we can already be passing in alias plus column name)
            If Not myListOfColumns(0).ToLower.Contains(" as ") Then
                sql += " AS " + myListOfColumnAliases(0)
            End If
        End If
        For i As Integer = 1 To myListOfColumns.Count() - 1
            sql += ", " + myListOfColumns(i)
            ' The Count > i check lets the alias array be shorter than the column list; columns
            ' beyond it get no alias.
            If myListOfColumnAliases IsNot Nothing AndAlso myListOfColumnAliases.Count > i AndAlso myListOfColumnAliases(i) <> myListOfColumns(i) Then
                If Not myListOfColumns(i).ToLower.Contains(" as ") Then
                    sql += " AS " + myListOfColumnAliases(i)
                End If
            End If
        Next
        ' The table name and the WHERE text are inserted without quoting, so any placeholders in
        ' them must match the parameter names bound below.
        sql += " FROM " + myTableName
        If Not myWhereCondition = "" Then
            sql += " WHERE " + myWhereCondition
        End If
        If Not myOrderBy = "" Then
            sql += " ORDER BY " + myOrderBy
        End If
        ' For top 5, table "Laps", WHERE "SessionId=@s" and order "LapTime", the text is "SELECT
        ' TOP(5) a, b FROM Laps WHERE SessionId=@s ORDER BY LapTime".
        Dim loRetVal As New SqlCommand(sql)
        If myParameters IsNot Nothing AndAlso myParameters.Count > 0 Then
            For i = 0 To myParameters.Count - 1
                ' Parameters are matched by name, so each Name must equal a placeholder used in
                ' the WHERE or ORDER BY text.
                loRetVal.Parameters.Add(New SqlParameter(myParameters(i).Name, myParameters(i).Value))
            Next
        End If
        Return loRetVal
    End Function

    ''' <summary>
    ''' Repeats the SQL Server column and alias logic exactly; the only difference is where the row
    ''' limit goes.
    ''' </summary>
    Public Overrides Function ConstructSQLStatement_SQLite() As SqliteCommand
        'construct the command
        Dim sql As String = "SELECT "
        sql += myListOfColumns(0)
        If myListOfColumnAliases IsNot Nothing AndAlso myListOfColumnAliases.Count > 0 AndAlso myListOfColumnAliases(0) <> myListOfColumns(0) Then
            'we only add an alias when there is one and it's different from the original column name and 
            'the column name doesn't already contain an alias reference (we can already be passing in alias plus column name)
            If Not myListOfColumns(0).ToLower.Contains(" as ") Then
                sql += " AS " + myListOfColumnAliases(0)
            End If
        End If
        For i As Integer = 1 To myListOfColumns.Count() - 1
            sql += ", " + myListOfColumns(i)
            If myListOfColumnAliases IsNot Nothing AndAlso myListOfColumnAliases.Count > i AndAlso myListOfColumnAliases(i) <> myListOfColumns(i) Then
                If Not myListOfColumns(i).ToLower.Contains(" as ") Then
                    sql += " AS " + myListOfColumnAliases(i)
                End If
            End If
        Next
        sql += " FROM " + myTableName
        If Not myWhereCondition = "" Then
            sql += " WHERE " + myWhereCondition
        End If
        If Not myOrderBy = "" Then
            sql += " ORDER BY " + myOrderBy
        End If
        ' LIMIT has to follow ORDER BY in SQLite. The same inputs as the SQL Server example give
        ' "SELECT a, b FROM Laps WHERE SessionId=@s ORDER BY LapTime LIMIT 5 ".
        If myTopNumber > 0 Then
            sql += " LIMIT " + myTopNumber.ToString() + " "
        End If
        Dim loRetVal As New SqliteCommand(sql)
        If myParameters IsNot Nothing AndAlso myParameters.Count > 0 Then
            For i = 0 To myParameters.Count - 1
                loRetVal.Parameters.Add(New SqliteParameter(myParameters(i).Name, myParameters(i).Value))
            Next
        End If
        Return loRetVal
    End Function
End Class
