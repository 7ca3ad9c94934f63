''' <summary>
''' Compares evaluator containers by handing the work to their own Equals and GetHashCode.
''' </summary>
Public Class BaseFunctionEvaluatorEqualityComparer
    Implements IEqualityComparer(Of BaseFunctionEvaluatorContainer)


    Public Overloads Function Equals(x As BaseFunctionEvaluatorContainer, y As BaseFunctionEvaluatorContainer) As Boolean Implements IEqualityComparer(Of BaseFunctionEvaluatorContainer).Equals
        ' If x is Nothing this throws NullReferenceException, while a Nothing y is passed on to
        ' x.Equals.
        Return x.Equals(y)
    End Function

    Public Overloads Function GetHashCode(obj As BaseFunctionEvaluatorContainer) As Integer Implements IEqualityComparer(Of BaseFunctionEvaluatorContainer).GetHashCode
        Return obj.GetHashCode
    End Function
End Class
