' Defines the shared state and contract for function evaluators: the report database container, a
' return type that defaults to points, and abstract members for readiness, value type,
' asynchronous initialization and indexed element access. Subclasses call
' RaiseEvaluatorReadyChanged when their readiness changes. GetParameterValue resolves a parameter
' to strings and reads an expression parameter through that parameter's own nested evaluator.
Imports BeldeVel.ReportGeneration.Globals

Public MustInherit Class BaseFunctionEvaluator
    Inherits BaseFunctionEvaluatorContainer

    Protected myDBContainer As ReportDatabaseClassContainer
    Protected myFunctionReturnType As eFunctionReturnType = eFunctionReturnType.Points

    Public Event EvaluatorReadyChanged()
    Protected Sub RaiseEvaluatorReadyChanged()
        RaiseEvent EvaluatorReadyChanged()
    End Sub

    Public MustOverride ReadOnly Property EvaluatorReady As Boolean
    Public MustOverride Function GetValueType() As Type
    Public MustOverride Function InitializeEvaluator() As Task
    Public MustOverride Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
    Public MustOverride Function NumberOfElements() As Integer


    Public Overridable ReadOnly Property FunctionReturnType As eFunctionReturnType
        Get
            Return myFunctionReturnType
        End Get
    End Property


    Sub New(aFunctionName As String, aParamManager As ParameterManager, anAliasDictionary As Dictionary(Of String, String()), aDBContainer As ReportDatabaseClassContainer)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary)
        myFunctionName = aFunctionName
        myParameterManager = aParamManager
        myAliasDictionary = anAliasDictionary
        ' The database container is kept only here, because the base constructor is not given it.
        myDBContainer = aDBContainer
    End Sub


    ''' <summary>
    ''' The default returns Nothing, so callers must handle a missing list unless a subclass
    ''' overrides this.
    ''' </summary>
    Public Overridable Function GetEmptyPointListAdded() As List(Of Integer)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the index has no parameter, when the parameter type is unrecognised,
    ''' when an expression is not yet ready, or when an alias is not in the dictionary. A value
    ''' parameter holding "5" yields {"5"}.
    ''' </summary>
    Public Shared Function GetParameterValue(anIndex As Integer, aParamManager As ParameterManager, anAliasDictionary As Dictionary(Of String, String())) As String()
        Dim myParameterElement As BaseParameterElement = aParamManager.GetParameterByIndex(anIndex)
        If (myParameterElement Is Nothing) Then
            Return Nothing
        End If
        If (TypeOf myParameterElement Is ExpressionParameter) Then
            If (DirectCast(myParameterElement, ExpressionParameter).FunctionEvaluator.EvaluatorReady = True) Then
                Dim myEvaluatedValues As IReportReturnDataPoint = DirectCast(myParameterElement, ExpressionParameter).FunctionEvaluator.GetElementByIndex(0)

                ' Only the first evaluated point is used, and it is wrapped as a one-element
                ' array.
                Return {CStr(myEvaluatedValues.ScalarValue)}
            Else
                Return Nothing
            End If
        ElseIf (TypeOf myParameterElement Is AliasParameter) Then
            Dim myValues As String()
            If (anAliasDictionary.TryGetValue(DirectCast(myParameterElement, AliasParameter).AliasValue, myValues) = True) Then
                Return myValues
            Else
                Return Nothing
            End If

        ElseIf (TypeOf myParameterElement Is ValueParameter) Then
            Return {DirectCast(myParameterElement, ValueParameter).Value}
        End If

        Return Nothing
    End Function
End Class
