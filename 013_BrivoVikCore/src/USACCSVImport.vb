' Imports a CSV export of lap rows with times in milliseconds and builds timing messages on a
' fixed three-sector track. StartCSVRead stores the session type, then ReadSectorTimeCSV maps
' column positions from the header line and passes each later line to ReadLine. ReadLine appends
' one ImportLap per row to its car, including a pit stop when a pit column is present. The laps
' are then ordered and handed to GetHHMessages with the track from CreateDefault3SectorTrack.
Imports System.Text
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Conventions
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataContainers

<DataImporterAttribute("{B4BC6AEF-2FD0-42B9-8429-7A45B61F8960}", "USAC CSV Import", "1.0.0")>
Public Class USACCSVImport
  Inherits AbstractCSVImporter
  Implements Definitions.DataImport.Interfaces.IDataImporter


  ''' <summary>
  ''' StartCSVRead stores this before any line is read so that ReadLine can apply the lap-1 pit-out
  ''' rule.
  ''' </summary>
  Private mySessionType As eSessionType

  ''' <summary>
  ''' These defaults apply only when the header does not name a column. Elapsed time is never mapped
  ''' from the header, so it always comes from column 7.
  ''' </summary>
  Private myCarNumberColumnIndex As Integer = 0
  Private myDriverNameColumnIndex As Integer = 1
  Private myLapNumberColumnIndex As Integer = 2
  Private myLapTimeColumnIndex As Integer = 5
  Private myElaspedTimeColumnIndex As Integer = 7
  Private myTimeOfDayColumnIndex As Integer = 8
  Private myCarCategoryColumnIndex As Integer = 9
  Private myCarMakeColumnIndex As Integer = 16
  Private myTeamColumnIndex As Integer = 17
  Private myS1ColumnIndex As Integer = 26
  Private myS2ColumnIndex As Integer = 28
  Private myS3ColumnIndex As Integer = 30
  ''' <summary>
  ''' At Integer.MaxValue the pit column can never be within a row, so no pit stop is built unless
  ''' the header contains PIT (MS).
  ''' </summary>
  Private myPitTimeColumnIndex As Integer = Integer.MaxValue
  Private myFlagColumnIndex As Integer = 10
  Private myTimeOfPitInColumnIndex As Integer = -1

  Public ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements Definitions.DataImport.Interfaces.IDataImporter.ProtocolImportDescriptionsTimedSession
    Get
      Dim list As Definitions.DataImport.Interfaces.IProtocolImportDescription() =
          {
              New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)
          }
      Return list
    End Get
  End Property

  Public ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements Definitions.DataImport.Interfaces.IDataImporter.ProtocolImportDescriptionsRaceSession
    Get
      Dim list As Definitions.DataImport.Interfaces.IProtocolImportDescription() =
          {
              New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)
          }
      Return list
    End Get
  End Property

  Public Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult Implements Definitions.DataImport.Interfaces.IDataImporter.StartDataImport
    Dim lFilePath As String = aFilePaths(0)
    Return StartCSVRead(lFilePath, aStartNewSession, aSessionType, aMergeSessions)
  End Function

  Private Function StartCSVRead(aFilePath As String, aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult

    mySessionType = aSessionType

    ReadSectorTimeCSV(aFilePath)
    Dim lListOfLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)

    Dim lImportResult As New DataImportResult With {.TimingMessages = GetHHMessages(IO.Path.GetFileNameWithoutExtension(aFilePath), myListOfCars, lListOfLaps, CreateDefault3SectorTrack(), aStartNewSession, aSessionType)}
    Return lImportResult
  End Function


  Private Sub ReadSectorTimeCSV(aFilePath As String)
    Dim lStreamContent As String
    ' The whole file is read as ISO-8859-15 before it is split into lines.
    Using lReader As New IO.StreamReader(aFilePath, Encoding.GetEncoding("iso-8859-15"))
      lStreamContent = lReader.ReadToEnd()
    End Using
    ' If splitting on CR LF yields a single line, the content is split again on LF alone.
    Dim lLines As String() = lStreamContent.Split(vbCrLf)
    If lLines.Count = 1 Then
      lLines = lStreamContent.Split(vbLf)
    End If

    If lLines.Count > 0 Then
      Dim lLeadiingLine As String() = lLines(0).Split(",")

      'Skip Leading Line
      If lLeadiingLine.Count <> 1 Then

        Dim lIndex As Integer = 0
        ' Header names are matched after removing quotes and upper-casing, and unknown names are
        ' ignored. If a name appears twice, its later column wins.
        For Each lString In lLeadiingLine.Select(Function(x) x.Replace("""", ""))
          If lString.ToUpper = "#" Then
            myCarNumberColumnIndex = lIndex
          ElseIf lString.ToUpper = "DRIVERNAME" Then
            myDriverNameColumnIndex = lIndex
          ElseIf lString.ToUpper = "ADDITIONAL5" Then
            myTeamColumnIndex = lIndex
          ElseIf lString.ToUpper = "ADDITIONAL4" Then
            myCarMakeColumnIndex = lIndex
          ElseIf lString.ToUpper = "LAPS" Then
            myLapNumberColumnIndex = lIndex
          ElseIf lString.ToUpper = "PASSING TM" Then
            myTimeOfDayColumnIndex = lIndex
          ElseIf lString.ToUpper = "LAP TIME (MS)" Then
            myLapTimeColumnIndex = lIndex
          ElseIf lString.ToUpper = "CLASS" Then
            myCarCategoryColumnIndex = lIndex
          ElseIf lString.ToUpper = "S1 (MS)" Then
            myS1ColumnIndex = lIndex
          ElseIf lString.ToUpper = "S2 (MS)" Then
            myS2ColumnIndex = lIndex
          ElseIf lString.ToUpper = "S3 (MS)" Then
            myS3ColumnIndex = lIndex
          ElseIf lString.ToUpper = "PIT (MS)" Then
            myPitTimeColumnIndex = lIndex
          ElseIf lString.ToUpper = "FLAG" Then
            myFlagColumnIndex = lIndex
          End If
          lIndex += 1
        Next
        ' Data rows start at the second line. A first line with a single field stops the import
        ' before any row is read.
        For lCount As Integer = 1 To lLines.Count - 1
          ReadLine(lLines(lCount))
        Next
      End If

    End If
  End Sub

  Private Sub ReadLine(aLine As String)
    Dim lCarIdentifier As String = ""
    Dim lDriverName As String = ""
    Dim lLapTime As Double = -1
    Dim lElapsedTime As Double = -1
    Dim lSector1 As Double = -1
    Dim lSector2 As Double = -1
    Dim lSector3 As Double = -1
    Dim lPitTime As Double = -1

    ' Brace-enclosed values are rewritten as brackets and then removed, so commas inside them do
    ' not split fields. For example, 12,"{a,b}",x becomes 12,"",x. Any other bracketed text is
    ' removed as well.
    aLine = aLine.Replace(",""{", ",""[")
    aLine = aLine.Replace("}"",", "]"",")
    aLine = Regex.Replace(aLine, "\[(.*?)\]", "")
    Dim lLineFields = aLine.Split(",")

    'Ignore the info Line
    If lLineFields.Count <> 1 Then

      If myCarNumberColumnIndex < lLineFields.Count Then
        lCarIdentifier = lLineFields(myCarNumberColumnIndex).Trim().Trim(""""c)
      End If

      ' If the car column is out of range, the row is filed under an empty car ID.
      Dim lCar As ImportCar = GetImportCar(lCarIdentifier)
      ' The category is reset to Unknown on every row, so the car keeps the category of its last
      ' row.
      lCar.CarCategory = "Unknown"
      If myCarCategoryColumnIndex < lLineFields.Count AndAlso Not String.IsNullOrEmpty(lLineFields(myCarCategoryColumnIndex).Trim().Trim(""""c)) Then
        lCar.CarCategory = lLineFields(myCarCategoryColumnIndex).Trim().Trim(""""c)
      End If

      If myDriverNameColumnIndex < lLineFields.Count Then
        lDriverName = lLineFields(myDriverNameColumnIndex).Trim().Trim(""""c)
        lCar.DriverName = lDriverName
        ' DriverNames collects each distinct non-empty name, while DriverName always holds the
        ' latest row's driver.
        If Not String.IsNullOrEmpty(lDriverName) AndAlso Not lCar.DriverNames.Contains(lDriverName) Then
          lCar.DriverNames.Add(lDriverName)
        End If

      End If

      If myTeamColumnIndex < lLineFields.Count Then
        lCar.TeamName = lLineFields(myTeamColumnIndex).Trim().Trim(""""c)
      End If
      If myCarMakeColumnIndex < lLineFields.Count Then
        lCar.CarMake = lLineFields(myCarMakeColumnIndex).Trim().Trim(""""c)
      End If

      Dim lLapNumber As Integer = -1
      If myLapNumberColumnIndex < lLineFields.Count Then
        ' A failed parse leaves the lap number at 0. It stays -1 only when the column is out of
        ' range.
        Integer.TryParse(lLineFields(myLapNumberColumnIndex), lLapNumber)
      End If

      Dim lLap As New ImportLap(lCar.CarID)

      ' The driver leaving a pit stop appears on the next row, so the previous lap's stop gets
      ' this row's driver. This is done before the new lap is added, so Last still refers to the
      ' previous lap.
      If lCar.ListOfLaps.Count > 0 AndAlso lCar.ListOfLaps.Last.PitStop IsNot Nothing Then
        lCar.ListOfLaps.Last.PitStop.OutDriver = lDriverName
      End If

      lCar.ListOfLaps.Add(lLap)
      lLap.Driver = lDriverName

      ' Times in the file are milliseconds and are stored in seconds.
      If myLapTimeColumnIndex < lLineFields.Count AndAlso Double.TryParse(lLineFields(myLapTimeColumnIndex), lLapTime) Then
        lLap.LapTime = lLapTime / 1000
      End If

      If myElaspedTimeColumnIndex < lLineFields.Count AndAlso Double.TryParse(lLineFields(myElaspedTimeColumnIndex), lElapsedTime) Then
        lLap.ElapsedTime = lElapsedTime / 1000
      End If


      ' Every lap gets exactly three sector entries, with -1 for a missing or unparseable value,
      ' so sector positions stay aligned.
      If myS1ColumnIndex < lLineFields.Count AndAlso Double.TryParse(lLineFields(myS1ColumnIndex), lSector1) Then
        lLap.ListOfSectors.Add(New ImportSector(lSector1 / 1000))
      Else
        lLap.ListOfSectors.Add(New ImportSector(-1))
      End If

      If myS2ColumnIndex < lLineFields.Count AndAlso Double.TryParse(lLineFields(myS2ColumnIndex), lSector2) Then
        lLap.ListOfSectors.Add(New ImportSector(lSector2 / 1000))
      Else
        lLap.ListOfSectors.Add(New ImportSector(-1))
      End If

      If myS3ColumnIndex < lLineFields.Count AndAlso Double.TryParse(lLineFields(myS3ColumnIndex), lSector3) Then
        lLap.ListOfSectors.Add(New ImportSector(lSector3 / 1000))
      Else
        lLap.ListOfSectors.Add(New ImportSector(-1))
      End If

      If myPitTimeColumnIndex < lLineFields.Count AndAlso Double.TryParse(lLineFields(myPitTimeColumnIndex), lPitTime) Then
        ' The lap's elapsed time is the pit-out time, and the pit duration is subtracted to get
        ' the pit-in time. With elapsed 125000 ms and pit 30000 ms, the stop runs from 95 s to 125
        ' s.
        lLap.PitStop = New ImportPitStop(lCarIdentifier, lLap.ElapsedTime - lPitTime / 1000, lDriverName, lLap.ElapsedTime, lDriverName)
      End If

      ' Lap 1 is marked as a pit-out lap only when the session type is defined.
      If mySessionType <> eSessionType.Undefined Then
        If lLapNumber = 1 Then
          lLap.IsPitOut = True
        End If
      End If

    End If

  End Sub

  ''' <summary>
  ''' Fixed three-sector track: S1 chains 3 to 1, S2 1 to 2 and S3 2 to 3, each 1000 long, for a
  ''' length of 3000, with no speed traps.
  ''' </summary>
  Protected Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
    Dim lS1 As New SectorInfo("S1", "3", "1", 1000, False, True)
    Dim lS2 As New SectorInfo("S2", "1", "2", 1000, False, False)
    Dim lS3 As New SectorInfo("S3", "2", "3", 1000, True, False)
    Dim lNormalSectors As New List(Of SectorInfo) From {lS1, lS2, lS3}
    Dim lPreSectors As New List(Of SectorInfo)
    Dim lPostSectors As New List(Of SectorInfo)
    Dim lSpeedtraps As New List(Of SpeedTrapInfo)
    Dim lTrackInfo As New AdvTrackInformationMessage(lNormalSectors, lPreSectors, lPostSectors, lSpeedtraps, New List(Of SectorInfo), Guid.NewGuid.ToString, 3000, 10, CStr(3), False)
    Return lTrackInfo
  End Function


End Class
