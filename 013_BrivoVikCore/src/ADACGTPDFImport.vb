' Imports lap timing for a three-sector track from a sector list, either a PDF or a
' semicolon-separated CSV, plus an optional pit stop list. The laps go into the cars of
' myListOfCars. StartDataImport picks the PDF or CSV reader by file extension, sorts each car's
' laps by lap number and calls SetElapsedTime. It then matches pit stops to laps by elapsed time
' and fills in missing driver names around them. Finally it orders the laps across all cars and
' turns them into timing messages, together with a track description from
' CreateDefault3SectorTrack. The myHasSectorSpeed flag, set while CSV rows are read, decides which
' speed traps that description declares, so the track must be built after the laps are read.
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.DataContainers
Imports HNC = BeldeVel.Core.NETStandard
Imports HTC = GalveZa.Core
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The attribute gives the importer an identifier, a display name and a version string.
''' </summary>
<BrivoVik.Core.Definitions.DataImport.Implementation.DataImporterAttribute("{FA35CCA6-D7CA-4C25-A2BC-142122B0AAE5}","Old ADAC GT","1.0.0")>
Public Class ADACGTPDFImport : Inherits AbstractCSVImporter : Implements IDataImporter
  ''' <summary>
  ''' Set to True in GetListOfImportCarsCSV when any lap has a positive S1 speed, and never set back
  ''' to False in this class; CreateDefault3SectorTrack reads it to decide whether Sp1 to Sp3 traps
  ''' are declared.
  ''' </summary>
  Private myHasSectorSpeed As Boolean
