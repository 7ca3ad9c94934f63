''' <summary>
''' Literal value parameter whose raw text strips all outer single quotes and then adds one pair, so
''' 'x', ''x'' and x all give 'x'.
''' </summary>
Public Class ValueParameter
    Inherits BaseParameterElement

    Public Property Value As String

    Public Sub New(ByVal aValue As String, ByVal anIndex As Integer)
        Me.Index = anIndex
        Me.Value = aValue
    End Sub

    Public Overrides ReadOnly Property RawString As String
        Get
            Return "'" & Value.Trim("'"c) & "'"
        End Get
    End Property

End Class
