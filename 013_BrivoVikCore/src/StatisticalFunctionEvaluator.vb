' Computes a statistic or a filtered series from the output of one inner evaluator, taken from the
' first parameter, which must be an ExpressionParameter with a numeric value type. The constructor
' subscribes to the inner evaluator's ready event. When that evaluator reports ready,
' HandleEvaluatorReadyChanged picks a branch by function name, reads the inner elements, fills
' myData, sets the ready flag and raises its own ready event so that consumers can read the
' result. Scalar results hold at most one point, which GetElementByIndex returns for any index.
' Filter branches keep one point per input position, and Histogram keeps one point per bin.
Imports System.Collections.Concurrent
Imports BeldeVel.ReportGeneration

Public Class StatisticalFunctionEvaluator
    Inherits BaseFunctionEvaluator


    ''' <summary>
    ''' Inner evaluator that supplies the input elements; it is subscribed to in the constructor and
    ''' read once it is ready.
    ''' </summary>
    Private myFunctionEvaluator As BaseFunctionEvaluator
    ''' <summary>
    ''' Set only after a branch has filled myData; it stays False for an unmatched function name and
    ''' for branches that exit early on empty input.
    ''' </summary>
    Private myEvaluatorReady As Boolean = False
    ''' <summary>
    ''' Result points: scalar branches add at most one, filter branches add one per input position,
    ''' and Histogram adds one per bin.
    ''' </summary>
    Private myData As New List(Of IReportReturnDataPoint)

    Sub New(aFunctionName As String, aParamManager As ParameterManager, anAliasDictionary As Dictionary(Of String, String()), aDBContainer As ReportDatabaseClassContainer)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)
        ' Parameter 0 is the expression whose evaluated series feeds every branch; parameter 1 is
        ' read only by the branches that take an optional limit or bin size.
        Dim theExpressionParameter = myParameterManager.GetParameterByIndex(0)
        If TypeOf theExpressionParameter IsNot ExpressionParameter Then
            Throw New ArgumentException("First parameter must be of type ExpressionParameter")
        End If
        Me.myFunctionEvaluator = CType(theExpressionParameter, ExpressionParameter).FunctionEvaluator

        ' Checked at construction so that the CDbl conversions and numeric comparisons in the
        ' handler work on numbers.
        If Not BeldeVel.Core.NETStandard.Helpers.TypeHelpers.IsNumericType(Me.myFunctionEvaluator.GetValueType) Then Throw New IO.InvalidDataException("The data type of a function passed to a statistical function must be numeric.")

        ' Work is deferred to this handler because the inner evaluator's elements are complete
        ' only once it reports ready.
        AddHandler Me.myFunctionEvaluator.EvaluatorReadyChanged, AddressOf HandleEvaluatorReadyChanged
    End Sub


    ''' <summary>
    ''' Runs on every ready change of the inner evaluator but acts only when that evaluator reports
    ''' ready. Only CleanUpper and Last clear myData first; the other branches append to whatever
    ''' myData already holds.
    ''' </summary>
    Private Sub HandleEvaluatorReadyChanged()
        If Me.myFunctionEvaluator.EvaluatorReady = True Then
            Select Case Me.myFunctionName
                Case "Average"
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.NumericType


                    ' Empty elements and values equal to Double.MaxValue are left out of the
                    ' sample, so the inputs 3, empty, 5 give a mean of 4.
                    Dim theSample = New Meta.Numerics.Statistics.Sample

                    For theIndex = 0 To Me.myFunctionEvaluator.NumberOfElements - 1
                        Dim theInputElement = Me.myFunctionEvaluator.GetElementByIndex(theIndex)
                        If theInputElement.Empty Then Continue For
                        Dim theValue = CDbl(theInputElement.ScalarValue)
                        If theValue <> Double.MaxValue Then
                            theSample.Add(theValue)
                        End If

                    Next

                    ' There is no early exit in this branch, so Mean is taken and stored even when
                    ' no value was added to the sample.
                    Dim theAverage = theSample.Mean
                    Me.myData.Add(New BasicReportReturnDataType(theAverage))
                    Me.myEvaluatorReady = True
                    ' The flag is set before raising the event so that listeners see
                    ' EvaluatorReady as True and can fetch the single result.
                    RaiseEvaluatorReadyChanged()


                Case "StandardDev"
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.NumericType

                    Dim theSample = New Meta.Numerics.Statistics.Sample

                    ' With zero input elements this evaluator stays unready and raises no event.
                    If Me.myFunctionEvaluator.NumberOfElements = 0 Then
                        Exit Sub
                    End If


                    For theIndex = 0 To Me.myFunctionEvaluator.NumberOfElements - 1
                        Dim theInputElement = Me.myFunctionEvaluator.GetElementByIndex(theIndex)
                        If theInputElement.Empty Then Continue For
                        Dim theValue = CDbl(theInputElement.ScalarValue)
                        If theValue <> Double.MaxValue Then
                            theSample.Add(theValue)
                        End If

                    Next

                    ' The standard deviation of the kept values becomes the one result point.
                    Dim theCleanedAverage = theSample.StandardDeviation
                    Me.myData.Add(New BasicReportReturnDataType(theCleanedAverage))
                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()

                Case "Clean"
                    'Cleaned filters out all data outside of 1 Standard Dev from the average
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.ImageType

                    ' allData keeps every input position, with NaN for empty elements, so the
                    ' output lines up index for index with the input. theSample holds only the
                    ' real values used for the statistics.
                    Dim theSample = New Meta.Numerics.Statistics.Sample
                    Dim allData As New List(Of Double)

                    If Me.myFunctionEvaluator.NumberOfElements = 0 Then
                        Exit Sub
                    End If

                    Dim theValue As Double
                    For theIndex = 0 To Me.myFunctionEvaluator.NumberOfElements - 1
                        If Me.myFunctionEvaluator.GetElementByIndex(theIndex).Empty Then
                            allData.Add(Double.NaN)
                            Continue For
                        End If
                        theValue = Me.myFunctionEvaluator.GetElementByIndex(theIndex).ScalarValue
                        allData.Add(theValue)
                        theSample.Add(theValue)
                    Next

                    Dim theAverage = theSample.Mean
                    Dim theStdDev = theSample.StandardDeviation

                    ' The band is the mean plus or minus one standard deviation: with a mean of 10
                    ' and a standard deviation of 3, values from 7 to 13 are kept.
                    Dim theMaxVal = theAverage + 1.0 * theStdDev
                    Dim theMinVal = theAverage - 1.0 * theStdDev

                    ' When every element was empty, nothing is added here, yet the evaluator is
                    ' still marked ready with no points.
                    If theSample.Count > 0 Then
                        For Each theData In allData
                            ' NaN placeholders fail both comparisons, so empty inputs come out as
                            ' empty points at the same positions.
                            If theData >= theMinVal AndAlso theData <= theMaxVal Then
                                Me.myData.Add(New BasicReportReturnDataType(theData))
                            Else
                                Me.myData.Add(New EmptyReportReturnDataType)
                            End If
                        Next
                    End If


                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()

                Case "CleanUpper"
                    'Remove all data that is consistently slower than the winning time
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.ImageType

                    Dim theSample = New Meta.Numerics.Statistics.Sample
                    Dim allData As New List(Of Double)

                    'Find value within limit
                    Dim theLimit = 5.0
                    ' Optional parameter 1 overrides the default limit of 5 percent; only its
                    ' first value is used.
                    If Me.myParameterManager.ParameterIndexIsDefined(1) Then
                        Dim theValue = BaseFunctionEvaluator.GetParameterValue(1, Me.myParameterManager, Me.myAliasDictionary)
                        If theValue IsNot Nothing AndAlso theValue.Count > 0 Then
                            theLimit = CDbl(theValue(0))
                        End If
                    End If

                    If Me.myFunctionEvaluator.NumberOfElements = 0 Then
                        Exit Sub
                    End If

                    Dim theValue2 As Double
                    For theIndex = 0 To Me.myFunctionEvaluator.NumberOfElements - 1
                        If Me.myFunctionEvaluator.GetElementByIndex(theIndex).Empty Then
                            allData.Add(Double.NaN)
                            Continue For
                        End If
                        theValue2 = Me.myFunctionEvaluator.GetElementByIndex(theIndex).ScalarValue
                        allData.Add(theValue2)
                        theSample.Add(theValue2)
                    Next

                    ' Cleared before refilling so that earlier results are not kept.
                    myData.Clear()
                    If theSample.Count > 0 Then
                        ' The upper cutoff is the smallest value raised by the percentage: a
                        ' minimum of 60 with a limit of 5 keeps values up to 63 and empties the
                        ' rest.
                        Dim theMaxVal = theSample.Minimum * (1.0 + theLimit / 100)

                        For Each theData In allData
                            ' NaN is tested explicitly because a comparison with NaN is False and
                            ' would otherwise fall through to the kept branch.
                            If Double.IsNaN(theData) OrElse theData > theMaxVal Then
                                myData.Add(New EmptyReportReturnDataType)
                            Else
                                Me.myData.Add(New BasicReportReturnDataType(theData))
                            End If
                        Next
                    End If


                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()


                Case "CleanLower"
                    'Remove all data that is faster than the winning time
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.ImageType

                    Dim theSample = New Meta.Numerics.Statistics.Sample
                    Dim allData As New List(Of Double)

                    'Find value within limit
                    Dim theLimit = 5.0
                    If Me.myParameterManager.ParameterIndexIsDefined(1) Then
                        Dim theValue = BaseFunctionEvaluator.GetParameterValue(1, Me.myParameterManager, Me.myAliasDictionary)
                        If theValue IsNot Nothing AndAlso theValue.Count > 0 Then
                            theLimit = CDbl(theValue(0))
                        End If
                    End If

                    If Me.myFunctionEvaluator.NumberOfElements = 0 Then
                        Exit Sub
                    End If

                    Dim theValue2 As Double
                    For theIndex = 0 To Me.myFunctionEvaluator.NumberOfElements - 1
                        If Me.myFunctionEvaluator.GetElementByIndex(theIndex).Empty Then
                            allData.Add(Double.NaN)
                            Continue For
                        End If
                        theValue2 = Me.myFunctionEvaluator.GetElementByIndex(theIndex).ScalarValue
                        allData.Add(theValue2)
                        theSample.Add(theValue2)
                    Next

                    ' The lower cutoff is the largest value reduced by the percentage: a maximum
                    ' of 200 with a limit of 5 gives 190, so 185 becomes empty. With no real
                    ' values, the cutoff is 0 and every position is a NaN placeholder, so every
                    ' position comes out empty.
                    Dim MaxVal = If(theSample.Count > 0, theSample.Max * (1.0 - theLimit / 100), 0.0)


                    For Each theData In allData
                        If Double.IsNaN(theData) OrElse theData < MaxVal Then
                            Me.myData.Add(New EmptyReportReturnDataType)
                        Else
                            Me.myData.Add(New BasicReportReturnDataType(theData))
                        End If
                    Next


                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()


                Case "Count"
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.NumericType

                    'Count returns the number of non empty elements in the array
                    Dim theNumElements = Me.myFunctionEvaluator.NumberOfElements

                    ' No input elements means no result point, though the evaluator is still
                    ' marked ready.
                    If theNumElements > 0 Then
                        Dim theVal As Integer = 0
                        For theIndex = 0 To theNumElements - 1
                            If Me.myFunctionEvaluator.GetElementByIndex(theIndex).Empty = False Then
                                theVal += 1
                            End If
                        Next

                        Me.myData.Add(New BasicReportReturnDataType(theVal))
                    End If

                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()

                Case "Min"
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.NumericType

                    ' Only Nothing values are skipped; if every value is Nothing, the stored
                    ' minimum stays Double.MaxValue.
                    Dim theMinValue As Double = Double.MaxValue

                    If Me.myFunctionEvaluator.NumberOfElements > 0 Then
                        Dim theValue As Object
                        For theIndex = 0 To Me.myFunctionEvaluator.NumberOfElements - 1
                            theValue = Me.myFunctionEvaluator.GetElementByIndex(theIndex).ScalarValue
                            If theValue IsNot Nothing Then
                                ' theValue is an Object, so this comparison is late bound and
                                ' works on whatever numeric type the element holds.
                                If theValue < theMinValue Then
                                    theMinValue = CDbl(theValue)
                                End If
                            End If
                        Next

                        Me.myData.Add(New BasicReportReturnDataType(theMinValue))

                    End If

                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()

                Case "Max"
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.NumericType

                    ' Mirrors Min: the running value starts at Double.MinValue, which remains the
                    ' result if every value is Nothing.
                    Dim theMaxValue As Double = Double.MinValue

                    If Me.myFunctionEvaluator.NumberOfElements > 0 Then
                        Dim theValue As Object
                        For theIndex = 0 To Me.myFunctionEvaluator.NumberOfElements - 1
                            theValue = Me.myFunctionEvaluator.GetElementByIndex(theIndex).ScalarValue
                            If theValue IsNot Nothing Then
                                If theValue > theMaxValue Then
                                    theMaxValue = CDbl(theValue)
                                End If
                            End If
                        Next

                        Me.myData.Add(New BasicReportReturnDataType(theMaxValue))

                    End If

                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()

                Case "Last"
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.NumericType
                    ' Only the final element is read; a Nothing value there leaves myData empty
                    ' even when earlier elements hold values.
                    Me.myData.Clear()

                    'Although tecnicaly an image transform,  a filter is applied to the date. The Last function simply works out
                    'what the last empty element in the filtered array is 

                    Dim theNumElements = Me.myFunctionEvaluator.NumberOfElements
                    If theNumElements > 0 Then

                        Dim theValue = Me.myFunctionEvaluator.GetElementByIndex(theNumElements - 1).ScalarValue
                        If theValue IsNot Nothing Then
                            myData.Add(New BasicReportReturnDataType(theValue))
                        End If

                    End If

                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()

                Case "Sum"
                    ' Produces a running-total series with one point per non-empty element, not a
                    ' single sum: the inputs 2, empty, 3, 5 give 2, 5, 10.
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.ImageType

                    Dim theNumElements = Me.myFunctionEvaluator.NumberOfElements
                    If theNumElements > 0 Then

                        Dim theIndex = 0

                        'step 1 - find the first non empty element

                        While (theIndex < theNumElements - 1) AndAlso Me.myFunctionEvaluator.GetElementByIndex(theIndex).Empty
                            theIndex += 1
                        End While

                        'Add the non empty element to the return data list
                        Me.myData.Add(New BasicReportReturnDataType(Me.myFunctionEvaluator.GetElementByIndex(theIndex).ScalarValue))
                        theIndex += 1

                        While theIndex < theNumElements
                            If Me.myFunctionEvaluator.GetElementByIndex(theIndex).Empty = False Then
                                ' Each new point adds the current value to the last stored total,
                                ' so every point depends on the one before it.
                                Me.myData.Add(New BasicReportReturnDataType(Me.myFunctionEvaluator.GetElementByIndex(theIndex).ScalarValue + Me.myData(Me.myData.Count - 1).ScalarValue))
                            End If
                            theIndex += 1
                        End While

                    End If

                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()


                Case "Histogram"
                    Me.myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.ImageType

                    'Find value within limit
                    Dim theBinSize = 2.0
                    If Me.myParameterManager.ParameterIndexIsDefined(1) Then
                        Dim theValue = BaseFunctionEvaluator.GetParameterValue(1, Me.myParameterManager, Me.myAliasDictionary)
                        If theValue IsNot Nothing AndAlso theValue.Count > 0 Then
                            theBinSize = CDbl(theValue(0))
                        End If
                    End If

                    Dim theNumElements = Me.myFunctionEvaluator.NumberOfElements
                    Dim theData = New List(Of Double)

                    For theIndex = 0 To theNumElements - 1
                        Dim theValue = Me.myFunctionEvaluator.GetElementByIndex(theIndex).ScalarValue
                        If theValue IsNot Nothing Then theData.Add(theValue)
                    Next

                    ' Nothing values were skipped above; if none remain there is nothing to
                    ' bin.
                    If theData.Count = 0 Then
                        Exit Sub
                    End If
                    Dim theMinValFirst = theData.Min

                    Dim theSample = New Meta.Numerics.Statistics.Sample

                    For Each theDataValue In theData
                        theSample.Add(theDataValue)
                    Next

                    Dim theStartNum = Math.Floor(theMinValFirst / theBinSize)
                    ' The bin edges span the mean plus or minus two standard deviations, widened
                    ' outward to multiples of the bin width. With a mean of 10, a standard
                    ' deviation of 3 and a width of 2, the edges run from 4 to 16.
                    Dim theMinValAdjusted = Math.Floor(((theSample.Mean - (2 * theSample.StandardDeviation)) / theBinSize)) * theBinSize

                    Dim theMaxValAdjusted = Math.Ceiling((theSample.Mean + (2 * theSample.StandardDeviation)) / theBinSize) * theBinSize

                    Dim theMaxCount = Math.Ceiling(theData.Max / theBinSize)

                    ' With edges from 4 to 16 and a width of 2, this gives 6 ranges; the loop
                    ' below adds 7 edges, one more than the number of ranges, to bound them all.
                    Dim theNumRanges As Integer = Math.Ceiling(((theMaxValAdjusted - theMinValAdjusted) / theBinSize))
                    Dim theListBinCountRanges = New List(Of Double)
                    For theIndex = 0 To theNumRanges
                        theListBinCountRanges.Add(theMinValAdjusted + (theBinSize * theIndex))
                    Next

                    Dim theHistogram = New Meta.Numerics.Statistics.Histogram(theListBinCountRanges)

                    For Each theDataValue In theData
                        theHistogram.Add(theDataValue)
                    Next

                    ' A normal distribution is fitted to the same sample, and its first two
                    ' parameter estimates build the distribution used for the theoretical counts.
                    Dim theFit = Meta.Numerics.Statistics.Distributions.NormalDistribution.FitToSample(theSample)
                    Dim theNormalDist = New Meta.Numerics.Statistics.Distributions.NormalDistribution(theFit.Parameters(0).Estimate.Value, theFit.Parameters(1).Estimate.Value)

                    For Each theRange As Meta.Numerics.Statistics.HistogramBin In theHistogram.Bins

                        Dim theDataPoint = New BasicReportReturnDataType()
                        ' BinCount is omitted for empty bins, while BinMidPoint and
                        ' TheoreticalCount are set for every bin, so consumers must allow for
                        ' BinCount being absent.
                        If theRange.Counts > 0 Then
                            theDataPoint.Values.Add("BinCount", theRange.Counts)
                        End If

                        theDataPoint.Values.Add("BinMidPoint", theRange.Range.Midpoint)
                        ' Density at the bin midpoint times total counts and bin width: 100
                        ' counts at a density of 0.2 with a width of 2 gives 40.
                        theDataPoint.Values.Add("TheoreticalCount", theNormalDist.ProbabilityDensity(theRange.Range.Midpoint) * theHistogram.TotalCounts * theBinSize)

                        Me.myData.Add(theDataPoint)
                    Next

                    Me.myEvaluatorReady = True
                    RaiseEvaluatorReadyChanged()


            End Select
        End If
    End Sub

    ''' <summary>
    ''' Reflects this evaluator's own result, not the inner evaluator's readiness.
    ''' </summary>
    Public Overrides ReadOnly Property EvaluatorReady As Boolean
        Get
            Return Me.myEvaluatorReady
        End Get
    End Property

    ''' <summary>
    ''' A single stored point is returned for any index, so a scalar result can be read alongside
    ''' series of any length. For longer lists, an index past the end gives Nothing.
    ''' </summary>
    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        If Me.myData.Count = 1 Then
            Return Me.myData(0)
        Else
            If anIndex >= Me.myData.Count Then Return Nothing
            Return Me.myData(anIndex)
        End If
    End Function

    ''' <summary>
    ''' Zero until the handler fills myData.
    ''' </summary>
    Public Overrides Function NumberOfElements() As Integer
        Return Me.myData.Count
    End Function

    ''' <summary>
    ''' Passes through the inner evaluator's type whichever function is chosen.
    ''' </summary>
    Public Overrides Function GetValueType() As Type
        Return Me.myFunctionEvaluator.GetValueType
    End Function

    ''' <summary>
    ''' Only initializes the inner evaluator; this class's results are built in the handler when
    ''' that evaluator signals ready.
    ''' </summary>
    Public Overrides Async Function InitializeEvaluator() As Task
        Await Me.myFunctionEvaluator.InitializeEvaluator()
    End Function

End Class
