' Expands function calls embedded in text into values. ParseExpression lexes and parses the input
' with the generated grammar, then walks the tree with a visitor that returns strings. Plain
' character data passes through, and container nodes concatenate their children's results in
' order. A function node takes its parameter either from the alias dictionary or by evaluating a
' nested function, then dispatches by name to a handler that queries the car profile manager. Most
' failed lookups yield placeholder text such as "(Not Found)" in the output rather than raising.
Imports Antlr4.Runtime.Misc
Imports Antlr4.Runtime
Imports Antlr4.Runtime.Tree
Imports Antlr4.Runtime.Atn
Imports BrivoVik.Core.Definitions

''' <summary>
''' String-returning visitor; both fields are set once in the constructor and only read while
''' visiting.
''' </summary>
Public Class ProcessEscapedTextVisitor
   Inherits BrivoVikTextParserBaseVisitor(Of String)

   Public Sub New(aCarProfileManager As BaseCarProfileManager, anIDDictionary As Dictionary(Of String, String()))
      MyBase.New()
      myIDDictionary = anIDDictionary
      myCarProfileManager = aCarProfileManager
   End Sub

   Public Overrides Function VisitMaster(context As BrivoVikTextParser.MasterContext) As String
      Dim myRetVal As String = ""

      ' Children are visited left to right and their strings appended, so text and expanded
      ' functions keep their original order.
      For Each myItem As IParseTree In context.children
         myRetVal += Visit(myItem)
      Next

      Return myRetVal
   End Function

   Public Overrides Function VisitMasterFunction(context As BrivoVikTextParser.MasterFunctionContext) As String
      Dim myRetVal As String = ""

      For Each myItem As IParseTree In context.children
         myRetVal += Visit(myItem)
      Next

      Return myRetVal
   End Function

   Public Overrides Function VisitInit(context As BrivoVikTextParser.InitContext) As String
      Dim myRetVal As String = ""

      For Each myItem As IParseTree In context.children
         myRetVal += Visit(myItem)
      Next

      Return myRetVal
   End Function
   Public Overrides Function VisitCharData(context As BrivoVikTextParser.CharDataContext) As String
      ' The end-of-file token's text is "<EOF>", so it is stripped in case that token falls inside
      ' this node's text.
      Return context.GetText().Replace("<EOF>", "")
   End Function

   Public Overrides Function VisitFunction(context As BrivoVikTextParser.FunctionContext) As String

      Dim myRetVal As String
      Dim myFunctionName As String = context.functionName.Text
      ' Defaults to a single empty parameter, so a call with neither an ID nor a nested function
      ' still passes the Count checks below and is handled with "" as its key.
      Dim myParamValues As String() = {""}

      If context.functionParamRule.anID IsNot Nothing Then
         Dim myID As String = context.functionParamRule.anID.Text
         ' The alias maps to an array, but only its first element is used below; an unknown alias
         ' ends the call at once with "(Not Found)".
         If myIDDictionary.TryGetValue(context.functionParamRule.anID.Text, myParamValues) = False Then
            Return "(Not Found)"
         End If
      ElseIf context.functionParamRule.aFunction IsNot Nothing Then
         Dim myFunctionString = context.functionParamRule.aFunction.ToString
         ' A nested function is evaluated recursively and its text becomes the single parameter,
         ' e.g. a nested DirectSubstitution whose alias maps to {"7"} makes "7" the key for the
         ' outer lookup.
         myParamValues = {Visit(context.functionParamRule.aFunction)}
      End If

      ' Dispatch on the function name; each group forwards the first parameter value to the
      ' matching handler.
      Select Case myFunctionName
         Case "DirectSubstitution"
            ' Count is 0 only when the alias maps to an empty array; the default and
            ' nested-function paths always give one element.
            If myParamValues.Count > 0 Then
               myRetVal = myParamValues(0)
            Else
               myRetVal = "(Not found)"
            End If
         Case "SessionReportName", "SessionLineColour", "SessionLineStyle", "SessionLineWidth", "SessionMarkerStyle", "SessionMarkerColour", "SessionMarkerSize"
            If myParamValues.Count > 0 Then
               myRetVal = HandleSessionFunction(myFunctionName, myParamValues(0))
            Else
               myRetVal = "(Not found)"
            End If
         Case "ClassColour"
            If myParamValues.Count > 0 Then
               myRetVal = HandleCategoryFunction(myFunctionName, myParamValues(0))
            Else
               myRetVal = "(Not found)"
            End If
         Case "CarReportName", "CarNumber", "Team", "Manufacturer", "CarLineColour", "CarLineStyle", "CarLineWidth", "CarMarkerStyle", "CarMarkerColour", "CarMarkerSize", "CarClass", "TyreManufacturer", "TyreManufacturerColour", "CarColour"
            If myParamValues.Count > 0 Then
               myRetVal = HandleCarFunction(myFunctionName, myParamValues(0))
            Else
               myRetVal = "(Not found)"
            End If
         Case "DriverReportName", "DriverLineStyle"
            If myParamValues.Count > 0 Then
               myRetVal = HandleDriverFunction(myFunctionName, myParamValues(0))
            Else
               myRetVal = "(Not found)"
            End If
         Case "StintIndex"
            If myParamValues.Count > 0 Then
               myRetVal = HandleStintFunction(myFunctionName, myParamValues(0))
            Else
               myRetVal = "(Not found)"
            End If
         Case Else
            ' Names not listed in any group produce a placeholder instead of failing.
            myRetVal = "(Unknown Function)"
      End Select

      Return myRetVal
   End Function

   ''' <summary>
   ''' Looks up the category by the parameter value; only ClassColour is answered here.
   ''' </summary>
   Public Function HandleCategoryFunction(aFunctionName As String, aFunctionParamValue As String) As String
      Dim myCategory As BrivoVik.Core.CategoryProfileItem = myCarProfileManager.GetCategoryByID(aFunctionParamValue)
      If myCategory IsNot Nothing Then
         Select Case aFunctionName
            Case "ClassColour"
               Return myCategory.CategoryColour
            Case Else
               Return "(Unknown Function)"
         End Select
      Else
         Return "(Not Found)"
      End If
   End Function

   ''' <summary>
   ''' Resolves the session once, then returns the requested display property; a missing session
   ''' gives "(Not Found)" for every function name.
   ''' </summary>
   Public Function HandleSessionFunction(aFunctionName As String, aFunctionParamValue As String) As String
      Dim mySession As SessionProfileItem = myCarProfileManager.GetSessionByID(aFunctionParamValue)
      If mySession IsNot Nothing Then
         Select Case aFunctionName
            Case "SessionReportName"
               Return mySession.ReportName
            Case "SessionLineColour"
               Return mySession.LineColour
            Case "SessionLineStyle"
               Return mySession.LineStyle
            Case "SessionLineWidth"
               Return mySession.LineWidth
            Case "SessionMarkerStyle"
               Return mySession.MarkerStyle
            Case "SessionMarkerColour"
               Return mySession.MarkerColour
            Case "SessionMarkerSize"
               Return mySession.MarkerSize
            Case Else
               Return "(Unknown Function)"
         End Select
      Else
         Return "(Not Found)"
      End If
   End Function
   ''' <summary>
   ''' Same pattern as the session handler, but the parameter is taken as a car number, e.g.
   ''' "CarClass" with "7" returns Category of the profile found for "7".
   ''' </summary>
   Public Function HandleCarFunction(aFunctionName As String, aFunctionParamValue As String) As String
      Dim myCar As BrivoVik.Core.CarProfileItem = GetCarByNumber(aFunctionParamValue)
      If myCar IsNot Nothing Then
         Select Case aFunctionName
            Case "CarReportName"
               Return myCar.ReportName
            Case "CarNumber"
               Return myCar.Number
            Case "Team"
               Return myCar.Team
            Case "Manufacturer"
               Return myCar.Manufacturer
            Case "CarColour"
               Return myCar.Color
            Case "CarClass"
               Return myCar.Category
            Case "CarLineColour"
               Return myCar.LineColour
            Case "CarLineStyle"
               Return myCar.LineStyle
            Case "CarLineWidth"
               Return myCar.LineWidth
            Case "CarMarkerStyle"
               Return myCar.MarkerStyle
            Case "CarMarkerColour"
               Return myCar.MarkerColour
            Case "CarMarkerSize"
               Return myCar.MarkerSize
            Case Else
               Return "(Unknown Function)"
         End Select
      Else
         Return "(Not Found)"
      End If
   End Function
   ''' <summary>
   ''' Driver lookup by ID; only line style and report name are served.
   ''' </summary>
   Public Function HandleDriverFunction(aFunctionName As String, aFunctionParamValue As String) As String
      Dim myDriver As BrivoVik.Core.DriverProfileItem = myCarProfileManager.GetDriverByID(aFunctionParamValue)
      If myDriver IsNot Nothing Then
         Select Case aFunctionName
            Case "DriverLineStyle"
               Return myDriver.LineStyle
            Case "DriverReportName"
               Return myDriver.ReportName
            Case Else
               Return "(Unknown Function)"
         End Select
      Else
         Return "(Not Found)"
      End If
   End Function

   ''' <summary>
   ''' Unlike the other handlers there is no not-found check; whatever the manager returns for the
   ''' stint is passed straight back.
   ''' </summary>
   Public Function HandleStintFunction(aFunctionName As String, aFunctionParamValue As String) As String

      Select Case aFunctionName
         Case "StintIndex"
            Return myCarProfileManager.GetIndexForStint(aFunctionParamValue)
         Case Else
            Return "(Unknown Function)"
      End Select

   End Function

   ''' <summary>
   ''' Car lookups go through this helper so HandleCarFunction keys cars by number via
   ''' GetCarProfile.
   ''' </summary>
   Private Function GetCarByNumber(aCarID As String) As CarProfileItem
      Return myCarProfileManager.GetCarProfile(aCarID)
   End Function

   ''' <summary>
   ''' Entry point: builds a lexer, token stream and parser for the string, parses from the init
   ''' rule and evaluates the tree with a new visitor bound to the given dictionary and manager.
   ''' </summary>
   Shared Function ParseExpression(aFunctionString As String, anAliasDictionary As Dictionary(Of String, String()), aCarProfileManager As BaseCarProfileManager, aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode) As String
      Dim myLexer As ITokenSource
      Dim myTokenStream As CommonTokenStream
      Dim myParser As BrivoVikTextParser
      Dim myTree As IParseTree
      Dim myResult As String

      myLexer = New BrivoVikTextLexer(New AntlrInputStream(aFunctionString))

      myTokenStream = New CommonTokenStream(myLexer)

      myParser = New BrivoVikTextParser(myTokenStream)

      ' init is the start rule, so the root is an InitContext and VisitInit is the first override
      ' reached.
      myTree = myParser.init

      Dim myEvaluateExpvisitor As ProcessEscapedTextVisitor = New ProcessEscapedTextVisitor(aCarProfileManager, anAliasDictionary)
      myResult = myEvaluateExpvisitor.Visit(myTree)

      Return myResult
   End Function

   ''' <summary>
   ''' Alias name to value array, consulted only when a function's parameter is an ID.
   ''' </summary>
   Private myIDDictionary As Dictionary(Of String, String())
   ''' <summary>
   ''' Source for session, category, car, driver and stint data used by the handlers.
   ''' </summary>
   Private myCarProfileManager As BaseCarProfileManager
End Class
