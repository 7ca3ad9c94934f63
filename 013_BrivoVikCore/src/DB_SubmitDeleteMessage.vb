Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

''' <summary>
''' Issues a DELETE through the insertion base. It therefore runs on the CarryOutInsert path, and on
''' SQLite a failure there is logged and dropped.
''' </summary>
Public Class DB_SubmitDeleteMessage
    Inherits DB_AbstractInsertionMessage

    Private myWholeString As String = ""
    Private myTableName As String = ""
    Private myWhereCondition As String = ""
    Protected myParameters As GenericParameter()

    ''' <summary>
    ''' When a whole statement is given, it takes precedence over the table name and condition in
    ''' both generators.
    ''' </summary>
    Public Sub New(aWholeString As String)
        myWholeString = aWholeString
    End Sub

    ''' <summary>
    ''' full constructor
    ''' </summary>
    ''' <param name="anArrayOfParameters">can only be built with a string since any other type would mean loading up entire DB table object when really a quick delete could do it all</param>
    Public Sub New(aWholeString As String, anArrayOfParameters As GenericParameter())
        myWholeString = aWholeString
        myParameters = anArrayOfParameters
    End Sub

    ' If constructor called with just DB table name perform delete on all
    ' rows else add in the where condition.
    Public Sub New(aTableName As String, aWhereCondition As String)
        ' An empty or Nothing condition deletes every row of the table.
        myTableName = aTableName
        myWhereCondition = aWhereCondition
    End Sub

    ' If constructor called with just DB table name perform delete on all
    ' rows else add in the where condition.
    ''' <param name="anArrayOfParameters">full constructor which also accepts parameters</param>
    Public Sub New(aTableName As String, aWhereCondition As String, ParamArray anArrayOfParameters As GenericParameter())
        myTableName = aTableName
        myWhereCondition = aWhereCondition
        myParameters = anArrayOfParameters
    End Sub

    Public Overrides Function GenerateInsertCommand_SQLServer() As SqlCommand
        ' Whole-statement form: only the parameters are bound; no table name or WHERE is added.
        If Not myWholeString = "" Then
            Dim loRetVal As New SqlCommand(myWholeString)
            If myParameters IsNot Nothing Then
                For Each par As GenericParameter In myParameters
                    loRetVal.Parameters.Add(New SqlParameter(par.Name, par.Value))
                Next
            End If
            Return loRetVal
        End If
        Dim delete As String = "DELETE FROM " + myTableName
        If Not myWhereCondition = "" Then
            delete += " WHERE " + myWhereCondition
        End If
        Dim lsRetVal As New SqlCommand(delete)
        ' Same binding as above. The parameters must match the placeholders in the condition.
        If myParameters IsNot Nothing AndAlso myParameters.Count > 0 Then
            For i = 0 To myParameters.Count - 1
                lsRetVal.Parameters.Add(New SqlParameter(myParameters(i).Name, myParameters(i).Value))
            Next
        End If
        Return lsRetVal
    End Function

    Public Overrides Function GenerateInsertCommand_SQLite() As SqliteCommand
        If Not myWholeString = "" Then
            Dim loRetVal As New SqliteCommand(myWholeString)
            If myParameters IsNot Nothing Then
                For Each par As GenericParameter In myParameters
                    loRetVal.Parameters.Add(New SqliteParameter(par.Name, par.Value))
                Next
            End If
            Return loRetVal
        End If
        Dim deleteStatement As String = "DELETE FROM " + myTableName
        If Not myWhereCondition = "" Then
            deleteStatement += " WHERE " + myWhereCondition
        End If
        Dim lsRetVal As New SqliteCommand(deleteStatement)
        If myParameters IsNot Nothing AndAlso myParameters.Count > 0 Then
            For i = 0 To myParameters.Count - 1
                lsRetVal.Parameters.Add(New SqliteParameter(myParameters(i).Name, myParameters(i).Value))
            Next
        End If
        Return lsRetVal
    End Function
End Class
