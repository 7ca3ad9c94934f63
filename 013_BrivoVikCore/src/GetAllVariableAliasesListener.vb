''' <summary>
''' Gathers the distinct identifiers of function parameters into a list that the caller supplies,
''' filling it in place as parameter rules are entered. A parameter rule without an identifier is
''' skipped, and a name already in the list is not added again, so the list keeps the order in which
''' names first appear.
''' </summary>
Public Class GetAllVariableAliasesListener
    Inherits BrivoVikBaseListener

    Private myListOfVariableAliases As List(Of String)

    Public Sub New(aListOfVariableAliases As List(Of String))
        myListOfVariableAliases = aListOfVariableAliases
    End Sub
    Public Overrides Sub EnterFunctionParamRule(context As BrivoVikParser.FunctionParamRuleContext)
        MyBase.EnterFunctionParamRule(context)

        If context.anID IsNot Nothing Then
            Dim STR_VariableAlias As String = context.anID.Text
            If myListOfVariableAliases.Contains(STR_VariableAlias) = False Then
                myListOfVariableAliases.Add(STR_VariableAlias)
            End If
        End If
    End Sub
End Class
