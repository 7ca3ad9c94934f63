' Produces a single text value by treating the first parameter's alias value as a template. The
' template is wrapped in braces, parsed with the generated text lexer and parser, and the parse
' tree is evaluated by ProcessEscapedTextVisitor with the car profile manager and alias
' dictionary. The text is rebuilt on every GetElementByIndex call, and the index is ignored.
Imports BeldeVel.ReportGeneration

Public Class StringWithVarsEvaluator
    Inherits BaseFunctionEvaluator

    Private myCarProfileManager As BaseCarProfileManager

    Public Sub New(ByVal aFunctionName As String, ByVal aParamManager As ParameterManager, ByVal anAliasDictionary As Dictionary(Of String, String()), ByVal aDBContainer As ReportDatabaseClassContainer, ByVal aCarProfileManager As BaseCarProfileManager)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)
        myCarProfileManager = aCarProfileManager
        myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.scalar
    End Sub

    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        ' With no parameters, the fixed placeholder text below is returned. A first parameter that
        ' is not an AliasParameter throws ArgumentException.
        If myParameterManager.NumberOfParameters > 0 Then
            Dim par1 As BaseParameterElement = myParameterManager.GetParameterByIndex(0)
            If TypeOf (par1) Is AliasParameter Then
                Dim template As String = CType(par1, AliasParameter).AliasValue
                ' The surrounding braces let the parser's init rule treat the whole template as a
                ' single delimited block.
                Dim chars = New Antlr4.Runtime.AntlrInputStream("{" & template & "}")
                Dim lexer = New BrivoVikTextLexer(chars)

                Dim delimeteredTokens = New Antlr4.Runtime.CommonTokenStream(lexer)
                Dim parser = New BrivoVikTextParser(delimeteredTokens)
                Dim tree As Antlr4.Runtime.Tree.IParseTree = parser.init
                Dim processEscapedTextVisitor As New ProcessEscapedTextVisitor(myCarProfileManager, myAliasDictionary)
                Return New BasicReportReturnDataType(processEscapedTextVisitor.Visit(tree))
            Else
                Throw New ArgumentException("First parameter must be of type AliasParameter")
            End If
        Else
            Return New BasicReportReturnDataType("(!Empty String!)")
        End If
    End Function

    Public Overrides Function GetValueType() As Type
        Return GetType(String)
    End Function

    Public Overrides Function NumberOfElements() As Integer
        Return 1
    End Function

    Public Overrides ReadOnly Property EvaluatorReady As Boolean
        Get
            ' Nothing has to be loaded first, so the evaluator reports ready at all times and
            ' InitializeEvaluator does no work.
            Return True
        End Get
    End Property

    Public Overrides Async Function InitializeEvaluator() As Task

    End Function
End Class
