Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.IO
Imports System.Text
Imports BrivoVik.Core.Definitions.DataContainers
Imports BeldeVel.Core.NETStandard.Helpers

''' <summary>
''' Data Importer for importing SuperGT CSV formatted data
''' </summary>
''' <remarks></remarks>

<DataImporter("{CB509717-9AB6-47B8-A182-06C28EE41806}", "SuperGT CSV Import", "1.0.0")>
Public Class SuperGTCSVImporter
  Inherits AbstractCSVImporter
  Implements IDataImporter


  '***************************************************************************************************************
  'Class Variables
  '***************************************************************************************************************
  Private mySessionType As eSessionType


  ''' <summary>
  ''' Gets the array of ImportDescriptions that describes the protocol import options
  ''' if the calling program wants to use the default GUI dialog system included in the framework.
  ''' </summary>
  ''' <value>An array of <see cref="ProtocolImportDescription">ProtocolImportDescriptions</see> describing needed input.</value>
  Public ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
    Get
      ' Only the main file is asked for and no start time is taken, so elapsed times are used as
      ' found in the laps files.
      Return SessionImportObjects()
    End Get
  End Property

  ''' <summary>
  ''' Gets the array of ImportDescriptions that describes the protocol import options
  ''' if the calling program wants to use the default GUI dialog system included in the framework.
  ''' </summary>
  ''' <value>An array of <see cref="ProtocolImportDescription">ProtocolImportDescriptions</see> describing needed input.</value>
  Public ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
    Get
      Return SessionImportObjects()
    End Get
  End Property

  Private Function SessionImportObjects() As Object()
    ' A single entry, so StartDataImport finds the path at index 0 only.
    Return {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)}
  End Function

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

    ' Only the first path is used; the per-car laps files are found next to it by name in
    ' ProcessLaps.
    Dim aCSVFilePath = aFilePaths(0)

    Return StartCSVRead(aCSVFilePath, aStartNewSession, aSessionType, aMergeSessions)
  End Function

  Private Function StartCSVRead(aFilePath As String, aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult

    Dim aSessionName = Path.GetFileNameWithoutExtension(aFilePath)

    ' Fixed at 3000 whatever the sector count.
    Dim myTrackLength As Double = 3000
    ' Replaced by the count ReadSectorTimeCSV returns, which is never below 3.
    Dim myNumberOfSectors As Integer = 3

    mySessionType = aSessionType

    '***************************************************************************************************************
    'Code to read the File Containing.
    ' Here they send a file per car which probably makes more sense. we need the approach of checking each file
    ' in the category until we find it.
    ' we also need to check the path after each file is finished (or start of each Directory.
    '***************************************************************************************************************

    myNumberOfSectors = ReadSectorTimeCSV(aFilePath, aSessionName)

    '***************************************************************************************************************
    'This is a method of sorting laps based on their overall time which has the effect of ordering the laps correctly
    Dim anOrderedListOfLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)

    Dim aResult As DataImportResult = New DataImportResult()
    ' One speed trap is declared, named "Speed1" by CreateDefaultXSectorTrack, which is the name
    ' ProcessLaps gives every lap's speed value.
    aResult.TimingMessages = GetHHMessages(aSessionName, myListOfCars, anOrderedListOfLaps,
                                        CreateDefaultXSectorTrack(myNumberOfSectors, 1, myTrackLength), aStartNewSession, aSessionType)

    Return aResult

  End Function

  '***************************************************************************************************************
  'Subrutine to read the information from the SectorTimeFile that contains sector times and laptimes
  '***************************************************************************************************************

  Private Function ReadSectorTimeCSV(aFilePath As String, ByRef aSessionName As String) As Integer

    ' Only ever raised. The result is the largest sector count of any car, and the -1 returned
    ' for a car without a laps file never lowers it.
    Dim aNumberOfSectors As Integer = 3 '  will be incremented if more sectors exist.

    '***************************************************************************************************************
    'Read in the sector file
    '***************************************************************************************************************
    Dim aFileString As String
    ' Needs CodePagesEncodingProvider registered on .NET 9, or GetEncoding throws.
    Using aStreamReader As New StreamReader(File.OpenRead(aFilePath), Encoding.GetEncoding("iso-8859-15"))
      aFileString = aStreamReader.ReadToEnd()
    End Using

    ' Read in all lines and store them in the array lines as records.
    Dim aLines() As String = SplitIntoRecords(aFileString)

    ' Look for competitors data
    ProcessCompetitors(aLines)

    ' Look for driver data
    ProcessDrivers(aLines)

    Dim aSectorCount As Integer

    ' Now look for all laps on laps files
    Dim aPath As String = Path.GetDirectoryName(aFilePath)

    ' Runs after both sections are read: laps files are looked up only for cars already listed,
    ' and each lap's driver is resolved through the indexes ProcessDrivers stored.
    For Each aCar In myListOfCars
      aSectorCount = ProcessLaps(aPath, aCar)

      If aNumberOfSectors < aSectorCount Then aNumberOfSectors = aSectorCount

    Next

    Return aNumberOfSectors

  End Function

  ''' <summary>
  ''' If the text holds any CRLF it is split on CRLF only; otherwise each CR or LF ends a line. A
  ''' trailing break yields an empty last record, which the readers skip because it holds no
  ''' comma.
  ''' </summary>
  Private Function SplitIntoRecords(aFileString As String) As String()

    Dim aLines() As String
    If aFileString.Contains(vbCrLf) Then
      aLines = aFileString.Split(New String() {vbCrLf}, StringSplitOptions.None)
    Else
      aLines = aFileString.Split(New String() {vbCr, vbLf}, StringSplitOptions.None)
    End If
    Return aLines

  End Function

  ''' <summary>
  ''' Returns the index after the first line starting with aHeaderStart, or -1 if there is none.
  ''' When the header is the last line the result equals aLines.Length and the callers' loops read
  ''' nothing.
  ''' </summary>
  Private Function FindSectionStart(aLines As String(), aHeaderStart As String) As Integer

    ' Scan through all lines to find the start of the section
    For j = 0 To aLines.Length - 1
      If aLines(j).StartsWith(aHeaderStart) Then
        Return j + 1 ' +1 to point to first line of actual data after header
      End If
    Next

    ' Nothing found
    Return -1

  End Function

  Private Sub ProcessCompetitors(aLines As String())
    ' Read competitors data
    Dim aIndex As Integer = FindSectionStart(aLines, "CarNo")

    If aIndex < 0 Then Exit Sub

    Dim aCurrentLine As String
    ' A section ends at the next line starting with "[" or at the end of the file.
    While aIndex < aLines.Length AndAlso Not aLines(aIndex).StartsWith("[")
      aCurrentLine = aLines(aIndex)
      aIndex += 1

      ' Lines without a comma, such as blank ones, are skipped without ending the section.
      If Not aCurrentLine.Contains(",") Then Continue While

      Dim aSplit() As String = aCurrentLine.Split({","}, StringSplitOptions.None)

      ' Column 10 is read below, so a row needs at least 11 fields.
      If aSplit.Length <= 10 Then Continue While

      ' Columns are 0 car number, 1 category, 8 team and 10 car type, stored as the make.
      Dim carNo = aSplit(0).Trim
      Dim aCarCategory = aSplit(1).Trim
      Dim aTeamName = aSplit(8).Trim
      Dim aCarType = aSplit(10).Trim

      ' Rows without a car number are skipped, so GetImportCar is never called with an empty ID.
      If carNo.Length <= 0 Then Continue While

      Dim aCar = GetImportCar(carNo)

      aCar.CarCategory = aCarCategory
      aCar.CarMake = aCarType
      aCar.TeamName = aTeamName
    End While

  End Sub

  Private Sub ProcessDrivers(aLines As String())
    ' Read driver names data
    Dim aIndex As Integer = FindSectionStart(aLines, "DriverID")

    If aIndex < 0 Then Exit Sub

    Dim aCurrentLine As String
    While aIndex < aLines.Length AndAlso Not aLines(aIndex).StartsWith("[")
      aCurrentLine = aLines(aIndex)
      aIndex += 1

      If Not aCurrentLine.Contains(",") Then Continue While

      Dim aSplit() As String = aCurrentLine.Split({","}, StringSplitOptions.None)

      ' Column 6 holds the car number, so a row needs at least 7 fields.
      If aSplit.Length <= 6 Then Continue While

      ' Kept as text and later matched to the laps file's driver column by string equality, so
      ' "1" and "01" do not match.
      Dim aDriverIndex = aSplit(1).Trim
      Dim aDriverName = aSplit(4).Trim
      Dim carNo = aSplit(6).Trim
      If carNo.Length <= 0 Then Continue While

      Dim aCar = GetImportCar(carNo)

      ' Replaced only while it still reads "Unknown", so a name already set is kept.
      If aCar.DriverName = "Unknown" Then aCar.DriverName = aDriverName

      ' A repeated name is skipped together with its index. DriverNames and DriverNameIndexes
      ' must stay the same length, because ProcessLaps pairs them by position.
      If aCar.DriverNames.Contains(aDriverName) Then Continue While

      aCar.DriverNames.Add(aDriverName)
      aCar.DriverNameIndexes.Add(aDriverIndex)

    End While

  End Sub

  ''' <summary>
  ''' Reads "CarNo" &amp; CarID &amp; ".csv" from the main file's folder and adds its laps to the
  ''' car. Returns -1 when the file is missing, otherwise the number of "Sector" columns in its
  ''' header, or 3 if there are none.
  ''' </summary>
  Private Function ProcessLaps(aDirectoryPath As String, car As ImportCar) As Integer

    ' Return maximum number of sectors found, -1 in case no laps are found, start with 3
    Dim aNumberOfSectors As Integer = 3

    ' For car 23 this is CarNo23.csv.
    Dim aFileName As String = "CarNo" & car.CarID & ".csv"

    Dim aResultFilePath As String = Path.Combine(aDirectoryPath, aFileName)

    If Not File.Exists(aResultFilePath) Then Return -1

    Dim aCurrentCar = GetImportCar(car.CarID)

    Dim aListOfSectors As New List(Of Integer)

    Dim aFileString As String
    Using aStreamReader As New StreamReader(File.OpenRead(aResultFilePath), Encoding.GetEncoding("iso-8859-15"))
      aFileString = aStreamReader.ReadToEnd()
    End Using

    Dim aLines As String() = SplitIntoRecords(aFileString)

    Dim aIndex As Integer = 0
    ' Find "LapNo" keyword index
    While aIndex < aLines.Length
      Dim aCurrentLine As String = aLines(aIndex)
      aIndex += 1

      ' Lines up to the first one starting with "LapNo" are skipped, and only that first header
      ' is used. With no such header no laps are read.
      If Not aCurrentLine.StartsWith("LapNo") Then
        Continue While
      End If
      ' Sectors will start at index 5 with a field named "Sector1"
      Dim aSplit = aCurrentLine.Split({","}, StringSplitOptions.None)

      ' Records the position of every header field from column 5 on that starts with "Sector",
      ' for example Sector1 to Sector3 at 5, 6 and 7.
      If aSplit.Length > 5 Then
        For s = 5 To aSplit.Length - 1
          If aSplit(s).StartsWith("Sector") Then aListOfSectors.Add(s)
        Next
      End If

      If aListOfSectors.Count > 0 Then aNumberOfSectors = aListOfSectors.Count

      Exit While
    End While

    ' Data rows follow the header line.
    While aIndex < aLines.Length
      Dim aCurrentLine As String = aLines(aIndex)
      aIndex += 1

      If Not aCurrentLine.Contains(",") Then Continue While

      Dim aSplit() As String = aCurrentLine.Split({","}, StringSplitOptions.None)

      ' Fixed columns are 0 lap, 2 box flag, 3 driver index and 4 lap time. An apostrophe minute
      ' separator is turned into a colon, so 1'23.456 becomes 1:23.456.
      Dim aLap = aSplit(0).Trim
      Dim aBox = aSplit(2).Trim()
      Dim aDriverIndex = aSplit(3).Trim()
      Dim aLapTime = aSplit(4).Trim().Replace("'", ":")
      ' Rows with an empty lap time are dropped entirely, sectors and pit flag included.
      If aLapTime.Length = 0 Then Continue While

      Dim aSectorList As New List(Of String)
      For i = 0 To aListOfSectors.Count - 1
        aSectorList.Add(aSplit(aListOfSectors(i)).Trim().Replace("'", ":"))
      Next

      Dim anElapsedTimeIndex As Integer
      If aListOfSectors.Count > 0 Then
        ' Elapsed time sits four columns after the last sector: with the last sector at 7 it is
        ' read from 11. Without sector columns, column 8 is used.
        anElapsedTimeIndex = aListOfSectors(aListOfSectors.Count - 1) + 4
      Else
        anElapsedTimeIndex = 8
      End If
      ' A row that ends before its elapsed time is dropped like one without a lap time.
      If anElapsedTimeIndex >= aSplit.Length Then Continue While

      Dim anElapsedTime = aSplit(anElapsedTimeIndex).Replace("'", ":")

      Dim anImportLap As New ImportLap(aCurrentCar.CarID)
      ' CInt throws for a lap number that is not numeric, which ends the import.
      anImportLap.LapNumber = CInt(aLap)
      anImportLap.LapTime = LapTimeStrings.ConvertTimeStringToDouble(aLapTime)
      anImportLap.ElapsedTime = LapTimeStrings.ConvertTimeStringToDouble(anElapsedTime)
      anImportLap.Driver = "Unknown"
      ' The driver is found by position: the index matching column 3 selects the name at the
      ' same position in DriverNames. With no match the lap stays "Unknown".
      For i = 0 To aCurrentCar.DriverNameIndexes.Count - 1
        If aCurrentCar.DriverNameIndexes(i) = aDriverIndex Then
          anImportLap.Driver = aCurrentCar.DriverNames(i)
          Exit For
        End If
      Next

      ' A "P" in the box column makes this an in-lap, with its pit-in time set to the lap's
      ' elapsed time.
      If aBox = "P" Then
        anImportLap.IsInLap = True
        anImportLap.PitStop = New ImportPitStop(car.CarID, anImportLap.ElapsedTime, anImportLap.Driver, anImportLap.ElapsedTime, anImportLap.Driver)
        anImportLap.PitInTime = anImportLap.ElapsedTime
      End If

      For i = 0 To aListOfSectors.Count - 1
        Dim aSectorTime = LapTimeStrings.ConvertTimeStringToDouble(aSectorList(i))
        anImportLap.ListOfSectors.Add(New ImportSector(aSectorTime))
      Next

      ' The optional speed value is in the column after elapsed time. If the row ends before it
      ' or it parses to NaN, the lap gets no speed trap.
      Dim aSpeedTrapIndex = anElapsedTimeIndex + 1

      If aSpeedTrapIndex < aSplit.Length Then
        Dim aSpeedTrap = StringFunctions.ParseStringAsDouble(aSplit(aSpeedTrapIndex).Trim())

        If Not Double.IsNaN(aSpeedTrap) Then
          ' Must match the "Speed1" name CreateDefaultXSectorTrack gives the first speed trap.
          anImportLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed1", aSpeedTrap))
        End If
      End If

      ' Laps are added in file order; no sorting happens here.
      car.ListOfLaps.Add(anImportLap)

    End While

    Return aNumberOfSectors
  End Function

  ''' <summary>
  ''' Builds the same sector layout as the RIS importer, each sector 1000 long, but takes the
  ''' track length as given and declares aNumberOfSpeedTraps traps named Speed1, Speed2 and so on.
  ''' For 3 sectors S1 gets (3, "1"), S2 (1, 2) and S3 (2, 3).
  ''' </summary>
  Private Function CreateDefaultXSectorTrack(aNumberOfSectors As Integer, aNumberOfSpeedTraps As Integer, aTrackLength As Double) As AdvTrackInformationMessage
    Dim aListOfSectors As New List(Of SectorInfo)
    aListOfSectors.Add(New SectorInfo("S1", aNumberOfSectors, "1", 1000, False, True))
    For i = 1 To aNumberOfSectors - 2
      aListOfSectors.Add(New SectorInfo("S" & i + 1, i, i + 1, 1000, False, False))
    Next
    If aNumberOfSectors > 1 Then
      aListOfSectors.Add(New SectorInfo("S" & aNumberOfSectors, aNumberOfSectors - 1, aNumberOfSectors, 1000, True, False))
    End If

    ' Speed traps
    Dim aListOfPitSectors As New List(Of SectorInfo)
    Dim aListOfFastLapSectors As New List(Of SectorInfo)
    Dim aListOfSpeedTraps As New List(Of SpeedTrapInfo)
    For i = 0 To aNumberOfSpeedTraps - 1
      aListOfSpeedTraps.Add(New SpeedTrapInfo("Speed" & (i + 1), 0))
    Next

    Return New AdvTrackInformationMessage(aListOfSectors, aListOfPitSectors, aListOfFastLapSectors, aListOfSpeedTraps,
                                          New List(Of SectorInfo), Guid.NewGuid().ToString(), aTrackLength,
                                          10, CStr(aNumberOfSectors), False)
  End Function

End Class
