Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports Xunit

' The classes share the process-wide database writer of 013, so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Report formulas evaluated over a recorded session: parsed by ReportFunctionContainer, turned
''' into evaluators by ReportFunctionEvaluatorVisitor and answered from the session database.
''' Car 7 drives 95.0, 90.0, 92.0 and 91.0; lap 1 does not count as representative
''' (the car profile manager does not allow the first lap as best), car 8 drives 80.0 and 85.0.
''' </summary>
Public Class FormulaTests
    Implements IDisposable

    Private ReadOnly myDatabase As New SessionDatabase

    Public Sub New()
        myDatabase.RecordLaps("7", 95.0, 90.0, 92.0, 91.0)
        myDatabase.RecordLaps("8", 80.0, 85.0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myDatabase.Dispose()
    End Sub

    Private Function NewEvaluator(aFormula As String) As MasterExpressionEvaluator
        Dim lAliases As New Dictionary(Of String, String()) From {{"mainSession", {myDatabase.SessionID.ToString()}}, {"mainCars", {"7"}}, {"otherCars", {"8"}}, {"BestX1", {"2"}}, {"BestXPercent", {"66.7"}}}
        Return New MasterExpressionEvaluator(New ReportFunctionContainer("f1", aFormula, "Formula"), lAliases, myDatabase.Container,
                                             New List(Of CarProfileItem), New ServerCarProfileManager(1),
                                             New Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer))
    End Function

    Private Function Evaluate(aFormula As String) As Double
        Dim lEvaluator As MasterExpressionEvaluator = NewEvaluator(aFormula)
        lEvaluator.InitializeEvaluator()
        myDatabase.WaitUntilReady(lEvaluator)
        Assert.True(lEvaluator.EvaluatorReady())
        Assert.Equal(1, lEvaluator.NumberOfElements())
        Return CDbl(lEvaluator.GetElementByIndex(0).ScalarValue())
    End Function

    <Fact>
    Public Sub TheAverageLapTimeOfACar()
        Assert.Equal(91.0, Evaluate("Average(LapTime(mainSession,mainCars))"), 6)
    End Sub

    <Fact>
    Public Sub TheSumOfTwoFunctions()
        Assert.Equal(175.0, Evaluate("Min(LapTime(mainSession,mainCars))+Min(LapTime(mainSession,otherCars))"), 6)
    End Sub

    <Fact>
    Public Sub TheAverageOfTheTwoBestLaps()
        Assert.Equal(90.5, Evaluate("MinXAvg(LapTime(mainSession,mainCars),BestX1)"), 6)
    End Sub

    <Fact>
    Public Sub AFormulaWithAnUnknownFunctionIsRefused()
        Assert.Throws(Of NotImplementedException)(Function() NewEvaluator("NoSuchFunction(mainSession,mainCars)"))
    End Sub

    <Fact>
    Public Sub AMissingParameterIsRefusedOrLeavesTheFunctionWithoutData()
        ' A statistical function needs the function it reduces as its first parameter.
        Assert.Throws(Of ArgumentException)(Function() NewEvaluator("Average()"))

        ' A lap function without session and car sends no query and is ready without data.
        Dim lEvaluator As MasterExpressionEvaluator = NewEvaluator("LapTime()")
        lEvaluator.InitializeEvaluator()
        Assert.True(lEvaluator.EvaluatorReady())
        Assert.Equal(0, lEvaluator.NumberOfElements())
    End Sub

    <Fact>
    Public Sub AMovingAverageOverTheNextLapAveragesEachLapWithTheOneAfterIt()
        ' Car 7's counted laps are 90.0, 92.0 and 91.0; the last one has no lap after it yet.
        Dim lEvaluator As BaseFunctionEvaluator = ReportFunctionEvaluatorVisitor.ParseTree("MovingAverage(LapTime(mainSession,mainCars))",
            New Dictionary(Of String, String()) From {{"mainSession", {myDatabase.SessionID.ToString()}}, {"mainCars", {"7"}}}, myDatabase.Container,
            New List(Of CarProfileItem), New StatisticsSettingsContainer With {.MovingAverageLapsBefore = 0, .MovingAverageLapsAfter = 1},
            New ServerCarProfileManager(1), BrivoVikCoreGlobals.eSoftwareMode.STANDALONE_SOFTWARE, New Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer))
        lEvaluator.InitializeEvaluator()
        myDatabase.WaitUntilReady(lEvaluator)

        Assert.Equal(2, lEvaluator.NumberOfElements())
        Assert.Equal(91.0, CDbl(lEvaluator.GetElementByIndex(0).ScalarValue()), 6)
        Assert.Equal(91.5, CDbl(lEvaluator.GetElementByIndex(1).ScalarValue()), 6)
    End Sub

    <Fact>
    Public Sub AFractionalPercentageIsReadWithItsDecimalPointUnderAnyCulture()
        Dim lCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' 66.7 % of car 7's three counted laps: the two best, 90.0 and 91.0.
            Assert.Equal(90.5, Evaluate("MinXPercentAvg(LapTime(mainSession,mainCars),BestXPercent)"), 6)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = lCulture
        End Try
    End Sub

    <Fact>
    Public Sub CleaningAlreadyCleanedLapsLeavesTheEmptyPointsOutOfTheBand()
        ' Clean keeps car 7's laps within one deviation of their mean: empty, empty, 91.0. A second
        ' filter over that output must not count the empty points as laps of 0.
        For Each lFormula As String In {"CleanUpper(Clean(LapTime(mainSession,mainCars)))", "Clean(Clean(LapTime(mainSession,mainCars)))"}
            Dim lEvaluator As BaseFunctionEvaluator = ReportFunctionEvaluatorVisitor.ParseTree(lFormula,
                New Dictionary(Of String, String()) From {{"mainSession", {myDatabase.SessionID.ToString()}}, {"mainCars", {"7"}}}, myDatabase.Container,
                New List(Of CarProfileItem), New StatisticsSettingsContainer, New ServerCarProfileManager(1), BrivoVikCoreGlobals.eSoftwareMode.STANDALONE_SOFTWARE,
                New Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer))
            lEvaluator.InitializeEvaluator()
            myDatabase.WaitUntilReady(lEvaluator)

            Assert.Equal(3, lEvaluator.NumberOfElements())
            Assert.True(lEvaluator.GetElementByIndex(0).Empty)
            Assert.True(lEvaluator.GetElementByIndex(1).Empty)
            Assert.Equal(91.0, CDbl(lEvaluator.GetElementByIndex(2).ScalarValue()), 6)
        Next
    End Sub

End Class
