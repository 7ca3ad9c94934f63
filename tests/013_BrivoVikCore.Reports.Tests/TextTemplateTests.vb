Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports Xunit

''' <summary>
''' Titles and labels of report templates: {Function(alias)} parts are substituted from the
''' aliases of the report, a nested call's result becoming the outer call's argument.
''' </summary>
Public Class TextTemplateTests

    ''' <summary>
    ''' The text is handed to ProcessEscapedTextVisitor with a default car profile manager and the
    ''' standalone mode. What comes back is the text with every braced part replaced.
    ''' </summary>
    Private Shared Function Substitute(aText As String, anAliases As Dictionary(Of String, String())) As String
        Return ProcessEscapedTextVisitor.ParseExpression(aText, anAliases, New ServerCarProfileManager(1), BrivoVikCoreGlobals.eSoftwareMode.STANDALONE_SOFTWARE)
    End Function

    <Fact>
    Public Sub ATitleWithNestedFunctionsIsSubstitutedFromTheAliases()
        ' BestX1 holds two values, and the expected title shows only the first, "5", being
        ' written.
        Dim lAliases As New Dictionary(Of String, String()) From {{"BestX1", {"5", "10"}}, {"SectorName1", {"S2"}}}

        ' The inner call yields "S2" for SectorName1. The outer call over that result gives "S2"
        ' again, and the text around the braces is kept unchanged.
        Assert.Equal("Best 5 Avg - S2 Raising Average",
                     Substitute("Best {DirectSubstitution(BestX1)} Avg - {DirectSubstitution(DirectSubstitution(SectorName1))} Raising Average", lAliases))
    End Sub

    <Fact>
    Public Sub AMissingAliasOrAnUnknownFunctionIsWrittenIntoTheText()
        Dim lAliases As New Dictionary(Of String, String()) From {{"BestX1", {"5"}}, {"Empty", New String() {}}}

        ' The message differs in case: "(Not Found)" for an alias that is absent, "(Not found)"
        ' for an alias present with no values.
        Assert.Equal("Best (Not Found) Avg", Substitute("Best {DirectSubstitution(BestX2)} Avg", lAliases))
        Assert.Equal("Best (Not found) Avg", Substitute("Best {DirectSubstitution(Empty)} Avg", lAliases))
        Assert.Equal("Best (Unknown Function) Avg", Substitute("Best {NoSuchFunction(BestX1)} Avg", lAliases))
    End Sub

End Class
