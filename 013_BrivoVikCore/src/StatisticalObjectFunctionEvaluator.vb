' Applies a statistical operation, chosen by function name, to the elements of an inner evaluator
' taken from the first parameter. Nothing is computed up front. When the inner evaluator signals
' that it is ready, HandleEvaluatorReadyChanged reads all of its elements, appends results to
' myData, and then raises this evaluator's own ready event. Readiness is taken directly from the
' inner evaluator, and element access reads only the stored list. Parameter 1 names the value key
' read from each element, and parameter 2 is an optional per-operation option.
Imports BeldeVel.ReportGeneration

Public Class StatisticalObjectFunctionEvaluator
    Inherits BaseFunctionEvaluator

    Private myFunctionEvaluator As BaseFunctionEvaluator
    ''' <summary>
    ''' Each handler run appends to this list, and nothing in this class clears it.
    ''' </summary>
    Private myData As New List(Of IReportReturnDataPoint)

    Public Sub New(ByVal aFunctionName As String, ByVal aParamManager As ParameterManager, ByVal anAliasDictionary As Dictionary(Of String, String()), ByVal aDBContainer As ReportDatabaseClassContainer)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)

        Dim par1 As BaseParameterElement = myParameterManager.GetParameterByIndex(0)
        If Not TypeOf (par1) Is ExpressionParameter Then
            Throw New ArgumentException("First parameter must be of type ExpressionParameter")
        End If
        myFunctionEvaluator = CType(par1, ExpressionParameter).FunctionEvaluator

        ' The inner evaluator must report a value type assignable to IReportReturnDataPoint,
        ' because every operation calls GetValue on its elements. Otherwise the constructor throws
        ' InvalidDataException.
        If Not GetType(IReportReturnDataPoint).IsAssignableFrom(myFunctionEvaluator.GetValueType()) Then
            Throw New IO.InvalidDataException("The data type of a function passed to a statistical function must be numeric.")
        End If

        AddHandler myFunctionEvaluator.EvaluatorReadyChanged, AddressOf HandleEvaluatorReadyChanged
    End Sub

    Private Sub HandleEvaluatorReadyChanged()
        ' Work happens only on the transition to ready. A function name not matched below adds no
        ' data and raises no event.
        If myFunctionEvaluator.EvaluatorReady Then
            Select Case myFunctionName
                Case "MinByValue"
                    myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.scalar
                    'The second (value) parameter must be a value (cannot be.
                    Dim par2 As BaseParameterElement = myParameterManager.GetParameterByIndex(1)
                    If Not TypeOf (par2) Is ValueParameter Then
                        Throw New ArgumentException("Value parameter must be a literal string")
                    End If
                    Dim lValue = CType(par2, ValueParameter).Value
                    Dim lLowestValue As Double = Double.MaxValue
                    Dim lLowestElement As IReportReturnDataPoint = New EmptyReportReturnDataType
                    ' Only a value strictly lower than the current lowest replaces it, so on ties
                    ' the first element wins. For values 5, 3, 3, 7 the element at index 1 is
                    ' kept. When no element has a value, the added entry is the empty placeholder.
                    ' When the inner evaluator has no elements, nothing is added.
                    If myFunctionEvaluator.NumberOfElements > 0 Then
                        For i = 0 To myFunctionEvaluator.NumberOfElements - 1
                            Dim el = myFunctionEvaluator.GetElementByIndex(i)
                            Dim qual = el.GetValue(lValue)
                            If el IsNot Nothing AndAlso qual IsNot Nothing AndAlso qual < lLowestValue Then
                                lLowestValue = qual
                                lLowestElement = el
                            End If
                        Next
                        myData.Add(lLowestElement)
                    End If

                    RaiseEvaluatorReadyChanged()
                Case "MonotonicByValue"
                    myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.set
                    'The second (value) parameter must be a value (cannot be.
                    Dim par2 As BaseParameterElement = myParameterManager.GetParameterByIndex(1)
                    If Not TypeOf (par2) Is ValueParameter Then
                        Throw New ArgumentException("Value parameter must be a literal string")
                    End If
                    'Get the value to compare by
                    Dim lByValue = CType(par2, ValueParameter).Value
                    'Next get the ascending/descending parameter/flag.
                    Dim lSortOrder As ComponentModel.ListSortDirection
                    ' Only the exact text "desc" selects descending. Any other text, or a missing
                    ' parameter, means ascending.
                    Dim lSortParam = GetParameterValue(2, myParameterManager, myAliasDictionary)
                    If lSortParam Is Nothing OrElse lSortParam.Count < 1 Then
                        'If the isn't explicitly defined, default to ascending
                        lSortOrder = ComponentModel.ListSortDirection.Ascending
                    Else
                        If lSortParam(0) = "desc" Then
                            lSortOrder = ComponentModel.ListSortDirection.Descending
                        Else
                            'If the isn't explicitly defined, default to ascending
                            lSortOrder = ComponentModel.ListSortDirection.Ascending
                        End If
                    End If

                    Dim lBestValue As Double
                    ' The starting value is the extreme that any real value beats, so the first
                    ' element with a value is always recorded.
                    If lSortOrder = ComponentModel.ListSortDirection.Descending Then
                        lBestValue = Double.MaxValue
                    Else
                        lBestValue = Double.MinValue
                    End If
                    Dim lBestElement As IReportReturnDataPoint = New EmptyReportReturnDataType
                    If myFunctionEvaluator.NumberOfElements > 0 Then
                        For i = 0 To myFunctionEvaluator.NumberOfElements - 1
                            Dim el = myFunctionEvaluator.GetElementByIndex(i)
                            Dim qual = el.GetValue(lByValue)
                            If el IsNot Nothing AndAlso qual IsNot Nothing Then
                                ' Each new record is appended, giving the sequence of running
                                ' records. For example, ascending over 2, 1, 4, 3, 5 keeps the
                                ' elements with 2, 4 and 5, and descending over 5, 6, 3, 4, 1
                                ' keeps 5, 3 and 1.
                                If lSortOrder = ComponentModel.ListSortDirection.Descending Then
                                    If qual < lBestValue Then
                                        lBestValue = qual
                                        lBestElement = el
                                        myData.Add(lBestElement)
                                    End If
                                Else
                                    If qual > lBestValue Then
                                        lBestValue = qual
                                        lBestElement = el
                                        myData.Add(lBestElement)
                                    End If
                                End If
                            End If
                        Next
                    End If

                    RaiseEvaluatorReadyChanged()
                Case "CleanUpperByValue"
                    myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.set
                    'The second (value) parameter must be a value (cannot be.
                    Dim par2 As BaseParameterElement = myParameterManager.GetParameterByIndex(1)
                    If Not TypeOf (par2) Is ValueParameter Then
                        Throw New ArgumentException("Value parameter must be a literal string")
                    End If
                    'Get the value to compare by
                    Dim lByValue = CType(par2, ValueParameter).Value

                    Dim samp As New Meta.Numerics.Statistics.Sample
                    Dim lDataList As New List(Of IReportReturnDataPoint)
                    ' Elements whose value is missing are dropped here. The output therefore lines
                    ' up with lDataList, not with the inner evaluator's indices.
                    For i = 0 To myFunctionEvaluator.NumberOfElements - 1
                        Dim el = myFunctionEvaluator.GetElementByIndex(i)
                        Dim qual = el.GetValue(lByValue)
                        If qual IsNot Nothing Then
                            lDataList.Add(el)
                            samp.Add(qual)
                        End If
                    Next

                    'Now find the upper range. Default to 5.0% 
                    Dim lSpread As Double = 5.0
                    ' The option is read as a percentage through CDbl, so text that is not numeric
                    ' throws at this point.
                    If myParameterManager.ParameterIndexIsDefined(2) Then
                        Dim lRedParam2 = GetParameterValue(2, myParameterManager, myAliasDictionary)
                        If lRedParam2 IsNot Nothing AndAlso lRedParam2.Count > 0 Then
                            lSpread = CDbl(lRedParam2(0))
                        End If
                    End If

                    If samp.Count > 0 Then
                        'Now we can calculate the range. 
                        Dim lMaximum = samp.Minimum * (1 + lSpread / 100.0)

                        For i = 0 To lDataList.Count - 1
                            ' Rejected elements are replaced with placeholders rather than
                            ' removed, so the count and order still match the filtered input.
                            If lDataList(i).GetValue(lByValue) > lMaximum Then
                                myData.Add(New EmptyReportReturnDataType)
                            Else
                                myData.Add(lDataList(i))
                            End If
                        Next
                    End If

                    RaiseEvaluatorReadyChanged()

                Case "SumByValue"
                    myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.scalar
                    'The second (value) parameter must be a value (cannot be.
                    Dim par2 As BaseParameterElement = myParameterManager.GetParameterByIndex(1)
                    If Not TypeOf (par2) Is ValueParameter Then
                        Throw New ArgumentException("Value parameter must be a literal string")
                    End If
                    'Get the value to compare by
                    Dim lByValue = CType(par2, ValueParameter).Value
                    Dim lSumElement As IReportReturnDataPoint = New EmptyReportReturnDataType
                    Dim lNumElements = myFunctionEvaluator.NumberOfElements
                    If lNumElements > 0 Then
                        Dim firstIndex As Integer = 0
                        ' Leading empty elements are skipped so that the first stored total starts
                        ' from a real value.
                        While firstIndex < lNumElements AndAlso myFunctionEvaluator.GetElementByIndex(firstIndex).Empty
                            firstIndex += 1
                        End While
                        If firstIndex < lNumElements Then
                        Dim lEl = myFunctionEvaluator.GetElementByIndex(firstIndex)
                        Dim lVal = lEl.GetValue(lByValue)
                        myData.Add(New BasicReportReturnDataType(lVal))
                        firstIndex += 1
                        While firstIndex < lNumElements
                            If Not myFunctionEvaluator.GetElementByIndex(firstIndex).Empty Then
                                lEl = myFunctionEvaluator.GetElementByIndex(firstIndex)
                                lVal = lEl.GetValue(lByValue)
                                ' Each non-empty element adds its value to the previous stored
                                ' total, so myData holds running sums. For example, 2, empty, 3, 4
                                ' gives 2, 5, 9. Empty elements produce no entry.
                                myData.Add(New BasicReportReturnDataType(lVal + myData(myData.Count - 1).ScalarValue))
                            End If
                            firstIndex += 1
                        End While
                        End If
                    End If
                    RaiseEvaluatorReadyChanged()
                Case "HistogramByValue"
                    Throw New NotImplementedException("HistogramByValue")
            End Select
        End If
    End Sub

    Public Overrides ReadOnly Property EvaluatorReady() As Boolean
        Get
            Return myFunctionEvaluator.EvaluatorReady
        End Get
    End Property

    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        ' Indexes past the end return Nothing instead of throwing. A negative index still reaches
        ' the list and throws.
        If anIndex >= myData.Count Then
            Return Nothing
        End If
        Return myData(anIndex)
    End Function

    Public Overrides Function NumberOfElements() As Integer
        Return myData.Count
    End Function

    Public Overrides Function GetValueType() As Type
        Return GetType(IReportReturnDataPoint)
    End Function

    ''' <summary>
    ''' The inner call is awaited. Results arrive through the ready event.
    ''' </summary>
    Public Overrides Async Function InitializeEvaluator() As Task
        Await myFunctionEvaluator.InitializeEvaluator()
    End Function
End Class
