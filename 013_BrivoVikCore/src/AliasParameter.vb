''' <summary>
''' Holds an alias at a parameter position; its raw text is the alias itself, with no quoting added,
''' unlike a value parameter.
''' </summary>
Public Class AliasParameter
    Inherits BaseParameterElement

    Public Property AliasValue As String

    Public Sub New(ByVal anAlias As String, ByVal anIndex As Integer)
        Me.Index = anIndex
        AliasValue = anAlias
    End Sub

    Public Overrides ReadOnly Property RawString As String
        Get
            Return AliasValue
        End Get
    End Property

End Class
