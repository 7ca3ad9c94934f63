Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports Newtonsoft.Json
Imports Xunit

''' <summary>
''' The auto report's template library as Main loads the user's library file (JSON), with the
''' formulas of 013's own templates.
''' </summary>
Public Class TemplateLibraryTests

    ''' <summary>
    ''' A car profile manager that knows one session, by the report name it is shown with.
    ''' </summary>
    Private Class OneSession
        Inherits ServerCarProfileManager
        Public Sub New()
            MyBase.New(1)
        End Sub
        Public Overrides Function GetSessionByID(aSessionID As String) As SessionProfileItem
            Return If(aSessionID = "s1", New SessionProfileItem With {.ReportName = "Race 1"}, Nothing)
        End Function
    End Class

    <Fact>
    Public Sub TheLibrarysOwnSessionNameFormulaLoadsAndAMissingBracketStopsTheLoad()
        Dim lLibrary As New TemplateLibrary
        lLibrary.BuildListOfTemplates()
        Dim lJson As String = JsonConvert.SerializeObject(lLibrary)
        Dim lLoaded As TemplateLibrary = JsonConvert.DeserializeObject(Of TemplateLibrary)(lJson)

        ' CarProfileString({SessionReportName(mainSession)}): the text inside the braces, filled in.
        Dim lFormula As String = lLoaded.ListOfTemplates(0).ChannelFunctionStringX.FunctionString
        Dim lEvaluator As BaseFunctionEvaluator = ReportFunctionEvaluatorVisitor.ParseTree(lFormula, New Dictionary(Of String, String()) From {{"mainSession", {"s1"}}},
            Nothing, New List(Of CarProfileItem), New StatisticsSettingsContainer(), New OneSession(), BrivoVikCoreGlobals.eSoftwareMode.STANDALONE_SOFTWARE, Nothing)
        Assert.Equal("Race 1", lEvaluator.GetElementByIndex(0).ScalarValue())

        ' A formula without its closing bracket makes the load fail, which Main reports to the user.
        Assert.ThrowsAny(Of Exception)(Function() JsonConvert.DeserializeObject(Of TemplateLibrary)(lJson.Replace("""Min(LapTime(mainSession,mainCars))""", """Min(LapTime(mainSession,mainCars)""")))
    End Sub

    <Fact>
    Public Sub TheLibraryAndAStructureAreLoadedFromTheFilesTheyAreGiven()
        Dim lLibrary As New TemplateLibrary
        lLibrary.BuildListOfTemplates()
        Dim lStructure As New ReportStructure
        lStructure.BuildDTMRaceSessionStructure()
        Dim lLibraryFile As String = Path.GetTempFileName()
        Dim lStructureFile As String = Path.GetTempFileName()
        File.WriteAllText(lLibraryFile, JsonConvert.SerializeObject(lLibrary))
        ' As a structure file is saved: with the type of each element written in.
        File.WriteAllText(lStructureFile, JsonConvert.SerializeObject(lStructure, New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.All}))

        Dim lDefinition As New ReportDefinition
        lDefinition.LoadTemplateLibrary(lLibraryFile)
        lDefinition.LoadReportStructure(lStructureFile)
        File.Delete(lLibraryFile)
        File.Delete(lStructureFile)

        Assert.Equal(lLibrary.ListOfTemplates.Count, lDefinition.ListOfReportChannelTemplates.Count)
        Assert.Equal(lStructure.ReportElements.Select(Function(e) e.Title), lDefinition.ListOfElements.Select(Function(e) e.Title))
        Assert.Equal(1, DirectCast(lDefinition.ListOfElements(1), ReportChartElement).YIndexToPlot)
    End Sub

    ''' <summary>
    ''' Evaluates a formula of one of the library's own templates over a recorded session.
    ''' </summary>
    Private Shared Function Evaluate(aDatabase As SessionDatabase, aFormula As String, anAliases As Dictionary(Of String, String())) As MasterExpressionEvaluator
        Dim lEvaluator As New MasterExpressionEvaluator(New ReportFunctionContainer("f1", aFormula, "Formula"), anAliases, aDatabase.Container, New List(Of CarProfileItem),
                                                        New ServerCarProfileManager(1), New Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer))
        lEvaluator.InitializeEvaluator()
        aDatabase.WaitUntilReady(lEvaluator)
        Return lEvaluator
    End Function

    <Fact>
    Public Sub TheElapsedTimeMovingAverageIsDrawnOverTheSessionTime()
        Dim lLibrary As New TemplateLibrary
        lLibrary.BuildListOfTemplates()
        Using lDatabase As New SessionDatabase
            lDatabase.RecordLaps("7", 95.0, 90.0)
            Dim lX As MasterExpressionEvaluator = Evaluate(lDatabase, lLibrary.ListOfTemplates.First(Function(t) t.ChannelTemplateName = "movingAverageLapTime_ET").ChannelFunctionStringX.FunctionString,
                New Dictionary(Of String, String()) From {{"mainSession", {lDatabase.SessionID.ToString()}}, {"mainCars", {"7"}}})

            ' Its laps end 95 s and 185 s into the session.
            Assert.Equal(95.0, CDbl(lX.GetElementByIndex(0).ScalarValue()), 6)
            Assert.Equal(185.0, CDbl(lX.GetElementByIndex(1).ScalarValue()), 6)
        End Using
    End Sub

    <Fact>
    Public Sub TheDriversTrapSpeedDeficitIsAPercentageOfTheCarsBest()
        Dim lLibrary As New TemplateLibrary
        lLibrary.BuildListOfTemplates()
        Using lDatabase As New SessionDatabase
            ' Car 7: D1 reaches 300 km/h on lap 2, D2 270 km/h on lap 3.
            Dim lStintID As Guid = Guid.NewGuid()
            For Each lLap In {(2, "D1", 300.0), (3, "D2", 270.0)}
                Dim lLapID As Guid = Guid.NewGuid()
                lDatabase.SharedMem.AddInsertMessageToQueue(New DB_LapMessage(lLapID, lDatabase.SessionID.ToString(), "7", lLap.Item2, 90.0, CInt(Enums.eTrackStatus.Green), False, 1, 1, 90.0 * lLap.Item1, lLap.Item1, 0, 0, False, False, lStintID, True, -1, False, False, 36000 + 90.0 * lLap.Item1))
                lDatabase.SharedMem.AddInsertMessageToQueue(New DB_SpeedTrapMessage("ST1", lLapID, lLap.Item3, CInt(Enums.eTrackStatus.Green), 90.0 * lLap.Item1 - 10, 0))
            Next
            Dim lTrap As MasterExpressionEvaluator = Evaluate(lDatabase, lLibrary.ListOfTemplates.First(Function(t) t.ChannelTemplateName = "specificDriverPerformanceSummary").ChannelFunctionStringY(3).FunctionString,
                New Dictionary(Of String, String()) From {{"mainSession", {lDatabase.SessionID.ToString()}}, {"specificCars", {"7"}}, {"specificCars_Driver", {"D2"}}, {"SpeedTrap1", {"ST1"}}})

            ' D2 is 30 km/h, 10 %, below the car's best.
            Assert.Equal(10.0, CDbl(lTrap.GetElementByIndex(0).ScalarValue()), 6)
        End Using
    End Sub

End Class
