''' <summary>
''' Pairs a function evaluator with the source text it was built from, at a given parameter
''' position.
''' </summary>
Public Class ExpressionParameter
    Inherits BaseParameterElement

    Public Property FunctionEvaluator As BaseFunctionEvaluator
    Dim myRawString As String

    Public Sub New(ByVal anEvaluator As BaseFunctionEvaluator, ByVal anIndex As Integer, ByVal aRawString As String)
        Me.Index = anIndex
        FunctionEvaluator = anEvaluator
        myRawString = aRawString
    End Sub

    Public Overrides ReadOnly Property RawString As String
        Get
            Return myRawString
        End Get
    End Property

    ''' <summary>
    ''' Hashing uses the evaluator rather than the raw text, so two parameters with equal text but
    ''' different evaluators hash differently.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return FunctionEvaluator.GetHashCode()
    End Function

End Class
