' Combines several evaluators into one scalar by taking the minimum or maximum across every
' element of all of them. The constructor subscribes to each input's ready event, and every
' notification checks whether all inputs are ready. Only then does the handler scan them, replace
' myData with one point, set the ready flag and raise its own event. InitializeEvaluator starts
' all inputs together and waits for every one of them.
Imports System.Collections.Concurrent
Imports BeldeVel.ReportGeneration

Public Class StatisticalFunctionEvaluatorArray
    Inherits BaseFunctionEvaluator

    ''' <summary>
    ''' Inputs are scanned in array order; the first input also supplies the value type.
    ''' </summary>
    Private myFunctionEvaluators As BaseFunctionEvaluator()
    Private myEvaluatorReady As Boolean = False
    Private myData As New List(Of IReportReturnDataPoint)

    Sub New(aFunctionName As String, aParamManager As ParameterManager, anAliasDictionary As Dictionary(Of String, String()), aDBContainer As ReportDatabaseClassContainer, anArrayOfEvaluators As BaseFunctionEvaluator())
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)
        Me.myFunctionEvaluators = anArrayOfEvaluators

        For theFunctionIndex = 0 To Me.myFunctionEvaluators.Count - 1
            ' All inputs share the same handler, so readiness is rechecked whenever any one of
            ' them changes.
            AddHandler Me.myFunctionEvaluators(theFunctionIndex).EvaluatorReadyChanged, AddressOf HandleEvaluatorReadyChanged
        Next

    End Sub


    ''' <summary>
    ''' Returns True only when every input reports ready; with an empty array it returns True at
    ''' once.
    ''' </summary>
    Private Function AllFunctionEvaluatorsReader() As Boolean
        For theIndex = 0 To Me.myFunctionEvaluators.Count - 1
            If Not Me.myFunctionEvaluators(theIndex).EvaluatorReady Then Return False
        Next
        Return True
    End Function

    Private Sub HandleEvaluatorReadyChanged()
        If AllFunctionEvaluatorsReader() Then

            Select Case Me.myFunctionName
                Case "MinFromArray"
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.NumericType

                    ' Stays Double.MaxValue if no input yields a non-Nothing value; comparisons on
                    ' the Object value are late bound.
                    Dim theMinValue As Double = Double.MaxValue

                    Dim theValue As Object
                    For theFunctionIndex = 0 To Me.myFunctionEvaluators.Count - 1
                        For theIndex = 0 To Me.myFunctionEvaluators(theFunctionIndex).NumberOfElements - 1
                            theValue = Me.myFunctionEvaluators(theFunctionIndex).GetElementByIndex(theIndex).ScalarValue
                            If theValue IsNot Nothing Then
                                If theValue < theMinValue Then
                                    theMinValue = CDbl(theValue)
                                End If
                            End If
                        Next
                    Next

                    ' Cleared so that a later ready notification replaces the single result
                    ' instead of adding another point.
                    Me.myData.Clear()

                    Me.myData.Add(New BasicReportReturnDataType(theMinValue))
                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()

                Case "MaxFromArray"
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.NumericType

                    ' Mirrors MinFromArray, starting from Double.MinValue, which remains the
                    ' result when every value is Nothing.
                    Dim theMaxValue As Double = Double.MinValue
                    Dim theParamCount = Me.myFunctionEvaluators.Count

                    Dim theValue As Object
                    For theFunctionIndex = 0 To Me.myFunctionEvaluators.Count - 1
                        For theIndex = 0 To Me.myFunctionEvaluators(theFunctionIndex).NumberOfElements - 1
                            theValue = Me.myFunctionEvaluators(theFunctionIndex).GetElementByIndex(theIndex).ScalarValue
                            If theValue IsNot Nothing Then
                                If theValue > theMaxValue Then
                                    theMaxValue = CDbl(theValue)
                                End If
                            End If
                        Next
                    Next

                    Me.myData.Clear()

                    Me.myData.Add(New BasicReportReturnDataType(theMaxValue))
                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()


            End Select
        End If
    End Sub

    Public Overrides ReadOnly Property EvaluatorReady As Boolean
        Get
            Return Me.myEvaluatorReady
        End Get
    End Property

    ''' <summary>
    ''' A lone result point answers every index; for longer lists, an index past the end gives
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        If Me.myData.Count = 1 Then
            Return Me.myData(0)
        Else
            If anIndex >= Me.myData.Count Then Return Nothing
            Return Me.myData(anIndex)
        End If
    End Function

    Public Overrides Function NumberOfElements() As Integer
        Return Me.myData.Count
    End Function

    Public Overrides Function GetValueType() As Type
        ' An empty input array gives Nothing as the value type.
        If Me.myFunctionEvaluators.Count > 0 Then
            Return Me.myFunctionEvaluators(0).GetValueType
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Async Function InitializeEvaluator() As Task
        ' Inputs initialize concurrently; their ready events then drive the handler that computes
        ' the result.
        Await Task.WhenAll(myFunctionEvaluators.Select(Function(theFunctionEvaluator) theFunctionEvaluator.InitializeEvaluator()))
    End Function


End Class
