''' <summary>
''' Wraps a child evaluator given as the first parameter and reshapes its data points once the child
''' signals readiness. GetValue pulls the column named by the second, literal parameter out of each
''' point, keeping empty points as empty placeholders so positions still line up. RemoveEmptyPoints
''' copies only the non-empty points. Results are cached in a list that the element accessors read,
''' and the return type copies the child's.
''' </summary>
Public Class ObjectFunctionEvaluator
    Inherits BaseFunctionEvaluator
    Private myFunctionEvaluator As BaseFunctionEvaluator
    Private myData As New List(Of IReportReturnDataPoint)

    Public Sub New(aFunctionName As String, aParamManager As ParameterManager, anAliasDictionary As Dictionary(Of String, String()), aDBContainer As ReportDatabaseClassContainer)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)

        'first parameter is basically the constant string if we are using getvalue
        'second parameter must be the column to get data from
        'GetValues and RemoveEmptyPoints just have an index or function to process
        Dim tmpParam = myParameterManager.GetParameterByIndex(0)
        ' This is checked first because every later step reads the child evaluator from this
        ' parameter.
        If Not TypeOf tmpParam Is ExpressionParameter Then
            Throw New ArgumentException("First parameter must be of type ExpressionParameter")
        End If

        myFunctionEvaluator = CType(tmpParam, ExpressionParameter).FunctionEvaluator
        ' Copied once at construction, so the wrapper reports scalar or index just as its child
        ' did at that moment.
        myFunctionReturnType = myFunctionEvaluator.FunctionReturnType

        AddHandler myFunctionEvaluator.EvaluatorReadyChanged, AddressOf HandleEvaluatorReadyChanged
    End Sub
    Private Sub HandleEvaluatorReadyChanged()
        ' Notifications that arrive while the child is not ready are ignored, and the cached list
        ' keeps its previous contents.
        If myFunctionEvaluator.EvaluatorReady Then

            'just copy over the data from multiplex, the database will have already filtered it (getvalues).


            myData.Clear()
            ' Any other function name leaves the list empty and raises no event, so such a wrapper
            ' has no elements.
            Select Case myFunctionName
                Case "GetValue"
                    'get the column from the second param
                    Dim tmpParam = myParameterManager.GetParameterByIndex(1)
                    If Not TypeOf tmpParam Is ValueParameter Then
                        Throw New ArgumentException("Value parameter must be a literal string")
                    End If

                    Dim columnName = CType(tmpParam, ValueParameter).Value

                    If myFunctionEvaluator.NumberOfElements > 0 Then
                        For i As Integer = 0 To myFunctionEvaluator.NumberOfElements - 1
                            Dim tmpValues As IReportReturnDataPoint = myFunctionEvaluator.GetElementByIndex(i)
                            If tmpValues.Empty Then
                                ' The placeholder keeps positions aligned with the child's. For
                                ' example, child points [a, empty, c] give three results, with the
                                ' middle one empty.
                                myData.Add(New EmptyReportReturnDataType)
                            Else
                                'get the value from the datapoint
                                Dim tmpValue = tmpValues.GetValue(columnName)
                                myData.Add(New BasicReportReturnDataType(tmpValue))
                            End If
                        Next
                    End If


                    RaiseEvaluatorReadyChanged()

                Case "RemoveEmptyPoints"
                    'copy over the indexes that aren't empty
                    If myFunctionEvaluator.NumberOfElements > 0 Then
                        For i As Integer = 0 To myFunctionEvaluator.NumberOfElements - 1
                            Dim tmp As IReportReturnDataPoint = myFunctionEvaluator.GetElementByIndex(i)
                            If Not tmp.Empty Then
                                ' The same point object is passed through. For example, [a, empty,
                                ' c] becomes [a, c], so later positions shift down.
                                myData.Add(tmp)
                            End If
                        Next
                    End If

                    RaiseEvaluatorReadyChanged()
            End Select

        End If
    End Sub
    Public Overrides ReadOnly Property EvaluatorReady As Boolean
        Get
            ' This follows the child's readiness rather than tracking whether the list has been
            ' rebuilt.
            Return myFunctionEvaluator.EvaluatorReady
        End Get
    End Property
    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        ' An index past the end returns Nothing instead of throwing.
        If anIndex >= myData.Count Then
            Return Nothing
        Else
            Return myData.Item(anIndex)
        End If
    End Function
    Public Overrides Function NumberOfElements() As Integer
        Return myData.Count
    End Function
    Public Overrides Function GetValueType() As Type
        If myFunctionName = "GetValue" Then
            Dim tmpParam = myParameterManager.GetParameterByIndex(1)
            If Not TypeOf tmpParam Is ValueParameter Then
                Throw New ArgumentException("Value parameter must be a literal string")
            End If

            Dim columnName = CType(tmpParam, ValueParameter).Value

            'loop overall the nonempty points until we find one we can get the type from
            For i As Integer = 0 To myFunctionEvaluator.NumberOfElements - 1
                ' The child is read directly rather than the cached list, so a type can be found
                ' before the handler runs. The first non-empty point decides the type.
                Dim tmpValues As IReportReturnDataPoint = myFunctionEvaluator.GetElementByIndex(i)

                If tmpValues.Empty Then
                    Continue For
                Else
                    'get the value from the datapoint
                    Return tmpValues.GetValue(columnName).GetType
                End If
            Next
        End If

        ' Reached for RemoveEmptyPoints, and for GetValue when the child has no non-empty points.
        Return GetType(Object)
    End Function

    'db3-4862
    Public Overrides Async Function InitializeEvaluator() As Task
        ' A child that is already ready may send no further event, so the handler is called
        ' directly to fill the list. Otherwise the child is initialized and its ready event drives
        ' the handler.
        If myFunctionEvaluator.EvaluatorReady = True Then
            HandleEvaluatorReadyChanged()
        Else
            Await myFunctionEvaluator.InitializeEvaluator()
        End If
    End Function
End Class
