' Produces the sequence 1, 2, 3, ... as an index-type result whose length comes from one optional
' parameter. With no parameter the length stays at its default. A literal parameter is parsed once
' in the constructor. An expression parameter is a child evaluator, and its first scalar value
' becomes the length when it signals readiness. Readiness and initialization both defer to that
' child when one is present.
Imports BeldeVel.ReportGeneration
Imports BeldeVel.ReportGeneration.Globals

Public Class IndexFunction
    Inherits BaseFunctionEvaluator

    ''' <summary>
    ''' Integer.MaxValue stands only when no parameter is given. A literal that fails to parse
    ''' leaves 0, because TryParse writes zero on failure.
    ''' </summary>
    Private myNumberOfItems As Integer = Integer.MaxValue
    Private myFunctionEvaluator As BaseFunctionEvaluator


    Public Sub New(aParamManager As ParameterManager, anAliasDictionary As Dictionary(Of String, String()), aDBContainer As ReportDatabaseClassContainer)
        MyBase.New("Index", aParamManager, anAliasDictionary, aDBContainer)

        If myParameterManager.NumberOfParameters <> 0 Then
            If myParameterManager.NumberOfParameters > 1 Then
                Throw New ArgumentException("Too many parameters passed to Index() function")
            End If

            Dim paramElement = myParameterManager.GetParameterByIndex(0)
            If TypeOf paramElement Is ExpressionParameter Then
                myFunctionEvaluator = CType(paramElement, ExpressionParameter).FunctionEvaluator
                AddHandler myFunctionEvaluator.EvaluatorReadyChanged, AddressOf HandleEvaluatorReadyChanged
            ElseIf TypeOf paramElement Is ValueParameter Then
                ' The first string returned for parameter 0 is parsed, so a literal "12" gives
                ' twelve elements numbered 1 to 12.
                Integer.TryParse(GetParameterValue(0, myParameterManager, myAliasDictionary)(0), myNumberOfItems)
            End If
        End If
    End Sub
    Private Sub HandleEvaluatorReadyChanged()
        'we expect the function evaluator to return a scalar containing the number of items
        If myFunctionEvaluator.EvaluatorReady AndAlso myFunctionEvaluator.NumberOfElements > 0 Then
            ' The Double is converted to Integer by rounding to the nearest even number, so 4.5
            ' becomes 4. This handler does not raise EvaluatorReadyChanged itself.
            myNumberOfItems = myFunctionEvaluator.GetElementByIndex(0).ScalarValue
        End If
    End Sub

    Public Overrides ReadOnly Property EvaluatorReady As Boolean
        Get
            If myFunctionEvaluator IsNot Nothing Then
                Return myFunctionEvaluator.EvaluatorReady
            Else
                Return True
            End If
        End Get
    End Property
    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        ' Values are computed, not stored: index 0 gives 1 and index 9 gives 10, with no check
        ' against the length.
        Return New BasicReportReturnDataType(anIndex + 1)
    End Function
    Public Overrides Function NumberOfElements() As Integer
        Return myNumberOfItems
    End Function
    Public Overrides Function GetValueType() As System.Type
        Return (GetType(Integer))
    End Function

    Public Overrides ReadOnly Property FunctionReturnType As BeldeVel.ReportGeneration.Globals.eFunctionReturnType
        Get
            Return eFunctionReturnType.Index
        End Get
    End Property

    'db3-4862
    Public Overrides Async Function InitializeEvaluator() As Task
        If myFunctionEvaluator IsNot Nothing Then
            Await myFunctionEvaluator.InitializeEvaluator()
        End If
    End Function
End Class
