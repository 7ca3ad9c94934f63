' Supplies one fixed number as a scalar function result. It is ready from construction and reports
' exactly one element. Any index asked for gets a new data point holding the stored value, so a
' parent can read element 0 without waiting for data.
Imports BeldeVel.ReportGeneration
Imports BeldeVel.ReportGeneration.Globals

Public Class ConstantValueEvaluator
    Inherits BaseFunctionEvaluator

    Private myValue As Double

    Public Sub New(aValue As Double)
        MyBase.New("", New ParameterManager, New Dictionary(Of String, String()), Nothing)
        myValue = aValue
    End Sub
    ''' <summary>
    ''' There is no bounds check: index 0 and index 5 both return a point holding the same constant.
    ''' </summary>
    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        Return New BasicReportReturnDataType(myValue)
    End Function

    Public Overrides Function GetValueType() As System.Type
        Return GetType(Double)
    End Function

    Public Overrides Function NumberOfElements() As Integer
        Return 1
    End Function

    Public Overrides ReadOnly Property EvaluatorReady() As Boolean
        Get
            'we already know our value
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property FunctionReturnType As BeldeVel.ReportGeneration.Globals.eFunctionReturnType
        Get
            Return eFunctionReturnType.Scalar
        End Get
    End Property

    'db3-4862
    Public Overrides Async Function InitializeEvaluator() As Task

    End Function
End Class
