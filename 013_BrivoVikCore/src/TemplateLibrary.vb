''' <summary>
''' Holds the predefined report templates. The list stays empty until BuildListOfTemplates is
''' called.
''' </summary>
Public Class TemplateLibrary
    ''' <summary>
    ''' Initialised with New, so it is not Nothing after construction. The setter is public, though,
    ''' so callers can replace the list.
    ''' </summary>
    Public Property ListOfTemplates As New List(Of ReportChannelTemplate)

    ''' <summary>
    ''' Fills ListOfTemplates with the predefined templates in the order added here; that order is
    ''' the list order. The local variable names matter only inside this method. The first string of
    ''' each ReportChannelTemplate is what tells templates apart, and those names are all distinct
    ''' here.
    ''' </summary>
    Sub BuildListOfTemplates()
        ' Clearing first makes repeated calls rebuild the list instead of appending a second copy
        ' of every template.
        ListOfTemplates.Clear()

        ' The second argument is the series title. Braces mark parts filled in from the selection,
        ' so a plain, non-$ string keeps single braces.
        Dim template1 = New ReportChannelTemplate("bestLapTimeSummary", "{CarReportName(mainCars)}")
        ' Session Name is this template's only X function. Its formula is a plain string, so the
        ' braces reach the template exactly as typed. The text is the same as a $ string with
        ' doubled braces would give, which is the form the later templates use for
        ' CarProfileString.
        template1.AddNewXFunction("Session Name", "CarProfileString({SessionReportName(mainSession)})")
        ' The four-string overload passes a second label before the formula. The three-string
        ' form, as on the line above, passes the label and formula only. Format "0.000" rounds to
        ' three decimals: 93.4567 shows as 93.457.
        template1.AddNewYFunction("Best Lap", "Best", "Min(LapTime(mainSession,mainCars))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ' After Clear, this first Add puts the template at index 0. Every later Add appends, so a
        ' template's position in ListOfTemplates is set only by where its block sits in this
        ' method.
        ListOfTemplates.Add(template1)

        ' This template has the same series title and X formula as bestLapTimeSummary. Each
        ' template holds its own copies of these strings, so an edit to one is not carried over to
        ' the other.
        Dim template2 = New ReportChannelTemplate("bestXLapTimeSummary", "{CarReportName(mainCars)}")
        ' In the Y function below, the label names BestX1 inside a DirectSubstitution placeholder,
        ' and the formula passes BestX1 as the second MinXAvg argument. Both are free text, so
        ' renaming the parameter in one and not the other leaves the label describing a different
        ' value from the one computed.
        template2.AddNewXFunction("Session Name", "CarProfileString({SessionReportName(mainSession)})")
        ' The label is a plain string, so {DirectSubstitution(BestX1)} stays in the text as
        ' written. The formula is a $ string but contains no braces, so the $ changes nothing.
        template2.AddNewYFunction("Best {DirectSubstitution(BestX1)} Avg", $"MinXAvg(CleanUpper(LapTime(mainSession,mainCars)),BestX1)", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template2)

        ' The series title names specificCars, and every formula in this template reads
        ' Lap(mainSession,specificCars). The selection named in the title is therefore the same
        ' one that supplies the rows.
        Dim template3 = New ReportChannelTemplate("bestTimeEvolution", "{CarReportName(specificCars)}")
        ' The X column and both Y columns repeat the same MonotonicByValue(CleanUpperByValue(...))
        ' expression and read different fields from it. Each is a separate formula, so an edit to
        ' one must be copied to the others, or the Y values stop lining up row for row with the X
        ' values.
        template3.AddNewXFunction("Time", $"SessionStartTime(mainSession)+GetValue(MonotonicByValue(CleanUpperByValue(Lap(mainSession,specificCars),'LapTime'),'LapTime','desc'),'ElapsedTime')", New ChannelTemplateOptions With {.FormatString = "time"})
        ' The quoted field name 'LapTime' appears three times in each of these formulas: twice as
        ' an argument to the wrapping functions and once as the field read out. They are string
        ' literals inside the formula text, so nothing in VB checks that they agree, and all three
        ' must change together.
        template3.AddNewYFunction("Best", $"GetValue(MonotonicByValue(CleanUpperByValue(Lap(mainSession,specificCars),'LapTime'),'LapTime','desc'),'LapTime')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ' No ChannelTemplateOptions are passed for this DriverID column, so unlike the time
        ' columns above it gets no FormatString from this template.
        template3.AddNewYFunction("Driver", $"GetValue(MonotonicByValue(CleanUpperByValue(Lap(mainSession,specificCars),'LapTime'),'LapTime','desc'),'DriverID')")
        ListOfTemplates.Add(template3)

        ' This differs from bestTimeEvolution in two ways. The cars argument is mainCars_merge
        ' instead of specificCars, and the series title is built from the session, with no car
        ' placeholder. A Car column is added below so each row also names its car.
        Dim template4 = New ReportChannelTemplate("bestTimeEvolutionOverall", "{SessionReportName(mainSession)}")
        ' The X value is SessionStartTime plus the row's ElapsedTime. For example, values of
        ' 36000.0 and 125.5 add to 36125.5 before the "time" format is applied.
        template4.AddNewXFunction("Time", $"SessionStartTime(mainSession)+GetValue(MonotonicByValue(CleanUpperByValue(Lap(mainSession,mainCars_merge),'LapTime'),'LapTime','desc'),'ElapsedTime')", New ChannelTemplateOptions With {.FormatString = "time"})
        template4.AddNewYFunction("Best", $"GetValue(MonotonicByValue(CleanUpperByValue(Lap(mainSession,mainCars_merge),'LapTime'),'LapTime','desc'),'LapTime')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ' Car and the Driver column below read 'CarID' and 'DriverID' from the same row expression
        ' that the Best column reads 'LapTime' from. Each row therefore names the car and driver
        ' of that best time.
        template4.AddNewYFunction("Car", $"GetValue(MonotonicByValue(CleanUpperByValue(Lap(mainSession,mainCars_merge),'LapTime'),'LapTime','desc'),'CarID')")
        template4.AddNewYFunction("Driver", $"GetValue(MonotonicByValue(CleanUpperByValue(Lap(mainSession,mainCars_merge),'LapTime'),'LapTime','desc'),'DriverID')")
        ListOfTemplates.Add(template4)

        ' The series title combines two placeholders, session then car, separated by a literal " -
        ' ". Both are filled from the selection, so the title differs per car within one session.
        Dim template5 = New ReportChannelTemplate("bestTimePerStint_vs_SessionTime", "{SessionReportName(mainSession)} - {CarReportName(mainCars)}")
        ' MinByValue picks one lap row per stint by lowest LapTime. Every column here reads a
        ' field of that same row, so time, car and driver all describe the stint's best lap. The
        ' inner Lap(...) argument list must stay identical across the columns.
        template5.AddNewXFunction("Time", $"SessionStartTime(mainSession)+GetValue(MinByValue(Lap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'LapTime'),'ElapsedTime')", New ChannelTemplateOptions With {.FormatString = "time"})
        template5.AddNewYFunction("Best", $"GetValue(MinByValue(Lap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'LapTime'),'LapTime')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        template5.AddNewYFunction("Car", $"GetValue(MinByValue(Lap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'LapTime'),'CarID')")
        template5.AddNewYFunction("Driver", $"GetValue(MinByValue(Lap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'LapTime'),'DriverID')")
        ' Stint length does not go through MinByValue. It passes the same four selection arguments
        ' straight to NumberOfLapsStint, so it describes the whole stint rather than its best-lap
        ' row. If the Lap(...) argument list above changes, this list has to follow to stay on the
        ' same stint.
        template5.AddNewYFunction("Stint length", $"NumberOfLapsStint(mainSession,mainCars,mainCars_Driver,mainCars_Stints)")
        ListOfTemplates.Add(template5)

        ' The series title and both formulas use specificCars, matching bestTimeEvolution rather
        ' than the mainCars templates.
        Dim template6 = New ReportChannelTemplate("lapTime_SessionTime_FocusCar", "{CarReportName(specificCars)}")
        ' X filters the Lap rows with CleanUpperByValue on 'LapTime', while the Y formula below
        ' applies CleanUpper to the LapTime series. These two filters are written separately, so X
        ' and Y line up row for row only when both drop the same laps.
        template6.AddNewXFunction("Time", $"SessionStartTime(mainSession)+GetValue(CleanUpperByValue(Lap(mainSession,specificCars),'LapTime'),'ElapsedTime')", New ChannelTemplateOptions With {.FormatString = "time"})
        template6.AddNewYFunction("Lap Time", $"CleanUpper(LapTime(mainSession,specificCars))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template6)

        Dim template7 = New ReportChannelTemplate("sprintRaceSingleClassRaceResult", "{CarReportName(mainCars)}")
        ' Every column of this template takes its value for one mainCars entry, with the finishing
        ' position as its X value. The Y functions below add driver, make, laps and gap for that
        ' same entry.
        template7.AddNewXFunction("P", $"OverallFinishingPosition(mainSession,mainCars)")
        ' Inside a $"..." string, doubled braces give single literal braces, so this yields
        ' CarProfileString({CarReportName(mainCars)}). Removing the $ while keeping {{ }} would
        ' put doubled braces into the formula. Adding a $ to a plain string with single braces
        ' would make VB try to compile the text inside as an expression.
        template7.AddNewYFunction("Driver", $"CarProfileString({{CarReportName(mainCars)}})")
        template7.AddNewYFunction("Car Make", $"CarProfileString({{Team(mainCars)}})")
        ' Last takes the final value of the lap-number series, which equals the lap count when
        ' laps are numbered from 1 upward. Example: laps numbered 1 to 57 give 57.
        template7.AddNewYFunction("Laps", $"Last(LapNumber(mainSession,mainCars))")
        ' A .NET custom numeric format with three sections: positive;negative;zero. Because a
        ' negative section is given, its minus sign is written explicitly. Example: 1.2345 shows
        ' as +1.235, -0.5 as -0.500 and 0 as 0.000.
        template7.AddNewYFunction("Gap", $"Last(ElapsedTime(mainSession,mainCars)-ElapsedTime(mainSession,OverallWinner(mainSession,mainCars_Class)))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        ListOfTemplates.Add(template7)

        ' This template and the next three share identical Car, Class and Make columns. They
        ' differ in two ways. The X function is ClassFinishingPosition (PIC) or
        ' OverallFinishingPosition (P). Gap is lap-based (Min of LapTime) in the two timed-session
        ' templates and elapsed-time-based (Last of ElapsedTime) in the two race templates.
        Dim template8 = New ReportChannelTemplate("enduranceTimedSessionResult_ClassPosition", "{CarReportName(mainCars)}")
        template8.AddNewXFunction("PIC", $"ClassFinishingPosition(mainSession,mainCars)")
        template8.AddNewYFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        ' SinglePointColourFunction colours each cell of this column from the car's class.
        template8.AddNewYFunction("Class", $"CarProfileString({{CarClass(mainCars)}})", New ChannelTemplateOptions With {.SinglePointColourFunction = "{ClassColour(CarClass(mainCars))}"})
        template8.AddNewYFunction("Make", $"CarProfileString({{Manufacturer(mainCars)}})")
        ' This is the four-string form, with bestLapTime and then the label Best. It uses the
        ' "time" format, whereas bestLapTimeSummary formats the same
        ' Min(LapTime(mainSession,mainCars)) formula as "0.000".
        template8.AddNewYFunction("bestLapTime", "Best", $"Min(LapTime(mainSession,mainCars))", New ChannelTemplateOptions With {.FormatString = "time"})
        ' Gap in a timed session is the difference between best laps, not elapsed times. Example:
        ' car best 100.2 against selection winner best 99.8 gives +0.400.
        template8.AddNewYFunction("Gap", $"Min(LapTime(mainSession,mainCars)-Min(LapTime(mainSession,WinnerFromSelection(mainSession,mainCars_merge))))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        ' The laps column uses the four-string form, with laps and Laps.
        ' sprintRaceSingleClassRaceResult passes only the label Laps for the same
        ' Last(LapNumber(...)) formula.
        template8.AddNewYFunction("laps", "Laps", $"Last(LapNumber(mainSession,mainCars))")
        ListOfTemplates.Add(template8)

        ' This template repeats the class-position template word for word except for the X label P
        ' and OverallFinishingPosition. Any column change made there has to be copied here by
        ' hand.
        Dim template9 = New ReportChannelTemplate("enduranceTimedSessionResult_OverallPosition", "{CarReportName(mainCars)}")
        template9.AddNewXFunction("P", $"OverallFinishingPosition(mainSession,mainCars)")
        template9.AddNewYFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template9.AddNewYFunction("Class", $"CarProfileString({{CarClass(mainCars)}})", New ChannelTemplateOptions With {.SinglePointColourFunction = "{ClassColour(CarClass(mainCars))}"})
        template9.AddNewYFunction("Make", $"CarProfileString({{Manufacturer(mainCars)}})")
        template9.AddNewYFunction("bestLapTime", "Best", $"Min(LapTime(mainSession,mainCars))", New ChannelTemplateOptions With {.FormatString = "time"})
        template9.AddNewYFunction("Gap", $"Min(LapTime(mainSession,mainCars)-Min(LapTime(mainSession,WinnerFromSelection(mainSession,mainCars_merge))))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        template9.AddNewYFunction("laps", "Laps", $"Last(LapNumber(mainSession,mainCars))")
        ListOfTemplates.Add(template9)

        ' In the race templates the Gap column comes before bestLapTime, which is added last after
        ' laps. That is the reverse of the two timed-session templates above, where bestLapTime
        ' precedes Gap.
        Dim template10 = New ReportChannelTemplate("enduranceRaceResult_ClassPosition", "{CarReportName(mainCars)}")
        template10.AddNewXFunction("PIC", $"ClassFinishingPosition(mainSession,mainCars)")
        template10.AddNewYFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template10.AddNewYFunction("Class", $"CarProfileString({{CarClass(mainCars)}})", New ChannelTemplateOptions With {.SinglePointColourFunction = "{ClassColour(CarClass(mainCars))}"})
        template10.AddNewYFunction("Make", $"CarProfileString({{Manufacturer(mainCars)}})")
        ' Race gap is the elapsed-time difference taken at the last row via Last. Example: 3605.1
        ' against 3600.0 gives +5.100.
        template10.AddNewYFunction("Gap", $"Last(ElapsedTime(mainSession,mainCars)-ElapsedTime(mainSession,WinnerFromSelection(mainSession,mainCars_merge)))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        template10.AddNewYFunction("laps", "Laps", $"Last(LapNumber(mainSession,mainCars))")
        template10.AddNewYFunction("bestLapTime", "Best", $"Min(LapTime(mainSession,mainCars))", New ChannelTemplateOptions With {.FormatString = "time"})
        ListOfTemplates.Add(template10)

        ' This template is the overall-position twin of enduranceRaceResult_ClassPosition. Only
        ' the X label and the finishing-position function differ; all Y strings are duplicated.
        Dim template11 = New ReportChannelTemplate("enduranceRaceResult_OverallPosition", "{CarReportName(mainCars)}")
        template11.AddNewXFunction("P", $"OverallFinishingPosition(mainSession,mainCars)")
        template11.AddNewYFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template11.AddNewYFunction("Class", $"CarProfileString({{CarClass(mainCars)}})", New ChannelTemplateOptions With {.SinglePointColourFunction = "{ClassColour(CarClass(mainCars))}"})
        template11.AddNewYFunction("Make", $"CarProfileString({{Manufacturer(mainCars)}})")
        template11.AddNewYFunction("Gap", $"Last(ElapsedTime(mainSession,mainCars)-ElapsedTime(mainSession,WinnerFromSelection(mainSession,mainCars_merge)))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        template11.AddNewYFunction("laps", "Laps", $"Last(LapNumber(mainSession,mainCars))")
        template11.AddNewYFunction("bestLapTime", "Best", $"Min(LapTime(mainSession,mainCars))", New ChannelTemplateOptions With {.FormatString = "time"})
        ListOfTemplates.Add(template11)

        ' The timing columns (best lap, theoretical best, BestX2 average and sector) all pass
        ' mainCars_Driver and mainCars_Stint, so they are computed over the same narrowed
        ' selection. P, Car and Team take mainCars alone.
        Dim template14 = New ReportChannelTemplate("bestsScoreboardTemplate", "{CarReportName(mainCars)}")
        template14.AddNewXFunction("P", $"OverallFinishingPosition(mainSession,mainCars)")
        template14.AddNewYFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template14.AddNewYFunction("Team", $"CarProfileString({{Team(mainCars)}})")
        template14.AddNewYFunction("bestLapTime", "Best", $"Min(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_Stint))", New ChannelTemplateOptions With {.FormatString = "time"})
        ' Best Theo passes the same four selection arguments as bestLapTime above. This keeps the
        ' theoretical and actual bests comparable within one row.
        template14.AddNewYFunction("Best Theo", $"BestTheoreticalLapTime(mainSession,mainCars,mainCars_Driver,mainCars_Stint)", New ChannelTemplateOptions With {.FormatString = "time"})
        ' With $ and doubled braces, the label text is Best {DirectSubstitution(BestX2)} Avg, the
        ' same literal a plain string with single braces would give. The formula passes BestX2 as
        ' the second MinXAvg argument, so the label and the value name the same parameter.
        template14.AddNewYFunction($"Best {{DirectSubstitution(BestX2)}} Avg", $"MinXAvg(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_Stint),BestX2)", New ChannelTemplateOptions With {.FormatString = "time"})
        ' The label starts with the sector-name placeholder and ends with " - Best". The formula
        ' gives SectorName1 as the last SectorTime argument, after the same four selection
        ' arguments the lap columns use.
        template14.AddNewYFunction($"{{DirectSubstitution(SectorName1)}} - Best", $"Min(SectorTime(mainSession,mainCars,mainCars_Driver,mainCars_Stint,SectorName1))", New ChannelTemplateOptions With {.FormatString = "time"})
        ListOfTemplates.Add(template14)

        ' This is the driver version of bestsScoreboardTemplate. Every timing call drops
        ' mainCars_Stint and keeps mainCars_Driver, so values are not narrowed by a stint
        ' argument.
        Dim template15 = New ReportChannelTemplate("bestsScoreboardTemplate_Drivers", "{CarReportName(mainCars)}")
        ' The X function here is the car string rather than a finishing position, and Driver
        ' follows as the first Y function.
        template15.AddNewXFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template15.AddNewYFunction("Driver", $"CarProfileString({{DriverReportName(mainCars_Driver)}})")
        template15.AddNewYFunction("bestLapTime", "Best", $"Min(LapTime(mainSession,mainCars,mainCars_Driver))", New ChannelTemplateOptions With {.FormatString = "time"})
        template15.AddNewYFunction("Best Theo", $"BestTheoreticalLapTime(mainSession,mainCars,mainCars_Driver)", New ChannelTemplateOptions With {.FormatString = "time"})
        template15.AddNewYFunction($"Best {{DirectSubstitution(BestX2)}} Avg", $"MinXAvg(LapTime(mainSession,mainCars,mainCars_Driver),BestX2)", New ChannelTemplateOptions With {.FormatString = "time"})
        template15.AddNewYFunction($"{{DirectSubstitution(SectorName1)}} - Best", $"Min(SectorTime(mainSession,mainCars,mainCars_Driver,SectorName1))", New ChannelTemplateOptions With {.FormatString = "time"})
        ListOfTemplates.Add(template15)

        ' This template charts each lap of mainCars against the session lap number. The two Y
        ' functions share that X column.
        Dim template16 = New ReportChannelTemplate("lapTimeVsLapNumber", "{CarReportName(mainCars)}")
        template16.AddNewXFunction("Lap Number", $"LapNumber(mainSession,mainCars)")
        ' Calls that pass cleanUpperThreshold and calls that omit it may filter differently. When
        ' two series are compared, both sides should use the same form.
        template16.AddNewYFunction("Lap Time", $"CleanUpper(LapTime(mainSession,mainCars),cleanUpperThreshold)", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ' Format "0" shows whole numbers only, so a value of 2.6 would display as 3.
        template16.AddNewYFunction("Position", $"ClassPosition(mainSession,mainCars)", New ChannelTemplateOptions With {.FormatString = "0"})
        ListOfTemplates.Add(template16)

        ' The series title uses DriverReportName(specificCars_Driver). Each formula passes
        ' specificCars and specificCars_Driver together, so the title and the data refer to the
        ' same driver selection.
        Dim template17 = New ReportChannelTemplate("lapTimeVsSessionTime_SpecificCars", "{DriverReportName(specificCars_Driver)}")
        template17.AddNewXFunction("Session Time", $"ElapsedTime(mainSession,specificCars,specificCars_Driver)", New ChannelTemplateOptions With {.FormatString = "time"})
        template17.AddNewYFunction("Lap Time", $"CleanUpper(LapTime(mainSession,specificCars,specificCars_Driver))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ' # Cars Passed uses the same three selection arguments as the two columns above and is
        ' shown with format "0".
        template17.AddNewYFunction("# Cars Passed", $"NumberOfCarsPassed(mainSession,specificCars,specificCars_Driver)", New ChannelTemplateOptions With {.FormatString = "0"})
        ListOfTemplates.Add(template17)

        ' The title adds a stint placeholder from mainCars_LongStints. Each long stint therefore
        ' gets its own series name, and the same cars can appear once per stint.
        Dim template18 = New ReportChannelTemplate("longStintLapTimes", "{CarReportName(mainCars)} - Stint {StintIndex(mainCars_LongStints)}")
        ' Index() numbers laps by row within the stint series rather than using session lap
        ' numbers, so every stint starts from the same X origin.
        template18.AddNewXFunction("Lap Number", "Index()")
        template18.AddNewYFunction("Lap Time", $"CleanUpper(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template18)

        ' This template has the same Y formula and title as longStintLapTimes. Only X changes:
        ' ElapsedTime over the same four arguments places each point at its session time instead
        ' of its row index, so stints no longer start at a shared origin.
        Dim template18a = New ReportChannelTemplate("longStintLapTimes_ET", "{CarReportName(mainCars)} - Stint {StintIndex(mainCars_LongStints)}")
        template18a.AddNewXFunction("Session Time", $"ElapsedTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)", New ChannelTemplateOptions With {.FormatString = "time"})
        template18a.AddNewYFunction("Lap Time", $"CleanUpper(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template18a)

        Dim template19b = New ReportChannelTemplate("gapGraphOverall", "{CarReportName(mainCars)}")
        ' X is the session LapNumber, so points from different cars with the same lap number share
        ' an X value. This is unlike the corrected gap charts further down, which use Index().
        template19b.AddNewXFunction("Lap Number", $"LapNumber(mainSession,mainCars)")
        ' The gap graphs differ only in the reference car: the overall winner here, the class
        ' winner and the selection winner in the next two.
        template19b.AddNewYFunction("Gap", $"ElapsedTime(mainSession,mainCars)-ElapsedTime(mainSession,OverallWinner(mainSession))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        ' DriverName takes the same mainSession and mainCars arguments as the gap, giving the
        ' driver for each lap row plotted.
        template19b.AddNewYFunction("Driver", $"DriverName(mainSession,mainCars)")
        ListOfTemplates.Add(template19b)

        Dim template19 = New ReportChannelTemplate("gapGraphClass", "{CarReportName(mainCars)}")
        template19.AddNewXFunction("Lap Number", $"LapNumber(mainSession,mainCars)")
        ' The reference car comes from ClassWinner with mainCars_Class, so cars in different
        ' classes are measured against different winners.
        template19.AddNewYFunction("Gap", $"ElapsedTime(mainSession,mainCars)-ElapsedTime(mainSession,ClassWinner(mainSession,mainCars_Class))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        template19.AddNewYFunction("Driver", $"DriverName(mainSession,mainCars)")
        ListOfTemplates.Add(template19)

        Dim template20 = New ReportChannelTemplate("gapGraphSelection", "{CarReportName(mainCars)}")
        template20.AddNewXFunction("Lap Number", $"LapNumber(mainSession,mainCars)")
        ' WinnerFromSelection is given mainCars_merge, so the reference is picked from the whole
        ' merged selection, not per class.
        template20.AddNewYFunction("Gap", $"ElapsedTime(mainSession,mainCars)-ElapsedTime(mainSession,WinnerFromSelection(mainSession,mainCars_merge))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        template20.AddNewYFunction("Driver", $"DriverName(mainSession,mainCars)")
        ListOfTemplates.Add(template20)

        Dim template21 = New ReportChannelTemplate("gapGraphF1", "{CarReportName(mainCars)}")
        ' This template has no Driver column. Its single Y function is the pace-based gap
        ' described below.
        template21.AddNewXFunction("Lap Number", $"LapNumber(mainSession,mainCars)")
        ' Gap to the winner's average pace rather than to the winner's position on each lap.
        ' Winner pace is Last(ElapsedTime) / Last(LapNumber). Example: the winner ends with 50
        ' laps at 5000.0, giving 100.0 per lap; a car at lap 10 with ElapsedTime 1003.0 gets
        ' 1003.0 - 100.0 * 10 = +3.000.
        template21.AddNewYFunction("Gap", $"ElapsedTime(mainSession,mainCars)-(Last(ElapsedTime(mainSession,OverallWinner(mainSession,mainCars_Class)))/Last(LapNumber(mainSession,OverallWinner(mainSession,mainCars_Class))))*LapNumber(mainSession,mainCars))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        ListOfTemplates.Add(template21)

        ' This template is identical to gapGraphF1 except that ClassWinner replaces OverallWinner
        ' in both the ElapsedTime and LapNumber terms. Those two calls must name the same
        ' reference car, or the pace would divide one car's time by another car's lap count.
        Dim template22 = New ReportChannelTemplate("gapGraphF1Class", "{CarReportName(mainCars)}")
        template22.AddNewXFunction("Lap Number", $"LapNumber(mainSession,mainCars)")
        template22.AddNewYFunction("Gap", $"ElapsedTime(mainSession,mainCars)-(Last(ElapsedTime(mainSession,ClassWinner(mainSession,mainCars_Class)))/Last(LapNumber(mainSession,ClassWinner(mainSession,mainCars_Class))))*LapNumber(mainSession,mainCars))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        ListOfTemplates.Add(template22)

        Dim template23 = New ReportChannelTemplate("correctedGapGraphF1Class", "{CarReportName(mainCars)}")
        ' X is Index(), the row number, because the Y value is built from cleaned laps. After
        ' CleanUpper drops laps, session lap numbers would no longer match the rows being summed.
        template23.AddNewXFunction("Lap Number", $"Index()")
        ' Same idea as the F1 gap, but built only from laps that survive CleanUpper. For the
        ' winner, Sum is wrapped in Last, so Sum gives a running series and Last takes its total.
        ' That total is divided by the winner's cleaned lap count to give a per-lap pace. Example:
        ' the winner has 40 clean laps totalling 4000.0, giving 100.0 per lap; a car whose first 5
        ' clean laps total 503.0 shows +3.000 at that point.
        template23.AddNewYFunction("Gap", $"Sum(CleanUpper(LapTime(mainSession,mainCars),cleanUpperThreshold))-((Last(Sum(CleanUpper(LapTime(mainSession,WinnerFromSelection(mainSession,mainCars_merge)),cleanUpperThreshold)))/Count(CleanUpper(LapTime(mainSession,WinnerFromSelection(mainSession,mainCars_merge)),cleanUpperThreshold)))*Index(Count(CleanUpper(LapTime(mainSession,WinnerFromSelection(mainSession,mainCars_merge)),cleanUpperThreshold))))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        ListOfTemplates.Add(template23)

        Dim template24 = New ReportChannelTemplate("correctedGapChartClass", "{CarReportName(mainCars)}")
        ' Both labels are empty strings, so neither the X nor the Y column carries label text from
        ' this template.
        template24.AddNewXFunction("", $"Index()")
        ' This is the difference of two running sums, and both sides pass cleanUpperThreshold so
        ' car and class winner are filtered alike. X is Index() rather than LapNumber, so points
        ' are numbered by row, not by timing lap.
        template24.AddNewYFunction("", $"Sum(CleanUpper(LapTime(mainSession,mainCars),cleanUpperThreshold))-Sum(CleanUpper(LapTime(mainSession,ClassWinner(mainSession,mainCars_Class)),cleanUpperThreshold))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template24)

        Dim template25 = New ReportChannelTemplate("correctedGapChartOverall", "{CarReportName(mainCars)}")
        template25.AddNewXFunction("", $"Index()")
        ' This is the same running-sum difference as the class chart, with
        ' OverallWinner(mainSession) as the reference. Example: car laps 101.0 and 100.0 against
        ' winner laps 100.0 and 99.0 give running sums 101.0, 201.0 and 100.0, 199.0. The plotted
        ' values are 1.000 then 2.000.
        template25.AddNewYFunction("", $"Sum(CleanUpper(LapTime(mainSession,mainCars),cleanUpperThreshold))-Sum(CleanUpper(LapTime(mainSession,OverallWinner(mainSession)),cleanUpperThreshold))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template25)

        ' The sector variants swap LapTime for SectorTime with SectorName1 as the last argument on
        ' both sides of the subtraction. The car and the reference are therefore summed over the
        ' same sector.
        Dim template25b = New ReportChannelTemplate("correctedGapChart_Sector_Overall", "{CarReportName(mainCars)}")
        template25b.AddNewXFunction("", $"Index()")
        template25b.AddNewYFunction("", $"Sum(CleanUpper(SectorTime(mainSession,mainCars,SectorName1),cleanUpperThreshold))-Sum(CleanUpper(SectorTime(mainSession,OverallWinner(mainSession,mainCars_Class),SectorName1),cleanUpperThreshold))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template25b)


        Dim template25c = New ReportChannelTemplate("correctedGapChart_Sector_Class", "{CarReportName(mainCars)}")
        template25c.AddNewXFunction("", $"Index()")
        ' This is the class-winner counterpart of the sector chart above. The only change inside
        ' the formula is ClassWinner in place of the overall reference.
        template25c.AddNewYFunction("", $"Sum(CleanUpper(SectorTime(mainSession,mainCars,SectorName1),cleanUpperThreshold))-Sum(CleanUpper(SectorTime(mainSession,ClassWinner(mainSession,mainCars_Class),SectorName1),cleanUpperThreshold))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template25c)

        Dim template27 = New ReportChannelTemplate("raisingAvgLapTime_Car", "{CarReportName(mainCars)}")
        template27.AddNewXFunction("", $"Index()")
        ' RaisingAverage receives the cleaned lap series and the literal 'asc'. The threshold is
        ' passed to CleanUpper, so this template filters like the corrected gap charts.
        template27.AddNewYFunction("", $"RaisingAverage(CleanUpper(LapTime(mainSession,mainCars),cleanUpperThreshold),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template27)

        Dim template27b = New ReportChannelTemplate("raisingAvgLapTime_SpecificCar", "{CarReportName(specificCars)}")
        template27b.AddNewXFunction("", $"Index()")
        ' This template matches raisingAvgLapTime_Car except that specificCars replaces mainCars
        ' in both the title and the formula.
        template27b.AddNewYFunction("", $"RaisingAverage(CleanUpper(LapTime(mainSession,specificCars),cleanUpperThreshold),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template27b)

        ' The long- and short-stint variants call CleanUpper with one argument, while the _Car,
        ' _SpecificCar, _Driver and _SpecificDriver lap templates pass cleanUpperThreshold. Series
        ' from the two groups can therefore be filtered differently.
        Dim template27c = New ReportChannelTemplate("raisingAvgLapTime_LongStints_Car", "{CarReportName(mainCars)} - Stint {StintIndex(mainCars_LongStints)}")
        template27c.AddNewXFunction("Lap Number", $"Index()")
        template27c.AddNewYFunction("Lap Time", $"RaisingAverage(CleanUpper(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template27c)

        Dim template27d = New ReportChannelTemplate("raisingAvgLapTime_ShortStints_Car", "{CarReportName(mainCars)}")
        template27d.AddNewXFunction("Lap Number", $"Index()")
        ' The argument is mainCars_AllShortStints, and the title above has no stint placeholder,
        ' unlike the long-stint variant. All short-stint laps of a car therefore share one series
        ' name.
        template27d.AddNewYFunction("Lap Time", $"RaisingAverage(CleanUpper(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints)),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template27d)

        ' The title joins the car and driver placeholders. The formula narrows by mainCars_Driver,
        ' so each driver of a car gets a separately named series.
        Dim template27e = New ReportChannelTemplate("raisingAvgLapTime_Driver", "{CarReportName(mainCars)} - {DriverReportName(mainCars_Driver)}")
        template27e.AddNewXFunction("", $"Index()")
        template27e.AddNewYFunction("", $"RaisingAverage(CleanUpper(LapTime(mainSession,mainCars,mainCars_Driver),cleanUpperThreshold),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template27e)

        Dim template27f = New ReportChannelTemplate("raisingAvgLapTime_SpecificDriver", "{CarReportName(specificCars)} - {DriverReportName(specificCars_Driver)}")
        template27f.AddNewXFunction("", $"Index()")
        template27f.AddNewYFunction("", $"RaisingAverage(CleanUpper(LapTime(mainSession,specificCars,specificCars_Driver),cleanUpperThreshold),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template27f)

        Dim template28 = New ReportChannelTemplate("raisingAvgSectorTime_Car", "{CarReportName(mainCars)}")
        template28.AddNewXFunction("", $"Index()")
        ' This is the sector form of raisingAvgLapTime_Car. SectorName1 is the last SectorTime
        ' argument, and the threshold is passed as in the lap version.
        template28.AddNewYFunction("", $"RaisingAverage(CleanUpper(SectorTime(mainSession,mainCars,SectorName1),cleanUpperThreshold),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template28)

        Dim template28b = New ReportChannelTemplate("raisingAvgSectorTime_Car_ShortStint", "{CarReportName(mainCars)}")
        template28b.AddNewXFunction("Lap Number", $"Index()")
        ' Short-stint sector averaging passes five arguments to SectorTime, with the stint
        ' selection before SectorName1. CleanUpper gets no threshold here.
        template28b.AddNewYFunction("Sector Time", $"RaisingAverage(CleanUpper(SectorTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints,SectorName1)),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template28b)

        Dim template28c = New ReportChannelTemplate("raisingAvgSectorTime_Car_LongStint", "{CarReportName(mainCars)} - Stint {StintIndex(mainCars_LongStints)}")
        template28c.AddNewXFunction("Lap Number", $"Index()")
        ' This mirrors the short-stint sector template with mainCars_LongStints. The title adds
        ' the stint placeholder so each long stint is its own series.
        template28c.AddNewYFunction("Sector Time", $"RaisingAverage(CleanUpper(SectorTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints,SectorName1)),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template28c)

        Dim template28d = New ReportChannelTemplate("raisingAvgSectorTime_Driver", "{DriverReportName(mainCars_Driver)}")
        template28d.AddNewXFunction("Lap Number", $"Index()")
        ' The title shows only the driver placeholder, although the formula also passes mainCars.
        template28d.AddNewYFunction("Sector Time", $"RaisingAverage(CleanUpper(SectorTime(mainSession,mainCars,mainCars_Driver,SectorName1)),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template28d)

        Dim template28e = New ReportChannelTemplate("raisingAvgSectorTime_SpecificDriver", "{DriverReportName(specificCars_Driver)}")
        template28e.AddNewXFunction("Lap Number", $"Index()")
        ' This is the specificCars counterpart of raisingAvgSectorTime_Driver, with
        ' specificCars_Driver in both the title and the formula.
        template28e.AddNewYFunction("Sector Time", $"RaisingAverage(CleanUpper(SectorTime(mainSession,specificCars,specificCars_Driver,SectorName1)),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template28e)

        Dim template29 = New ReportChannelTemplate("raisingAvgSpeedTrap_Car", "{CarReportName(mainCars)}")
        template29.AddNewXFunction("", $"Index()")
        ' Speed series pair CleanLower with 'desc', while the time series above pair CleanUpper
        ' with 'asc'. The direction differs because a higher speed, not a lower time, is the
        ' better value.
        template29.AddNewYFunction("", $"RaisingAverage(CleanLower(TrapSpeed(mainSession,mainCars,SpeedTrap1)),'desc')", New ChannelTemplateOptions With {.FormatString = "0.00"})
        ListOfTemplates.Add(template29)

        Dim template29b = New ReportChannelTemplate("raisingAvgSpeedTrap_Driver", "{DriverReportName(mainCars_Driver)}")
        template29b.AddNewXFunction("", $"Index()")
        ' This is the driver form of the speed trap average. mainCars_Driver sits between mainCars
        ' and SpeedTrap1 in the TrapSpeed arguments.
        template29b.AddNewYFunction("", $"RaisingAverage(CleanLower(TrapSpeed(mainSession,mainCars,mainCars_Driver,SpeedTrap1)),'desc')", New ChannelTemplateOptions With {.FormatString = "0.00"})
        ListOfTemplates.Add(template29b)

        Dim template30 = New ReportChannelTemplate("strategyOverviewTemplate", "{CarReportName(mainCars)}")
        ' X is Index(), so rows are numbered in series order even though the label reads Time.
        ' Stint and FinishPos are both read for the same mainCars entry.
        template30.AddNewXFunction("Time", $"Index()")
        template30.AddNewYFunction("Stint", $"Stint(mainSession,mainCars)")
        template30.AddNewYFunction("FinishPos", $"OverallFinishingPosition(mainSession,mainCars)")
        ListOfTemplates.Add(template30)

        Dim template31 = New ReportChannelTemplate("bestSectorScoreboard_Car", "{CarReportName(mainCars)}")
        template31.AddNewXFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template31.AddNewYFunction("bestLap", "Best", $"Min(LapTime(mainSession,mainCars))", New ChannelTemplateOptions With {.FormatString = "time"})
        template31.AddNewYFunction("Theo", $"BestTheoreticalLapTime(mainSession,mainCars)", New ChannelTemplateOptions With {.FormatString = "time"})
        ' With $ and doubled braces, the label is just the sector-name placeholder. This sector
        ' column uses "0.000" while the lap columns of this template use "time".
        template31.AddNewYFunction($"{{DirectSubstitution(SectorName1)}}", $"Min(SectorTime(mainSession,mainCars,SectorName1))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template31)

        Dim template32 = New ReportChannelTemplate("outLapAnalysis_Table", "{CarReportName(mainCars)}")
        template32.AddNewXFunction("Car #", $"CarProfileString({{CarReportName(mainCars)}})")
        ' Every column of this table reads a different field (DriverID, StintNumber,
        ' StintStartTime, OutLapTime) from the same four-argument OutLap(...) expression. The
        ' argument lists must stay identical so the fields come from the same rows.
        template32.AddNewYFunction("Driver", $"GetValue(OutLap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'DriverID')")
        template32.AddNewYFunction("Stint #", $"GetValue(OutLap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'StintNumber')")
        ' This formula and the next are plain strings without braces, so leaving off the $ gives
        ' the same text as the $ strings above.
        template32.AddNewYFunction("Elapsed Time", "GetValue(OutLap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'StintStartTime')", New ChannelTemplateOptions With {.FormatString = "time"})
        template32.AddNewYFunction("outLapTime", "Out Lap Time", "GetValue(OutLap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'OutLapTime')", New ChannelTemplateOptions With {.FormatString = "time"})
        ListOfTemplates.Add(template32)

        Dim template33 = New ReportChannelTemplate("outLapAnalysis_Chart", "{CarReportName(mainCars)}")
        ' The chart uses OutLap with only mainSession and mainCars, and filters its rows with
        ' CleanUpperByValue on 'OutLapTime'. All three columns repeat that filtered expression, so
        ' they must be edited together.
        template33.AddNewXFunction("Elapsed Time", "GetValue(CleanUpperByValue(OutLap(mainSession,mainCars), 'OutLapTime'),'StintStartTime')", New ChannelTemplateOptions With {.FormatString = "time"})
        template33.AddNewYFunction("outLapTime", "Out Lap Time", "GetValue(CleanUpperByValue(OutLap(mainSession,mainCars), 'OutLapTime'),'OutLapTime')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        template33.AddNewYFunction("Driver", "GetValue(CleanUpperByValue(OutLap(mainSession,mainCars), 'OutLapTime'),'DriverID')")
        ListOfTemplates.Add(template33)

        Dim template34 = New ReportChannelTemplate("inLapAnalysis_Table", "{CarReportName(mainCars)}")
        template34.AddNewXFunction("Car #", $"CarProfileString({{CarReportName(mainCars)}})")
        ' This mirrors outLapAnalysis_Table with InLap. The time field read is StintEndTime
        ' instead of StintStartTime, and the lap field is InLapTime.
        template34.AddNewYFunction("Driver", $"GetValue(InLap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'DriverID')")
        template34.AddNewYFunction("Stint #", $"GetValue(InLap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'StintNumber')")
        template34.AddNewYFunction("Elapsed Time", "GetValue(InLap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'StintEndTime')", New ChannelTemplateOptions With {.FormatString = "time"})
        template34.AddNewYFunction("inLapTime", "In Lap Time", "GetValue(InLap(mainSession,mainCars,mainCars_Driver,mainCars_Stints),'InLapTime')", New ChannelTemplateOptions With {.FormatString = "time"})
        ListOfTemplates.Add(template34)

        Dim template35 = New ReportChannelTemplate("inLapAnalysis_Chart", "{CarReportName(mainCars)}")
        ' This mirrors outLapAnalysis_Chart. X reads 'StintEndTime', and the filter and Y read
        ' 'InLapTime', from the same CleanUpperByValue(InLap(...)) expression.
        template35.AddNewXFunction("Elapsed Time", "GetValue(CleanUpperByValue(InLap(mainSession,mainCars), 'InLapTime'),'StintEndTime')", New ChannelTemplateOptions With {.FormatString = "time"})
        template35.AddNewYFunction("inLapTime", "In Lap Time", "GetValue(CleanUpperByValue(InLap(mainSession,mainCars), 'InLapTime'),'InLapTime')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        template35.AddNewYFunction("Driver", "GetValue(CleanUpperByValue(InLap(mainSession,mainCars), 'InLapTime'),'DriverID')")
        ListOfTemplates.Add(template35)

        Dim template36 = New ReportChannelTemplate("qualiVsRaceComparisonTemplate", "{CarReportName(mainCars)}")
        ' The X function uses the four-string form with position and Pos, and it passes options
        ' with format "0". Most other X functions in this method are called without options.
        template36.AddNewXFunction("position", "Pos", $"OverallFinishingPosition(mainSession,mainCars)", New ChannelTemplateOptions With {.FormatString = "0"})
        template36.AddNewYFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template36.AddNewYFunction("Driver", $"CarProfileString({{DriverReportName(mainCars_Driver)}})")
        template36.AddNewYFunction("Team", $"CarProfileString({{Team(mainCars)}})")
        ' # Laps is counted over long stints only, while the columns below show best and
        ' theoretical values for short (S) and long (L) stints side by side.
        template36.AddNewYFunction("# Laps", $"NumberOfLapsStint(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)")
        template36.AddNewYFunction("bestQuali", "Best - S", $"Min(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints))", New ChannelTemplateOptions With {.FormatString = "time"})
        template36.AddNewYFunction("Theo - S", $"BestTheoreticalLapTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints)", New ChannelTemplateOptions With {.FormatString = "time"})
        template36.AddNewYFunction("bestRace", "Best - L", $"Min(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints))", New ChannelTemplateOptions With {.FormatString = "time"})
        template36.AddNewYFunction("Theo - L", $"BestTheoreticalLapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)", New ChannelTemplateOptions With {.FormatString = "time"})
        ' Long-stint best minus short-stint best, so a positive value means the long-stint best is
        ' slower. Example: 101.5 - 100.9 gives +0.600.
        template36.AddNewYFunction("Diff Best", $"Min(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)) - Min(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        ' This follows the same long-minus-short sign rule as Diff Best. Example: a long-stint
        ' theoretical of 100.8 against a short-stint 100.5 shows +0.300.
        template36.AddNewYFunction("Diff Theo", $"BestTheoreticalLapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints) - BestTheoreticalLapTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints)", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        ListOfTemplates.Add(template36)

        Dim template37 = New ReportChannelTemplate("qualiVsRaceComparisonTemplate_Sector", "{CarReportName(mainCars)}")
        template37.AddNewXFunction("position", "Pos", $"OverallFinishingPosition(mainSession,mainCars)", New ChannelTemplateOptions With {.FormatString = "0"})
        template37.AddNewYFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template37.AddNewYFunction("Team", $"CarProfileString({{Team(mainCars)}})")
        ' Here the lap count uses the four-string form (numLaps, # Laps).
        ' qualiVsRaceComparisonTemplate passed only the label for the same NumberOfLapsStint
        ' formula.
        template37.AddNewYFunction("numLaps", "# Laps", $"NumberOfLapsStint(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)")
        template37.AddNewYFunction($"{{DirectSubstitution(SectorName1)}} - S", $"Min(SectorTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints,SectorName1))", New ChannelTemplateOptions With {.FormatString = "time"})
        template37.AddNewYFunction($"{{DirectSubstitution(SectorName1)}} - L", $"Min(SectorTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints,SectorName1))", New ChannelTemplateOptions With {.FormatString = "time"})
        ' Same sign rule as the lap-time diffs: long minus short, so positive means slower on long
        ' stints.
        template37.AddNewYFunction($"{{DirectSubstitution(SectorName1)}} - Diff", $"Min(SectorTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints,SectorName1))-Min(SectorTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints,SectorName1))", New ChannelTemplateOptions With {.FormatString = "+0.000;-0.000;0.000"})
        ListOfTemplates.Add(template37)

        Dim template38 = New ReportChannelTemplate("longStintBestScoreboardTemplate", "{CarReportName(mainCars)}")
        ' Every timing column of this scoreboard passes mainCars_LongStints after mainCars_Driver,
        ' so all bests on a row come from long-stint laps.
        template38.AddNewXFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template38.AddNewYFunction("Driver", $"CarProfileString({{DriverReportName(mainCars_Driver)}})")
        template38.AddNewYFunction("Team", $"CarProfileString({{Team(mainCars)}})")
        template38.AddNewYFunction("# Laps", $"NumberOfLapsStint(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)")
        template38.AddNewYFunction("bestLap", "Best", $"Min(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints))", New ChannelTemplateOptions With {.FormatString = "time"})
        template38.AddNewYFunction("Theo", $"BestTheoreticalLapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)", New ChannelTemplateOptions With {.FormatString = "time"})
        template38.AddNewYFunction($"Best {{DirectSubstitution(BestX2)}} Avg", $"MinXAvg(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints),BestX2)", New ChannelTemplateOptions With {.FormatString = "time"})
        ' The sector label is the placeholder alone. The value is formatted as "time", whereas
        ' bestSectorScoreboard_Car uses "0.000" for its sector column.
        template38.AddNewYFunction($"{{DirectSubstitution(SectorName1)}}", $"Min(SectorTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints,SectorName1))", New ChannelTemplateOptions With {.FormatString = "time"})
        ' Max, because for trap speed the higher value is the best one. No options are passed, so
        ' no FormatString is set.
        template38.AddNewYFunction("{DirectSubstitution(SpeedTrap1)}", "Max(TrapSpeed(mainSession,mainCars,mainCars_Driver,mainCars_LongStints,SpeedTrap1))")
        ListOfTemplates.Add(template38)

        Dim template39 = New ReportChannelTemplate("shortStintBestScoreboardTemplate", "{CarReportName(mainCars)}")
        ' This is the short-stint twin of longStintBestScoreboardTemplate, with
        ' mainCars_AllShortStints in place of mainCars_LongStints. It has no # Laps column.
        template39.AddNewXFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template39.AddNewYFunction("Driver", $"CarProfileString({{DriverReportName(mainCars_Driver)}})")
        template39.AddNewYFunction("Team", $"CarProfileString({{Team(mainCars)}})")
        template39.AddNewYFunction("bestLap", "Best", $"Min(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints))", New ChannelTemplateOptions With {.FormatString = "time"})
        template39.AddNewYFunction("Theo", $"BestTheoreticalLapTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints)", New ChannelTemplateOptions With {.FormatString = "time"})
        template39.AddNewYFunction($"Best {{DirectSubstitution(BestX2)}} Avg", $"MinXAvg(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints),BestX2)", New ChannelTemplateOptions With {.FormatString = "time"})
        template39.AddNewYFunction($"{{DirectSubstitution(SectorName1)}}", $"Min(SectorTime(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints,SectorName1))", New ChannelTemplateOptions With {.FormatString = "time"})
        template39.AddNewYFunction("{DirectSubstitution(SpeedTrap1)}", "Max(TrapSpeed(mainSession,mainCars,mainCars_Driver,mainCars_AllShortStints,SpeedTrap1))")
        ListOfTemplates.Add(template39)

        Dim template40 = New ReportChannelTemplate("movingAverageLapTime", "{CarReportName(mainCars)}")
        template40.AddNewXFunction("Lap Number", $"LapNumber(mainSession,mainCars)", New ChannelTemplateOptions With {.FormatString = "0"})
        ' MovingAverage is applied to the lap series after CleanUpper with the threshold. X is the
        ' session lap number with format "0".
        template40.AddNewYFunction("", $"MovingAverage(CleanUpper(LapTime(mainSession,mainCars),cleanUpperThreshold))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template40)

        Dim template40b = New ReportChannelTemplate("movingAverageLapTime_TOD", "{CarReportName(mainCars)}")
        ' Session start plus elapsed time turns each lap's elapsed time into a time of day for the
        ' X axis.
        template40b.AddNewXFunction("Time Of Day", $"SessionStartTime(mainSession)+ElapsedTime(mainSession,mainCars)", New ChannelTemplateOptions With {.FormatString = "time"})
        template40b.AddNewYFunction("", $"MovingAverage(CleanUpper(LapTime(mainSession,mainCars),cleanUpperThreshold))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template40b)

        Dim template40c = New ReportChannelTemplate("movingAverageLapTime_ET", "{CarReportName(mainCars)}")
        ' X is ElapsedTime without SessionStartTime, so points sit at time since session start
        ' rather than at time of day as in the _TOD template.
        template40c.AddNewXFunction("Session Time", $"ElapsedTime(mainSession,mainCars)", New ChannelTemplateOptions With {.FormatString = "time"})
        template40c.AddNewYFunction("", $"MovingAverage(CleanUpper(LapTime(mainSession,mainCars),cleanUpperThreshold))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template40c)

        Dim template40d = New ReportChannelTemplate("movingAverageLapTime_ET_Driver_Specific", "{CarReportName(specificCars)} - {DriverReportName(specificCars_Driver)}")
        ' The title and both formulas use specificCars and specificCars_Driver. The CleanUpper
        ' call keeps the threshold, as in the other movingAverageLapTime templates that are not
        ' split by stint.
        template40d.AddNewXFunction("Session Time", $"ElapsedTime(mainSession,specificCars,specificCars_Driver)", New ChannelTemplateOptions With {.FormatString = "time"})
        template40d.AddNewYFunction("", $"MovingAverage(CleanUpper(LapTime(mainSession,specificCars,specificCars_Driver),cleanUpperThreshold))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template40d)

        Dim template40e = New ReportChannelTemplate("movingAverageLapTime_longStints", "{CarReportName(mainCars)} - Stint {StintIndex(mainCars_LongStints)}")
        template40e.AddNewXFunction("Lap Number", $"Index()")
        ' The long-stint moving averages call CleanUpper with one argument, like the other
        ' long-stint templates. X is Index(), so each stint starts from the first row.
        template40e.AddNewYFunction("", $"MovingAverage(CleanUpper(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template40e)

        Dim template40f = New ReportChannelTemplate("movingAverageLapTime_longStints_ET", "{CarReportName(mainCars)} - Stint {StintIndex(mainCars_LongStints)}")
        template40f.AddNewXFunction("Session Time", $"ElapsedTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)", New ChannelTemplateOptions With {.FormatString = "time"})
        ' This template has the same Y formula as movingAverageLapTime_longStints. X becomes
        ' ElapsedTime over the same four arguments, so each stint is placed at its session time.
        template40f.AddNewYFunction("", $"MovingAverage(CleanUpper(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template40f)

        Dim template40g = New ReportChannelTemplate("movingAverageSectorTime_longStints", "{CarReportName(mainCars)} - Stint {StintIndex(mainCars_LongStints)}")
        template40g.AddNewXFunction("Lap Number", $"Index()")
        ' This is the sector counterpart of the long-stint moving average. SectorName1 follows the
        ' four selection arguments inside SectorTime.
        template40g.AddNewYFunction("Sector Time", $"MovingAverage(CleanUpper(SectorTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints,SectorName1)),'asc')", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template40g)

        Dim template41 = New ReportChannelTemplate("cumulativeAverageLapTime", "{CarReportName(mainCars)} - Stint {StintIndex(mainCars_LongStints)}")
        template41.AddNewXFunction("Lap Number", $"LapNumber(mainSession,mainCars)", New ChannelTemplateOptions With {.FormatString = "0"})
        ' CumulativeAverage receives the cleaned lap series of mainCars. X is the session lap
        ' number with format "0".
        template41.AddNewYFunction("", $"CumulativeAverage(CleanUpper(LapTime(mainSession,mainCars)))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template41)

        Dim template42 = New ReportChannelTemplate("cumulativeAverageLapTime_LongStints_ET", "{CarReportName(mainCars)} - Stint {StintIndex(mainCars_LongStints)}")
        template42.AddNewXFunction("Session Time", $"ElapsedTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)", New ChannelTemplateOptions With {.FormatString = "time"})
        ' X and Y pass the same four long-stint arguments, so the cumulative average is plotted
        ' against each lap's elapsed time within those stints.
        template42.AddNewYFunction("", $"CumulativeAverage(CleanUpper(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ListOfTemplates.Add(template42)

        Dim template43 = New ReportChannelTemplate("carPerformanceSummary", "{CarReportName(mainCars)}")
        ' Percentage deficit of the car to the merged selection: (car - field) / field * 100.
        ' Example: car 101.0 against field 100.0 gives 1.000. A positive value means slower. The
        ' field value is the divisor, so a field value of zero has no meaningful result.
        template43.AddNewXFunction("Theo", $"(BestTheoreticalLapTime(mainSession,mainCars) - BestTheoreticalLapTime(mainSession,mainCars_merge)) / BestTheoreticalLapTime(mainSession,mainCars_merge) * 100", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ' The first strings here (aaa, bbb, ccc, ddd) are passed before the labels, and the labels
        ' are plain strings, so placeholders stay as typed. Format "0.0" rounds to one decimal:
        ' 0.96 shows as 1.0.
        template43.AddNewYFunction("aaa", "Best", $"(Min(LapTime(mainSession,mainCars)) - Min(LapTime(mainSession,mainCars_merge))) / Min(LapTime(mainSession,mainCars_merge)) * 100", New ChannelTemplateOptions With {.FormatString = "0.0"})
        ' Both MinXAvg calls apply CleanUpper to their lap series, and both pass BestX2, so the
        ' car and the field are averaged the same way before the percentage is taken.
        template43.AddNewYFunction("bbb", "Best {DirectSubstitution(BestX2)}", $"(MinXAvg(CleanUpper(LapTime(mainSession,mainCars)),BestX2) - MinXAvg(CleanUpper(LapTime(mainSession,mainCars_merge)),BestX2)) / MinXAvg(CleanUpper(LapTime(mainSession,mainCars_merge)),BestX2) * 100", New ChannelTemplateOptions With {.FormatString = "0.0"})
        ' This is the sector version of the percentage. Each Min(SectorTime(...)) names
        ' SectorName1, and the field value is again the divisor.
        template43.AddNewYFunction("ccc", "{DirectSubstitution(SectorName1)}", $"(Min(SectorTime(mainSession,mainCars,SectorName1)) - Min(SectorTime(mainSession,mainCars_merge,SectorName1))) / Min(SectorTime(mainSession,mainCars_merge,SectorName1)) * 100", New ChannelTemplateOptions With {.FormatString = "0.0"})
        ' The operands are the other way round from the lap-time columns: field best minus car
        ' best. This keeps a positive percentage meaning the car is behind, because for speed a
        ' higher value is better. Example: field 300.0, car 297.0 gives (300.0 - 297.0) / 300.0 *
        ' 100 = 1.0.
        template43.AddNewYFunction("ddd", "{DirectSubstitution(SpeedTrap1)}", $"(Max(TrapSpeed(mainSession,mainCars_merge,SpeedTrap1)) - Max(TrapSpeed(mainSession,mainCars,SpeedTrap1))) / Max(TrapSpeed(mainSession,mainCars_merge,SpeedTrap1)) * 100", New ChannelTemplateOptions With {.FormatString = "0.0"})

        ListOfTemplates.Add(template43)

        Dim template43a = New ReportChannelTemplate("specificDriverPerformanceSummary", "{DriverReportName(specificCars_Driver)}")
        ' Compares the driver against the whole car, so each value is the driver's deficit to the
        ' car's best, in percent.
        template43a.AddNewXFunction("Theo", $"(BestTheoreticalLapTime(mainSession,specificCars,specificCars_Driver) - BestTheoreticalLapTime(mainSession,specificCars)) / BestTheoreticalLapTime(mainSession,specificCars) * 100", New ChannelTemplateOptions With {.FormatString = "0.000"})
        template43a.AddNewYFunction("Best", $"(Min(LapTime(mainSession,specificCars,specificCars_Driver)) - Min(LapTime(mainSession,specificCars))) / Min(LapTime(mainSession,specificCars)) * 100", New ChannelTemplateOptions With {.FormatString = "0.0"})
        template43a.AddNewYFunction("Best {DirectSubstitution(BestX2)}", $"(MinXAvg(LapTime(mainSession,specificCars,specificCars_Driver),BestX2) - MinXAvg(LapTime(mainSession,specificCars),BestX2)) / MinXAvg(LapTime(mainSession,specificCars),BestX2) * 100", New ChannelTemplateOptions With {.FormatString = "0.0"})
        template43a.AddNewYFunction("{DirectSubstitution(SectorName1)}", $"(Min(SectorTime(mainSession,specificCars,specificCars_Driver,SectorName1)) - Min(SectorTime(mainSession,specificCars,SectorName1))) / Min(SectorTime(mainSession,specificCars,SectorName1)) * 100", New ChannelTemplateOptions With {.FormatString = "0.0"})
        ' For trap speed the operands are reversed, car maximum minus driver maximum, so a
        ' positive value still means the driver is behind. Example: car 300.0 and driver 294.0
        ' give (300.0 - 294.0) / 300.0 * 100 = 2.0.
        template43a.AddNewYFunction("{DirectSubstitution(SpeedTrap1)}", $"(Max(TrapSpeed(mainSession,specificCars,SpeedTrap1)) - Max(TrapSpeed(mainSession,specificCars,specificCars_Driver,SpeedTrap1))) / Max(TrapSpeed(mainSession,specificCars,SpeedTrap1)) * 100", New ChannelTemplateOptions With {.FormatString = "0.0"})
        ListOfTemplates.Add(template43a)

        Dim template43b = New ReportChannelTemplate("stintSummary", "{CarReportName(mainCars)}")
        ' Every timing column of this template passes the same four selection arguments, ending in
        ' mainCars_Stints, so one row's values cover one driver's stint selection.
        template43b.AddNewXFunction("Car", $"CarProfileString({{CarReportName(mainCars)}})")
        template43b.AddNewYFunction("Driver", $"CarProfileString({{DriverReportName(mainCars_Driver)}})")
        template43b.AddNewYFunction("Team", $"CarProfileString({{Team(mainCars)}})")
        ' The lap count uses raw LapTime, while the Average below uses CleanUpper. The count can
        ' therefore include laps that the average leaves out.
        template43b.AddNewYFunction("numberOfLaps", "# Laps", $"Count(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_Stints))")
        template43b.AddNewYFunction("Average", $"Average(CleanUpper(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_Stints)))", New ChannelTemplateOptions With {.FormatString = "time"})
        template43b.AddNewYFunction("bestLap", "Best", $"Min(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_Stints))", New ChannelTemplateOptions With {.FormatString = "time"})
        ' Theo is computed over the same laps as Best above. This puts the theoretical best and
        ' the real best from that stint selection next to each other.
        template43b.AddNewYFunction("Theo", $"BestTheoreticalLapTime(mainSession,mainCars,mainCars_Driver,mainCars_Stints)", New ChannelTemplateOptions With {.FormatString = "time"})
        ListOfTemplates.Add(template43b)

        Dim template43b2 = New ReportChannelTemplate("stintSummary_Specific", "{CarReportName(specificCars)}")
        ' This template adds two X functions, Car and Driver, where the others add one.
        template43b2.AddNewXFunction("Car", $"CarProfileString({{CarReportName(specificCars)}})")
        ' The Driver X function uses specificCars_Driver, the same driver argument every Y formula
        ' below passes after specificCars.
        template43b2.AddNewXFunction("Driver", $"CarProfileString({{DriverReportName(specificCars_Driver)}})")
        ' Adds 1 to whatever StintNumber returns, so a value of 0 is shown as stint 1.
        template43b2.AddNewYFunction("stintNumber", "Stint #", $"StintNumber(mainSession,specificCars,specificCars_Driver,specificCars_Stint)+1")
        ' As in stintSummary, the count uses raw LapTime while the Average below applies
        ' CleanUpper. The count can therefore be larger than the number of laps averaged.
        template43b2.AddNewYFunction("numberOfLaps", "# Laps", $"Count(LapTime(mainSession,specificCars,specificCars_Driver,specificCars_Stint))")
        template43b2.AddNewYFunction("Average", $"Average(CleanUpper(LapTime(mainSession,specificCars,specificCars_Driver,specificCars_Stint)))", New ChannelTemplateOptions With {.FormatString = "time"})
        template43b2.AddNewYFunction("bestLap", "Best", $"Min(LapTime(mainSession,specificCars,specificCars_Driver,specificCars_Stint))", New ChannelTemplateOptions With {.FormatString = "time"})
        template43b2.AddNewYFunction("Theo", $"BestTheoreticalLapTime(mainSession,specificCars,specificCars_Driver,specificCars_Stint)", New ChannelTemplateOptions With {.FormatString = "time"})
        ' The sector best passes specificCars_Stint before SectorName1, so it is narrowed to the
        ' same stint as the lap columns.
        template43b2.AddNewYFunction("{DirectSubstitution(SectorName1)}", $"Min(SectorTime(mainSession,specificCars,specificCars_Driver,specificCars_Stint,SectorName1))", New ChannelTemplateOptions With {.FormatString = "time"})
        ListOfTemplates.Add(template43b2)

        Dim template43c = New ReportChannelTemplate("longStintSummary", "{CarReportName(mainCars)} - Stint {StintIndex(mainCars_LongStints)}")
        ' The title and all three formulas name mainCars_LongStints. The theoretical best here
        ' uses "0.000" rather than the "time" format of the scoreboards.
        template43c.AddNewXFunction("Theo", $"BestTheoreticalLapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints)", New ChannelTemplateOptions With {.FormatString = "0.000"})
        template43c.AddNewYFunction("Best", $"Min(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints))", New ChannelTemplateOptions With {.FormatString = "0.000"})
        template43c.AddNewYFunction("Best {DirectSubstitution(BestX2)} Avg", $"MinXAvg(LapTime(mainSession,mainCars,mainCars_Driver,mainCars_LongStints),BestX2)", New ChannelTemplateOptions With {.FormatString = "0.000"})
        ' This is the last Add of the method. A later call to BuildListOfTemplates clears the list
        ' and adds the same templates again in the same order.
        ListOfTemplates.Add(template43c)


    End Sub


End Class
