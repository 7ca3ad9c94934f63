''' <summary>
''' Keeps a parent parameter name, its item level, a UI interface and a caller-supplied list, all
''' fixed at construction. On entering a function parameter list, it derives the parameter count
''' from the child count, assuming parameters alternate with separators: five children (three
''' parameters, two commas) give (5 + 1) / 2 = 3. It then reads the full text of each parameter rule
''' that has an identifier, indexing parameter rules 0 to count - 1.
''' </summary>
Public Class GetChildParamsListener
    Inherits BrivoVikBaseListener


    Private myParentParam As String
    Private myParentLevel As BeldeVel.ReportGeneration.Globals.eItemLevel
    Private myUIInterface As BrivoVikReportUIInterface
    Private myListOfParams As List(Of String)

    Public Sub New(aParentParam As String,
                   aParentLevel As BeldeVel.ReportGeneration.Globals.eItemLevel,
                   aUIInterface As BrivoVikReportUIInterface,
                   aListOfParams As List(Of String))
        myParentParam = aParentParam
        myParentLevel = aParentLevel
        myUIInterface = aUIInterface
        myListOfParams = aListOfParams
    End Sub


    Public Overrides Sub EnterFunctionParamList(ByVal context As BrivoVikParser.FunctionParamListContext)
        MyBase.EnterFunctionParamList(context)

        Dim INT_NoOfParams As Integer = (context.ChildCount + 1) / 2
        For i = 0 To INT_NoOfParams - 1
            If context.functionParamRule(i).anID IsNot Nothing Then
                Dim parameterName As String = context.functionParamRule(i).GetText()
            End If
        Next


    End Sub

End Class
