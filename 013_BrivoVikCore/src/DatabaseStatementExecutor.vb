''' <summary>
''' Holds only two private string fields, which nothing here reads or sets.
''' </summary>
Public Class DatabaseStatementExecutor
    Private myDatabaseName As String
    Private myDatabaseString As String

End Class
