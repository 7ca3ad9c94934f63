' Imports a comma-separated entry list. The header row locates "Driver N Name" and "Driver N
' Report Name" columns, and every later row yields a CompetitorMessage followed by DriverMessages.
' Car fields sit at fixed column positions. The class of every row is collected, and one
' ClassInformationMessage per distinct class is put at the front of the result.
' myListOfDriverIndexes is instance state, rebuilt at the start of each import.
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.Drawing
Imports System.Text.RegularExpressions

<BrivoVik.Core.Definitions.DataImport.Implementation.DataImporter("{5B0E8C3A-6F1D-4C52-9A77-2E4D1B8F6C10}", "Entry List (CSV)", "1.0.0")>
Public Class HHCSVEntryListImport
   Inherits BaseEntryListImporter

   ''' <summary>
   ''' Fixed car column positions; the row code below uses the same positions as literals.
   ''' </summary>
   Private Const CAR_ID_INDEX As Integer = 0
   Private Const CAR_REPORT_NAME_INDEX As Integer = 1
   Private Const CLASS_INDEX As Integer = 2
   Private Const TYRE_MANUFACTURER_INDEX As Integer = 3
   Private Const TEAM_NAME_INDEX As Integer = 4
   Private Const CAR_MAKE_INDEX As Integer = 5
   Private Const CAR_COLOUR_INDEX As Integer = 6

   ''' <summary>
   ''' Slot N-1 holds the columns for driver N; a slot's columns stay -1 when the header has no
   ''' matching column.
   ''' </summary>
   Private myListOfDriverIndexes As List(Of DriverNameIndexRecord) = New List(Of DriverNameIndexRecord)

   Private Class DriverNameIndexRecord
      Property NameIndex As Integer = -1
      Property ReportNameIndex As Integer = -1
   End Class

   Private Class DriverNameRecord
      Property DriverName As String
      Property DriverReportName As String
   End Class

   Public Overrides Function Importfile(ByVal aFilePath As String) As System.Collections.Generic.List(Of GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage)
      ' Decoded as ISO-8859-15 rather than the default UTF-8.
      Dim theFileContents() As String = System.IO.File.ReadAllLines(aFilePath, System.Text.Encoding.GetEncoding("iso-8859-15"))
      Dim theReturnList As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)

      If theFileContents.Count = 0 Then
         Return theReturnList
      End If

      Dim theClassList As List(Of String) = New List(Of String)

      myListOfDriverIndexes.Clear()
      ' Fields are split on every comma; quotes get no special treatment.
      Dim theHeaderLine() As String = theFileContents(0).Split(",")
      For i As Integer = 0 To theHeaderLine.Count - 1
         ' "Driver 1 Report Name" does not match this pattern, because " Name" must follow the
         ' number directly, so report-name columns reach the else branch.
         Dim theMatches As MatchCollection = Regex.Matches(theHeaderLine(i), "Driver (\d+) Name")
         If theMatches.Count > 0 Then
            Dim theIndex As Integer
            If Integer.TryParse(theMatches(0).Groups(1).Value, theIndex) Then
               Dim theIndexString As String = theIndex
               ' Pads the list so driver numbers need not be contiguous. For example, a lone
               ' "Driver 3 Name" at column 9 gives three slots, with only slot 2 set to 9.
               While myListOfDriverIndexes.Count < theIndex
                  myListOfDriverIndexes.Add(New DriverNameIndexRecord)
               End While
               myListOfDriverIndexes(theIndex - 1).NameIndex = i
            End If
         Else
            theMatches = Regex.Matches(theHeaderLine(i), "Driver (\d+) Report Name")
            If theMatches.Count > 0 Then
               Dim theIndex As Integer
               If Integer.TryParse(theMatches(0).Groups(1).Value, theIndex) Then
                  Dim theIndexString As String = theIndex
                  While myListOfDriverIndexes.Count < theIndex
                     myListOfDriverIndexes.Add(New DriverNameIndexRecord)
                  End While
                  myListOfDriverIndexes(theIndex - 1).ReportNameIndex = i
               End If
            End If
         End If
      Next

      For i As Integer = 1 To theFileContents.Count - 1
         Dim theArray = theFileContents(i).Split(",")
         Dim theCarID As String = ""
         ' Rows with a missing or empty class column count under "Unknown".
         Dim theClassNumber As String = "Unknown"
         Dim theTeamName As String = ""
         Dim theCarModel As String = ""
         Dim theCarReportName As String = ""
         Dim theDriverNameRecords As List(Of DriverNameRecord) = New List(Of DriverNameRecord)

         ' A field is read only if the row has that many columns and the field is non-empty; a
         ' whitespace-only field becomes "" after trimming.
         If theArray.Count > 0 AndAlso (theArray(0) <> "") Then
            theCarID = theArray(0).Trim
         End If
         If theArray.Count > 2 AndAlso (theArray(2) <> "") Then
            theClassNumber = theArray(2).Trim
         End If
         If theArray.Count > 4 AndAlso (theArray(4) <> "") Then
            theTeamName = theArray(4).Trim
         End If
         If theArray.Count > 5 AndAlso (theArray(5) <> "") Then
            theCarModel = theArray(5).Trim
         End If
         If theArray.Count > 1 AndAlso (theArray(1) <> "") Then
            theCarReportName = theArray(1).Trim
         End If
         ' The report name falls back to the car ID.
         If theCarReportName = "" Then
            theCarReportName = theCarID
         End If
         Dim theColor As Color = Color.Empty
         If theArray.Count > 6 AndAlso (theArray(6) <> "") Then
            Try
               ' Accepts HTML forms such as "#FF0000" or named colours; unreadable text leaves
               ' Color.Empty.
               theColor = ColorTranslator.FromHtml(theArray(6))
            Catch ex As Exception
               'unlikely to happen but in case, carry on without setting colour.
            End Try
         End If

         For x = 0 To myListOfDriverIndexes.Count - 1
            If ((myListOfDriverIndexes(x).NameIndex >= 0) AndAlso (theArray.Count > myListOfDriverIndexes(x).NameIndex)) Then
               ' Pads the records so slot x matches driver x+1. Padding records keep a Nothing
               ' name.
               While theDriverNameRecords.Count < x + 1
                  theDriverNameRecords.Add(New DriverNameRecord)
               End While
               theDriverNameRecords(x).DriverName = theArray(myListOfDriverIndexes(x).NameIndex).Trim
               If ((myListOfDriverIndexes(x).ReportNameIndex >= 0) AndAlso (theArray.Count > myListOfDriverIndexes(x).ReportNameIndex)) Then
                  theDriverNameRecords(x).DriverReportName = theArray(myListOfDriverIndexes(x).ReportNameIndex).Trim
               Else
                  ' Without a report-name column, the report name copies the driver name.
                  theDriverNameRecords(x).DriverReportName = theDriverNameRecords(x).DriverName
               End If
            End If
         Next

         ' Classes are recorded even for rows without a car ID, so a blank trailing line adds
         ' "Unknown".
         If Not theClassList.Contains(theClassNumber) Then
            theClassList.Add(theClassNumber)
         End If
         If theCarID <> "" Then

            ' An empty team or model is sent as the IGNORE_FIELD_STRING marker.
            Dim theCompetitorMessage As CompetitorMessage = New CompetitorMessage(theCarID, theCarID, 1, 0, theClassNumber,
                                                                                  IIf(theTeamName = "", "%^&*&^%", theTeamName),
                                                                                  IIf(theCarModel = "", "%^&*&^%", theCarModel),
                                                                                  theColor, theCarReportName)

            theReturnList.Add(theCompetitorMessage)

            For Each aDriver In theDriverNameRecords
               ' In VB, Nothing compares equal to "", so padding records and blank names are both
               ' skipped.
               If aDriver.DriverName <> "" Then
                  Dim theDriverMessage As DriverMessage = New DriverMessage("", aDriver.DriverName,
                                                                            theCarID, False, aDriver.DriverReportName)
                  theReturnList.Add(theDriverMessage)
               End If
            Next


         End If

      Next

      ' Walking backwards and inserting at 0 keeps first-seen order: for [A, B], B is inserted and
      ' then A goes in front of it.
      For i As Integer = theClassList.Count - 1 To 0 Step -1
         Dim theClassInformationMessage = New ClassInformationMessage(theClassList(i), theClassList(i))
         theReturnList.Insert(0, theClassInformationMessage)
      Next

      Return theReturnList
   End Function

End Class
