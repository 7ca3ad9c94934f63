' Wraps an arbitrary SQL statement and a list of key/value parameters, and turns them into a
' command for either backend without altering the text.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Public Class DB_GenericUpdateMessage
    Inherits DB_AbstractUpdateMessage

    Private myStatement As String
    Private myParameters As List(Of KeyValuePair(Of String, Object))


    Public Sub New(aStatement As String, aParameters As List(Of KeyValuePair(Of String, Object)))
        MyBase.New()
        Me.myStatement = aStatement
        Me.myParameters = aParameters
    End Sub

    Public Overrides Function GenerateUpdateCommand_SQLServer() As SqlCommand
        Dim insertCMD As New SqlCommand(myStatement)
        ' A Nothing list yields a parameterless command. Otherwise entries are added in list
        ' order, and each key is meant to match a placeholder in the statement.
        If myParameters IsNot Nothing Then
            For Each P As KeyValuePair(Of String, Object) In myParameters
                insertCMD.Parameters.AddWithValue(P.Key, P.Value)
            Next
        End If

        Return insertCMD
    End Function

    Public Overrides Function GenerateUpdateCommand_SQLite() As SqliteCommand
        Dim updateCMD As New SqliteCommand(myStatement)
        If myParameters IsNot Nothing Then
            For Each P As KeyValuePair(Of String, Object) In myParameters
                updateCMD.Parameters.AddWithValue(P.Key, P.Value)
            Next
        End If

        Return updateCMD
    End Function

End Class
