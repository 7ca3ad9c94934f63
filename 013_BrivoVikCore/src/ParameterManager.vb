''' <summary>
''' Keeps parameters in insertion order and finds them by their Index field, not by list position,
''' with a linear scan. Duplicate indexes are accepted, and every lookup returns the first match.
''' InitializeParameters starts the evaluator of each expression parameter, while alias and value
''' parameters need no setup.
''' </summary>
Public Class ParameterManager

    Private myListOfParameters As List(Of BaseParameterElement)

    Public ReadOnly Property NumberOfParameters As Integer
        Get
            Return myListOfParameters.Count
        End Get
    End Property

    Public Sub New()
        myListOfParameters = New List(Of BaseParameterElement)
    End Sub

    Public Sub AddParameter(ByVal aParam As BaseParameterElement)
        myListOfParameters.Add(aParam)
    End Sub

    Public Function GetParameterByIndex(ByVal anIndex As Integer) As BaseParameterElement
        For Each aParam As BaseParameterElement In myListOfParameters
            If aParam.Index = anIndex Then
                Return aParam
            End If
        Next

        ' Nothing means no parameter carries this index.
        Return Nothing
    End Function

    ''' <summary>
    ''' The string index is compared with each integer Index numerically, so "2" matches Index 2. An
    ''' unmatched index yields an empty string rather than Nothing.
    ''' </summary>
    Public Function GetRawParameterByIndex(ByVal anIndex As String) As String
        For Each aParam As BaseParameterElement In myListOfParameters
            If aParam.Index = anIndex Then
                Return aParam.RawString
            End If
        Next

        Return ""
    End Function

    Public Sub InitializeParameters()
        For Each aParam As BaseParameterElement In myListOfParameters
            If TypeOf aParam Is ExpressionParameter Then
                Dim anExpressionParam As ExpressionParameter = CType(aParam, ExpressionParameter)
                anExpressionParam.FunctionEvaluator.InitializeEvaluator()
            End If
        Next
    End Sub

    Public Function ParameterIndexIsDefined(ByVal anIndex As Integer)
        For Each aParam As BaseParameterElement In myListOfParameters
            If aParam.Index = anIndex Then
                Return True
            End If
        Next

        Return False
    End Function

End Class