#Region "CSV Column Indices"
  ''' <summary>
  ''' Zero-based field positions in a semicolon-split sector list row; DRIVER_ID_COL_INDEX is the
  ''' highest, so rows with fewer than 19 fields are skipped, and fields 6, 8, 11 and 14 are never
  ''' read.
  ''' </summary>
  Const CAR_NUMBER_COL_INDEX As Integer = 0
  Const CATEGORY_COL_INDEX As Integer = 1
  Const DRIVER_1_COL_INDEX As Integer = 2
  Const DRIVER_2_COL_INDEX As Integer = 3
  Const CAR_MAKE_COL_INDEX As Integer = 4
  Const LAP_NUMBER_COL_INDEX As Integer = 5
  Const LAP_TIME_COL_INDEX As Integer = 7
  Const S1_TIME_COL_INDEX As Integer = 9
  Const S2_TIME_COL_INDEX As Integer = 12
  Const S3_TIME_COL_INDEX As Integer = 15

  ''' <summary>
  ''' Each sector's speed sits in the field right after that sector's time (9 and 10, 12 and 13, 15
  ''' and 16).
  ''' </summary>
  Const S1_SPEED_COL_INDEX As Integer = 10
  Const S2_SPEED_COL_INDEX As Integer = 13
  Const S3_SPEED_COL_INDEX As Integer = 16
  Const SPEED_TRAP_COL_INDEX As Integer = 17

  ''' <summary>
  ''' A value of 2 in this field selects the second driver field; any other value, or a value that
  ''' won't parse, selects the first.
  ''' </summary>
  Const DRIVER_ID_COL_INDEX As Integer = 18

#End Region

#Region "PitStopCSV Column Indices"
  ''' <summary>
  ''' Fields of a pit stop CSV row; the car number is field 0, fields 2 and 5 are not read, and rows
  ''' need at least seven fields because OUT_TIME_COLUMN_INDEX is 6.
  ''' </summary>
  Const IN_DRIVER_COLUMN_INDEX As Integer = 1
  Const OUT_DRIVER_COLUMN_INDEX As Integer = 4
  Const IN_TIME_COLUMN_INDEX As Integer = 3
  Const OUT_TIME_COLUMN_INDEX As Integer = 6
#End Region

  Public Sub New()

  End Sub

  ''' <summary>
  ''' The order of the descriptions matches the path order StartDataImport expects: index 0 is the
  ''' sector list, flagged True, and index 1 is the pit stop list, flagged False.
  ''' </summary>
  Public ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
    Get
      Return New Object() {New Definitions.DataImport.Implementation.ProtocolFileDescription("Sector List", "(PDF,CSV)|*.pdf;*.csv", True),
                           New Definitions.DataImport.Implementation.ProtocolFileDescription("Pit Stop List", "(PDF,CSV)|*.pdf;*.csv", False)}
    End Get
  End Property

  ''' <summary>
  ''' The same two file descriptions as for timed sessions, so race and timed imports accept
  ''' identical inputs.
  ''' </summary>
  Public ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
    Get
      Return New Object() {New Definitions.DataImport.Implementation.ProtocolFileDescription("Sector List", "(PDF,CSV)|*.pdf;*.csv", True),
                           New Definitions.DataImport.Implementation.ProtocolFileDescription("Pit Stop List", "(PDF,CSV)|*.pdf;*.csv", False)}
    End Get
  End Property

  Public Function StartDataImport(aFilePaths() As String,
                                  aStartNewSession As Boolean,
                                  aSessionType As Definitions.Enums.eSessionType,
                                  aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport

    ' The sector list path must be present; an empty array throws here.
    Dim lProtocolFilePath As String = aFilePaths(0)
    Dim lPitStopFile As String = ""
    ' A second path is optional; when it is absent, lPitStopFile stays empty and the whole pit
    ' stop step is skipped.
    If aFilePaths.Count > 1 Then
      lPitStopFile = aFilePaths(1)
    End If

    ' The extension is lowercased before comparing, so ".PDF" also takes the PDF path; every other
    ' extension is read as CSV.
    If System.IO.Path.GetExtension(lProtocolFilePath).ToLower = ".pdf" Then
      GetListOfImportCarsPDF(lProtocolFilePath, True)
    Else
      GetListOfImportCarsCSV(lProtocolFilePath)
    End If

    'sort laps
    For Each lCar As ImportCar In myListOfCars
      ' Sorting must happen before SetElapsedTime, because neither reader keeps laps in order: PDF
      ' laps are appended in page order, and the CSV reader puts a replaced lap at the end of the
      ' list.
      lCar.ListOfLaps.Sort(Function(x, y) x.LapNumber.CompareTo(y.LapNumber))
    Next

    ' Elapsed times must be set before pit stops are matched, because GetLapIndexClosestToET
    ' compares each lap's ElapsedTime with the pit-in time.
    SetElapsedTime(myListOfCars)

    If lPitStopFile <> "" Then
      Dim lPitStopList As List(Of ImportPitStop)

      ' The pit stop file is dispatched by its own extension, so a PDF sector list may be paired
      ' with a CSV pit stop list and the other way round.
      If System.IO.Path.GetExtension(lPitStopFile).ToLower = ".pdf" Then
        lPitStopList = ReadPitStopListPDF(lPitStopFile)
      Else
        lPitStopList = ReadPitStopListCSV(lPitStopFile)
      End If

      AddPitStopsToCars(lPitStopList)
    End If


    ' The track description is built only now, after all rows are read, so myHasSectorSpeed
    ' already reflects the imported data; the session name is the sector list's file name without
    ' its extension.
    Dim lOrderedListOfLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)
    Dim lResult As New DataImportResult
    lResult.TimingMessages = GetHHMessages(System.IO.Path.GetFileNameWithoutExtension(aFilePaths(0)), myListOfCars, lOrderedListOfLaps, CreateDefault3SectorTrack, aStartNewSession, aSessionType)

    Return lResult
  End Function

  ''' <summary>
  ''' Works in two passes. First, each pit stop is tied to the lap nearest its pit-in time, and its
  ''' in-driver is written back over laps that have no driver. Second, each car's trailing laps that
  ''' still have no driver take the out-driver of that car's last pit stop.
  ''' </summary>
  Private Sub AddPitStopsToCars(ByVal aPitStopList As List(Of ImportPitStop))
    If aPitStopList.Count > 0 Then
      For Each lPitStop As ImportPitStop In aPitStopList
        ' Pit stops with a negative pit-in time are ignored, both for attaching and for naming
        ' drivers.
        If lPitStop.PitInTime < 0 Then
          Continue For
        End If

        Dim lCar As ImportCar = GetImportCar(lPitStop.CarID)

        ' For a car with no laps this returns -1.
        Dim lLapIndexCosestTo_lPitStopPitInTime As Integer = GetLapIndexClosestToET(lCar.ListOfLaps, lPitStop.PitInTime)
        ' The check also skips index 0, so a stop whose nearest lap is the car's first lap is
        ' neither attached nor used for driver names.
        If lLapIndexCosestTo_lPitStopPitInTime <= 0 Then Continue For

        ' A stop is attached to the lap only when its pit-out time is non-negative, but its
        ' in-driver is still used for the back-fill below.
        If lPitStop.PitOutTime >= 0 Then
          lCar.ListOfLaps(lLapIndexCosestTo_lPitStopPitInTime).PitStop = lPitStop
        End If

        ' Walks backwards from the matched lap, filling laps whose driver is "Unknown" or empty,
        ' and stops at the first lap that already has a driver; for example, if the match is lap
        ' index 4, laps 2 to 4 are unnamed and lap 1 is named, then laps 2, 3 and 4 get InDriver.
        For i As Integer = lLapIndexCosestTo_lPitStopPitInTime To 0 Step -1
          If lCar.ListOfLaps(i).Driver = "Unknown" Or lCar.ListOfLaps(i).Driver = "" Then
            lCar.ListOfLaps(i).Driver = lPitStop.InDriver
          Else
            Exit For
          End If
        Next
      Next

      ' Cars whose last lap already has a driver are left alone; only the unnamed run at the end
      ' of the list gets filled.
      For Each lCar As ImportCar In myListOfCars
        If lCar.ListOfLaps.Count <= 0 Then Continue For
        If lCar.ListOfLaps(lCar.ListOfLaps.Count - 1).Driver <> "Unknown" AndAlso lCar.ListOfLaps(lCar.ListOfLaps.Count - 1).Driver <> "" Then Continue For
        ' This is the car's last stop in list order, so it can be a stop the first pass skipped
        ' for a negative pit-in time.
        Dim lLastPitStop As ImportPitStop = GetLastPitStopForCar(lCar.CarID, aPitStopList)
        If lLastPitStop Is Nothing Then Continue For
        For i As Integer = lCar.ListOfLaps.Count - 1 To 0 Step -1
          If lCar.ListOfLaps(i).Driver = "Unknown" Or lCar.ListOfLaps(i).Driver = "" Then
            lCar.ListOfLaps(i).Driver = lLastPitStop.OutDriver
          Else
            Exit For
          End If
        Next
      Next

    End If

  End Sub


  ''' <summary>
  ''' Runs the same steps as StartDataImport, but takes both the laps and the pit stops from the
  ''' single PDF at aFilePaths(0), with the pit stop matching written inline rather than through
  ''' AddPitStopsToCars.
  ''' </summary>
  Private Function StartDataImportPdf(aFilePaths() As String,
                                      aStartNewSession As Boolean,
                                      aSessionType As Definitions.Enums.eSessionType,
                                      aMergeSessions As Boolean) As DataImportResult

    GetListOfImportCarsPDF(aFilePaths(0), True)

    'sort laps
    For Each lCar As ImportCar In myListOfCars
      lCar.ListOfLaps.Sort(Function(x, y) x.LapNumber.CompareTo(y.LapNumber))
    Next

    SetElapsedTime(myListOfCars)


    ' The same file is read a second time; only its pages containing "Pit Stops" give pit stop
    ' rows.
    Dim lPitStopList As List(Of ImportPitStop) = ReadPitStopListPDF(aFilePaths(0))

    If lPitStopList.Count > 0 Then
      For Each lPitStop As ImportPitStop In lPitStopList
        If lPitStop.PitInTime < 0 Then
          Continue For
        End If

        Dim lCar As ImportCar = GetImportCar(lPitStop.CarID)

        Dim lLapIndexCosestTo_lPitStopPitInTime As Integer = GetLapIndexClosestToET(lCar.ListOfLaps, lPitStop.PitInTime)
        ' As in AddPitStopsToCars, an index of 0 or -1 leaves the stop unused.
        If lLapIndexCosestTo_lPitStopPitInTime <= 0 Then Continue For

        If lPitStop.PitOutTime >= 0 Then
          lCar.ListOfLaps(lLapIndexCosestTo_lPitStopPitInTime).PitStop = lPitStop
        End If

        For i As Integer = lLapIndexCosestTo_lPitStopPitInTime To 0 Step -1
          If lCar.ListOfLaps(i).Driver = "Unknown" Or lCar.ListOfLaps(i).Driver = "" Then
            lCar.ListOfLaps(i).Driver = lPitStop.InDriver
          Else
            Exit For
          End If
        Next
      Next
      ' Same trailing back-fill as in AddPitStopsToCars, using the last stop of each car in
      ' lPitStopList.
      For Each lCar As ImportCar In myListOfCars
        If lCar.ListOfLaps.Count <= 0 Then Continue For
        If lCar.ListOfLaps(lCar.ListOfLaps.Count - 1).Driver <> "Unknown" AndAlso lCar.ListOfLaps(lCar.ListOfLaps.Count - 1).Driver <> "" Then Continue For
        Dim lLastPitStop As ImportPitStop = GetLastPitStopForCar(lCar.CarID, lPitStopList)
        If lLastPitStop Is Nothing Then Continue For
        For i As Integer = lCar.ListOfLaps.Count - 1 To 0 Step -1
          If lCar.ListOfLaps(i).Driver = "Unknown" Or lCar.ListOfLaps(i).Driver = "" Then
            lCar.ListOfLaps(i).Driver = lLastPitStop.OutDriver
          Else
            Exit For
          End If
        Next
      Next
    End If

    Dim lOrderedListOfLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)
    Dim lResult As New DataImportResult
    lResult.TimingMessages = GetHHMessages(System.IO.Path.GetFileNameWithoutExtension(aFilePaths(0)), myListOfCars, lOrderedListOfLaps, CreateDefault3SectorTrack, aStartNewSession, aSessionType)

    Return lResult
  End Function

  ''' <summary>
  ''' Reads every page. Pages containing "Result List" give each car's team and make, and pages
  ''' containing "Sector List" give laps. lLastCar is kept across pages, so lap lines at the top of
  ''' a page still belong to the car whose header came last on an earlier page.
  ''' </summary>
  Private Sub GetListOfImportCarsPDF(ByVal aFilePath As String, ByVal aDetectPitStops As Boolean)
    Using reader As New iTextSharp.text.pdf.PdfReader(aFilePath)
      Dim lNumberOfPages As Integer = reader.NumberOfPages
      Dim lLastCar As ImportCar = Nothing
      For lPage As Integer = 1 To lNumberOfPages
        Dim lStrategy As New iTextSharp.text.pdf.parser.SimpleTextExtractionStrategy()
        Dim lCurrentText As String = iTextSharp.text.pdf.parser.PdfTextExtractor.GetTextFromPage(reader, lPage, lStrategy)
        ' Encodes the text to UTF-8 bytes and decodes it again; characters UTF-8 cannot represent,
        ' such as lone surrogates, come back as replacement characters.
        lCurrentText = Encoding.UTF8.GetString(Encoding.Convert(Encoding.UTF8, Encoding.UTF8, Encoding.UTF8.GetBytes(lCurrentText)))

        ' "Result List" is tested first, so a page containing both phrases is read only for team
        ' and make.
        If lCurrentText.Contains("Result List") Then
          Dim lListOfLines() As String = lCurrentText.Split(vbLf)
          For i As Integer = 0 To lListOfLines.Count - 1
            ' The pattern is an optional position number, the car number (group 2), the team name
            ' up to a bracketed three-capital-letter code (group 3), then the make (group 4),
            ' followed by a number of up to three digits. For example, "3 17 Team Name (ABC) Make
            ' Model 24 1:40.123" gives car "17", team "Team Name " with its trailing space kept,
            ' and make "Make Model".
            Dim lMatches As MatchCollection = Regex.Matches(lListOfLines(i), "^(\d{1,3}\s)?(\d{1,3})\s([\w\s.-]+)\([A-Z]{3}\)\s(([\w\s.-]|\d)+)\s\d{1,3}\s")
            If lMatches.Count > 0 Then
              Dim lMainMatch As Match = lMatches(0)
              Dim lMainCarIDString As String = lMainMatch.Groups(2).Value
              Dim lMainTeamName As String = lMainMatch.Groups(3).Value
              Dim lMainCarMake As String = lMainMatch.Groups(4).Value
              Dim lMainCar As ImportCar = GetImportCar(lMainCarIDString)
              lMainCar.CarID = lMainCarIDString
              lMainCar.TeamName = lMainTeamName
              lMainCar.CarMake = lMainCarMake
            End If
          Next
        ElseIf lCurrentText.Contains("Sector List") Then
          Dim lListOfLines() As String = lCurrentText.Split(vbLf)
          For i As Integer = 0 To lListOfLines.Count - 1
            ' A car header has the form "number name, ABC / name, ABC theoretical besttime"; only
            ' headers with two names match, and the car number in group 1 decides which car the
            ' following lap lines go to.
            Dim lSearchCarNameMatches As MatchCollection = Regex.Matches(lListOfLines(i), "(\d{1,3}) ([\w-\s]+), [A-Z]{3} / ([\w-\s]+), [A-Z]{3} theoretical besttime")
            If lSearchCarNameMatches.Count > 0 Then
              Dim lSearchCarID As String = lSearchCarNameMatches(0).Groups(1).Value

              lLastCar = GetImportCar(lSearchCarID)
              Continue For
            Else
              ' Lines before the first matching car header on any page are ignored.
              If lLastCar Is Nothing Then Continue For

            End If

            ' Matches a line holding two laps side by side. On the left: lap number (group 1), lap
            ' time (group 2), three sector times each with an optional number (group 5 captures),
            ' then an optional number used as top speed (group 9). On the right: lap number (group
            ' 10), lap time (group 11), two sector times (group 14 captures), the third sector
            ' time (group 18) and an optional trailing number used as top speed (group 20).
            Dim lsplitMatches As MatchCollection = Regex.Matches(lListOfLines(i), "^(\d{1,3})\s((\d{1,3}:)?\d{2}\.\d{3})\s(((\d{1,3}:)?\d{1,2}\.\d{3})\s(\d{1,3}\s)?){3}((\d{1,3})\s)?(\d{1,3})\s((\d{1,3}:)?\d{2}\.\d{3})\s(((\d{1,3}:)?\d{1,2}\.\d{3})\s(\d{1,3}\s)?){2}(((\d{1,3}:)?\d{1,2}\.\d{3})\s\d{1,3}?)(\s(\d{1,3}))?$")
            If lsplitMatches.Count > 0 Then
              Dim lSearchSplitMatch As Match = lsplitMatches(0)
              Dim lLapNumberString As String = lSearchSplitMatch.Groups(1).Value   'lap number
              Dim lLapTimeString As String = lSearchSplitMatch.Groups(2).Value   'lap time
              ' Captures of a repeated group come in repetition order, so capture 0, 1 and 2 are
              ' S1, S2 and S3. The optional number after each sector time is matched but not
              ' stored.
              Dim lS1SectorTimeString As String = lSearchSplitMatch.Groups(5).Captures(0).Value   'S1 sector time
              Dim lS2SectorTimeString As String = lSearchSplitMatch.Groups(5).Captures(1).Value   'S2 sector time
              Dim lS3SectorTimeString As String = lSearchSplitMatch.Groups(5).Captures(2).Value   'S3 sector time

              Dim lTopSpeedTrapString As String = lSearchSplitMatch.Groups(9).Value 'topspeed

              Dim lLapTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lLapTimeString)
              Dim lS1SectorTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lS1SectorTimeString)
              Dim lS2SectorTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lS2SectorTimeString)
              Dim lS3SectorTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lS3SectorTimeString)
              Dim lTopSpeed As Integer = -1

              Dim lLapNumberInt As Integer
              ' PDF laps are appended without removing an earlier lap with the same number, unlike
              ' the CSV reader.
              If Integer.TryParse(lLapNumberString, lLapNumberInt) Then
                Dim lImportLap As New ImportLap(lLastCar.CarID)
                lImportLap.LapNumber = lLapNumberInt
                lImportLap.LapTime = lLapTime
                lImportLap.ListOfSectors.Add(New ImportSector(lS1SectorTime))
                lImportLap.ListOfSectors.Add(New ImportSector(lS2SectorTime))
                lImportLap.ListOfSectors.Add(New ImportSector(lS3SectorTime))

                ' The speed trap is added only when the number parses; when group 9 is empty, no
                ' "TopSpeed" trap is recorded.
                If Integer.TryParse(lTopSpeedTrapString, lTopSpeed) Then
                  lImportLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("TopSpeed", lTopSpeed))
                End If
                lLastCar.ListOfLaps.Add(lImportLap)
              End If


              ' Second lap on the same line, built the same way for the same car.
              lLapNumberString = lSearchSplitMatch.Groups(10).Value   'lap number
              lLapTimeString = lSearchSplitMatch.Groups(11).Value   'lap time
              lS1SectorTimeString = lSearchSplitMatch.Groups(14).Captures(0).Value   'S1 sector time
              lS2SectorTimeString = lSearchSplitMatch.Groups(14).Captures(1).Value   'S2 sector time
              ' The last sector sits outside the repeated group, so it comes from group 18 and not
              ' from a third capture of group 14.
              lS3SectorTimeString = lSearchSplitMatch.Groups(18).Value   'S3 sector time

              ' Group 20 includes its leading space, which Integer.TryParse accepts by default.
              lTopSpeedTrapString = lSearchSplitMatch.Groups(20).Value 'topspeed

              lLapTime = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lLapTimeString)
              lS1SectorTime = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lS1SectorTimeString)
              lS2SectorTime = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lS2SectorTimeString)
              lS3SectorTime = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lS3SectorTimeString)
              lTopSpeed = -1

              If Integer.TryParse(lLapNumberString, lLapNumberInt) Then
                Dim lImportLap As New ImportLap(lLastCar.CarID)
                lImportLap.LapNumber = lLapNumberInt
                lImportLap.LapTime = lLapTime
                lImportLap.ListOfSectors.Add(New ImportSector(lS1SectorTime))
                lImportLap.ListOfSectors.Add(New ImportSector(lS2SectorTime))
                lImportLap.ListOfSectors.Add(New ImportSector(lS3SectorTime))

                If Integer.TryParse(lTopSpeedTrapString, lTopSpeed) Then
                  lImportLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("TopSpeed", lTopSpeed))
                End If
                lLastCar.ListOfLaps.Add(lImportLap)
              End If


            Else
              ' Fallback for a line holding a single lap: lap number, lap time, two sector times
              ' in the group 5 captures, then the third sector time in group 9, with an optional
              ' trailing number.
              Dim lsplitNoSector3Matches As MatchCollection = Regex.Matches(lListOfLines(i), "^(\d{1,3})\s((\d{1,3}:)?\d{2}\.\d{3})\s(((\d{1,3}:)?\d{1,2}\.\d{3})\s(\d{1,3}\s)?){2}(((\d{1,3}:)?\d{1,2}\.\d{3})\s\d{1,3}?)(\s(\d{1,3}))?$")
              If lsplitNoSector3Matches.Count > 0 Then
                Dim lSearchSplitMatch As Match = lsplitNoSector3Matches(0)
                Dim lLapNumberString As String = lSearchSplitMatch.Groups(1).Value   'lap number
                Dim lLapTimeString As String = lSearchSplitMatch.Groups(2).Value   'lap time
                Dim lS1SectorTimeString As String = lSearchSplitMatch.Groups(5).Captures(0).Value   'S1 sector time
                Dim lS2SectorTimeString As String = lSearchSplitMatch.Groups(5).Captures(1).Value   'S2 sector time
                Dim lS3SectorTimeString As String = lSearchSplitMatch.Groups(9).Value   'S3 sector time

                ' S2_TIME_COL_INDEX is 12, and in this pattern group 12 is the digits of the
                ' optional trailing number after the third sector time, which is read as top
                ' speed.
                Dim lTopSpeedTrapString As String = lSearchSplitMatch.Groups(S2_TIME_COL_INDEX).Value 'topspeed

                Dim lLapTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lLapTimeString)
                Dim lS1SectorTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lS1SectorTimeString)
                Dim lS2SectorTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lS2SectorTimeString)
                Dim lS3SectorTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lS3SectorTimeString)
                Dim lTopSpeed As Integer = -1

                Dim lLapNumberInt As Integer
                If Integer.TryParse(lLapNumberString, lLapNumberInt) Then
                  Dim lImportLap As New ImportLap(lLastCar.CarID)
                  lImportLap.LapNumber = lLapNumberInt
                  lImportLap.LapTime = lLapTime
                  lImportLap.ListOfSectors.Add(New ImportSector(lS1SectorTime))
                  lImportLap.ListOfSectors.Add(New ImportSector(lS2SectorTime))
                  lImportLap.ListOfSectors.Add(New ImportSector(lS3SectorTime))

                  If Integer.TryParse(lTopSpeedTrapString, lTopSpeed) Then
                    lImportLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("TopSpeed", lTopSpeed))
                  End If
                  lLastCar.ListOfLaps.Add(lImportLap)
                End If
              End If
            End If
          Next

        End If
      Next
    End Using

  End Sub

  ''' <summary>
  ''' Matches a car number followed by exactly one block of non-digit text, a clock time (h:mm:ss
  ''' with an optional fraction) and a duration, for example "17 Driver Name 14:05:33.120 1:05.432".
  ''' </summary>
  Private Function IsPitInOnly(ByVal aString As String) As Boolean
    Dim lPitStopOnlyPattern As String = "^\d{1,3}\s((\P{N}*\s)*(\d{1,2}:\d{2}:\d{2}(.\d{3})?)\s((\d{1,2}:)?(\d{1,2}:)?\d{1,2}\.\d{3})){1}$"
    Return Regex.IsMatch(aString, lPitStopOnlyPattern)
  End Function
  ''' <summary>
  ''' Same block as IsPitInOnly repeated twice, which is a pit-in and a pit-out entry on one line.
  ''' </summary>
  Private Function IsPitInAndOut(ByVal aString As String) As Boolean
    Dim lPitStopOnlyPattern As String = "^\d{1,3}\s((\P{N}*\s)*(\d{1,2}:\d{2}:\d{2}(.\d{3})?)\s((\d{1,2}:)?(\d{1,2}:)?\d{1,2}\.\d{3})){2}$"
    Return Regex.IsMatch(aString, lPitStopOnlyPattern)
  End Function

  ''' <summary>
  ''' The pattern also matches a clock time that has a fraction, so a block gives one match if its
  ''' clock has no fraction and two if it has one. The code keeps the last time of each block: for
  ''' pit-in only, index 0 of 1 match or index 1 of 2; for in and out, indexes 0 and 1 of 2 matches,
  ''' or 1 and 3 of 4. Any other count returns an empty list.
  ''' </summary>
  Private Function GetPitStopTimeMatches(ByVal aString As String, ByVal anIsPitInOnly As Boolean) As List(Of String)
    Dim lPitStopOnlyPattern As String = "(\d{1,2}:)?(\d{1,2}:)?\d{1,2}\.\d{3}"
    Dim lLapTimeStringMatches As MatchCollection = Regex.Matches(aString, lPitStopOnlyPattern)
    Dim lReturnList As New List(Of String)

    If anIsPitInOnly Then
      If lLapTimeStringMatches.Count = 1 Then
        lReturnList.Add(lLapTimeStringMatches(0).Value)
        Return lReturnList
      ElseIf lLapTimeStringMatches.Count = 2 Then
        lReturnList.Add(lLapTimeStringMatches(1).Value)
        Return lReturnList
      End If
    Else
      If lLapTimeStringMatches.Count = 2 Then
        lReturnList.Add(lLapTimeStringMatches(0).Value)
        lReturnList.Add(lLapTimeStringMatches(1).Value)
        Return lReturnList
      ElseIf lLapTimeStringMatches.Count = 4 Then
        lReturnList.Add(lLapTimeStringMatches(1).Value)
        lReturnList.Add(lLapTimeStringMatches(3).Value)
        Return lReturnList
      End If
    End If

    Return lReturnList

  End Function

  ''' <summary>
  ''' Each match is a run of non-digit characters ending in whitespace, so in "17 Driver Name
  ''' 14:05:33.120 1:05.432" only " Driver Name " matches, and it is trimmed to "Driver Name". The
  ''' first name is the in-driver and the second the out-driver.
  ''' </summary>
  Private Function GetDriverNameMatches(ByVal aString As String) As List(Of String)
    Dim lDriverPattern As String = "(\P{N}+\s)+"
    Dim lDriverMatches As MatchCollection = Regex.Matches(aString, lDriverPattern)
    Dim lReturnList As New List(Of String)

    For Each lMatch As Match In lDriverMatches
      lReturnList.Add(lMatch.Value.Trim)
    Next

    Return lReturnList
  End Function

  ''' <summary>
  ''' Runs only the read, sort and SetElapsedTime steps of StartDataImport for a CSV file; it reads
  ''' no pit stops and builds no timing messages.
  ''' </summary>
  Private Function StartDataImportCsv(aFilePaths() As String,
                                      aStartNewSession As Boolean,
                                      aSessionType As Definitions.Enums.eSessionType,
                                      aMergeSessions As Boolean) As DataImportResult

    Dim lFilePath As String = aFilePaths(0)
    GetListOfImportCarsCSV(lFilePath)

    'sort laps
    For Each lCar As ImportCar In myListOfCars
      lCar.ListOfLaps.Sort(Function(x, y) x.LapNumber.CompareTo(y.LapNumber))
    Next

    SetElapsedTime(myListOfCars)
  End Function

  Private Sub GetListOfImportCarsCSV(aFilePath As String)
    Dim lLineArr() As String = IO.File.ReadAllLines(aFilePath)
    ' Starts at 1 to skip the header row.
    For lRowIndex As Integer = 1 To lLineArr.Count - 1
      Dim lColArr() As String = lLineArr(lRowIndex).Split(";")
      If lColArr.Count <= DRIVER_ID_COL_INDEX Then Continue For
      Dim lCarIDString As String = lColArr(CAR_NUMBER_COL_INDEX)

      ' Car-level fields are set from every row, so the car's last usable row decides its category
      ' and make.
      Dim lCar As ImportCar = GetImportCar(lCarIDString)

      Dim lCategoryString As String = lColArr(CATEGORY_COL_INDEX)
      ' An empty category or make is stored as "Unknown".
      If Not String.IsNullOrEmpty(lCategoryString) Then
        lCar.CarCategory = lCategoryString
      Else
        lCar.CarCategory = "Unknown"
      End If

      Dim lCarMakeString As String = lColArr(CAR_MAKE_COL_INDEX)
      If Not String.IsNullOrEmpty(lCarMakeString) Then
        lCar.CarMake = lCarMakeString
      Else
        lCar.CarMake = "Unknown"
      End If


      Dim lDriver1String As String = lColArr(DRIVER_1_COL_INDEX)
      Dim lDriver2String As String = lColArr(DRIVER_2_COL_INDEX)
      Dim lLapNumberString As String = lColArr(LAP_NUMBER_COL_INDEX)
      Dim lLapTimeString As String = lColArr(LAP_TIME_COL_INDEX)
      Dim lS1TimeString As String = lColArr(S1_TIME_COL_INDEX)
      Dim lS2TimeString As String = lColArr(S2_TIME_COL_INDEX)
      Dim lS3TimeString As String = lColArr(S3_TIME_COL_INDEX)

      Dim lS1SpeedString As String = lColArr(S1_SPEED_COL_INDEX)
      Dim lS2SpeedString As String = lColArr(S2_SPEED_COL_INDEX)
      Dim lS3SpeedString As String = lColArr(S3_SPEED_COL_INDEX)

      Dim lSpeedTrapString As String = lColArr(SPEED_TRAP_COL_INDEX)

      Dim lDriverIDString As String = lColArr(DRIVER_ID_COL_INDEX)

      Dim lDriverInt As Integer
      Dim lImportLap As New ImportLap(lCarIDString)
      If Integer.TryParse(lDriverIDString, lDriverInt) Then
        If lDriverInt = 2 Then
          lImportLap.Driver = lDriver2String
        Else
          lImportLap.Driver = lDriver1String
        End If
      Else
        lImportLap.Driver = lDriver1String
      End If


      ' Times that don't parse as a number become -1 through ParseStringAsDoubleOrMinus1.
      Dim lLapTime As Double = ParseStringAsDoubleOrMinus1(lLapTimeString)
      Dim lS1Time As Double = ParseStringAsDoubleOrMinus1(lS1TimeString)
      Dim lS2Time As Double = ParseStringAsDoubleOrMinus1(lS2TimeString)
      Dim lS3Time As Double = ParseStringAsDoubleOrMinus1(lS3TimeString)

      Dim lLapNumber As Integer = -1
      Dim lS1Speed As Integer = -1
      Dim lS2Speed As Integer = -1
      Dim lS3Speed As Integer = -1
      Dim lSpeedTrap As Integer = -1

      ' Integer.TryParse writes 0 on failure, overriding the -1 defaults, so an unparseable lap
      ' number becomes 0 and the row is dropped by the check below; unparseable speeds also become
      ' 0 and are filtered by the "> 0" tests.
      Integer.TryParse(lLapNumberString, lLapNumber)
      Integer.TryParse(lSpeedTrapString, lSpeedTrap)
      Integer.TryParse(lSpeedTrapString, lSpeedTrap)

      Integer.TryParse(lS1SpeedString, lS1Speed)
      Integer.TryParse(lS2SpeedString, lS2Speed)
      Integer.TryParse(lS3SpeedString, lS3Speed)

      If lLapNumber > 0 Then
        ' CSV times are in milliseconds and are scaled to seconds, for example 98765 becomes
        ' 98.765; the -1 and Double.MaxValue markers are left unscaled.
        If lLapTime <> Double.MaxValue AndAlso lLapTime <> -1.0 Then
          lLapTime = lLapTime / 1000.0
        End If

        If lS1Time <> Double.MaxValue AndAlso lS1Time <> -1.0 Then
          lS1Time = lS1Time / 1000.0
        End If

        If lS2Time <> Double.MaxValue AndAlso lS2Time <> -1.0 Then
          lS2Time = lS2Time / 1000.0
        End If

        If lS3Time <> Double.MaxValue AndAlso lS3Time <> -1.0 Then
          lS3Time = lS3Time / 1000.0
        End If

        lImportLap.LapTime = lLapTime
        lImportLap.ListOfSectors.Add(New ImportSector(lS1Time))
        lImportLap.ListOfSectors.Add(New ImportSector(lS2Time))
        lImportLap.ListOfSectors.Add(New ImportSector(lS3Time))
        lImportLap.LapNumber = lLapNumber

        If lSpeedTrap > 0 Then
          lImportLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("TopSpeed", lSpeedTrap))
        End If

        ' Only a positive S1 speed sets myHasSectorSpeed; rows with only S2 or S3 speeds add those
        ' traps but leave the flag unchanged.
        If lS1Speed > 0 Then
          myHasSectorSpeed = True
          lImportLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Sp1", lS1Speed))
        End If

        If lS2Speed > 0 Then
          lImportLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Sp2", lS2Speed))
        End If

        If lS3Speed > 0 Then
          lImportLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Sp3", lS3Speed))
        End If

        ' A later row with the same lap number replaces the earlier lap and is appended at the
        ' end. When no such lap exists, FirstOrDefault yields Nothing and Remove finds nothing to
        ' remove.
        lCar.ListOfLaps.Remove(lCar.ListOfLaps.Where(Function(x) x.LapNumber = lLapNumber).FirstOrDefault)
        lCar.ListOfLaps.Add(lImportLap)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Wraps ParseStringAsDouble so that a NaN result becomes -1.0; every other result is returned
  ''' unchanged.
  ''' </summary>
  Private Function ParseStringAsDoubleOrMinus1(value As String) As Double
    Dim lTempValue As Double = HNC.Helpers.StringFunctions.ParseStringAsDouble(value)
    If Double.IsNaN(lTempValue) Then
      Return -1.0
    Else
      Return lTempValue
    End If
  End Function

  Private Function ReadPitStopListCSV(ByVal aFilePath As String) As List(Of ImportPitStop)
    Dim lReturnList As New List(Of ImportPitStop)

    Dim lLineArr() As String = IO.File.ReadAllLines(aFilePath)
    ' Starts at 0 and checks only the field count, so a first line with at least seven fields is
    ' read as a pit stop too.
    For i As Integer = 0 To lLineArr.Length - 1
      Dim lColArr() As String = lLineArr(i).Split(";")

      If lColArr.Count <= OUT_TIME_COLUMN_INDEX Then Continue For
      Dim lCarIDString As String = lColArr(0) 'Car Number
      Dim lInDriver As String = lColArr(IN_DRIVER_COLUMN_INDEX)
      Dim lOutDriver As String = lColArr(OUT_DRIVER_COLUMN_INDEX)
      Dim lPitInTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lColArr(IN_TIME_COLUMN_INDEX))
      Dim lPitOutTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lColArr(OUT_TIME_COLUMN_INDEX))
      lReturnList.Add(New ImportPitStop(lCarIDString, lPitInTime, lInDriver, lPitOutTime, lOutDriver))
    Next

    Return lReturnList

  End Function

  ''' <summary>
  ''' The second and third sector arguments chain: each sector's third value is the next sector's
  ''' second, and S3 ends at S1's start. Speed trap names match those given to ImportSpeedTrap by
  ''' the readers.
  ''' </summary>
  Protected Function CreateDefault3SectorTrack() As GalveZa.Core.Definitions.Communication.Messages.AdvTrackInformationMessage

    Dim lS1 As New SectorInfo("S1", "3", "1", 1000, False, True)
    Dim lS2 As New SectorInfo("S2", "1", "2", 1000, False, False)
    Dim lS3 As New SectorInfo("S3", "2", "3", 1000, True, False)

    Dim lListOfSectors As New List(Of SectorInfo)
    lListOfSectors.Add(lS1)
    lListOfSectors.Add(lS2)
    lListOfSectors.Add(lS3)

    Dim lListOfFTSectors As New List(Of SectorInfo)
    Dim lListOfPitLimiterSectors As New List(Of SectorInfo)
    Dim lSP1 As New SpeedTrapInfo("Sp1", 0)
    Dim lSp2 As New SpeedTrapInfo("Sp2", 1)
    Dim lSp3 As New SpeedTrapInfo("Sp3", 2)
    Dim lTopSpeed As New SpeedTrapInfo("TopSpeed", 3)

    Dim lListOfSpeedTraps As New List(Of SpeedTrapInfo)
    ' With sector speeds, the traps are Sp1 to Sp3 at indexes 0 to 2 and TopSpeed at 3; without
    ' them, TopSpeed alone is declared at index 0.
    If myHasSectorSpeed Then
      lListOfSpeedTraps.Add(lSP1)
      lListOfSpeedTraps.Add(lSp2)
      lListOfSpeedTraps.Add(lSp3)
    Else
      lTopSpeed = New SpeedTrapInfo("TopSpeed", 0)
    End If

    lListOfSpeedTraps.Add(lTopSpeed)

    ' Each call creates a new Guid string, so two calls never return the same identifier.
    Return New HTC.Definitions.Communication.Messages.AdvTrackInformationMessage(lListOfSectors, lListOfFTSectors, lListOfPitLimiterSectors, lListOfSpeedTraps, New List(Of SectorInfo), Guid.NewGuid.ToString, 3000, 3, "3", False)
  End Function


  ''' <summary>
  ''' Only pages containing "Pit Stops" are read. Each line is first tested as pit-in only, then as
  ''' pit-in and out, and lines matching neither pattern are ignored.
  ''' </summary>
  Private Function ReadPitStopListPDF(ByVal aFilePath As String) As List(Of ImportPitStop)
    Dim lReturnList As New List(Of ImportPitStop)
    Using reader As New iTextSharp.text.pdf.PdfReader(aFilePath)
      Dim lNumberOfPages As Integer = reader.NumberOfPages
      For lPage As Integer = 1 To lNumberOfPages
        Dim lStrategy As New iTextSharp.text.pdf.parser.SimpleTextExtractionStrategy()
        Dim lCurrentText As String = iTextSharp.text.pdf.parser.PdfTextExtractor.GetTextFromPage(reader, lPage, lStrategy)
        lCurrentText = Encoding.UTF8.GetString(Encoding.Convert(Encoding.UTF8, Encoding.UTF8, Encoding.UTF8.GetBytes(lCurrentText)))

        If lCurrentText.Contains("Pit Stops") Then
          Dim lListOfLines() As String = lCurrentText.Split(vbLf)
          For Each lLine As String In lListOfLines


            If IsPitInOnly(lLine) Then
              ' The car number is the first space-separated token of the trimmed line, the same
              ' digits the patterns require at the start.
              Dim lCarIDString As String = lLine.Trim.Split(" ")(0).Trim
              Dim lTimeList As List(Of String) = GetPitStopTimeMatches(lLine, True)
              If lTimeList.Count > 0 Then
                Dim lPitInTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lTimeList(0))
                ' "Unknown" is used when no name is found, and AddPitStopsToCars treats that value
                ' like an empty driver name.
                Dim lDriverName As String = "Unknown"
                Dim lDriverNames As List(Of String) = GetDriverNameMatches(lLine)
                If lDriverNames.Count > 0 Then
                  lDriverName = lDriverNames(0)
                End If
                lReturnList.Add(New ImportPitStop(lCarIDString, lPitInTime, lDriverName))
              End If
            ElseIf IsPitInAndOut(lLine) Then
              Dim lCarIDString As String = lLine.Trim.Split(" ")(0).Trim
              Dim lTimeList As List(Of String) = GetPitStopTimeMatches(lLine, False)
              ' Both times are needed here; a line whose time count falls outside the expected
              ' cases gives an empty list and is skipped.
              If lTimeList.Count > 1 Then
                Dim lPitInTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lTimeList(0))
                Dim lPitOutTime As Double = HNC.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lTimeList(1))
                Dim lInDriverName As String = "Unknown"
                Dim lOutDriverName As String = "Unknown"

                Dim lDriverNames As List(Of String) = GetDriverNameMatches(lLine)
                If lDriverNames.Count > 0 Then
                  lInDriverName = lDriverNames(0)
                  If lDriverNames.Count > 1 Then
                    lOutDriverName = lDriverNames(1)
                  End If
                End If

                lReturnList.Add(New ImportPitStop(lCarIDString, lPitInTime, lInDriverName, lPitOutTime, lOutDriverName))

              End If
            End If

          Next
        End If
      Next

    End Using
    Return lReturnList
  End Function

  ''' <summary>
  ''' Scans from the end, so the stop that comes last in list order wins; returns Nothing when the
  ''' car has no stop.
  ''' </summary>
  Private Function GetLastPitStopForCar(ByVal anId As String, ByVal aList As List(Of ImportPitStop)) As ImportPitStop
    For i As Integer = aList.Count - 1 To 0 Step -1
      If aList(i).CarID = anId Then
        Return aList(i)
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Linear scan for the smallest absolute difference; with the strict "&lt;" the earlier lap wins
  ''' a tie, and an empty list returns -1. For example, elapsed times 100, 200, 300 and anET 240
  ''' give differences 140, 40, 60, so index 1 is returned.
  ''' </summary>
  Private Function GetLapIndexClosestToET(ByVal aListOfLaps As List(Of ImportLap), ByVal anET As Double) As Integer
    Dim lBestValue As Double = Double.MaxValue
    Dim lResultIndex As Integer = -1

    For i As Integer = 0 To aListOfLaps.Count - 1
      If Math.Abs(aListOfLaps(i).ElapsedTime - anET) < lBestValue Then
        lResultIndex = i
        lBestValue = Math.Abs(aListOfLaps(i).ElapsedTime - anET)
      End If
    Next
    Return lResultIndex
  End Function

End Class
