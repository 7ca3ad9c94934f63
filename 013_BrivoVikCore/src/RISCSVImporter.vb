Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports BrivoVik.Core.Definitions.Utilities.Languages

''' <summary>
''' Data Importer for importing CSV Formatted Data
''' </summary>
''' <remarks></remarks>

<DataImporter("{271516B7-91B6-4B70-8F8B-BB8F36D019E5}", "RIS CSV", "1.0.0")>
Public Class RISCSVImporter
  Inherits AbstractCSVImporter
  Implements IDataImporter

  '***************************************************************************************************************
  'Class Variables
  '***************************************************************************************************************
  Private mySessionType As eSessionType
  ''' <summary>
  ''' Subtracted from every lap's session time in ReadLine, so it must be set before the file is
  ''' read.
  ''' </summary>
  Private mySessionStartTime As Double


  '***************************************************************************************************************
  '    Indexes of the columns within the CSV file
  '***************************************************************************************************************
  Const CAR_ID_COLUMN_INDEX = 0
  ''' <summary>
  ''' Shares column 1 with LAP_NUMBER_COLUMN_INDEX: on a two-field car line column 1 is the team,
  ''' on a lap line it is the lap number.
  ''' </summary>
  Const TEAM_NAME_COLUMN_INDEX = 1

  ''' <summary>
  ''' Zero-based positions in a lap line split on ";". They are used only for lines with at least
  ''' nine fields.
  ''' </summary>
  Dim LAP_NUMBER_COLUMN_INDEX As Integer = 1
  Dim SECTOR_1_COLUMN_INDEX As Integer = 2
  Dim SECTOR_2_COLUMN_INDEX As Integer = 3
  Dim SECTOR_3_COLUMN_INDEX As Integer = 4
  Dim LAP_TIME_COLUMN_INDEX As Integer = 5
  Dim SESSION_TIME_COLUMN_INDEX As Integer = 6
  Dim BOX_COLUMN_INDEX As Integer = 7
  Dim DRIVER_NAME_COLUMN_INDEX As Integer = 9

  '***************************************************************************************************************
  ' Variables used to pick up and retain information across lines
  '***************************************************************************************************************
  Dim CurrentCarNumber As String = String.Empty

  ''' <summary>
  ''' Gets the array of ImportDescriptions that describes the protocol import options
  ''' if the calling program wants to use the default GUI dialog system included in the framework.
  ''' </summary>
  ''' <value>An array of <see cref="ProtocolImportDescription">ProtocolImportDescriptions</see> describing needed input.</value>
  Public Overridable ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
    Get
      ' The order is relied on: StartDataImport reads the file path from index 0 and the start
      ' time text from index 1.
      Return {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True),
           New ProtocolImportParameterDescription("Session start time (HH:MM:SS.DDD)",
                                                  Function(aDescription As String, anInput As String)
                                                    ' Accepts text such as 14:05:30 or 14:05:30.250, as
                                                    ' the fraction is optional. Returning False rejects
                                                    ' the entry after the message is shown.
                                                    If Not Regex.IsMatch(anInput, "^\s*\d{1,2}:\d{2}:\d{2}(\.\d{1,3})?\s*$") Then
                                                      MessageBox.Show($"The {aDescription} was not entered in the correct format.  The format should be HH:MM:SS.DDD.")
                                                      Return False
                                                    End If
                                                    Return True
                                                  End Function)}
    End Get
  End Property

  ''' <summary>
  ''' Gets the array of ImportDescriptions that describes the protocol import options
  ''' if the calling program wants to use the default GUI dialog system included in the framework.
  ''' </summary>
  ''' <value>An array of <see cref="ProtocolImportDescription">ProtocolImportDescriptions</see> describing needed input.</value>
  Public Overridable ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
    Get
      ' Kept identical to the timed-session descriptions, so both session kinds supply the same
      ' two inputs in the same order.
      Return {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True),
           New ProtocolImportParameterDescription("Session start time (HH:MM:SS.DDD)",
                                                  Function(aDescription As String, anInput As String)
                                                    If Not Regex.IsMatch(anInput, "^\s*\d{1,2}:\d{2}:\d{2}(\.\d{1,3})?\s*$") Then
                                                      MessageBox.Show($"The {aDescription} was not entered in the correct format.  The format should be HH:MM:SS.DDD.")
                                                      Return False
                                                    End If
                                                    Return True
                                                  End Function)}
    End Get
  End Property

  '***************************************************************************************************************
  'Main Entry Point 
  '***************************************************************************************************************
  ''' <summary>
  ''' Starts importing data into the application
  ''' </summary>
  ''' <param name="aFilePaths">The are the files to be imported</param>
  ''' <param name="aStartNewSession">True if create new MeasurementPeriods, false if existing
  ''' measurement periods should be updated.</param>
  ''' <param name="aSessionType">The NEW TYPE of session.In Practice, Qualfying or Race.</param>
  ''' <param name="aMergeSessions"></param>
  ''' <returns>A list of <see cref="AbstractTimingMessage">TimingMessages</see> that represent the imported data.</returns>
  ''' <exception cref="DataImportException">Thrown when the data is corrupt or outside the bounds of the application.</exception>
  Public Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport

    Dim aCSVFilePath = aFilePaths(0)
    Dim startTimeString = aFilePaths(1)

    ' Converted once here because ReadLine subtracts it from each lap's session time.
    mySessionStartTime = LapTimeStrings.ConvertTimeStringToDouble(startTimeString)

    Return StartCSVRead(aCSVFilePath, aStartNewSession, aSessionType, aMergeSessions)
  End Function

  Private Function StartCSVRead(aFilePath As String, aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult

    ' Must be set before reading, since ReadLine marks lap 1 as a pit-out lap only when the
    ' session type is known.
    mySessionType = aSessionType

    ' read in the data on the sheets
    ReadSectorTimeCSV(aFilePath) 'ActualLapNumber does not seem to be correct in this file

    '***************************************************************************************************************
    'This is a method of sorting laps based on their overall time which has the effect of ordering the laps correctly
    Dim anOrderedListOfLaps As List(Of ImportLap)

    Dim importResult As New DataImportResult()
    ' Runs after the read has filled myListOfCars.
    anOrderedListOfLaps = GetOrderedListOfLaps(myListOfCars)

    ' The track always has three sectors, matching the three sectors every lap gets in ReadLine.
    ' The file name without extension becomes the session name.
    importResult.TimingMessages = GetHHMessages(Path.GetFileNameWithoutExtension(aFilePath), myListOfCars, anOrderedListOfLaps,
                                       CreateDefaultXSectorTrack(3), aStartNewSession, aSessionType)

    Return importResult
  End Function

  '***************************************************************************************************************
  'Code to read the CSV file containing the sector times
  '***************************************************************************************************************
  Private Sub ReadSectorTimeCSV(aFilePath As String)
    Dim aFileString As String
    ' On .NET 9 this encoding name resolves only after CodePagesEncodingProvider has been
    ' registered; otherwise GetEncoding throws.
    Using aStreamReader As New StreamReader(aFilePath, Encoding.GetEncoding("iso-8859-15"))
      aFileString = aStreamReader.ReadToEnd()
    End Using

    ' Lines are split on CRLF only, with "|" as the split marker, so a "|" inside the data also
    ' starts a new line.
    Dim anArrayOfLines() = aFileString.Replace(vbCrLf, "|").Split("|")

    If anArrayOfLines.Count > 0 Then
      ' Reset so a car from an earlier import does not own lap lines read before the first car
      ' line.
      CurrentCarNumber = String.Empty
      ' Starts at 1, so the first line is never parsed.
      For i = 1 To anArrayOfLines.Count - 1

        ' Any line starting with "Lap" is skipped wherever it appears, not just at the top.
        If Not anArrayOfLines(i).StartsWith("Lap") Then
          ReadLine(anArrayOfLines(i))

        End If
      Next


    End If


  End Sub

  ''' <summary>
  ''' Parses one line. State carries across lines through CurrentCarNumber, so lines must be fed
  ''' in file order: a two-field line selects the car and later lap lines are added to it. Lines
  ''' with one field or three to eight fields are ignored.
  ''' </summary>
  Private Sub ReadLine(aLine As String)
    'lap no.;
    'sector 1;
    'sector 2;
    'sector 3;
    'lap time;
    'session time;
    'box;
    'speed trap;
    'overall lap number


    '29;
    '23.6030000;
    '19.9120000;
    '34.8540000;
    '1:18.3690000;
    '23:55.0190000;

    Dim aSplit = aLine.Split(";")
    If aSplit.Count >= 2 Then
      If aSplit.Count = 2 Then

        CurrentCarNumber = aSplit(CAR_ID_COLUMN_INDEX).Trim
        Dim anImportCar = GetImportCar(CurrentCarNumber)
        ' No category column is read in this format, so every car is labelled "Unknown".
        anImportCar.CarCategory = "Unknown"
        anImportCar.TeamName = aSplit(TEAM_NAME_COLUMN_INDEX).Trim


      ElseIf aSplit.Count >= 9 Then
        ' Compares the raw text, so only an exact "0" is skipped; " 0" or "00" would be
        ' imported.
        If aSplit(LAP_NUMBER_COLUMN_INDEX) <> "0" Then

          '****************************************************************************************************
          'Get the important information
          '****************************************************************************************************
          Dim anImportLap As ImportLap
          Dim anImportCar As ImportCar
          anImportCar = GetImportCar(CurrentCarNumber)

          Dim aDriverName As String = If(aSplit.Count > DRIVER_NAME_COLUMN_INDEX, aSplit(DRIVER_NAME_COLUMN_INDEX).Trim, String.Empty)

          If String.IsNullOrEmpty(aDriverName) Then aDriverName = "Unknown"
          ' The car's driver is overwritten by every lap, so it ends up as the driver of its
          ' last lap line.
          anImportCar.DriverName = aDriverName

          ' Integer.TryParse sets the result to 0 when the text is not a number, so the -1 is
          ' never kept and such a lap is never treated as lap 1. The number serves only the
          ' pit-out test; the lap's LapNumber is not set here.
          Dim aLapNumber = -1
          Integer.TryParse(aSplit(LAP_NUMBER_COLUMN_INDEX), aLapNumber)

          '****************************************************************************************************
          'Create the lap from the input data
          '****************************************************************************************************
          anImportLap = New ImportLap(anImportCar.CarID)
          anImportCar.ListOfLaps.Add(anImportLap)
          anImportLap.Driver = anImportCar.DriverName
          anImportLap.LapTime = LapTimeStrings.ConvertTimeStringToDouble(aSplit(LAP_TIME_COLUMN_INDEX))
          ' Elapsed time is relative to the entered start: with a start of 14:00:00 and a
          ' session time of 14:23:55.019, the lap ends 23:55.019 into the session.
          anImportLap.ElapsedTime = LapTimeStrings.ConvertTimeStringToDouble(aSplit(SESSION_TIME_COLUMN_INDEX)) - mySessionStartTime

          ' Every lap gets exactly three sectors, matching the three-sector track built in
          ' StartCSVRead.
          anImportLap.ListOfSectors.Add(New ImportSector(LapTimeStrings.ConvertTimeStringToDouble(aSplit(SECTOR_1_COLUMN_INDEX))))
          anImportLap.ListOfSectors.Add(New ImportSector(LapTimeStrings.ConvertTimeStringToDouble(aSplit(SECTOR_2_COLUMN_INDEX))))
          anImportLap.ListOfSectors.Add(New ImportSector(LapTimeStrings.ConvertTimeStringToDouble(aSplit(SECTOR_3_COLUMN_INDEX))))

          ' if the session type is known and we are on the first lap, this is a pit out lap
          If mySessionType <> eSessionType.eUnknown AndAlso aLapNumber = 1 Then
            ' Because of the ElseIf, a first lap is never marked as an in-lap even if its box
            ' column reads "G".
            anImportLap.IsPitOut = True
          ElseIf aSplit(BOX_COLUMN_INDEX) = "G" Then
            ' A "G" in the box column makes this an in-lap and records a pit stop at the lap's
            ' elapsed time.
            anImportLap.IsInLap = True
            anImportLap.PitStop = New ImportPitStop(anImportCar.CarID, anImportLap.ElapsedTime, anImportCar.DriverName)
          End If

        End If
      End If

    End If
  End Sub

  ''' <summary>
  ''' Builds a track of aNumberOfSectors sectors, each 1000 long, with total length
  ''' aNumberOfSectors × 1000. For 3 sectors S1 gets (3, "1"), S2 (1, 2), S3 (2, 3) and the length
  ''' is 3000. Pit, fast-lap and speed-trap lists stay empty.
  ''' </summary>
  Protected Function CreateDefaultXSectorTrack(aNumberOfSectors As Integer) As AdvTrackInformationMessage
    Dim aListOfSectors As New List(Of SectorInfo)
    aListOfSectors.Add(New SectorInfo("S1", aNumberOfSectors, "1", 1000, False, True))
    For i = 1 To aNumberOfSectors - 2
      aListOfSectors.Add(New SectorInfo("S" & i + 1, i, i + 1, 1000, False, False))
    Next
    ' With one sector only S1 is added; the loop above runs only for three or more sectors.
    If aNumberOfSectors > 1 Then
      aListOfSectors.Add(New SectorInfo("S" & aNumberOfSectors, aNumberOfSectors - 1, aNumberOfSectors, 1000, True, False))
    End If

    Dim aListOfPitSectors As New List(Of SectorInfo)
    Dim aListOfFastLapSectors As New List(Of SectorInfo)
    Dim aListOfSpeedTraps As New List(Of SpeedTrapInfo)

    Return New AdvTrackInformationMessage(aListOfSectors, aListOfPitSectors, aListOfFastLapSectors, aListOfSpeedTraps,
                                          New List(Of SectorInfo), Guid.NewGuid().ToString(), aNumberOfSectors * 1000,
                                          10, CStr(aNumberOfSectors), False)
  End Function
End Class
