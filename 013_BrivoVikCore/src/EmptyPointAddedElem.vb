''' <summary>
''' Pairs an integer index with the master evaluator it is associated with.
''' </summary>
Public Class EmptyPointAddedElem
    Public Property Index As Integer
    Public Property Source As MasterExpressionEvaluator

    Public Sub New(anIndex As Integer, aSource As MasterExpressionEvaluator)

        Index = anIndex
        Source = aSource
    End Sub
End Class
