' Wraps the root evaluator built from one report function and exposes its readiness, elements and
' value type to callers. The constructor turns the function into an evaluator tree through
' EvaluteTree, fails at once if no root comes back, and subscribes to the root's ready-changed
' event. Callers then call InitializeEvaluator and wait for MasterExpressionEvaluatorReady, which
' is raised only when the root reports ready, before reading elements by index.
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.ReportGeneration
Imports BrivoVik.Core.Definitions

Public Class MasterExpressionEvaluator

    Private myRootEvalulator As BaseFunctionEvaluator

    Public Event MasterExpressionEvaluatorReady()


    Public Sub New(ByVal aFunction As ReportFunctionContainer, ByVal anAliasDictionary As Dictionary(Of String, String()), ByVal aDBContainer As ReportDatabaseClassContainer,
                   ByVal aCarProfileList As List(Of CarProfileItem), ByVal aCarProfileManager As BaseCarProfileManager,
               ByVal aListOfDefinedFunctionEvaluators As Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer))
        myRootEvalulator = aFunction.EvaluteTree(anAliasDictionary, aDBContainer, aCarProfileList, aCarProfileManager, aListOfDefinedFunctionEvaluators)

        If myRootEvalulator Is Nothing Then
            ' Every later member dereferences the root, so a Nothing root would fail on every
            ' call; construction is refused here instead.
            Throw New InvalidOperationException("There was a problem creating the root evaluator.")
        End If

        AddHandler myRootEvalulator.EvaluatorReadyChanged, AddressOf HandleReportFunctionEvaluatorReadyChanged

    End Sub

    Public Sub InitializeEvaluator()
        myRootEvalulator.InitializeEvaluator()
    End Sub

    Private Sub HandleReportFunctionEvaluatorReadyChanged()
        ' The event is raised on a change in either direction, so the flag is checked and only the
        ' ready state is passed on.
        If myRootEvalulator.EvaluatorReady = True Then
            RaiseEvent MasterExpressionEvaluatorReady()
        End If
    End Sub

    Public Function EvaluatorReady() As Boolean
        Return myRootEvalulator.EvaluatorReady
    End Function

    Public Function GetElementByIndex(ByVal anIndex As Integer) As IReportReturnDataPoint
        Return myRootEvalulator.GetElementByIndex(anIndex)
    End Function

    Public Function NumberOfElements() As Integer
        Return myRootEvalulator.NumberOfElements
    End Function

    Public Function GetEmptyPointAddedList() As List(Of Integer)
        Return myRootEvalulator.GetEmptyPointListAdded
    End Function

    Public Function IsValueTypeNumeric() As Boolean
        ' The answer depends on the root's declared value type checked by TypeHelpers, not on any
        ' value already produced.
        Return TypeHelpers.IsNumericType(myRootEvalulator.GetValueType)
    End Function

    Public ReadOnly Property FunctionReturnType As BeldeVel.ReportGeneration.Globals.eFunctionReturnType
        Get
            Return myRootEvalulator.FunctionReturnType
        End Get
    End Property

End Class
