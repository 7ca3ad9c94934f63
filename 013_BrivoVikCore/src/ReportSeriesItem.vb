' Represents one report series built from a channel template that has one X expression and a list
' of Y expressions, each compiled into a MasterExpressionEvaluator. Every evaluator is given the
' same alias dictionary, database container, car profiles and defined function evaluators.
' InitializeEvaluators must run before any data, readiness or numeric-type query, because the X
' evaluator does not exist until then. SeriesInitializationCompleted fires once all evaluators
' report ready, and the flattening methods then pair X elements with the Y elements at the same
' index into DataElement rows. Display names and the series name are parsed with the text lexer
' and parser, and a visitor resolves them against the same aliases.
Imports Antlr4.Runtime
Imports Antlr4.Runtime.Tree
Imports BeldeVel.ReportGeneration

Public Class ReportSeriesItem
    Public Property ChannelTemplateID As Guid
    Public Property SeriesName As String
    Private myChannelTemplate As ReportChannelTemplate

    ''' <summary>
    ''' Maps an alias to its string values; it is handed both to every evaluator and to the
    ''' escaped-text visitors.
    ''' </summary>
    Public Property IDDictionary As New Dictionary(Of String, String())

    ''' <summary>
    ''' Raised from HandleEvaluatorReady whenever a call made outside initialization finds every
    ''' evaluator ready.
    ''' </summary>
    Public Event SeriesInitializationCompleted()
    Private myEvaluatorX As MasterExpressionEvaluator
    Private myEvaluatorsY As New List(Of MasterExpressionEvaluator)
    ''' <summary>
    ''' While this is set, ready callbacks are ignored, so an evaluator that becomes ready during
    ''' its own initialization cannot trigger completion before the remaining Y evaluators are added
    ''' to the list that AllEvaluatorsReady checks.
    ''' </summary>
    Private myInitializingEvaluators As Boolean
    Private myDBContainer As ReportDatabaseClassContainer

    Private myCarProfileList As List(Of CarProfileItem)
    Private myCarProfileManager As BaseCarProfileManager
    Private myListOfDefinedFunctionEvaluators As Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer)

    Public ReadOnly Property ChannelTemplate() As ReportChannelTemplate
        Get
            Return myChannelTemplate
        End Get
    End Property

    ''' <summary>
    ''' Only stores its inputs; no evaluator is created until InitializeEvaluators runs.
    ''' </summary>
    Public Sub New(aTemplate As ReportChannelTemplate,
                   aDBContainer As ReportDatabaseClassContainer,
                   aSeriesName As String,
                   aCarProfileList As List(Of CarProfileItem),
                   aCarProfileManager As BaseCarProfileManager,
                   aListOfDefinedFunctionEvaluators As Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer))
        SeriesName = aSeriesName
        ChannelTemplateID = aTemplate.ChannelTemplateID
        myChannelTemplate = aTemplate
        myDBContainer = aDBContainer

        myCarProfileManager = aCarProfileManager
        myCarProfileList = aCarProfileList

        myListOfDefinedFunctionEvaluators = aListOfDefinedFunctionEvaluators
    End Sub

    ''' <summary>
    ''' Creates the X evaluator first and then one evaluator per Y function string, in template
    ''' order, so index n of the Y evaluators matches index n of ChannelFunctionStringY.
    ''' </summary>
    Public Sub InitializeEvaluators()
        myInitializingEvaluators = True

        myEvaluatorX = New MasterExpressionEvaluator(myChannelTemplate.ChannelFunctionStringX, IDDictionary, myDBContainer, myCarProfileList, myCarProfileManager, myListOfDefinedFunctionEvaluators)
        ' Subscribing before InitializeEvaluator means a ready signal raised during it is not
        ' lost; it is ignored while the flag is set, and the closing check covers it.
        AddHandler myEvaluatorX.MasterExpressionEvaluatorReady,
            New MasterExpressionEvaluator.MasterExpressionEvaluatorReadyEventHandler(AddressOf HandleEvaluatorReady)

        myEvaluatorX.InitializeEvaluator()

        For Each channel In myChannelTemplate.ChannelFunctionStringY
            Dim yEvaluator = New MasterExpressionEvaluator(channel, IDDictionary, myDBContainer, myCarProfileList, myCarProfileManager, myListOfDefinedFunctionEvaluators)
            myEvaluatorsY.Add(yEvaluator)

            AddHandler yEvaluator.MasterExpressionEvaluatorReady,
                New MasterExpressionEvaluator.MasterExpressionEvaluatorReadyEventHandler(AddressOf HandleEvaluatorReady)

            yEvaluator.InitializeEvaluator()
        Next

        ' Clearing the flag and checking once here raises the event if every evaluator became
        ' ready during initialization; otherwise a later ready callback raises it.
        myInitializingEvaluators = False
        HandleEvaluatorReady()
    End Sub

    ''' <summary>
    ''' Combines X readiness with each Y evaluator's readiness and returns False at the first
    ''' failure; with no Y evaluators the result is the X evaluator's readiness alone.
    ''' </summary>
    Public Function AllEvaluatorsReady() As Boolean
        Dim result As Boolean = myEvaluatorX.EvaluatorReady()

        For Each eval In myEvaluatorsY
            result = result And eval.EvaluatorReady
            If Not result Then
                Return False
            End If
        Next
        Return result
    End Function

    Private Sub HandleEvaluatorReady()

        If myInitializingEvaluators Then
            Return
        End If

        If AllEvaluatorsReady() Then
            RaiseEvent SeriesInitializationCompleted()
        End If
    End Sub

    ''' <summary>
    ''' Returns either an empty list or exactly one row built from element 0 of each evaluator, with
    ''' an EmptyReportReturnDataType for any evaluator that has no elements. For example, X with 0
    ''' elements and Y counts {3, 0} give a maximum of 3, so one row: an empty X with [first Y0
    ''' element, empty].
    ''' </summary>
    Public Function GetFlattenedScalarData() As List(Of DataElement)
        Dim numberOfScalarElements As Integer = 0
        Dim numberOfEvaluatorElementsList As New List(Of Integer)
        numberOfEvaluatorElementsList.Add(myEvaluatorX.NumberOfElements())

        For Each evaluator In myEvaluatorsY
            numberOfEvaluatorElementsList.Add(evaluator.NumberOfElements())
        Next


        ' Max cannot fail on an empty list here, because the X count is always added.
        If numberOfEvaluatorElementsList.Max() > 0 Then
            numberOfScalarElements = 1
        Else
            numberOfScalarElements = 0
        End If

        If numberOfScalarElements = 0 Then
            Return New List(Of DataElement)
        End If

        Dim scalarDataPoints = New List(Of DataElement)
        Dim valueList = New List(Of IReportReturnDataPoint)

        For Each eval As MasterExpressionEvaluator In myEvaluatorsY
            If eval.NumberOfElements() = 0 Then
                valueList.Add(New EmptyReportReturnDataType())
            Else
                valueList.Add(eval.GetElementByIndex(0))
            End If
        Next

        Dim xElement As IReportReturnDataPoint
        If myEvaluatorX.NumberOfElements() = 0 Then
            xElement = New EmptyReportReturnDataType()
        Else
            xElement = myEvaluatorX.GetElementByIndex(0)
        End If
        scalarDataPoints.Add(New DataElement(xElement, valueList))

        Return scalarDataPoints

    End Function

    ''' <summary>
    ''' Builds one DataElement per index up to the row count, plus all-empty Y rows at the positions
    ''' the Y evaluators report as padded.
    ''' </summary>
    Public Function GetFlattenedData() As List(Of DataElement)
        Dim numberOfElements As Integer = 0
        Dim numberOfEvaluatorElementsList As New List(Of Integer)

        ' Only vector results, or unknown-typed results with no elements, limit the row count;
        ' other evaluators are still read at every index below.
        If myEvaluatorX.FunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.Vector OrElse
            (myEvaluatorX.FunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.Unknown AndAlso myEvaluatorX.NumberOfElements() = 0) Then
            numberOfEvaluatorElementsList.Add(myEvaluatorX.NumberOfElements())
        End If

        For Each evaluator In myEvaluatorsY
            If evaluator.FunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.Vector OrElse
               (evaluator.FunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.Unknown AndAlso evaluator.NumberOfElements() = 0) Then
                numberOfEvaluatorElementsList.Add(evaluator.NumberOfElements())
            End If
        Next

        ' When no evaluator limits the count, a single row is produced.
        If Not numberOfEvaluatorElementsList.Count > 0 Then
            numberOfElements = 1
        Else
            ' The shortest limiting evaluator decides. X with 5 and Y vectors with 4 and 6 give 4
            ' rows; an unknown-typed evaluator with 0 elements gives 0 rows and an empty result.
            numberOfElements = numberOfEvaluatorElementsList.Min()
        End If


        ' A count of Integer.MaxValue is reduced to a single row.
        If numberOfElements = Integer.MaxValue Then
            numberOfElements = 1
        End If

        Dim allNeededDataPoints = New List(Of DataElement)

        'Here we must find all the points to be added to the y list, since there are more of those
        'than there are for the x list
        Dim countListForEmptyPointsAddedToYList As New List(Of Integer)

        For i As Integer = 0 To myEvaluatorsY.Count - 1
            ' GetEmptyPointAddedList may return Nothing, and such evaluators contribute no
            ' positions.
            Dim addedList = myEvaluatorsY(i).GetEmptyPointAddedList()
            If addedList IsNot Nothing Then
                countListForEmptyPointsAddedToYList.AddRange(addedList)
            End If
        Next

        ' Duplicates are dropped, so each position yields at most one inserted empty row, and
        ' sorting allows the cumulative shift that follows.
        countListForEmptyPointsAddedToYList = countListForEmptyPointsAddedToYList.Distinct().OrderBy(Function(x) x).ToList()


        ' Each inserted row pushes the later ones one place down, so entry i is moved by i. For
        ' example, {2, 5} becomes {2, 6}, and the empty rows land just before the rows for X index
        ' 2 and X index 5.
        For i As Integer = 1 To countListForEmptyPointsAddedToYList.Count - 1
            countListForEmptyPointsAddedToYList(i) += i
        Next

        'Build the Element List
        For i As Integer = 0 To numberOfElements - 1
            ' Matches on the current output length rather than on i, which is why the shifted
            ' positions are used.
            If countListForEmptyPointsAddedToYList IsNot Nothing AndAlso countListForEmptyPointsAddedToYList.Contains(allNeededDataPoints.Count) Then
                Dim emptyYList = New List(Of IReportReturnDataPoint)
                For j As Integer = 0 To myEvaluatorsY.Count - 1
                    emptyYList.Add(New EmptyReportReturnDataType())
                Next

                ' The empty row repeats the X element at i, so the gap shares the X value of the
                ' row that follows it.
                allNeededDataPoints.Add(New DataElement(myEvaluatorX.GetElementByIndex(i), emptyYList))
            End If


            Dim newYList = New List(Of IReportReturnDataPoint)
            For Each eval In myEvaluatorsY
                newYList.Add(eval.GetElementByIndex(i))
            Next

            Dim element As New DataElement(myEvaluatorX.GetElementByIndex(i), newYList)
            allNeededDataPoints.Add(element)
        Next

        Return allNeededDataPoints

    End Function

    ''' <summary>
    ''' Checks only for the key; an alias stored with a Nothing value still counts as present.
    ''' </summary>
    Public Function ContainsAlias(anAlias As String) As Boolean

        Return IDDictionary.ContainsKey(anAlias)

    End Function

    ''' <summary>
    ''' Returns the stored array, or Nothing when the alias is absent; the initial array is replaced
    ''' by TryGetValue.
    ''' </summary>
    Public Function GetValueFromAlias(anAlias As String) As String()
        Dim returnValue = New String() {""}
        If IDDictionary.TryGetValue(anAlias, returnValue) Then
            Return returnValue
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Replaces any existing value for the ID, so repeated calls keep the last value.
    ''' </summary>
    Public Sub SetAliasValue(anID As String, aValue As String())
        If IDDictionary.ContainsKey(anID) Then
            IDDictionary.Remove(anID)
        End If

        IDDictionary.Add(anID, aValue)
    End Sub

    ''' <summary>
    ''' Delegates to the template, which decides which aliases its functions require.
    ''' </summary>
    Public Function GetAllAliasStringsInChannel() As List(Of String)
        Return myChannelTemplate.GetAllRequiredAliasEntries()
    End Function


    Public Function GetXChannelFunctionName() As String

        Return myChannelTemplate.ChannelFunctionStringX.FunctionName

    End Function

    ''' <summary>
    ''' Parses the raw X function name from the init rule and lets the visitor resolve its escapes
    ''' using the given car profile manager and the series aliases.
    ''' </summary>
    Public Function GetEscapedXChannelFunctionName(aCarProfileManager As BaseCarProfileManager) As String

        Dim lexer As BrivoVikTextLexer
        Dim tokenStream As CommonTokenStream
        Dim gotTree As IParseTree

        lexer = New BrivoVikTextLexer(New Antlr4.Runtime.AntlrInputStream(myChannelTemplate.ChannelFunctionStringX.FunctionName))
        tokenStream = New CommonTokenStream(lexer)
        Dim parser As BrivoVikTextParser = New BrivoVikTextParser(tokenStream)
        gotTree = parser.init()
        Dim processEscapedVisitor As AbstractParseTreeVisitor(Of String) = New ProcessEscapedTextVisitor(aCarProfileManager, IDDictionary)
        Return processEscapedVisitor.Visit(gotTree)

    End Function

    ''' <summary>
    ''' Any index at or beyond the Y function count returns an empty string instead of indexing the
    ''' list.
    ''' </summary>
    Public Function GetYChannelFunctionName(anIndex As Integer) As String

        If anIndex >= myChannelTemplate.ChannelFunctionStringY.Count Then
            Return ""
        End If

        Return myChannelTemplate.ChannelFunctionStringY(anIndex).FunctionName

    End Function

    ''' <summary>
    ''' Uses the same bound check as GetYChannelFunctionName, then escapes the name in the same way
    ''' as the X variant.
    ''' </summary>
    Public Function GetEscapedYChannelFunctionName(anIndex As Integer, aCarProfileManager As BaseCarProfileManager) As String

        If anIndex >= myChannelTemplate.ChannelFunctionStringY.Count Then
            Return ""
        End If

        Dim lexer As BrivoVikTextLexer
        Dim tokenStream As CommonTokenStream
        Dim gotTree As IParseTree

        lexer = New BrivoVikTextLexer(New Antlr4.Runtime.AntlrInputStream(myChannelTemplate.ChannelFunctionStringY(anIndex).FunctionName))
        tokenStream = New CommonTokenStream(lexer)
        Dim parser As BrivoVikTextParser = New BrivoVikTextParser(tokenStream)
        gotTree = parser.init()
        Dim processEscapedVisitor As AbstractParseTreeVisitor(Of String) = New ProcessEscapedTextVisitor(aCarProfileManager, IDDictionary)
        Return processEscapedVisitor.Visit(gotTree)

    End Function
    ''' <summary>
    ''' Counts template entries, which matches the number of Y evaluators once InitializeEvaluators
    ''' has run.
    ''' </summary>
    Public Function NumberOfYFunctions() As Integer

        Return myChannelTemplate.ChannelFunctionStringY.Count

    End Function

    ''' <summary>
    ''' Resolves escapes in the series name with the same lexer, parser and visitor pipeline as the
    ''' channel names.
    ''' </summary>
    Public Function GetEscapedSeriesName(aCarProfileManager As BaseCarProfileManager) As String
        Dim lexer As BrivoVikTextLexer
        Dim tokenStream As CommonTokenStream
        Dim gotTree As IParseTree

        lexer = New BrivoVikTextLexer(New Antlr4.Runtime.AntlrInputStream(SeriesName))
        tokenStream = New CommonTokenStream(lexer)
        Dim parser As BrivoVikTextParser = New BrivoVikTextParser(tokenStream)
        gotTree = parser.init()
        Dim processEscapedVisitor As AbstractParseTreeVisitor(Of String) = New ProcessEscapedTextVisitor(aCarProfileManager, IDDictionary)
        Return processEscapedVisitor.Visit(gotTree)
    End Function

    Public Function GetSeriesFormatStringForX() As String

        Return myChannelTemplate.ChannelFunctionStringX.Options.FormatString

    End Function
    Public Function GetOptionsForX() As ChannelTemplateOptions

        Return myChannelTemplate.ChannelFunctionStringX.Options

    End Function

    ''' <summary>
    ''' Indexes past the end yield an empty format string.
    ''' </summary>
    Public Function GetSeriesFormatStringForY(anIndex As Integer) As String

        If anIndex < myChannelTemplate.ChannelFunctionStringY.Count Then
            Return myChannelTemplate.ChannelFunctionStringY(anIndex).Options.FormatString
        End If

        Return ""
    End Function
    ''' <summary>
    ''' Indexes past the end yield Nothing, so callers must check for it before reading options.
    ''' </summary>
    Public Function GetOptionsForY(anIndex As Integer) As ChannelTemplateOptions

        If anIndex < myChannelTemplate.ChannelFunctionStringY.Count Then
            Return myChannelTemplate.ChannelFunctionStringY(anIndex).Options
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Needs InitializeEvaluators to have run first, because the X evaluator is created there.
    ''' </summary>
    Public Function IsXValueTypeNumeric() As Boolean
        Return myEvaluatorX.IsValueTypeNumeric()
    End Function

    ''' <summary>
    ''' Reads the evaluator list rather than the template, so before initialization every index
    ''' returns False.
    ''' </summary>
    Public Function IsYValueTypeNumeric(anIndex As Integer) As Boolean
        If anIndex < myEvaluatorsY.Count Then
            Return myEvaluatorsY(anIndex).IsValueTypeNumeric()
        End If
        Return False
    End Function


End Class
