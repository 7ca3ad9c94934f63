' Reads an entry-list PDF page by page with iTextSharp, splits each page's text into lines and
' turns the lines into timing messages. A line containing "N°" is a class header: it emits a
' ClassInformationMessage and sets the class for the lines after it. Any other line is searched
' with regular expressions for a car number, car text, driver names and the words that follow the
' tyre code. The first driver on a line is resolved through HandleDriverName_Recurse and later
' drivers through HandleDriverName; both query the shared DriverNameDatabaseManager. Messages come
' back in reading order, with each car's CompetitorMessage ahead of its DriverMessages.
Imports iTextSharp.text.pdf
Imports System.Text
Imports System.Text.RegularExpressions
Imports GalveZa.Core.Definitions.Communication.Messages

<BrivoVik.Core.Definitions.DataImport.Implementation.DataImporter("{9C4A2F61-3B7E-4D08-8E15-6A0B2C9D7F43}", "FIA Entry List (PDF)", "1.0.0")>
Public Class FIAEntryListImport
   Inherits BaseEntryListImporter

   ''' <summary>
   ''' Maps the raw class text taken from header lines; the raw text is passed as both arguments of
   ''' the lookup.
   ''' </summary>
   Private myCategoryAlias As CategoryAlias = New CategoryAlias
   ''' <summary>
   ''' Shared by both name resolvers, which split a name's words into a first-name part and a
   ''' last-name part for each query.
   ''' </summary>
   Private myDriverNameManager As DriverNameDatabaseManager = DriverNameDatabaseManager.GetDefaultManager()

   Public Overrides Function Importfile(ByVal aFilePath As String) As System.Collections.Generic.List(Of GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage)
      Dim theReturnList As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)

      Using reader As New iTextSharp.text.pdf.PdfReader(aFilePath)
         Dim numberOfPages As Integer = reader.NumberOfPages
         ' PdfReader numbers pages from 1.
         For page As Integer = 1 To numberOfPages
            '1) Create a strategy
            Dim strategy As iTextSharp.text.pdf.parser.ITextExtractionStrategy = New iTextSharp.text.pdf.parser.SimpleTextExtractionStrategy

            '2) Have the PDFReader process the content stream
            Dim s As String = iTextSharp.text.pdf.parser.PdfTextExtractor.GetTextFromPage(reader, page, strategy)
            s = System.Text.Encoding.UTF8.GetString(Encoding.Convert(Encoding.UTF8, Encoding.UTF8, Encoding.UTF8.GetBytes(s)))

            '3) Now process the string any way you like
            Dim theExtractedTextSplit() As String
            theExtractedTextSplit = s.Split(vbLf)
            ' Reset on every page, so competitor lines that come before the first header on a page
            ' get the class "Unknown" rather than the previous page's class.
            Dim theCurrentCategory As String = "Unknown"

            For i As Integer = 0 To theExtractedTextSplit.Count - 1
               Dim theCurrentLine As String = theExtractedTextSplit(i)

               If theCurrentLine.Contains("N°") Then
                  Dim theNatIndex As Integer = theCurrentLine.IndexOf(" NAT ")
                  ' Takes the text from index 3 up to " NAT ". A header line without " NAT " after
                  ' index 3 is skipped and the current class is kept.
                  If theNatIndex < 3 Then Continue For
                  ' "N° " is three characters, so the class is the text between it and " NAT ".
                  ' For example, "N° LMP2 NAT TEAM" has " NAT " at index 7, and Substring(3, 4)
                  ' gives "LMP2".
                  theCurrentCategory = theCurrentLine.Substring(3, theNatIndex - 3)
                  theCurrentCategory = myCategoryAlias.GetCategoryDescription(theCurrentCategory, theCurrentCategory)

                  Dim theClassInformationMessage = New ClassInformationMessage(theCurrentCategory, theCurrentCategory)
                  theReturnList.Add(theClassInformationMessage)
               Else
                  ' Strips whitespace, then any leading or trailing dashes, then the whitespace
                  ' those dashes exposed.
                  theCurrentLine = theCurrentLine.Trim.Trim("-").Trim

                  Dim theNumber As String = ""
                  Dim theCar As String = ""

                  ' Matches a 1 to 3 digit number, then words that are either two or more
                  ' non-space characters without parentheses or single digits, and ends at a tyre
                  ' code M, MICHELIN, D or DUNLOP followed by whitespace.
                  Dim theCarFilter As String = "\d{1,3}\s{1,2}(([\S-[\(\)]]{2,}|\d{1})\s{1,2})+(M|MICHELIN|D|DUNLOP)\s"

                  Dim theMatches As MatchCollection = Regex.Matches(theCurrentLine, theCarFilter)
                  ' When the line has several matches, the last one overwrites the number and car
                  ' text.
                  For x = 0 To theMatches.Count - 1
                     ' The number is the first word, and the last two words are dropped. For
                     ' example, "12 AAA BBB CCC M" splits into five parts, and words 1 to 2 give
                     ' "AAA BBB". A double space adds an empty part, which moves the cut by one.
                     Dim theArray = theMatches(x).ToString.Trim.Split(" ")
                     theNumber = theArray(0)
                     theCar = ""
                     For aNumber = 1 To theArray.Count - 3
                        theCar += theArray(aNumber) & " "
                     Next
                     theCar = theCar.Trim.Trim("*").Trim("°").Trim
                  Next

                  Dim theParsedDriverNames As List(Of String) = New List(Of String)
                  ' The match starts as far left as it can, up to five words before the bracketed
                  ' three-letter code, so it can take in words from earlier columns.
                  ' HandleDriverName_Recurse drops such leading words.
                  Dim theDriverNameFilter As String = "\S{2,}(\s{1,2}(\S{2,})){1,4}\s{1,2}\([A-Z]{3}\)(°|\*)?\s{1,2}(P|G|S|B)?"

                  Dim theDriverNameMatches As MatchCollection = Regex.Matches(theCurrentLine, theDriverNameFilter)
                  If theDriverNameMatches.Count > 0 Then
                     Dim theDriverNames As String() = theDriverNameMatches(0).ToString.Split(" ")

                     ' Keeps every part except the last two. For example, "Jean DUPONT (FRA) P"
                     ' gives [Jean, DUPONT]. Without the class letter, the trailing whitespace
                     ' leaves an empty last part, so the bracketed code is still removed.
                     Dim theNamesToAnalyze(theDriverNames.Count - 3) As String
                     Array.Copy(theDriverNames, theNamesToAnalyze, theDriverNames.Count - 2)

                     Dim theDriverName As String = HandleDriverName_Recurse(theNamesToAnalyze)
                     If theDriverName IsNot Nothing Then
                        theParsedDriverNames.Add(theDriverName)
                     End If
                  Else
                     ' Fallback for lines whose code has no brackets: the match must start with a
                     ' word whose later characters are not uppercase letters, and it must end with
                     ' P, G, S or B.
                     theDriverNameFilter = "\S{1}\P{Lu}+(\s{1,2}(\S{2,})){1,4}\s{1,2}[A-Z]{3}\s{1,2}(P|G|S|B)"
                     theDriverNameMatches = Regex.Matches(theCurrentLine, theDriverNameFilter)
                     If theDriverNameMatches.Count > 0 Then
                        Dim theDriverNames As String() = theDriverNameMatches(0).ToString.Split(" ")

                        Dim theNamesToAnalyze(theDriverNames.Count - 3) As String
                        Array.Copy(theDriverNames, theNamesToAnalyze, theDriverNames.Count - 2)

                        Dim theDriverName As String = HandleDriverName_Recurse(theNamesToAnalyze)
                        If theDriverName IsNot Nothing Then
                           theParsedDriverNames.Add(theDriverName)
                        End If
                     End If
                  End If

                  ' The tyre code must start the line or follow whitespace. The match then runs
                  ' over the following words and the first driver up to the bracketed code.
                  Dim theTyreFilter As String = "(?<!\S)(M|MICHELIN|D|DUNLOP)\s{1,2}((\S{2,}|-)\s{1,2})+\([A-Z]{3}\)(°|\*)?\s{1,2}(P|G|S|B)?"
                  Dim theTyreMatches As MatchCollection = Regex.Matches(theCurrentLine, theTyreFilter)
                  Dim theTyre As String = ""

                  ' Runs only when a driver was found, because the cut below uses the first
                  ' driver's word count.
                  If theTyreMatches.Count > 0 AndAlso theParsedDriverNames.Count > 0 Then
                     Dim theArray = theTyreMatches(0).ToString.Split(" ")
                     ' Takes the words between the tyre code and the driver. For example, "M Team
                     ' Alpha Jean DUPONT (FRA) P" has 7 parts, and with a two-word driver, words 1
                     ' to 2 give "Team Alpha". This assumes the resolved name has as many words as
                     ' the driver text on the line.
                     For aNumber = 1 To theArray.Count - 3 - theParsedDriverNames(0).Split(" ").Count
                        theTyre += theArray(aNumber) & " "
                     Next
                     theTyre = theTyre.Trim
                  ElseIf theParsedDriverNames.Count > 0 Then
                     ' Same cut for the bracketless form. This match begins with whitespace, so it
                     ' is trimmed before splitting.
                     theTyreFilter = "\s(M|MICHELIN|D|DUNLOP)\s{1,2}((\S{2,}|-)\s{1,2})+[A-Z]{3}\s{1,2}(P|G|S|B)"
                     theTyreMatches = Regex.Matches(theCurrentLine, theTyreFilter)
                     theTyre = ""

                     If theTyreMatches.Count > 0 Then
                        Dim theArray = theTyreMatches(0).ToString.Trim.Split(" ")
                        For aNumber = 1 To theArray.Count - 3 - theParsedDriverNames(0).Split(" ").Count
                           theTyre += theArray(aNumber) & " "
                        Next
                        theTyre = theTyre.Trim
                        theTyre = theTyre.Replace(" Hybrid", "") 'crappy fix for now.
                     End If
                  End If

                  ' Matches after the first come from whichever driver pattern produced the
                  ' current collection, and they go through the non-recursive resolver.
                  For x = 1 To theDriverNameMatches.Count - 1
                     Dim theDriverNames As String() = theDriverNameMatches(x).ToString.Split(" ")

                     Dim theNamesToAnalyze(theDriverNames.Count - 3) As String
                     Array.Copy(theDriverNames, theNamesToAnalyze, theDriverNames.Count - 2)

                     Dim theDriverName As String = HandleDriverName(theNamesToAnalyze)
                     If theDriverName IsNot Nothing Then
                        theParsedDriverNames.Add(theDriverName)
                     End If
                  Next

                  ' Only a line that yields a car number produces messages; drivers found on any
                  ' other line are discarded.
                  If theNumber <> "" Then
                     ' An empty car text or tyre-following text is sent as the same marker string
                     ' as Globals.IGNORE_FIELD_STRING.
                     Dim theCompetitorMessage As CompetitorMessage = New CompetitorMessage(theNumber,
                                                                                           theNumber,
                                                                                           1, 0, theCurrentCategory,
                                                                                           IIf(theCar = "", "%^&*&^%", theCar),
                                                                                           IIf(theTyre = "", "%^&*&^%", theTyre))
                     theReturnList.Add(theCompetitorMessage)

                     For Each aDriver In theParsedDriverNames
                        Dim theDriverMessage As DriverMessage = New DriverMessage("", aDriver,
                                                                                  theNumber, False)
                        theReturnList.Add(theDriverMessage)
                     Next
                  End If

               End If

            Next
         Next
      End Using

      Return theReturnList
   End Function

   ''' <summary>
   ''' Resolves a split name with the database. It returns Nothing for no words or for two words not
   ''' found; the caller then drops that driver.
   ''' </summary>
   Private Function HandleDriverName(aString() As String) As String
      If (aString.Count = 0) Then
         Return Nothing
      ElseIf (aString.Count = 1) Then
         Return aString(0)
      ElseIf aString.Count = 2 Then
         Dim theNewDriver As DriverNameDatabaseItem = myDriverNameManager.GetDriverByFirstAndLastName(aString(0), aString(1))
         If theNewDriver Is Nothing Then
            Return Nothing
         End If
         Return theNewDriver.GetAlKamelName()
      Else
         ' Tries every split point in turn, with the first i words as the first name and the rest
         ' as the last name, and returns the first hit. For example, [Jean, Pierre, DUPONT] tries
         ' ("Jean", "Pierre DUPONT"), then ("Jean Pierre", "DUPONT").
         For i As Integer = 1 To aString.Count - 1
            Dim theFirstName As String = ""
            Dim theSecondName As String = ""

            For x = 0 To i - 1
               theFirstName += aString(x) & " "
            Next
            theFirstName = theFirstName.Trim
            For x = i To aString.Count - 1
               theSecondName += aString(x) & " "
            Next
            theSecondName = theSecondName.Trim

            Dim theNewDriver As DriverNameDatabaseItem = myDriverNameManager.GetDriverByFirstAndLastName(theFirstName, theSecondName)
            If theNewDriver IsNot Nothing Then
               Return theNewDriver.GetAlKamelName()
            End If
         Next
      End If

      ' Reached only with three or more words and no hit. The first word is kept as it is and the
      ' rest are uppercased, so [Jean, Pierre, Dupont] gives "Jean PIERRE DUPONT".
      Dim theFinalDriverName As String = aString(0) & " "
      For x = 1 To aString.Count - 1
         theFinalDriverName += aString(x).ToUpper & " "
      Next
      theFinalDriverName = theFinalDriverName.Trim

      Return theFinalDriverName
   End Function

   ''' <summary>
   ''' Entry point that marks the call as top level, so only this level builds a fallback name.
   ''' </summary>
   Private Function HandleDriverName_Recurse(aString() As String) As String
      Return HandleDriverName_Recurse(aString, True)
   End Function

   ''' <summary>
   ''' Tries shorter tails of the word list before splitting the whole list. For [a, b, c, d], it
   ''' looks up (c, d) first, then the splits of [b, c, d], then the splits of [a, b, c, d]. This
   ''' discards leading words taken from other columns.
   ''' </summary>
   Private Function HandleDriverName_Recurse(aString() As String, anIsTopLevel As Boolean) As String
      If (aString.Count = 0) Then
         Return Nothing
      ElseIf (aString.Count = 1) Then
         Return aString(0)
      ElseIf aString.Count = 2 Then
         Dim theNewDriver As DriverNameDatabaseItem = myDriverNameManager.GetDriverByFirstAndLastName(aString(0), aString(1))
         If theNewDriver Is Nothing Then
            If anIsTopLevel Then
               ' At top level, an unknown two-word name is returned as "First LAST".
               Return aString(0).Trim() & " " & aString(1).Trim().ToUpper()
            End If
            Return Nothing
         End If
         Return theNewDriver.GetAlKamelName()
      Else
         ' Copies every word except the first into an array one shorter.
         Dim theTempArray(aString.Count - 2) As String
         Array.Copy(aString, 1, theTempArray, 0, aString.Count - 1)
         Dim theResult As String = HandleDriverName_Recurse(theTempArray, False)
         If theResult IsNot Nothing Then
            Return theResult
         End If

         For i As Integer = 1 To aString.Count - 1
            Dim theFirstName As String = ""
            Dim theSecondName As String = ""

            For x = 0 To i - 1
               theFirstName += aString(x) & " "
            Next
            theFirstName = theFirstName.Trim
            For x = i To aString.Count - 1
               theSecondName += aString(x) & " "
            Next
            theSecondName = theSecondName.Trim

            Dim theNewDriver As DriverNameDatabaseItem = myDriverNameManager.GetDriverByFirstAndLastName(theFirstName, theSecondName)
            If theNewDriver IsNot Nothing Then
               Return theNewDriver.GetAlKamelName()
            End If
         Next

         If anIsTopLevel Then
            If aString.Count > 2 Then
               ' This branch always has three or more words, so with no hit the last two words are
               ' returned with the last one uppercased, e.g. "c D".
               Return aString(aString.Count - 2).Trim() & " " & aString(aString.Count - 1).Trim().ToUpper()
            ElseIf aString.Count = 1 Then
               Return aString(0)
            End If
         End If
         Return Nothing
      End If
   End Function

End Class
