Imports Antlr4.Runtime
Imports Antlr4.Runtime.Tree
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.ReportGeneration.Globals
Imports BrivoVik.Core.Definitions
Imports Newtonsoft.Json

''' <summary>
''' This class is used to assign a subset of a number of templates to this report element.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public MustInherit Class BaseReportElement

    Public MustOverride Sub WriteToReport(aReport As Report, aCarProfileManager As BaseCarProfileManager, aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode, aTableOfContentsList As List(Of JSONReportTableOfContentsItem))

    Public MustOverride Function Clone() As BaseReportElement

    <JsonPropertyAttribute>
    Public Property Title As String

    ''' <summary>
    ''' Not serialized. Under MemberSerialization.OptIn only members marked JsonProperty are
    ''' written.
    ''' </summary>
    Public Property ListOfSeries As New List(Of ReportSeriesItem)

    ''' <summary>
    ''' Not serialized, for the same OptIn reason as ListOfSeries.
    ''' </summary>
    Public Property Templates As New List(Of ReportChannelTemplate)

    ''' <summary>
    ''' If this array is not Nothing, the string parts will be joined together to
    ''' create series and combine them all on the same plot or in the same table! A plot can still have two Y-Axes
    ''' </summary>
    <JsonPropertyAttribute>
    Public Property JoinString() As String()

    <JsonPropertyAttribute>
    Public Property TemplateInfo As New List(Of TemplateInformation)

    <JsonPropertyAttribute>
    Public Property SeriesDisplayMode As eSeriesDisplayMode = eSeriesDisplayMode.AllOnOneElement

    <JsonPropertyAttribute>
    Public Property Orientation As ReportingGlobals.PageOrientation = ReportingGlobals.PageOrientation.Landscape

    <JsonPropertyAttribute>
    Public Property RequiredData() As String()() = {}

    Public Sub New()

    End Sub

    Public Sub New(aTitle As String)
        Title = aTitle
    End Sub

    Public Sub New(aTitle As String, aJoinString As String())
        Title = aTitle
        JoinString = aJoinString
    End Sub

    ''' <summary>
    ''' Transforms the Title into the result of processing its escaped text with the given car profiles and IDs.
    ''' </summary>
    Public Function GetEscapedTitle(aCarProfileManager As BaseCarProfileManager, anIDDictionary As Dictionary(Of String, String())) As Object
        Return GetEscapedString(Title, aCarProfileManager, anIDDictionary)
    End Function

    Protected Function GetEscapedString(aString As String, aCarProfileManager As BaseCarProfileManager, anIDDictionary As Dictionary(Of String, String())) As Object
        ' Without series the title is returned raw and unparsed. Escaped text is only resolved
        ' once series exist.
        If ListOfSeries.Count <= 0 Then
            Return aString
        End If
        Dim inS = New AntlrInputStream(aString)
        Dim theLexer = New BrivoVikTextLexer(inS)
        Dim theParser = New BrivoVikTextParser(New CommonTokenStream(theLexer))
        Dim theTree As IParseTree = theParser.init()

        'walk the visitor over this parse tree
        Dim theVisitor = New ProcessEscapedTextVisitor(aCarProfileManager, anIDDictionary)
        ' The result is whatever the visitor returns for the tree, so callers receive an
        ' Object rather than a String.
        Return theVisitor.Visit(theTree)
    End Function

    Public Sub AddNewTemplate(aTemplate As ReportChannelTemplate)
        Templates.Add(aTemplate)
    End Sub

    Public Sub AddNewTemplate(anInfo As TemplateInformation)
        TemplateInfo.Add(anInfo)
    End Sub

    ''' <summary>
    ''' Appends exactly like AddNewTemplate. No existing template is removed.
    ''' </summary>
    Public Sub ReassignTemplate(aTemplate As ReportChannelTemplate)
        Templates.Add(aTemplate)
    End Sub

    Public Event ElementInitializationCompleted()

    Public Sub AddNewSeries(aSeries As ReportSeriesItem)
        ListOfSeries.Add(aSeries)
        ' The handler is attached and the series is already in ListOfSeries before evaluator
        ' initialization starts. A completion raised during InitializeEvaluators is therefore
        ' still seen and counted.
        AddHandler aSeries.SeriesInitializationCompleted, AddressOf HandleSeriesInitializationCompleted
        aSeries.InitializeEvaluators()
    End Sub

    Private Sub HandleSeriesInitializationCompleted()
        ' Checks every listed series, not just the one that finished. If series complete while
        ' others are still being added, this can fire once per completion that finds the
        ' current list ready.
        If AllSeriesReady() Then
            RaiseEvent ElementInitializationCompleted()
        End If
    End Sub

    Public Function AllSeriesReady() As Boolean
        ' An empty ListOfSeries counts as ready.
        For Each aSeries As ReportSeriesItem In ListOfSeries
            If Not aSeries.AllEvaluatorsReady() Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Passed unchanged to every new series, so all series of this element share this one
    ''' dictionary, or Nothing if it was never set.
    ''' </summary>
    Public Property ListOfBaseEvaluators As Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer)

    Private Function IsValueChildOfNode(aChildAlias As String, aValue As String(), aUIInterface As BrivoVikReportUIInterface, aParentNode As BaseSeriesBuilderNode, aChildLevel As eItemLevel)
        ' With no parent every value is accepted. Otherwise one matching parent variable is
        ' enough, so a parent with no variable values rejects every value.
        If aParentNode Is Nothing Then Return True
        For X As Integer = 0 To aParentNode.VariableValues.Count - 1
            'Just need to find one positive
            If aUIInterface.IsChildOfValue(aParentNode.VariableAliases(X), aChildAlias, aParentNode.VariableValues(X), aValue, aParentNode.Level, aChildLevel) Then Return True
        Next
        Return False
    End Function

    Private Sub BuildTree(aLevel As eItemLevel, aUIInterface As BrivoVikReportUIInterface, aFuncParams As List(Of String), aParentNode As BaseSeriesBuilderNode, aSeriesBuilder As SeriesBuilderTree)
        Dim TheAliases = aUIInterface.GetAllAliasesOfGivenLevelFromList(aFuncParams, aLevel)
        Dim AListOfListOfCouples As New List(Of List(Of AliasValueCouple))
        'First build all permutations of the aliases and values and exclude those not parents of the parentNode 
        For Each aAlias As String In TheAliases
            Dim TheAliasValues = aUIInterface.GetAllValuesForAGivenAlias(aAlias)
            Dim AListOfChildCouples As New List(Of AliasValueCouple)
            For Each aValue As String() In TheAliasValues
                If IsValueChildOfNode(aAlias, aValue, aUIInterface, aParentNode, aLevel) Then
                    AListOfChildCouples.Add(New AliasValueCouple(aAlias, aValue))
                End If
            Next
            AListOfListOfCouples.Add(AListOfChildCouples)
        Next

        If AListOfListOfCouples.Count > 0 Then
            ' Loop over permutations of remaining aliases and values (including empty list and avoiding duplicates)
            Dim ListOfListOfCouplePermutations As List(Of List(Of AliasValueCouple)) = BrivoVikReportUIInterface.GetAllPermutationsOfLists(AListOfListOfCouples)

            For Each aListOfCouples As List(Of AliasValueCouple) In ListOfListOfCouplePermutations
                Dim ListOfAliases As New List(Of String)
                Dim ListOfValues As New List(Of String())
                For Each aCouple As AliasValueCouple In aListOfCouples
                    ListOfAliases.Add(aCouple.AliasName)
                    ListOfValues.Add(aCouple.Value)
                Next
                Dim theNewNode = New BaseSeriesBuilderNode(ListOfValues, ListOfAliases, aLevel)
                aSeriesBuilder.AddChildNodeToNode(theNewNode, aParentNode)
                ' Recursion stops at the None level, so the tree depth is bounded by the level
                ' enumeration.
                If IsNotNoneEnum(aLevel) Then
                    BuildTree(GetNextEnum(aLevel), aUIInterface, aFuncParams, theNewNode, aSeriesBuilder)
                End If
            Next

        Else
            ' A level with none of the required aliases adds no node. The same parent carries
            ' on to the next level.
            If IsNotNoneEnum(aLevel) Then
                BuildTree(GetNextEnum(aLevel), aUIInterface, aFuncParams, aParentNode, aSeriesBuilder)
            End If
        End If
    End Sub

    Private Sub AddAllNonLevelIDsToTree(aUIInterface As BrivoVikReportUIInterface, aFuncParams As List(Of String), aSeriesBuilder As SeriesBuilderTree)
        ' Handle non-level values
        Dim TheAliases = aUIInterface.GetAllAliasesOfGivenLevelFromList(aFuncParams, -1)
        ' LowestNodes is copied first so the loop visits only the leaves that existed before
        ' these non-level nodes are attached.
        Dim ListOfLowestNodes As New List(Of BaseSeriesBuilderNode)(aSeriesBuilder.LowestNodes)
        Dim AListOfListOfCouples As New List(Of List(Of AliasValueCouple))
        'First build all permutations of the aliases and values
        For Each aAlias As String In TheAliases
            Dim TheAliasValues = aUIInterface.GetAllValuesForAGivenAlias(aAlias)
            Dim AListOfChildCouples As New List(Of AliasValueCouple)
            For Each aValue As String() In TheAliasValues
                AListOfChildCouples.Add(New AliasValueCouple(aAlias, aValue))
            Next
            AListOfListOfCouples.Add(AListOfChildCouples)
        Next

        If AListOfListOfCouples.Count > 0 Then
            ' Loop over permutations of remaining aliases and values (including empty list and avoiding duplicates)
            Dim ListOfListOfCouplePermutations As List(Of List(Of AliasValueCouple)) = BrivoVikReportUIInterface.GetAllPermutationsOfLists(AListOfListOfCouples)
            ' Every leaf gets the full cross product of non-level values. No parent filtering
            ' applies here, unlike BuildTree.
            For Each aNode As BaseSeriesBuilderNode In ListOfLowestNodes
                For Each aListOfCouples As List(Of AliasValueCouple) In ListOfListOfCouplePermutations
                    Dim ListOfAliases As New List(Of String)
                    Dim ListOfValues As New List(Of String())
                    For Each aCouple As AliasValueCouple In aListOfCouples
                        ListOfAliases.Add(aCouple.AliasName)
                        ListOfValues.Add(aCouple.Value)
                    Next
                    ' Non-level nodes carry level -1, matching the level used to select their
                    ' aliases.
                    Dim theNewNode = New BaseSeriesBuilderNode(ListOfValues, ListOfAliases, eItemLevel.None)
                    aSeriesBuilder.AddChildNodeToNode(theNewNode, aNode)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Return a list of all terminal aliases
    ''' </summary>
    ''' <returns></returns>
    Protected Overridable Function GetAllRequiredAliasEntries() As List(Of String)
        Return Nothing
    End Function

    Public Sub CreateAllSeries(anInterface As BrivoVikReportUIInterface, aDBContainer As ReportDatabaseClassContainer, aCarProfileList As List(Of CarProfileItem), aCarProfileManager As BaseCarProfileManager)
        ' Handle level parameters
        For Each atemplate In Templates
            '******************************************************
            'Get all aliases across all channels required for this template
            'Look up all levels of the given aliases and build the tree accordingly
            '******************************************************
            Dim ListOfRequiredAliases = atemplate.GetAllRequiredAliasEntries()
            Dim NewTree As New SeriesBuilderTree()
            ' Level 0 with no parent node, so the first level accepts every value of its
            ' aliases.
            BuildTree(eItemLevel.Session, anInterface, ListOfRequiredAliases, Nothing, NewTree) 'Candidate for a function in UI
            ' Must run after BuildTree, because the non-level nodes hang under the leaves of
            ' the level tree.
            AddAllNonLevelIDsToTree(anInterface, ListOfRequiredAliases, NewTree)
            '******************************************************
            Dim ListOfAliasSets As List(Of AliasSet) = NewTree.GetAllIDSets()
            Dim ListOfJoinedAliasSets As List(Of AliasSet)
            'Join alias sets
            If Not JoinString Is Nothing AndAlso JoinString.Count > 0 Then
                ' Only a non-null, non-empty JoinString joins sets. Otherwise each alias set
                ' becomes its own series.
                ListOfJoinedAliasSets = JoinAliasSets(ListOfAliasSets, JoinString)
            Else
                ListOfJoinedAliasSets = ListOfAliasSets
            End If
            For Each aSet As AliasSet In ListOfJoinedAliasSets
                ' Rename aliases and functions and series datapoints
                ' Handle special case of multiple substring occurrence within different function entries from parallel variable values
                Dim ListOfDuplicatedAliases = aSet.GetAllDuplicatedAliases()

                ' Handle the naming and new functions & coresp. series titles
                Dim aNamingIndex As Integer = 0
                Dim ListOfNamedFunctionContainers = New List(Of NewFunctionContainer)
                ' Each alias set works on its own clone, so renaming never touches the stored
                ' template.
                Dim aNewTemplate = atemplate.Clone()
                'Create new funcs with renamed + unique function names and renamed aliases
                For Each aFunc In aNewTemplate.ChannelFunctionStringY
                    Dim aListOfAliasesPerFunc As New List(Of String)()
                    aFunc.GetAllRequiredAliasEntries(aListOfAliasesPerFunc)
                    Dim ListOfFuncMatchingAliases As New List(Of RenameMapping)()
                    For Each aDuplicatedAliasObject In ListOfDuplicatedAliases
                        If Not aListOfAliasesPerFunc.Contains(aDuplicatedAliasObject.OriginalAliasName) Then Continue For
                        ListOfFuncMatchingAliases.Add(aDuplicatedAliasObject)
                    Next
                    ' Functions that use none of the duplicated aliases stay unchanged in the
                    ' clone.
                    If Not ListOfFuncMatchingAliases.Count > 0 Then Continue For

                    ' Build alias set permutations to accommodate for multiple mutations of function & series, e.g.
                    '   abc{X#1}de{Y#1}f AND abc{X#2}de{Y#2}f --> abc{X}de{Y}f ...
                    '   with X=DBLP & Y=DBLP
                    'Build dictionary that maps OriginalAliasName to each corresponding RenameMapping objects (aliases are Not necessarily mutually exclusive)
                    Dim ListOfAliasMaps As New Dictionary(Of String, List(Of RenameMapping))
                    For Each RenamedAliasMapping In ListOfFuncMatchingAliases
                        ' TryGetValue is used only as a key check here. The out value is
                        ' discarded.
                        If Not ListOfAliasMaps.TryGetValue(RenamedAliasMapping.OriginalAliasName, Nothing) Then
                            ListOfAliasMaps.Add(RenamedAliasMapping.OriginalAliasName, New List(Of RenameMapping) From {RenamedAliasMapping})
                        Else
                            ListOfAliasMaps.Item(RenamedAliasMapping.OriginalAliasName).Add(RenamedAliasMapping)
                        End If
                    Next

                    ' Build list of lists of RenameMapping objects
                    Dim ListOfAliasMapLists = New List(Of List(Of RenameMapping))
                    For Each aListOfMappingsFromOriginalAliasName In ListOfAliasMaps.Values
                        ListOfAliasMapLists.Add(aListOfMappingsFromOriginalAliasName)
                    Next
                    ' Recurse over list of lists of RenameMapping objects
                    Dim ListOfAliasMapListPermutations = BuildPermutations_Recurse(ListOfAliasMapLists, 0)

                    'loop over list of aliasSet permutations and collect new lists of functions, now replace string in function accordingly
                    For Each aListOfAliasMaps In ListOfAliasMapListPermutations
                        Dim theNewFuncName As String = aFunc.FunctionName
                        Dim theNewFuncString As String = aFunc.FunctionString
                        Dim FuncHasAVariable As Boolean = False
                        ' Replace function name and string corresp. to permutation
                        For Each aMapObject In aListOfAliasMaps
                            ' Renaming is plain substring replacement, applied in the order of
                            ' the mappings in this combination. An original alias name that
                            ' also occurs inside another name or a new name is therefore
                            ' affected by that order.
                            If theNewFuncName.Contains(aMapObject.OriginalAliasName) OrElse theNewFuncString.Contains(aMapObject.OriginalAliasName) Then
                                theNewFuncName = theNewFuncName.Replace(aMapObject.OriginalAliasName, aMapObject.NewAliasName)
                                theNewFuncString = theNewFuncString.Replace(aMapObject.OriginalAliasName, aMapObject.NewAliasName)
                                FuncHasAVariable = True
                            End If
                        Next
                        ' Save renamed func in list
                        If FuncHasAVariable Then
                            ' The counter runs across all functions of this set, so renamed
                            ' IDs never repeat within one series. For example, function F with
                            ' two combinations gives F1 and F2, and a following function G
                            ' gives G3.
                            aNamingIndex += 1
                            ListOfNamedFunctionContainers.Add(New NewFunctionContainer(aFunc.FunctionID & aNamingIndex, theNewFuncName, theNewFuncString, aFunc))
                        End If
                    Next
                Next

                ' Delete all unused functions
                ' First: collect all function IDs that use the replaced aliases
                Dim ListOfUsedFunctions As New List(Of String)
                ' Loop over all duplicated aliases and its function info (function ID, string & name)
                For Each aDuplicatedAlias As RenameMapping In ListOfDuplicatedAliases
                    For X As Integer = aNewTemplate.ChannelFunctionStringY.Count - 1 To 0 Step -1
                        ' Matches by substring on name or string. A function can match several
                        ' duplicated aliases, hence the Distinct below.
                        If Not aNewTemplate.ChannelFunctionStringY(X).FunctionName.Contains(aDuplicatedAlias.OriginalAliasName) _
                        AndAlso Not aNewTemplate.ChannelFunctionStringY(X).FunctionString.Contains(aDuplicatedAlias.OriginalAliasName) Then Continue For
                        ' Get function IDs that use the original aliases that need to be renamed (different substrings)
                        ListOfUsedFunctions.Add(aNewTemplate.ChannelFunctionStringY(X).FunctionID)
                    Next
                Next
                ' Only keep Unique function IDs
                ListOfUsedFunctions = ListOfUsedFunctions.Distinct().ToList

                ' Insert the modified & renamed functions @ exact original function position IDs
                Dim ListOfModifiedFunctions As New List(Of FunctionContainerWithIndex)
                ' Loop over original functions forwards
                For X As Integer = 0 To aNewTemplate.ChannelFunctionStringY.Count - 1
                    Dim AFunctionContainer As ReportFunctionContainer = aNewTemplate.ChannelFunctionStringY(X)
                    ' Skip functions not used
                    If Not ListOfUsedFunctions.Contains(AFunctionContainer.FunctionID) Then Continue For

                    ' A used function that produced no renamed versions is stored with an
                    ' empty container list.
                    Dim NewFunctionsContainerList = New FunctionContainerWithIndex With {.Index = X}
                    For Each aRenamedFunctionSet In ListOfNamedFunctionContainers
                        If aRenamedFunctionSet.OriginalFunction.FunctionID = AFunctionContainer.FunctionID Then
                            ' Now we can replace the involved functions @ original position
                            NewFunctionsContainerList.FunctionContainers.Add(New ReportFunctionContainer(aRenamedFunctionSet.FunctionID, aRenamedFunctionSet.FunctionString, aRenamedFunctionSet.FunctionName, aRenamedFunctionSet.OriginalFunction.Options))
                        End If
                    Next
                    ListOfModifiedFunctions.Add(NewFunctionsContainerList)
                Next

                ' Take care of original container-to-index order & replace
                ListOfModifiedFunctions.Sort(New FunctionContainerWithIndexSorter)
                ' Working from the highest index down keeps the lower stored indices valid
                ' when a replacement puts in more or fewer entries than the one function it
                ' replaces. The sort guarantees that order even though the list was filled
                ' forwards.
                For X As Integer = ListOfModifiedFunctions.Count - 1 To 0 Step -1
                    aNewTemplate.ReplaceYFunctions(ListOfModifiedFunctions(X).Index, ListOfModifiedFunctions(X).FunctionContainers)
                Next

                ' Finally create new template and associated series item!
                Dim aNewSeries As New ReportSeriesItem(aNewTemplate, aDBContainer, aNewTemplate.SeriesTitleString, aCarProfileList, aCarProfileManager, ListOfBaseEvaluators)
                For Each aCouple As AliasValueCouple In aSet.ListOfCouples
                    aNewSeries.SetAliasValue(aCouple.AliasName, aCouple.Value)
                Next
                AddNewSeries(aNewSeries)
            Next

        Next
    End Sub

    Private Class FunctionContainerWithIndex
        Public Property Index As Integer
        Public Property FunctionContainers As New List(Of ReportFunctionContainer)
    End Class

    Private Class FunctionContainerWithIndexSorter
        Implements IComparer(Of FunctionContainerWithIndex)

        Public Function Compare(x As FunctionContainerWithIndex, y As FunctionContainerWithIndex) As Integer Implements IComparer(Of FunctionContainerWithIndex).Compare
            Return x.Index.CompareTo(y.Index)
        End Function
    End Class

    Private Class NewFunctionContainer
        Public Property FunctionID As String
        Public Property FunctionName As String
        Public Property FunctionString As String
        Public Property OriginalFunction As ReportFunctionContainer

        Public Sub New(aFunctionID As String, aFunctionName As String, aFunctionString As String, anOriginalFunction As ReportFunctionContainer)
            FunctionID = aFunctionID
            FunctionName = aFunctionName
            FunctionString = aFunctionString
            OriginalFunction = anOriginalFunction
        End Sub
    End Class

    ''' <summary>
    ''' Builds the cartesian product with one mapping from each group, in group order. For
    ''' example, [[a1,a2],[b1]] gives [[a1,b1],[a2,b1]]. An empty group yields no combinations.
    ''' With an empty outer list the index never equals Count - 1, so callers must pass at least
    ''' one group. CreateAllSeries ensures this by skipping functions with no matching mapping.
    ''' </summary>
    Private Function BuildPermutations_Recurse(aList As List(Of List(Of RenameMapping)), anIndex As Integer) As List(Of List(Of RenameMapping))
        If anIndex = aList.Count - 1 Then
            Dim theNewList = New List(Of List(Of RenameMapping))
            For Each aLastIndexRenameMapping In aList(anIndex)
                Dim TheSingleList As New List(Of RenameMapping) From {aLastIndexRenameMapping}
                theNewList.Add(TheSingleList)
            Next
            Return theNewList
        Else
            Dim ListOfSubListsFromPreviousLevel As List(Of List(Of RenameMapping)) = BuildPermutations_Recurse(aList, anIndex + 1)

            ' Take each sublist from the higher-index level and combine it with each member of the current level (toplevel = last index)
            ' Later lower levels just add a RenameMapping-member to each list.
            Dim theNewListOfLists = New List(Of List(Of RenameMapping))
            For Each aListOfRenameMappingsFromPreviousLevel In ListOfSubListsFromPreviousLevel
                For Each aRenameMappingOfCurrentLevel In aList(anIndex)
                    Dim theNewRenameList As New List(Of RenameMapping) From {aRenameMappingOfCurrentLevel}
                    ' This takes the current level, but adds each member of all member lists of the previous level so all permutations are preserved.
                    theNewRenameList.AddRange(aListOfRenameMappingsFromPreviousLevel)
                    theNewListOfLists.Add(theNewRenameList)
                Next
            Next
            Return theNewListOfLists
        End If
    End Function

    ''' <summary>
    ''' Joins the sets in the given list of AliasSets if the aliases, which should be joined, have the same value.
    ''' </summary>
    ''' <param name="aListOfAliasSets">The list of AliasSets, which should be joined.</param>
    ''' <param name="anAliasesToJoin">The aliases, which should be checked for joining.</param>
    ''' <returns>A list containing the joined sets.</returns>
    ''' <remarks>The implementation of this function is quite hard to understand, because also the implementation has to be hard.
    ''' If someone wants to change something here, make sure, that he/she can understand everything.</remarks>
    Private Function JoinAliasSets(aListOfAliasSets As List(Of AliasSet), anAliasesToJoin As String()) As List(Of AliasSet)
        ' Consumes the caller's list: every set is removed from aListOfAliasSets. The first
        ' remaining set is the seed, and it absorbs the couples of every later set that holds
        ' the seed's values for all join aliases. Output keeps first-occurrence order.
        Dim aJoinedSets As New List(Of AliasSet)
        Do Until aListOfAliasSets.Count <= 0
            Dim aResultingSet As AliasSet = aListOfAliasSets.Item(0)
            ' The seed is taken out first, so it is never compared against itself.
            aListOfAliasSets.RemoveAt(0)
            Dim aCurrentJoinDetectionList As New List(Of AliasValueCouple)
            For Each anAliasToJoin In anAliasesToJoin
                ' The detection list holds the seed's value for every join alias, including
                ' aliases the seed lacks.
                aCurrentJoinDetectionList.Add(New AliasValueCouple(anAliasToJoin, aResultingSet.GetValueForAlias(anAliasToJoin)))
            Next
            Dim aListOfRemovedCouples As New List(Of AliasValueCouple)
            ' This is done in reverse order so that when the couples are displayed the correct order and not the inverse one results
            For I As Integer = aListOfAliasSets.Count - 1 To 0 Step -1
                If aListOfAliasSets(I).ContainsDuplicate(aCurrentJoinDetectionList) Then
                    aListOfAliasSets(I).ListOfCouples.Reverse() 'This anticipates the upcomming reverse
                    aListOfRemovedCouples.AddRange(aListOfAliasSets(I).ListOfCouples)
                    aListOfAliasSets.RemoveAt(I)
                End If
            Next
            aListOfRemovedCouples.Reverse()
            ' Couples already in the seed are not added twice.
            aResultingSet.AddRangeOfCouplesWithoutDuplication(aListOfRemovedCouples)
            aJoinedSets.Add(aResultingSet)
        Loop
        Return aJoinedSets
    End Function

    Protected Function GetFormattedValue(aFormatString As String, aValue As Double) As String
        Select Case aFormatString
            Case ""
                ' Invariant culture keeps '.' as the decimal separator whatever the machine
                ' culture is.
                Return aValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Case "time", "lapTime"
                Return LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aValue, False, System.Globalization.CultureInfo.InvariantCulture)
            Case Else
                ' Any other text is a .NET numeric format string. For example, "0.00" on 1.234
                ' gives "1.23".
                Return aValue.ToString(aFormatString, System.Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    Public Enum eSeriesDisplayMode
        AllOnOneElement
        OnePerElement
        ScalarSeries
        NewElementPerCustomAliases
        BestSectorScoreboard
        MergeSeriesPerCustomAlias
        SeparateElementsThenMergeSeries
    End Enum

    ''' <summary>
    ''' The default only appends the template. Overrides may use aTemplateInfo.
    ''' </summary>
    Public Overridable Sub HandleTemplateInitialization(aTemplateInfo As TemplateInformation, aTemplate As ReportChannelTemplate)
        Templates.Add(aTemplate)
    End Sub
End Class
