' Builds an UPDATE from a caller-supplied table name, SET fragment and WHERE fragment, then
' attaches the given name/value pairs as parameters for the chosen backend. The fragments are
' joined as raw text, so every placeholder they mention needs a matching entry in the parameter
' array.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite


Public Class DB_GeneralUpdateMessage
    Inherits DB_AbstractUpdateMessage
    Protected myTableName As String
    Protected mySetStatement As String
    Protected myWhereStatement As String
    Protected myParameters() As GenericParameter

    Public Sub New(aTableName As String, aSetStatement As String, aWhereStatement As String, anArrayOfParameters() As GenericParameter)
        myTableName = aTableName
        mySetStatement = aSetStatement
        myWhereStatement = aWhereStatement
        myParameters = anArrayOfParameters
    End Sub

    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        ' Example: table "T", set "A=@A" and where "ID=@ID" yield "UPDATE T SET A=@A WHERE
        ' ID=@ID"; the fragments are inserted verbatim with single spaces around the keywords.
        Dim aSQLStatement As String = "UPDATE " & myTableName & " SET " & mySetStatement & " WHERE " & myWhereStatement
        Dim updateCMD As New SqlCommand(aSQLStatement)
        ' A Nothing or empty array yields a command with no parameters.
        If myParameters IsNot Nothing AndAlso myParameters.Count > 0 Then
            For I As Integer = 0 To myParameters.Count - 1
                updateCMD.Parameters.Add(New SqlParameter(myParameters(I).Name, myParameters(I).Value))
            Next
        End If

        Return updateCMD
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        Dim aSQLStatement As String = "UPDATE " & myTableName & " SET " & mySetStatement & " WHERE " & myWhereStatement
        Dim updateCMD As New SqliteCommand(aSQLStatement)
        If myParameters IsNot Nothing AndAlso myParameters.Count > 0 Then
            For I As Integer = 0 To myParameters.Count - 1
                updateCMD.Parameters.Add(New SqliteParameter(myParameters(I).Name, myParameters(I).Value))
            Next
        End If

        Return updateCMD
    End Function
End Class
