' Holds one named report function as text and keeps an ANTLR parse tree of it in step: every
' constructor that takes text, and the FunctionString setter, lex it with BrivoVikLexer and parse
' it from BrivoVikParser's init rule. Alias and child-parameter queries walk that tree with
' listeners that append to a list the caller supplies. EvaluteTree visits the tree to build a
' BaseFunctionEvaluator that uses this container's SoftwareMode. Only FunctionID, FunctionString,
' FunctionName and Options are serialized, so a deserialized container re-parses its text through
' the setter, while SoftwareMode falls back to standalone.
Imports Antlr4.Runtime
Imports BrivoVik.Core.Definitions


<Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)>
Public Class ReportFunctionContainer
    Dim myFunctionString As String
    Dim myName As String
    Dim myLexer As BrivoVikLexer
    Dim myParser As BrivoVikParser
    Dim myParseTree As Antlr4.Runtime.Tree.IParseTree

    <Newtonsoft.Json.JsonProperty()>
    Public Property FunctionID As String
    Public Property SoftwareMode As Definitions.BrivoVikCoreGlobals.eSoftwareMode = Definitions.BrivoVikCoreGlobals.eSoftwareMode.STANDALONE_SOFTWARE

    ''' <summary>
    ''' Builds no tree; one exists only after FunctionString is assigned, and tree walks or
    ''' evaluation depend on it.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Generates its own random ID; the overloads taking aFunctionID keep a caller's ID. The text
    ''' comes before the name here.
    ''' </summary>
    Public Sub New(ByVal aFunctionString As String, ByVal aFunctionName As String, ByVal anOptions As ChannelTemplateOptions)
        myFunctionString = aFunctionString
        myName = aFunctionName

        FunctionID = Globals.GetRandomID()

        Options = anOptions

        ' Create the lexer for the given function string
        myLexer = New BrivoVikLexer(New AntlrInputStream(myFunctionString))
        ' Create the token stream
        Dim myTokens = New CommonTokenStream(myLexer)
        ' Create the parser with the token stream
        myParser = New BrivoVikParser(myTokens)
        ' Construct the parse tree
        myParseTree = myParser.init()
    End Sub

    ''' <summary>
    ''' Uses new default options, so FormatString and SinglePointColourFunction start as empty
    ''' strings.
    ''' </summary>
    Public Sub New(ByVal aFunctionID As String, ByVal aFunctionString As String, ByVal aFunctionName As String)
        myFunctionString = aFunctionString
        myName = aFunctionName

        FunctionID = aFunctionID

        Options = New ChannelTemplateOptions

        ' Create the lexer for the given function string
        myLexer = New BrivoVikLexer(New AntlrInputStream(myFunctionString))
        ' Create the token stream
        Dim myTokens = New CommonTokenStream(myLexer)
        ' Create the parser with the token stream
        myParser = New BrivoVikParser(myTokens)
        ' Construct the parse tree
        myParseTree = myParser.init()
    End Sub

    Public Sub New(ByVal aFunctionID As String, ByVal aFunctionString As String, ByVal aFunctionName As String, ByVal anOptions As ChannelTemplateOptions)
        myFunctionString = aFunctionString
        myName = aFunctionName

        FunctionID = aFunctionID

        ' The options object is stored by reference, not copied.
        Options = anOptions

        ' Create the lexer for the given function string
        myLexer = New BrivoVikLexer(New AntlrInputStream(myFunctionString))
        ' Create the token stream
        Dim myTokens = New CommonTokenStream(myLexer)
        ' Create the parser with the token stream
        myParser = New BrivoVikParser(myTokens)
        ' Construct the parse tree
        myParseTree = myParser.init()
    End Sub

    ''' <summary>
    ''' Assigning new text rebuilds the lexer, parser and tree, so later walks and evaluations see
    ''' the new function. The JSON serializer also goes through this setter.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty()>
    Public Property FunctionString As String
        Set(value As String)
            myFunctionString = value

            ' Create the lexer for the given function string
            myLexer = New BrivoVikLexer(New AntlrInputStream(myFunctionString))
            ' Create the token stream
            Dim myTokens = New CommonTokenStream(myLexer)
            ' Create the parser with the token stream
            myParser = New BrivoVikParser(myTokens)
            ' Construct the parse tree
            myParseTree = myParser.init()
        End Set
        Get
            Return myFunctionString
        End Get
    End Property

    <Newtonsoft.Json.JsonProperty()>
    Public Property FunctionName As String
        Get
            Return myName
        End Get
        Set(value As String)
            myName = value
        End Set
    End Property

    ''' <summary>
    ''' Holds whatever object a constructor was given, so it is Nothing if a caller passed Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty()>
    Public Property Options As ChannelTemplateOptions


    ''' <summary>
    ''' The listener appends each alias it meets to the caller's list, so several containers can
    ''' fill one list in turn.
    ''' </summary>
    Public Sub GetAllRequiredAliasEntries(ByVal aListOfAliases As List(Of String))
        ' Walk the parse tree
        Dim aWalker As New Antlr4.Runtime.Tree.ParseTreeWalker
        Dim aListener As New GetAllVariableAliasesListener(aListOfAliases)
        aWalker.Walk(aListener, myParseTree)
    End Sub

    ''' <summary>
    ''' Walks the tree the same way; the listener uses the parent parameter, its level and the UI
    ''' interface to add child parameters to the caller's list.
    ''' </summary>
    Public Sub GetChildParams(ByVal aParentParam As String, ByVal aParentLevel As BeldeVel.ReportGeneration.Globals.eItemLevel, ByVal aUIInterface As BrivoVikReportUIInterface, ByVal aListOfParams As List(Of String))
        ' Walk the parse tree
        Dim aWalker As New Antlr4.Runtime.Tree.ParseTreeWalker
        Dim aListener As New GetChildParamsListener(aParentParam, aParentLevel, aUIInterface, aListOfParams)
        aWalker.Walk(aListener, myParseTree)
    End Sub

    ''' <summary>
    ''' Builds a new visitor on each call with fresh statistics settings, this container's
    ''' SoftwareMode and the shared evaluator dictionary, passed through unchanged.
    ''' MasterExpressionEvaluator treats a Nothing result as failure.
    ''' </summary>
    Public Function EvaluteTree(ByVal anAliasDictionary As Dictionary(Of String, String()), ByVal aDBContainer As ReportDatabaseClassContainer,
                                ByVal aCarProfileList As List(Of CarProfileItem), ByVal aCarProfileManager As BaseCarProfileManager,
                                ByVal aListOfBaseEvaluators As Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer)) As BaseFunctionEvaluator

        ' Create Evaluator
        Dim aVisitor As New ReportFunctionEvaluatorVisitor(anAliasDictionary, aDBContainer, aCarProfileList, New StatisticsSettingsContainer(),
                                                           aCarProfileManager, SoftwareMode, aListOfBaseEvaluators)

        Dim aReturnValue As BaseFunctionEvaluator = aVisitor.Visit(myParseTree)

        Return aReturnValue

    End Function

    ''' <summary>
    ''' Gives the name, a semicolon and a space, then the text, for example "Speed; a+b".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return FunctionName & "; " & FunctionString
    End Function
End Class

''' <summary>
''' Both settings default to an empty string, not Nothing.
''' </summary>
<Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)>
Public Class ChannelTemplateOptions
    <Newtonsoft.Json.JsonProperty()>
    Public Property FormatString As String = ""
    <Newtonsoft.Json.JsonProperty()>
    Public Property SinglePointColourFunction As String = ""
End Class
