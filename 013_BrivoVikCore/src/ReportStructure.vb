''' <summary>
''' Holds a named, ordered list of report elements that together make up one report layout, along
''' with an ID and two session-count bounds. A new instance starts with a default name, a fresh
''' Guid, both bounds at -1 and an empty element list. One of the three Build methods then renames
''' it and appends a fixed sequence of chart, table and strategy-overview elements, each given one
''' or more templates by Guid. The private GetSeriesOptions helpers supply the per-series styling
''' expression strings attached to chart templates. Clone produces a second structure with the same
''' ID and name whose list holds each element's own Clone, in the same order.
''' </summary>
Public Class ReportStructure

    ''' <summary>
    ''' Every structure made through New gets its own Guid here; only Clone gives two structures the
    ''' same StructureID.
    ''' </summary>
    Public Sub New()
        StructureName = "Simple Structure"
        StructureID = Guid.NewGuid
        ' Both session bounds start at -1; nothing in this class reads or changes them, and Clone
        ' copies them unchanged.
        MinimumNumberOfSessions = -1
        MaximumNumberOfSessions = -1

        ' The list is created here, so a fresh instance never has a null ReportElements, and the
        ' Build methods and Clone can append to it straight away.
        ReportElements = New List(Of BaseReportElement)
    End Sub

    ''' <summary>
    ''' Each Build method overwrites this name, so the constructor's value remains only if none of
    ''' them is called.
    ''' </summary>
    Public Property StructureName As String
    Public Property StructureID As Guid
    Public Property MinimumNumberOfSessions As Integer
    Public Property MaximumNumberOfSessions As Integer

    ''' <summary>
    ''' The order of this list is the order of the Add calls; nothing here sorts or deduplicates it,
    ''' and several elements below share a title.
    ''' </summary>
    Public Property ReportElements As List(Of BaseReportElement)

    ''' <summary>
    ''' Renames the structure and appends fourteen elements for a race session. ReportElements is
    ''' not cleared first, so running this on a filled structure, or running two Build methods in
    ''' turn, keeps every earlier element and only the last name.
    ''' </summary>
    Public Sub BuildDTMRaceSessionStructure()
        StructureName = "Contoso DTM Race"

        ' Tables take a display mode and a colour expression string in braces, here the car-colour
        ' expression over the mainCars alias; their templates get no chart styling options, unlike
        ' the charts below.
        Dim raceResultElement As New ReportTableElement("Race Result", BaseReportElement.eSeriesDisplayMode.ScalarSeries, "{CarColour(mainCars)}")
        ReportElements.Add(raceResultElement)
        raceResultElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("59018a67-ea26-40fc-9370-a3e88c757a83")})

        Dim positionChartElement As New ReportChartElement("Position", "Lap Number", "Position")
        ' Only the position chart sets YIndexToPlot; every other chart keeps whatever value
        ' ReportChartElement gives it by default.
        positionChartElement.YIndexToPlot = 1
        ReportElements.Add(positionChartElement)
        ' The options helper receives Nothing as its ID argument rather than the Guid parsed
        ' beside it; every chart template in this class follows the same pattern.
        positionChartElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("c81b6b2c-1774-4e1b-be64-84e0cb0db778"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim gapToWinnerChartElement As New ReportChartElement("Gap to winner", "Lap Number", "Gap to winner")
        ReportElements.Add(gapToWinnerChartElement)
        gapToWinnerChartElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("1e1e91f4-a4d0-4142-bb50-8d347829f1f4"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim gapToWinnerAverageChartElement As New ReportChartElement("Gap to winner average time", "Lap Number", "Gap to winner")
        ReportElements.Add(gapToWinnerAverageChartElement)
        gapToWinnerAverageChartElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("b390480e-423c-4797-96d2-df9b257086f6"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim correctedGapToWinnerSumLapTimesChartElement As New ReportChartElement("Corrected gap to winner (sum lap times)", "Lap Number", "Corrected gap to winner (sum lap times)")
        ReportElements.Add(correctedGapToWinnerSumLapTimesChartElement)
        correctedGapToWinnerSumLapTimesChartElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("4d2d8917-d916-48de-92db-fbcbe499f64b"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        ' The alias in the title placeholder, SectorName1, is the one listed in
        ' ListOfOfSeparateAliases just below, and this is the only chart in the class switched to
        ' NewElementPerCustomAliases.
        Dim gapChartForEachSectorChartElement As New ReportChartElement("Gap chart - {DirectSubstitution(SectorName1)}", "Lap Number", "Gap - {DirectSubstitution(SectorName1)}")
        gapChartForEachSectorChartElement.ListOfOfSeparateAliases = New String() {"SectorName1"}
        gapChartForEachSectorChartElement.SeriesDisplayMode = BaseReportElement.eSeriesDisplayMode.NewElementPerCustomAliases
        ReportElements.Add(gapChartForEachSectorChartElement)
        gapChartForEachSectorChartElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("1713ae92-10d3-4c10-87f5-a4b2077a938b"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        'raising averages
        Dim lapTimeRasingAverage As New ReportChartElement("Lap Time Raising Average - Car", "Lap Number", "Lap Time Raising Average")
        ReportElements.Add(lapTimeRasingAverage)
        lapTimeRasingAverage.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("c1c33ce1-ed76-474b-99e2-400a3ff52f74"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        ' Here the alias array is passed as the constructor's fourth argument instead of being
        ' assigned afterwards, and SeriesDisplayMode is left as it is, unlike the gap-per-sector
        ' chart above.
        Dim sectorTimeRasingAverage As New ReportChartElement("{DirectSubstitution(SectorName1)} Raising Average", "Lap Number", "{DirectSubstitution(SectorName1)} Raising Average", New String() {"SectorName1"})
        ReportElements.Add(sectorTimeRasingAverage)
        sectorTimeRasingAverage.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("7425711d-1867-4689-b0cd-419fb3ae20ba"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        ' Same shape as the sector chart above, keyed on SpeedTrap1 in both the title placeholders
        ' and the alias array.
        Dim speedTrapDecreasingAverage As New ReportChartElement("{DirectSubstitution(SpeedTrap1)} Decreasing Average", "Lap Number", "{DirectSubstitution(SpeedTrap1)} Decreasing Average", New String() {"SpeedTrap1"})
        ReportElements.Add(speedTrapDecreasingAverage)
        speedTrapDecreasingAverage.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("e01229a4-b69f-4dae-be29-f18a59b4cda3"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        ''moving and cumulative too
        Dim lapTimeMovingAverage As New ReportChartElement("Lap Time Moving Average", "Lap Number", "Lap Time Moving Average")
        ReportElements.Add(lapTimeMovingAverage)
        lapTimeMovingAverage.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("7a4bdbc9-4910-4af8-b742-409aba724891"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})


        Dim lapTimeCumulativeAverage As New ReportChartElement("Lap Time Cumulative Average", "Lap Number", "Lap Time Cumulative Average")
        ReportElements.Add(lapTimeCumulativeAverage)
        lapTimeCumulativeAverage.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("b93f36e1-f6c6-4c9c-a02e-47b6abef9d1e"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        ' The strategy overview colours cars with the CarLineColour expression, while the tables
        ' in this method use CarColour over the same alias.
        Dim stratElement As New ReportStrategyOverviewElement
        stratElement.FunctionForCarColour = "{CarLineColour(mainCars)}"
        stratElement.Orientation = ReportingGlobals.PageOrientation.Portrait
        ReportElements.Add(stratElement)
        stratElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("a481ba44-910b-4db6-b479-44df79874658")})

        ' This summary is a chart element in ScalarSeries mode, joined on the mainCars alias, and
        ' it accepts series with a single point.
        Dim carSummary_PerformanceTable As New ReportChartElement("Car Performance Summary", " ", "% Diff")
        carSummary_PerformanceTable.SeriesDisplayMode = BaseReportElement.eSeriesDisplayMode.ScalarSeries
        carSummary_PerformanceTable.Orientation = ReportingGlobals.PageOrientation.Portrait
        carSummary_PerformanceTable.JoinString = New String() {"mainCars"}
        carSummary_PerformanceTable.MinNumberOfPointsForASeries = 1
        ' Pins the y axis to the range 0 to 6; the timed-session summary uses the same template ID
        ' but sets no limits.
        carSummary_PerformanceTable.EnforcedYAxisLimits = New Double() {0, 6}
        carSummary_PerformanceTable.Orientation = ReportingGlobals.PageOrientation.Landscape
        ReportElements.Add(carSummary_PerformanceTable)
        carSummary_PerformanceTable.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("4d8fe41f-6987-4883-a79e-a674900acec8"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        ' Six-argument table form: title, display mode, colour expression, alias array, then the
        ' strings numberOfLaps and desc. The timed-session builder adds an identical scoreboard
        ' with the same template ID.
        Dim bestSectorScoreboard As New ReportTableElement("Best Sector Scoreboard", BaseReportElement.eSeriesDisplayMode.BestSectorScoreboard, "{CarColour(mainCars)}", New String() {"mainCars"}, "numberOfLaps", "desc")
        ReportElements.Add(bestSectorScoreboard)
        bestSectorScoreboard.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("b59ff9e4-e5e9-4ba8-a874-28081f3b1c86")})

    End Sub

    ''' <summary>
    ''' Appends twenty elements for a timed session and, like the race builder, only appends. The
    ''' performance summary, best-sector scoreboard and strategy overview reuse the race builder's
    ''' template IDs.
    ''' </summary>
    Public Sub BuildDTMTimedSessionStructure()
        StructureName = "Contoso DTM Timed Session"

        ' Merges series per two aliases, mainSession and mainCars; the multi-session builder uses
        ' the same mode with mainCars or mainSession alone.
        Dim bestLapTimePerSession As New ReportChartElement("Best Lap Time Per Run", "Elapsed Time", "Lap Time")
        bestLapTimePerSession.SeriesDisplayMode = BaseReportElement.eSeriesDisplayMode.MergeSeriesPerCustomAlias
        bestLapTimePerSession.ListOfOfSeparateAliases = {"mainSession", "mainCars"}
        ReportElements.Add(bestLapTimePerSession)
        bestLapTimePerSession.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("a99a1ea2-056a-4b57-8e5b-7cde1533aa68"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim bestLapTimeEvolutionChartElement As New ReportChartElement("Best Time Evolution", "Elapsed Time", "Lap Time")
        ReportElements.Add(bestLapTimeEvolutionChartElement)
        ' This element gets two templates: the first is styled per session through mainSession
        ' expressions, the second per car through specificCars expressions. The first template ID
        ' reappears in the multi-session builder.
        bestLapTimeEvolutionChartElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("b64c1ff3-da8c-42fd-bd21-f633a0218564"), .TemplateOptions = GetSeriesOptionsForSessions(Nothing)})
        bestLapTimeEvolutionChartElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("1695224b-b1e2-4264-9396-6f801e2c9ed6"), .TemplateOptions = GetSeriesOptionsForSpecificCars(Nothing)})


        ' Same settings as the race summary except that the y-axis limits are left unset.
        Dim carSummary_PerformanceTable As New ReportChartElement("Car Performance Summary", " ", "% Diff")
        carSummary_PerformanceTable.SeriesDisplayMode = BaseReportElement.eSeriesDisplayMode.ScalarSeries
        carSummary_PerformanceTable.Orientation = ReportingGlobals.PageOrientation.Portrait
        carSummary_PerformanceTable.JoinString = New String() {"mainCars"}
        carSummary_PerformanceTable.MinNumberOfPointsForASeries = 1
        ReportElements.Add(carSummary_PerformanceTable)
        carSummary_PerformanceTable.Orientation = ReportingGlobals.PageOrientation.Landscape
        carSummary_PerformanceTable.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("4d8fe41f-6987-4883-a79e-a674900acec8"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim bestSectorScoreboard As New ReportTableElement("Best Sector Scoreboard", BaseReportElement.eSeriesDisplayMode.BestSectorScoreboard, "{CarColour(mainCars)}", New String() {"mainCars"}, "numberOfLaps", "desc")
        ReportElements.Add(bestSectorScoreboard)
        bestSectorScoreboard.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("b59ff9e4-e5e9-4ba8-a874-28081f3b1c86")})

        ' The empty alias array here contrasts with the four aliases of the sector-times table
        ' below; both pass position and asc as their last two arguments.
        Dim comparisonShortVsLongStint_LapTimes As New ReportTableElement("Comparison Short vs. Long Stints - Lap Times", BaseReportElement.eSeriesDisplayMode.ScalarSeries, "{CarColour(mainCars)}", {}, "position", "asc")
        ' RequiredData is an array of string arrays; each inner array here holds a single name,
        ' e.g. {bestQuali} and {bestRace}.
        comparisonShortVsLongStint_LapTimes.RequiredData = {New String() {"bestQuali"}, New String() {"bestRace"}}
        ReportElements.Add(comparisonShortVsLongStint_LapTimes)
        comparisonShortVsLongStint_LapTimes.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("8820f0fe-b069-42ea-a708-265f449fe6b3")})

        Dim comparisonShortVsLongStint_SectorTimes As New ReportTableElement("Comparison Short vs. Long Stints - Sector Times", BaseReportElement.eSeriesDisplayMode.ScalarSeries, "{CarColour(mainCars)}", {"mainCars", "mainCars_Driver", "mainCars_AllShortStints", "mainCars_LongStints"}, "position", "asc")
        comparisonShortVsLongStint_SectorTimes.RequiredData = {New String() {"position"}, New String() {"numLaps"}}
        ReportElements.Add(comparisonShortVsLongStint_SectorTimes)
        comparisonShortVsLongStint_SectorTimes.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("e84420e5-861c-461a-99c6-7e9ab6723fec")})

        ' The short- and long-stint best-lap tables differ only in title, template and the extra
        ' mainCars_LongStints alias on the long-stint one; both require bestLap and pass bestLap
        ' and asc.
        Dim shortStint_BestLaps As New ReportTableElement("Best Laps - Short Stints", BaseReportElement.eSeriesDisplayMode.ScalarSeries, "{CarColour(mainCars)}", {"mainCars", "mainCars_Driver"}, "bestLap", "asc")
        shortStint_BestLaps.RequiredData = {New String() {"bestLap"}}
        ReportElements.Add(shortStint_BestLaps)
        shortStint_BestLaps.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("4f0b0e81-8660-4ddd-8c1f-3fad5110103b")})

        'raising averages
        Dim carLapTimeRa_ShortStint As New ReportChartElement("Short Stint Lap Time RA", "Lap Number", "Raising Average Lap Time")
        ReportElements.Add(carLapTimeRa_ShortStint)
        carLapTimeRa_ShortStint.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("e4fa3cc4-1e73-49ad-abc8-53b628a0deda"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim sectorRasingAverage_ShortStint As New ReportChartElement("Short Stint {DirectSubstitution(SectorName1)} Raising Average", "Lap Number", "{DirectSubstitution(SectorName1)} Raising Average", New String() {"SectorName1"})
        ReportElements.Add(sectorRasingAverage_ShortStint)
        sectorRasingAverage_ShortStint.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("9451fd3d-629d-4c2c-b4fe-0c947e47c05f"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim longStint_BestLaps As New ReportTableElement("Best Laps - Long Stints", BaseReportElement.eSeriesDisplayMode.ScalarSeries, "{CarColour(mainCars)}", {"mainCars", "mainCars_Driver", "mainCars_LongStints"}, "bestLap", "asc")
        longStint_BestLaps.RequiredData = {New String() {"bestLap"}}
        ReportElements.Add(longStint_BestLaps)
        longStint_BestLaps.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("ee0e7a41-d9a3-416d-8f1e-02d68ff8b855")})

        ' long stint analysis is DTM categories
        Dim lapTimesEachDriver_longStint As New ReportChartElement("Long Stint Lap Times", "Lap Number", "Lap Time")
        ReportElements.Add(lapTimesEachDriver_longStint)
        lapTimesEachDriver_longStint.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("cf0dd24a-1ba8-4430-ad75-3be83e1de9f2"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        'new on timed session that only does long stint analysis
        Dim lapTimesEachDriver_longStint_Timed As New ReportChartElement("Long Stint Lap Times", "Elapsed Time", "Lap Time")
        ReportElements.Add(lapTimesEachDriver_longStint_Timed)
        lapTimesEachDriver_longStint_Timed.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("2ab88419-239a-4673-9369-708d9242643b"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim lapTimeMovingCcAverage_longStint As New ReportChartElement("Long Stint Lap Time Moving Average", "Lap Number", "Lap Time Moving Average")
        ReportElements.Add(lapTimeMovingCcAverage_longStint)
        lapTimeMovingCcAverage_longStint.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("583bffe1-07ec-4e5d-85ae-c68a9a233d5c"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim lapTimeMovingCcAverage_longStint_Timed As New ReportChartElement("Long Stint Lap Time Moving Average", "Elapsed Time", "Lap Time Moving Average")
        ReportElements.Add(lapTimeMovingCcAverage_longStint_Timed)
        lapTimeMovingCcAverage_longStint_Timed.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("97024f36-ac8c-4a03-b3a9-ed1a04c090b7"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim lapTimeCumulativeCcAverage_longStint_Timed As New ReportChartElement("Long Stint Lap Time Cumulative Average", "Elapsed Time", "Lap Time Cumulative Average")
        ReportElements.Add(lapTimeCumulativeCcAverage_longStint_Timed)
        lapTimeCumulativeCcAverage_longStint_Timed.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("55a924bd-c6af-45e0-acbb-94f1b6926447"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        ' Variable names in this group do not match their titles: this one is titled as a
        ' SectorName1 moving average, and the next two are lap-time and SectorName1 raising
        ' averages, so go by title and template ID when editing them.
        Dim sectorRasingAverageForLongStints As New ReportChartElement("Long Stint {DirectSubstitution(SectorName1)} Moving Average", "Lap Number", "{DirectSubstitution(SectorName1)} Moving Average", New String() {"SectorName1"})
        ReportElements.Add(sectorRasingAverageForLongStints)
        sectorRasingAverageForLongStints.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("a00dfdf1-cdcd-49a9-b110-1e9a746e0ef0"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim sectorRasingAverageForLongStints_StintOnlyPace As New ReportChartElement("Long Stint Lap Time RA", "Lap Number", "Raising Average Lap Time")
        ReportElements.Add(sectorRasingAverageForLongStints_StintOnlyPace)
        sectorRasingAverageForLongStints_StintOnlyPace.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("6472f327-5f52-4e79-b127-1ac875cddc5f"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim sectorRasingAverageForLongStints_StintOnlyPaceIncludingSecs As New ReportChartElement("Long Stint {DirectSubstitution(SectorName1)} Raising Average", "Lap Number", "{DirectSubstitution(SectorName1)} Raising Average", New String() {"SectorName1"})
        ReportElements.Add(sectorRasingAverageForLongStints_StintOnlyPaceIncludingSecs)
        sectorRasingAverageForLongStints_StintOnlyPaceIncludingSecs.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("5974ef0a-73f7-4068-ae86-9f847dc66aab"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})


        ' A scalar summary joined on mainCars_LongStints instead of mainCars; like the other
        ' summaries it accepts single-point series, but it sets no orientation.
        Dim longStintAnalysis_PerformanceTable As New ReportChartElement("Long Stint Analysis", " ", "Lap Time")
        longStintAnalysis_PerformanceTable.SeriesDisplayMode = BaseReportElement.eSeriesDisplayMode.ScalarSeries
        longStintAnalysis_PerformanceTable.JoinString = New String() {"mainCars_LongStints"}
        longStintAnalysis_PerformanceTable.MinNumberOfPointsForASeries = 1
        ReportElements.Add(longStintAnalysis_PerformanceTable)
        longStintAnalysis_PerformanceTable.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("641ae180-5601-46df-b96f-b9be5c18f6cf"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        ' Same strategy overview as in the race builder, with the same colour expression and
        ' template ID.
        Dim stratElement As New ReportStrategyOverviewElement
        stratElement.FunctionForCarColour = "{CarLineColour(mainCars)}"
        stratElement.Orientation = ReportingGlobals.PageOrientation.Portrait
        ReportElements.Add(stratElement)
        stratElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("a481ba44-910b-4db6-b479-44df79874658")})


    End Sub

    ''' <summary>
    ''' Renames the structure and appends three per-session charts; like the other builders, it
    ''' leaves earlier elements in place.
    ''' </summary>
    Public Sub BuildEndurancePracticeStructure()
        StructureName = "Multi Session Summary"

        ' Both per-session charts merge series per mainCars, use portrait orientation and accept
        ' single-point series; the second adds a BestX1 placeholder to its titles.
        Dim bestEachSessionChartElement As New ReportChartElement("Best Lap Time Per Session", " ", "Best Lap Time")
        bestEachSessionChartElement.SeriesDisplayMode = BaseReportElement.eSeriesDisplayMode.MergeSeriesPerCustomAlias
        bestEachSessionChartElement.Orientation = ReportingGlobals.PageOrientation.Portrait
        bestEachSessionChartElement.ListOfOfSeparateAliases = {"mainCars"}
        bestEachSessionChartElement.MinNumberOfPointsForASeries = 1
        ReportElements.Add(bestEachSessionChartElement)
        bestEachSessionChartElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("5c0394d3-e412-458d-8093-eb7a4f2f52ba"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        Dim bestXLapsAvgChartElement As New ReportChartElement("Best {DirectSubstitution(BestX1)} Laps Average Per Session", " ", "Best {DirectSubstitution(BestX1)} Laps Average")
        bestXLapsAvgChartElement.SeriesDisplayMode = BaseReportElement.eSeriesDisplayMode.MergeSeriesPerCustomAlias
        bestXLapsAvgChartElement.Orientation = ReportingGlobals.PageOrientation.Portrait
        bestXLapsAvgChartElement.ListOfOfSeparateAliases = {"mainCars"}
        bestXLapsAvgChartElement.MinNumberOfPointsForASeries = 1
        ReportElements.Add(bestXLapsAvgChartElement)
        bestXLapsAvgChartElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("aae97c09-78b1-4590-ad72-3499734abaa4"), .TemplateOptions = GetSeriesOptionsForMainCars(Nothing)})

        ' Uses the same template ID and session styling as the timed builder's evolution chart,
        ' but here the element also merges series per mainSession.
        Dim bestLapTimeEvolutionChartElement As New ReportChartElement("Best Time Evolution", "Elapsed Time", "Lap Time")
        bestLapTimeEvolutionChartElement.SeriesDisplayMode = BaseReportElement.eSeriesDisplayMode.MergeSeriesPerCustomAlias
        bestLapTimeEvolutionChartElement.ListOfOfSeparateAliases = {"mainSession"}
        ReportElements.Add(bestLapTimeEvolutionChartElement)
        bestLapTimeEvolutionChartElement.AddNewTemplate(New TemplateInformation With {.TemplateID = Guid.Parse("b64c1ff3-da8c-42fd-bd21-f633a0218564"), .TemplateOptions = GetSeriesOptionsForSessions(Nothing)})

    End Sub


    ''' <summary>
    ''' The two driver helpers set only line colour, style and width, taking the style from the
    ''' _Driver alias and the colour and width from the car alias.
    ''' </summary>
    Private Function GetSeriesOptionsForMainDrivers(Optional aTemplateID As Guid = Nothing)
        Return New ReportChartTemplateOptions(aTemplateID) With {.FunctionForLineColour = "{CarLineColour(mainCars)}", .FunctionForLineStyle = "{DriverLineStyle(mainCars_Driver)}", .FunctionForLineWidth = "{CarLineWidth(mainCars)}"}
    End Function
    Private Function GetSeriesOptionsForSpecificDrivers(Optional aTemplateID As Guid = Nothing)
        Return New ReportChartTemplateOptions(aTemplateID) With {.FunctionForLineColour = "{CarLineColour(specificCars)}", .FunctionForLineStyle = "{DriverLineStyle(specificCars_Driver)}", .FunctionForLineWidth = "{CarLineWidth(specificCars)}"}
    End Function
    ''' <summary>
    ''' The car helpers set six expressions over a single alias, mainCars here and specificCars in
    ''' the next one: line colour, style and width, plus marker colour, style and size.
    ''' </summary>
    Private Function GetSeriesOptionsForMainCars(Optional aTemplateID As Guid = Nothing)
        Return New ReportChartTemplateOptions(aTemplateID) With {.FunctionForLineColour = "{CarLineColour(mainCars)}", .FunctionForLineStyle = "{CarLineStyle(mainCars)}", .FunctionForLineWidth = "{CarLineWidth(mainCars)}", .FunctionForMarkerColour = "{CarMarkerColour(mainCars)}", .FunctionForMarkerStyle = "{CarMarkerStyle(mainCars)}", .FunctionForMarkerSize = "{CarMarkerSize(mainCars)}"}
    End Function
    Private Function GetSeriesOptionsForSpecificCars(Optional aTemplateID As Guid = Nothing)
        Return New ReportChartTemplateOptions(aTemplateID) With {.FunctionForLineColour = "{CarLineColour(specificCars)}", .FunctionForLineStyle = "{CarLineStyle(specificCars)}", .FunctionForLineWidth = "{CarLineWidth(specificCars)}", .FunctionForMarkerColour = "{CarMarkerColour(specificCars)}", .FunctionForMarkerStyle = "{CarMarkerStyle(specificCars)}", .FunctionForMarkerSize = "{CarMarkerSize(specificCars)}"}
    End Function
    ''' <summary>
    ''' Builds the same six expressions from Session functions over the mainSession alias; both
    ''' evolution charts use it.
    ''' </summary>
    Private Function GetSeriesOptionsForSessions(Optional aTemplateID As Guid = Nothing)
        Return New ReportChartTemplateOptions(aTemplateID) With {.FunctionForLineColour = "{SessionLineColour(mainSession)}", .FunctionForLineStyle = "{SessionLineStyle(mainSession)}", .FunctionForLineWidth = "{SessionLineWidth(mainSession)}", .FunctionForMarkerColour = "{SessionMarkerColour(mainSession)}", .FunctionForMarkerStyle = "{SessionMarkerStyle(mainSession)}", .FunctionForMarkerSize = "{SessionMarkerSize(mainSession)}"}
    End Function


    ''' <summary>
    ''' Copies the name, ID and both session bounds, then fills the new list with each element's
    ''' Clone in the same order. The copy keeps StructureID, so the two cannot be told apart by ID,
    ''' but its list is a separate object, so adding or removing elements on one leaves the other
    ''' unchanged.
    ''' </summary>
    Public Function Clone() As ReportStructure
        ' New gives the copy a fresh Guid and an empty list; the Guid is overwritten just below.
        Dim newStruct As New ReportStructure

        newStruct.StructureName = StructureName
        newStruct.StructureID = StructureID
        newStruct.MinimumNumberOfSessions = MinimumNumberOfSessions
        newStruct.MaximumNumberOfSessions = MaximumNumberOfSessions

        ' Elements are not filtered, so an empty ReportElements yields an empty list in the copy.
        For Each aReportElement In ReportElements
            newStruct.ReportElements.Add(aReportElement.Clone)
        Next
        Return newStruct

    End Function

End Class
