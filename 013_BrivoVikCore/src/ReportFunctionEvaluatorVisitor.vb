' ParseTree lexes and parses formula text, then a new visitor walks the tree. Function calls
' gather their arguments into a ParameterManager and are dispatched by name, while arithmetic and
' numbers become operand nodes. MinFromArray, the percentage averages and BestTheoreticalLapTime
' are expanded into new formula text and sent back through ParseTree. ParseTree builds another
' visitor that holds the same alias dictionary, database container, settings and evaluator
' dictionary. When that shared dictionary is given, equal function calls across a formula and its
' expansions resolve to one stored evaluator instance.
Imports Antlr4.Runtime.Tree
Imports Antlr4.Runtime
Imports System.Globalization
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.DAL
Imports BrivoVik.DAL.Entities
Imports BeldeVel.Core.NETStandard.Logging
Imports NLog


''' <summary>
''' This visitor turns a BrivoVik parse tree into evaluators. Arithmetic becomes
''' BasicMathEvaluator, numbers become ConstantValueEvaluator, and each named function becomes
''' its evaluator. Composite functions are rewritten into formula text and parsed again with the
''' same settings.
''' </summary>
Public Class ReportFunctionEvaluatorVisitor
    Inherits BrivoVikBaseVisitor(Of BaseFunctionEvaluator)

    Private Shared ReadOnly logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Maps alias names to arrays of string values. MinFromArray expands over every value of an
    ''' alias, and the percentage functions take the first value as the percentage.
    ''' </summary>
    Private myAliasDictionary As Dictionary(Of String, String())
    Private myDBContainer As ReportDatabaseClassContainer
    Private myCarProfileList As List(Of CarProfileItem)
    Private myStatsSettingsContainer As StatisticsSettingsContainer
    Private myCarProfileManager As BaseCarProfileManager
    Private mySoftwareMode As BrivoVikCoreGlobals.eSoftwareMode
    ''' <summary>
    ''' Cache of evaluators that are already built, where each key maps to itself so a lookup
    ''' returns the stored instance. Nothing turns caching off. The same object is handed to every
    ''' nested ParseTree call.
    ''' </summary>
    Private myListOfDefinedFunctions As Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer)


    ''' <summary>
    ''' Only stores references. The dictionaries and lists are shared with the caller and with every
    ''' visitor that ParseTree creates for rewritten formulas, so entries added here are seen by all
    ''' of them.
    ''' </summary>
    Public Sub New(anAliasDictionary As Dictionary(Of String, String()), aDBContainer As ReportDatabaseClassContainer,
                   aCarProfileList As List(Of CarProfileItem), aStatsSettingsContainer As StatisticsSettingsContainer,
                   aCarProfileManager As BaseCarProfileManager, aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode,
                   aListOfDefinedFunctions As Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer))
        myAliasDictionary = anAliasDictionary
        myDBContainer = aDBContainer
        myCarProfileList = aCarProfileList
        myStatsSettingsContainer = aStatsSettingsContainer
        myCarProfileManager = aCarProfileManager
        mySoftwareMode = aSoftwareMode
        myListOfDefinedFunctions = aListOfDefinedFunctions
    End Sub

    ''' <summary>
    ''' Builds the evaluator for one call. The arguments become parameters in their order, then the
    ''' evaluator comes from the cache if an equal call was built before, or from
    ''' GetEvaluatorBaseOnFunctionCall.
    ''' </summary>
    Public Overrides Function VisitFunctionCall(context As BrivoVikParser.FunctionCallContext) As BaseFunctionEvaluator
        Dim tmpFunctionName As String
        Dim tmpNumParams As Integer
        Dim tmpParamManager As ParameterManager
        Dim retEvaluator As BaseFunctionEvaluator

        ' The parameter list's children alternate parameter and comma, so n parameters give 2n-1
        ' children. For three parameters that is 5 children, and (5+1)/2 = 3.
        tmpNumParams = (context.paramList.ChildCount + 1) / 2
        tmpFunctionName = context.functionName.Text

        tmpParamManager = New ParameterManager()

        ' CarProfileString takes each argument's whole text as an alias parameter without visiting
        ' it. Nested expressions inside it are therefore not turned into evaluators, and this path
        ' never touches the cache.
        If tmpFunctionName = "CarProfileString" Then

            For lCurParamCount = 0 To tmpNumParams - 1 Step +1
                Dim tmpParamContext As BrivoVikParser.FunctionParamRuleContext = context.paramList.functionParamRule(lCurParamCount)
                tmpParamManager.AddParameter(New AliasParameter(tmpParamContext.GetText, lCurParamCount))
            Next

            retEvaluator = New StringWithVarsEvaluator(tmpFunctionName, tmpParamManager, myAliasDictionary, myDBContainer, myCarProfileManager)
        Else
            For lCurParamCount = 0 To tmpNumParams - 1 Step +1
                Dim tmpParamContext As BrivoVikParser.FunctionParamRuleContext = context.paramList.functionParamRule(lCurParamCount)

                ' Each argument is one of three kinds. An argument matching none of them is
                ' skipped, so later parameters keep their position index but the manager holds
                ' fewer entries.
                If tmpParamContext.anExperssion IsNot Nothing Then
                    ' Nested expressions are visited first, so inner calls are built and cached
                    ' before the outer one. The raw text is kept for rewrites that rebuild formula
                    ' strings from parameters.
                    tmpParamManager.AddParameter(New ExpressionParameter(Me.Visit(tmpParamContext.anExperssion), lCurParamCount, tmpParamContext.anExperssion.GetText))
                ElseIf tmpParamContext.anID IsNot Nothing Then
                    Dim tmpAliasText As String = tmpParamContext.anID.Text
                    tmpParamManager.AddParameter(New AliasParameter(tmpAliasText, lCurParamCount))
                ElseIf tmpParamContext.aParamValue IsNot Nothing Then
                    ' Quoted literals lose their surrounding single quotes, so 'S1' is stored as
                    ' S1.
                    Dim tmpValueParamValue As String = tmpParamContext.aParamValue.Text.Trim(CChar("'"))
                    tmpParamManager.AddParameter(New ValueParameter(tmpValueParamValue, lCurParamCount))
                End If
            Next

            If myListOfDefinedFunctions IsNot Nothing Then

                ' The first lookup uses a throwaway container made from only the name, parameters
                ' and aliases. A repeated call therefore returns the stored evaluator without
                ' constructing a new one.
                Dim tmpListSearch As BaseFunctionEvaluator = ListContainsFunction(New BaseFunctionEvaluatorContainer(tmpFunctionName, tmpParamManager, myAliasDictionary))

                If tmpListSearch IsNot Nothing Then
                    retEvaluator = tmpListSearch
                    Return retEvaluator
                End If

                Dim tmpEvaluator As BaseFunctionEvaluator

                tmpEvaluator = GetEvaluatorBaseOnFunctionCall(tmpFunctionName, tmpParamManager)
                ' Arithmetic and constant results are not stored; rewrites such as
                ' BestTheoreticalLapTime can return these. Other results are looked up again with
                ' the evaluator itself as key, because building it may yield an evaluator equal to
                ' one already stored.
                If tmpEvaluator IsNot Nothing AndAlso TypeOf tmpEvaluator IsNot BasicMathEvaluator AndAlso TypeOf tmpEvaluator IsNot ConstantValueEvaluator Then
                    Dim tmpAsSearch As BaseFunctionEvaluator = ListContainsFunction(CType(tmpEvaluator, BaseFunctionEvaluatorContainer))

                    If tmpAsSearch IsNot Nothing Then
                        retEvaluator = tmpAsSearch
                        Return retEvaluator
                    Else
                        ' Key and value are the same object. The lookup just before this keeps Add
                        ' from meeting a duplicate key.
                        myListOfDefinedFunctions.Add(CType(tmpEvaluator, BaseFunctionEvaluatorContainer), CType(tmpEvaluator, BaseFunctionEvaluatorContainer))
                    End If
                End If
                retEvaluator = tmpEvaluator
            Else
                ' Without a cache, every call builds a new evaluator, even for identical text.
                retEvaluator = GetEvaluatorBaseOnFunctionCall(tmpFunctionName, tmpParamManager)
            End If
        End If

        VisitFunctionCall = retEvaluator
    End Function

    ''' <summary>
    ''' Both operands are built before the operator is checked, the left one first. Token type T__6
    ''' gives Add, and any other operator token gives Subtract.
    ''' </summary>
    Public Overrides Function VisitAddSub(context As BrivoVikParser.AddSubContext) As BaseFunctionEvaluator
        Dim Left = Visit(context.expr(0))
        Dim Right = Visit(context.expr(1))

        If context.op.Type = BrivoVikParser.T__6 Then
            VisitAddSub = New BasicMathEvaluator(Left, Right, BasicMathEvaluator.eMathOperator.Add)
        Else
            VisitAddSub = New BasicMathEvaluator(Left, Right, BasicMathEvaluator.eMathOperator.Subtract)
        End If
    End Function

    ''' <summary>
    ''' Numbers are read with the invariant culture, so 0.2 means two tenths whatever the machine
    ''' locale. Text that fails to parse yields Nothing rather than an exception.
    ''' </summary>
    Public Overrides Function VisitNum(context As BrivoVikParser.NumContext) As BaseFunctionEvaluator
        Dim retValue As Double

        If Not Double.TryParse(context.number().GetText(), NumberStyles.Number, CultureInfo.InvariantCulture, retValue) Then
            VisitNum = Nothing
        Else
            VisitNum = New ConstantValueEvaluator(retValue)
        End If
    End Function

    ''' <summary>
    ''' Parentheses add no node. The grouping is already held by the tree shape, so the inner
    ''' expression's evaluator is returned as it is.
    ''' </summary>
    Public Overrides Function VisitParenthesis(context As BrivoVikParser.ParenthesisContext) As BaseFunctionEvaluator
        VisitParenthesis = Me.Visit(context.expr())
    End Function

    ''' <summary>
    ''' Both operands are built first, left then right. Token type T__5 gives Divide, and every
    ''' other operator token gives Multiply.
    ''' </summary>
    Public Overrides Function VisitMulDiv(context As BrivoVikParser.MulDivContext) As BaseFunctionEvaluator
        Dim Left = Visit(context.expr(0))
        Dim Right = Visit(context.expr(1))

        If context.op.Type = BrivoVikParser.T__5 Then
            VisitMulDiv = New BasicMathEvaluator(Left, Right, BasicMathEvaluator.eMathOperator.Divide)
        Else
            VisitMulDiv = New BasicMathEvaluator(Left, Right, BasicMathEvaluator.eMathOperator.Multiply)
        End If
    End Function

    ''' <summary>
    ''' Maps a function name to its evaluator by the name's text, and names not listed fall through
    ''' to ReportFunctionEvaluator. Some cases return Nothing when their parameters don't fit. The
    ''' rewrite cases return whatever ParseTree builds for the generated text.
    ''' </summary>
    Private Function GetEvaluatorBaseOnFunctionCall(aFunctionName As String, aParamManager As ParameterManager) As BaseFunctionEvaluator
        Select Case aFunctionName
            Case "RaisingAverage"
                GetEvaluatorBaseOnFunctionCall = New RaisingAverageMC(aFunctionName, aParamManager, myAliasDictionary, myDBContainer)
            Case "MovingAverage"
                GetEvaluatorBaseOnFunctionCall = New MovingAverageGraphSeriesMC(aFunctionName, aParamManager, myAliasDictionary, myDBContainer, myStatsSettingsContainer)
            Case "CumulativeAverage"
                GetEvaluatorBaseOnFunctionCall = New CumulativeAverageGraphSeriesMC(aFunctionName, aParamManager, myAliasDictionary, myDBContainer, myStatsSettingsContainer)
            Case "Index"
                GetEvaluatorBaseOnFunctionCall = New IndexFunction(aParamManager, myAliasDictionary, myDBContainer)
            ' These names share one evaluator class, which receives the name and works out its
            ' behaviour from it.
            Case "Average", "Count", "CleanUpper", "CleanLower", "Min", "Last", "Max", "StandardDev", "Sum", "Clean", "Histogram"
                GetEvaluatorBaseOnFunctionCall = New StatisticalFunctionEvaluator(aFunctionName, aParamManager, myAliasDictionary, myDBContainer)
            Case "MinByValue", "MonotonicByValue", "CleanUpperByValue", "SumByValue", "HistogramByValue"
                GetEvaluatorBaseOnFunctionCall = New StatisticalObjectFunctionEvaluator(aFunctionName, aParamManager, myAliasDictionary, myDBContainer)
            Case "MinFromArray", "MaxFromArray"
                ' Needs exactly two parameters: the formula template and the alias whose values it
                ' runs over.
                If aParamManager.NumberOfParameters <> 2 Then Return Nothing

                Dim tmpRawFunctionString As String = aParamManager.GetParameterByIndex(1).RawString
                Dim tmpFunctionStringArray As String()

                ' The second parameter's raw text must be an alias name. If the alias dictionary
                ' has no entry for it, the call gives Nothing.
                If Not myAliasDictionary.TryGetValue(tmpRawFunctionString, tmpFunctionStringArray) Then Return Nothing

                Dim tmpRawParamString = aParamManager.GetParameterByIndex(0).RawString
                Dim tmpFunctionCallString As New List(Of String)

                ' Every occurrence of the alias name in the template text is replaced by one
                ' quoted value. For example, with alias Sectors holding S1 and S2, the template
                ' Sum(Speed,Sectors) becomes Sum(Speed,'S1') and Sum(Speed,'S2').
                For lCurArrayPosition = 0 To tmpFunctionStringArray.Count - 1 Step +1
                    tmpFunctionCallString.Add(tmpRawParamString.Replace(tmpRawFunctionString, "'" & tmpFunctionStringArray(lCurArrayPosition) & "'"))
                Next

                Dim tmpFunctionsArray As New List(Of BaseFunctionEvaluator)

                ' Each expanded text is parsed on its own with the same settings and cache. Texts
                ' that give Nothing are dropped, so the array can be shorter than the alias's
                ' value list.
                For lCurFunctionCall = 0 To tmpFunctionCallString.Count - 1 Step +1
                    Dim tmpFCEval As BaseFunctionEvaluator = ParseTree(tmpFunctionCallString(lCurFunctionCall), myAliasDictionary, myDBContainer, myCarProfileList, myStatsSettingsContainer, myCarProfileManager,
                                                                            mySoftwareMode, myListOfDefinedFunctions)
                    If tmpFCEval IsNot Nothing Then
                        tmpFunctionsArray.Add(tmpFCEval)
                    End If
                Next

                GetEvaluatorBaseOnFunctionCall = New StatisticalFunctionEvaluatorArray(aFunctionName, aParamManager, myAliasDictionary, myDBContainer, tmpFunctionsArray.ToArray)
            Case "GetValue", "RemoveEmptyPoints"
                GetEvaluatorBaseOnFunctionCall = New ObjectFunctionEvaluator(aFunctionName, aParamManager, myAliasDictionary, myDBContainer)
            Case "CarProfileString"
                GetEvaluatorBaseOnFunctionCall = New StringWithVarsEvaluator(aFunctionName, aParamManager, myAliasDictionary, myDBContainer, myCarProfileManager)
            Case "MinXAvg"
                GetEvaluatorBaseOnFunctionCall = New XBestAverageMC(aFunctionName, aParamManager, myAliasDictionary, myDBContainer, System.ComponentModel.ListSortDirection.Ascending)
            Case "MaxXAvg"
                GetEvaluatorBaseOnFunctionCall = New XBestAverageMC(aFunctionName, aParamManager, myAliasDictionary, myDBContainer, System.ComponentModel.ListSortDirection.Descending)
            Case "MinXPercentAvg"
                If aParamManager.NumberOfParameters = 2 Then
                    Dim tmpPercentNumberString As String = ""
                    Dim tmpPercentStringArray As [String]()

                    ' The percentage comes from the first value of an alias or from a literal. Any
                    ' other parameter kind, or an alias with no entry or no values, gives Nothing.
                    If TypeOf aParamManager.GetParameterByIndex(1) Is AliasParameter Then
                        If myAliasDictionary.TryGetValue(CType(aParamManager.GetParameterByIndex(1), AliasParameter).AliasValue, tmpPercentStringArray) = False Then
                            Return Nothing
                        Else
                            If tmpPercentStringArray.Count = 0 Then
                                Return Nothing
                            Else
                                tmpPercentNumberString = tmpPercentStringArray(0)
                            End If
                        End If

                    ElseIf TypeOf aParamManager.GetParameterByIndex(1) Is ValueParameter Then
                        tmpPercentNumberString = aParamManager.GetParameterByIndex(1).RawString
                    Else
                        Return Nothing
                    End If

                    ' This rewrites the call as MinXAvg over a count scaled by the percentage,
                    ' so MinXPercentAvg(LapTime, 20) becomes MinXAvg(LapTime,
                    ' Count(LapTime)*0.2). The fraction is written with InvariantCulture so
                    ' that VisitNum reads the decimal point back. Double.Parse throws if the
                    ' percentage text is not numeric.
                    Return ParseTree("MinXAvg(" & aParamManager.GetParameterByIndex(0).RawString & ", Count(" & aParamManager.GetParameterByIndex(0).RawString & ")*" & (Double.Parse(tmpPercentNumberString, CultureInfo.InvariantCulture) / 100).ToString(CultureInfo.InvariantCulture) & ")", myAliasDictionary, myDBContainer, myCarProfileList, myStatsSettingsContainer, myCarProfileManager,
                                                                            mySoftwareMode, myListOfDefinedFunctions)
                ElseIf aParamManager.NumberOfParameters = 3 Then
                    Dim tmpPercentNumberString As String = ""
                    Dim tmpPercentStringArray As [String]()

                    If TypeOf aParamManager.GetParameterByIndex(1) Is AliasParameter Then
                        If myAliasDictionary.TryGetValue(CType(aParamManager.GetParameterByIndex(1), AliasParameter).AliasValue, tmpPercentStringArray) = False Then
                            Return Nothing
                        Else
                            If tmpPercentStringArray.Count = 0 Then
                                Return Nothing
                            Else
                                tmpPercentNumberString = tmpPercentStringArray(0)
                            End If
                        End If

                    ElseIf TypeOf aParamManager.GetParameterByIndex(1) Is ValueParameter Then
                        tmpPercentNumberString = aParamManager.GetParameterByIndex(1).RawString
                    Else
                        Return Nothing
                    End If

                    ' With three parameters, the count is taken over the third parameter instead
                    ' of the first. For example, MinXPercentAvg(LapTime, 20, Valid) becomes
                    ' MinXAvg(LapTime, Count(Valid)*0.2).
                    Return ParseTree("MinXAvg(" & aParamManager.GetParameterByIndex(0).RawString & ", Count(" & aParamManager.GetParameterByIndex(2).RawString & ")*" & (Double.Parse(tmpPercentNumberString, CultureInfo.InvariantCulture) / 100).ToString(CultureInfo.InvariantCulture) & ")", myAliasDictionary, myDBContainer, myCarProfileList, myStatsSettingsContainer, myCarProfileManager,
                                                                            mySoftwareMode, myListOfDefinedFunctions)
                Else
                    Return Nothing
                End If
            Case "MaxXPercentAvg"
                ' Mirrors MinXPercentAvg but rewrites to MaxXAvg, which is built with the
                ' Descending sort direction. With a percentage of 10, the text becomes
                ' MaxXAvg(LapTime, Count(LapTime)*0.1).
                If aParamManager.NumberOfParameters = 2 Then
                    Dim tmpPercentNumberString As String = ""
                    Dim tmpPercentStringArray As [String]()

                    If TypeOf aParamManager.GetParameterByIndex(1) Is AliasParameter Then

                        If myAliasDictionary.TryGetValue(CType(aParamManager.GetParameterByIndex(1), AliasParameter).AliasValue, tmpPercentStringArray) = False Then
                            Return Nothing
                        Else
                            If tmpPercentStringArray.Count = 0 Then
                                Return Nothing
                            Else
                                tmpPercentNumberString = tmpPercentStringArray(0)
                            End If
                        End If
                    ElseIf TypeOf aParamManager.GetParameterByIndex(1) Is ValueParameter Then
                        tmpPercentNumberString = aParamManager.GetParameterByIndex(1).RawString
                    Else
                        Return Nothing
                    End If

                    Return ParseTree("MaxXAvg(" & aParamManager.GetParameterByIndex(0).RawString & ", Count(" & aParamManager.GetParameterByIndex(0).RawString & ")*" & (Double.Parse(tmpPercentNumberString, CultureInfo.InvariantCulture) / 100).ToString(CultureInfo.InvariantCulture) & ")", myAliasDictionary, myDBContainer, myCarProfileList, myStatsSettingsContainer, myCarProfileManager,
                                                                            mySoftwareMode, myListOfDefinedFunctions)
                ElseIf aParamManager.NumberOfParameters = 3 Then
                    Dim tmpPercentNumberString As String = ""
                    Dim tmpPercentStringArray As [String]()

                    If TypeOf aParamManager.GetParameterByIndex(1) Is AliasParameter Then

                        If myAliasDictionary.TryGetValue(CType(aParamManager.GetParameterByIndex(1), AliasParameter).AliasValue, tmpPercentStringArray) = False Then
                            Return Nothing
                        Else
                            If tmpPercentStringArray.Count = 0 Then
                                Return Nothing
                            Else
                                tmpPercentNumberString = tmpPercentStringArray(0)
                            End If
                        End If
                    ElseIf TypeOf aParamManager.GetParameterByIndex(1) Is ValueParameter Then
                        tmpPercentNumberString = aParamManager.GetParameterByIndex(1).RawString
                    Else
                        Return Nothing
                    End If
                    ' As in the two-parameter branch, but Count runs over the third parameter.
                    Return ParseTree("MaxXAvg(" & aParamManager.GetParameterByIndex(0).RawString & ", Count(" & aParamManager.GetParameterByIndex(2).RawString & ")*" & (Double.Parse(tmpPercentNumberString, CultureInfo.InvariantCulture) / 100).ToString(CultureInfo.InvariantCulture) & ")", myAliasDictionary, myDBContainer, myCarProfileList, myStatsSettingsContainer, myCarProfileManager,
                                                                            mySoftwareMode, myListOfDefinedFunctions)
                Else
                    Return Nothing
                End If

            Case "BestTheoreticalLapTime"
                ' The session comes from the first value of parameter 0. If that parameter
                ' resolves to Nothing the call gives Nothing, and an empty value list leaves the
                ' session ID empty.
                Dim tmpSessionParamValues As String() = BaseFunctionEvaluator.GetParameterValue(0, aParamManager, myAliasDictionary)
                BaseFunctionEvaluator.GetParameterValue(1, aParamManager, myAliasDictionary)
                BaseFunctionEvaluator.GetParameterValue(2, aParamManager, myAliasDictionary)
                BaseFunctionEvaluator.GetParameterValue(3, aParamManager, myAliasDictionary)

                If tmpSessionParamValues Is Nothing Then Return Nothing

                Dim tmpSessionID As String = ""
                If tmpSessionParamValues.Count > 0 Then
                    tmpSessionID = tmpSessionParamValues(0)
                End If

                ' A database context for the current software mode is opened only for the track
                ' and sector lookup, and it is disposed at the end of the Using block.
                Using tmpDBContext As IBrivoVikContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
                    ' FirstOrDefault yields Nothing when no session has that ID.
                    Dim tmpTrackID As String = tmpDBContext.SessionTables.Where(Function(sessions) sessions.ID = tmpSessionID).Select(Function(sessions) sessions.TrackID).FirstOrDefault()
                    Dim tmpFunctionString As String
                    ' Only rows with sector type Sector for that track are used, and each row
                    ' produces one generated term.
                    Dim tmpSectorNames As String() = tmpDBContext.TrackSectorTables.Where(Function(tracks) tracks.TrackID = tmpTrackID And tracks.SectorType = TrackDefinition.SectorType.Sector).Select(Function(tracks) tracks.SectorName).ToArray()

                    tmpFunctionString = ""
                    ' Builds one Min(SectorTime(...)) term per sector. Each term passes parameter
                    ' 0, then parameters 1 to 3 only when their raw text is not empty, then the
                    ' quoted sector name. With sectors S1 and S2 and only a session argument, this
                    ' gives Min(SectorTime(Session,'S1'))+Min(SectorTime(Session,'S2'))+ before
                    ' trimming.
                    For Each tmpSectorName As String In tmpSectorNames
                        tmpFunctionString = tmpFunctionString & "Min(SectorTime(" & aParamManager.GetRawParameterByIndex(0) & ","
                        For lCurParamIndex = 1 To 3
                            Dim tmpRawParam As String = aParamManager.GetRawParameterByIndex(lCurParamIndex)
                            If tmpRawParam <> "" Then
                                tmpFunctionString = tmpFunctionString & tmpRawParam & ","
                            End If
                        Next
                        tmpFunctionString = tmpFunctionString & "'" & tmpSectorName & "'))+"
                    Next
                    ' Trim removes the plus sign left after the last term.
                    tmpFunctionString = tmpFunctionString.Trim(CChar("+"))

                    ' The result is the sum tree that ParseTree builds, so VisitFunctionCall does
                    ' not cache it as a whole, while each inner Min call is cached.
                    GetEvaluatorBaseOnFunctionCall = ParseTree(tmpFunctionString, myAliasDictionary, myDBContainer, myCarProfileList, myStatsSettingsContainer, myCarProfileManager,
                                                               mySoftwareMode, myListOfDefinedFunctions)
                End Using

            Case Else
                Dim tmpReportFunctionEval As ReportFunctionEvaluator

                ' Any other name is handled by the general report evaluator, which is also given
                ' the car profile manager and the software mode.
                tmpReportFunctionEval = New ReportFunctionEvaluator(aFunctionName, aParamManager, myAliasDictionary, myDBContainer, myCarProfileManager, mySoftwareMode)

                Return tmpReportFunctionEval
        End Select
    End Function

    ''' <summary>
    ''' Turns formula text into an evaluator, and is also how rewrites re-enter parsing. A new
    ''' visitor is built for each call but holds the same references that were passed in, so nested
    ''' parses share aliases, the database container, settings and cache.
    ''' </summary>
    Public Shared Function ParseTree(aFunctionString As String, anAliasDictionary As Dictionary(Of String, String()), aDBContainer As ReportDatabaseClassContainer, aCarProfileList As List(Of CarProfileItem),
                                aStatsSettingsContainer As StatisticsSettingsContainer, aCarProfileManager As BaseCarProfileManager,
                                aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode,
                            aListOfDefinedFunctions As Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer)) As BaseFunctionEvaluator
        ' Lexer, token stream and parser are created fresh for every string, so no parser state
        ' from an earlier parse carries over.
        Dim lexer As BrivoVikLexer = New BrivoVikLexer(New Antlr4.Runtime.AntlrInputStream(aFunctionString))
        Dim tokens As New CommonTokenStream(lexer)
        Dim parser As New BrivoVikParser(tokens)
        ' The grammar's init rule stops at a syntax error with an exception, so a malformed
        ' formula yields no tree.
        Dim tree As IParseTree = parser.init()
        Dim calc As New ReportFunctionEvaluatorVisitor(anAliasDictionary, aDBContainer, aCarProfileList, aStatsSettingsContainer, aCarProfileManager, aSoftwareMode, aListOfDefinedFunctions)
        ParseTree = calc.Visit(tree)
    End Function

    ''' <summary>
    ''' Returns the stored evaluator for an equal container, or Nothing if none is stored. Equality
    ''' comes from the container type's own comparison. Both callers run only after checking that
    ''' the cache is not Nothing.
    ''' </summary>
    Private Function ListContainsFunction(aContainer As BaseFunctionEvaluatorContainer) As BaseFunctionEvaluator

        If myListOfDefinedFunctions.ContainsKey(aContainer) = False Then
            Return Nothing
        End If

        Return myListOfDefinedFunctions(aContainer)
    End Function
End Class
