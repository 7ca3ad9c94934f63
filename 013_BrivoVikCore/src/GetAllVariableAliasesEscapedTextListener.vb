''' <summary>
''' Holds no state or behaviour; its only member is an empty constructor.
''' </summary>
Public Class GetAllVariableAliasesEscapedTextListener

    Public Sub New()

    End Sub

End Class
