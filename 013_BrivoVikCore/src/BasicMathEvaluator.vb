Imports BeldeVel.ReportGeneration
Imports BeldeVel.ReportGeneration.Globals

''' <summary>
''' Combines two child evaluators with one arithmetic operator. Results are computed when both
''' children report ready, then stored in myData.
''' </summary>
Public Class BasicMathEvaluator
    Inherits BaseFunctionEvaluator

    Private myData As New List(Of BasicReportReturnDataType)
    Private myIDType As Type
    Private myValueType As Type
    Private myEvaluatorReady As Boolean = False
    Private myLeft As BaseFunctionEvaluator
    Private myRight As BaseFunctionEvaluator

    Private myMathOperator As eMathOperator
    Private myHashCode As Integer

    Public Enum eMathOperator
        Add
        Subtract
        Multiply
        Divide
    End Enum
    Public Sub New(aLeft As BaseFunctionEvaluator, aRight As BaseFunctionEvaluator, aMathOperator As eMathOperator)
        ' The base gets an empty name and no parameters. Hashing and equality for this class are
        ' overridden below and use the operands instead; equality also compares the operator.
        MyBase.New("", New ParameterManager, New Dictionary(Of String, String()), Nothing)

        myLeft = aLeft
        myRight = aRight
        myMathOperator = aMathOperator

        'set up our id and value type
        myIDType = GetType(Integer)
        myValueType = GetType(Double)

        'generate hash
        Dim hashString As String = myLeft.GetHashingString() & myRight.GetHashingString()
        ' Left is appended before right, so swapping operands normally changes the hash.
        myHashCode = hashString.GetHashCode()

        'get notified of changes from
        AddHandler myLeft.EvaluatorReadyChanged, AddressOf HandleChildEvaluatorReadyChanged
        ' Either child may become ready first. The handler does nothing until both are ready, so
        ' the order of readiness does not matter.
        AddHandler myRight.EvaluatorReadyChanged, AddressOf HandleChildEvaluatorReadyChanged
    End Sub

    Public Overloads Overrides Function GetHashCode() As Integer
        Return myHashCode
    End Function

    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse GetType(BasicMathEvaluator).IsAssignableFrom(obj.GetType) = False Then
            Return False
        End If

        'check if the left and the right are the same
        Dim castObj As BasicMathEvaluator = CType(obj, BasicMathEvaluator)

        If Not myLeft.Equals(castObj.myLeft) OrElse Not myRight.Equals(castObj.myRight) OrElse myMathOperator <> castObj.myMathOperator Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Overrides ReadOnly Property EvaluatorReady As Boolean
        Get
            Return myEvaluatorReady
        End Get
    End Property
    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        If anIndex >= myData.Count Then
            Return Nothing
        Else
            Return myData.Item(anIndex)
        End If
    End Function
    Public Overrides Function NumberOfElements() As Integer
        Return myData.Count
    End Function

    ''' <summary>
    ''' Double.MaxValue marks an invalid value. Any operand equal to it makes the result
    ''' Double.MaxValue, so 5 + MaxValue stays MaxValue instead of overflowing. Two scalars give one
    ''' value, and any index operand gives a series.
    ''' </summary>
    Private Sub HandleChildEvaluatorReadyChanged()
        'trigger evaluation if both children are ready
        If myLeft.EvaluatorReady AndAlso myRight.EvaluatorReady Then
            myData.Clear()
            'check if we are outputting a scalar or an index
            If myLeft.FunctionReturnType = eFunctionReturnType.Scalar AndAlso myRight.FunctionReturnType = eFunctionReturnType.Scalar Then
                'if we have 2 scalars then we output a scalar
                If myLeft.NumberOfElements > 0 AndAlso myRight.NumberOfElements > 0 Then
                    'evaluate our return value
                    Dim leftValue As Double = myLeft.GetElementByIndex(0).ScalarValue
                    Dim rightValue As Double = myRight.GetElementByIndex(0).ScalarValue
                    ' If either scalar side has no elements, nothing is added, but the evaluator
                    ' still becomes ready with zero elements.
                    Dim retVal As Double = 0

                    'if either numbers is double.maxvalue (invalid) then the result will be invalid (db1-4461)
                    'may get this for calculations involving zero time or incomplete data
                    If leftValue = Double.MaxValue OrElse rightValue = Double.MaxValue Then
                        retVal = Double.MaxValue
                    Else
                        Select Case myMathOperator
                            Case eMathOperator.Add : retVal = leftValue + rightValue
                            Case eMathOperator.Subtract : retVal = leftValue - rightValue
                            Case eMathOperator.Multiply : retVal = leftValue * rightValue
                            ' Division by zero does not throw for Double. It gives positive or
                            ' negative infinity, or NaN for 0/0, and that value is stored.
                            Case eMathOperator.Divide : retVal = leftValue / rightValue
                        End Select
                    End If

                    myData.Add(New BasicReportReturnDataType(retVal))
                End If
            ElseIf myLeft.FunctionReturnType = eFunctionReturnType.Index AndAlso myRight.FunctionReturnType = eFunctionReturnType.Index Then
                'just do the maths, use min as numbers may not align
                For i As Integer = 0 To Math.Min(myLeft.NumberOfElements, myRight.NumberOfElements) - 1
                    ' The output length is the shorter series. Inputs of 10 and 7 points give 7
                    ' results, and the longer side's extra points are dropped.
                    Dim leftValue As Double = 0
                    Dim rightValue As Double = 0
                    Dim retVal As Double = 0
                    leftValue = myLeft.GetElementByIndex(i).ScalarValue
                    rightValue = myRight.GetElementByIndex(i).ScalarValue

                    'if either numbers is double.maxvalue (invalid) then the result will be invalid (db1-4461)
                    'may get this for calculations involving zero time or incomplete data
                    If leftValue = Double.MaxValue OrElse rightValue = Double.MaxValue Then
                        retVal = Double.MaxValue
                    Else
                        Select Case myMathOperator
                            Case eMathOperator.Add : retVal = leftValue + rightValue
                            Case eMathOperator.Subtract : retVal = leftValue - rightValue
                            Case eMathOperator.Multiply : retVal = leftValue * rightValue
                            Case eMathOperator.Divide : retVal = leftValue / rightValue
                        End Select
                    End If

                    myData.Add(New BasicReportReturnDataType(retVal))
                Next


            ElseIf myLeft.FunctionReturnType = eFunctionReturnType.Scalar AndAlso myRight.FunctionReturnType = eFunctionReturnType.Index Then
                'maths up to length of index
                Dim numberOfLeft As Integer = myLeft.NumberOfElements
                Dim numberOfRight As Integer = myRight.NumberOfElements

                If myLeft.NumberOfElements > 0 AndAlso myRight.NumberOfElements > 0 Then
                    'evaluate our return value
                    Dim leftValue As Double = myLeft.GetElementByIndex(0).ScalarValue


                    ' The left scalar is applied to every right element. For example, 3 * [1,2,4]
                    ' gives [3,6,12].
                    For i As Integer = 0 To numberOfRight - 1
                        Dim retVal As Double = 0
                        Dim rightValue As Double = myRight.GetElementByIndex(i).ScalarValue

                        'if either numbers is double.maxvalue (invalid) then the result will be invalid (db1-4461)
                        'may get this for calculations involving zero time or incomplete data
                        If leftValue = Double.MaxValue OrElse rightValue = Double.MaxValue Then
                            retVal = Double.MaxValue
                        Else
                            Select Case myMathOperator
                                Case eMathOperator.Add : retVal = leftValue + rightValue
                                Case eMathOperator.Subtract : retVal = leftValue - rightValue
                                Case eMathOperator.Multiply : retVal = leftValue * rightValue
                                Case eMathOperator.Divide : retVal = leftValue / rightValue
                            End Select
                        End If

                        myData.Add(New BasicReportReturnDataType(retVal))
                    Next
                End If

            ElseIf myLeft.FunctionReturnType = eFunctionReturnType.Index AndAlso myRight.FunctionReturnType = eFunctionReturnType.Scalar Then
                'maths up to length of index
                Dim numberOfLeft As Integer = myLeft.NumberOfElements
                Dim numberOfRight As Integer = myRight.NumberOfElements

                If myLeft.NumberOfElements > 0 AndAlso myRight.NumberOfElements > 0 Then
                    'evaluate our return value
                    Dim rightValue As Double = myRight.GetElementByIndex(0).ScalarValue

                    ' The right scalar is applied to every left element, keeping operand order.
                    ' For example, [10,20] - 2 gives [8,18].
                    For i As Integer = 0 To numberOfLeft - 1
                        Dim retVal As Double = 0
                        Dim leftValue As Double = myLeft.GetElementByIndex(i).ScalarValue

                        'if either numbers is double.maxvalue (invalid) then the result will be invalid (db1-4461)
                        'may get this for calculations involving zero time or incomplete data
                        If leftValue = Double.MaxValue OrElse rightValue = Double.MaxValue Then
                            retVal = Double.MaxValue
                        Else
                            Select Case myMathOperator
                                Case eMathOperator.Add : retVal = leftValue + rightValue
                                Case eMathOperator.Subtract : retVal = leftValue - rightValue
                                Case eMathOperator.Multiply : retVal = leftValue * rightValue
                                Case eMathOperator.Divide : retVal = leftValue / rightValue
                            End Select
                        End If

                        myData.Add(New BasicReportReturnDataType(retVal))
                    Next
                End If
            End If


            ' Set even when no values were produced, so parents are still notified and see zero
            ' elements.
            myEvaluatorReady = True
            RaiseEvaluatorReadyChanged()
        End If

    End Sub

    Public Overrides Function GetValueType() As System.Type
        Return myValueType
    End Function

    Public Overrides ReadOnly Property FunctionReturnType As BeldeVel.ReportGeneration.Globals.eFunctionReturnType
        Get
            ' Only two scalar operands give a scalar. Any index operand makes the result an index,
            ' matching the branches in the handler.
            If myLeft.FunctionReturnType = eFunctionReturnType.Scalar AndAlso myRight.FunctionReturnType = eFunctionReturnType.Scalar Then
                Return eFunctionReturnType.Scalar
            Else
                Return eFunctionReturnType.Index
            End If
        End Get
    End Property

    'db3-4862
    Public Overrides Async Function InitializeEvaluator() As Task
        ' The child tasks run together and are awaited, so failures reach the caller. Readiness
        ' arrives only through the children's EvaluatorReadyChanged events.
        Await Task.WhenAll(myLeft.InitializeEvaluator(), myRight.InitializeEvaluator())
    End Function
End Class
