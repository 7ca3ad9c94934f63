''' <summary>
''' Base for parameters located by their Index; hashing follows the raw text that each subclass
''' supplies.
''' </summary>
Public MustInherit Class BaseParameterElement

    Public MustOverride ReadOnly Property RawString As String

    Public Property Index As Integer

    Public Overrides Function GetHashCode() As Integer
        Return RawString.GetHashCode()
    End Function

End Class
