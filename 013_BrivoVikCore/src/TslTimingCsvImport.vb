' Imports a timing CSV export and turns it into timing messages. The sector and speed-trap columns
' are found from the header row, and any columns after them are placed from those counts. Each
' data row becomes a TSLImportLap on the car that GetImportCar returns. Once every row is read, a
' second pass links each in-lap to the out-lap that follows it, which yields the pit stops. The
' ordered laps and a track built from the sector and speed-trap counts then go to GetHHMessages.
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Conventions
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports Microsoft.VisualBasic.FileIO
Imports BeldeVel.Core.NETStandard.Helpers.StringFunctions
Imports BrivoVik.Core.Definitions.DataContainers

<DataImporterAttribute("{04E92D8A-399E-4434-9D29-A32AF3E2F251}", "TSL Timing", "1.0.0")>
Public Class TslTimingCsvImport
  Inherits AbstractCSVImporter
  Implements IDataImporter


  Private Enum eSpeedType
    kmh
    mph
  End Enum

  ''' <summary>
  ''' Holds the out-lap flag and the in and out times, converted to session time. Only the pit-stop
  ''' pass that runs after all rows are read uses them.
  ''' </summary>
  Private Class TSLImportLap
    Inherits ImportLap

    Public Property IsOutLap As Boolean
    Public Property OutTime As Double
    Public Property InTime As Double

    Public Sub New(aCarID As String)
      MyBase.New(aCarID)
    End Sub

    Public Sub New(aCarID As String, aLapTime As Double)
      MyBase.New(aCarID, aLapTime)
    End Sub

    Public Sub New(aCarID As String, aLapTime As Double, aLapNumber As Integer)
      MyBase.New(aCarID, aLapTime, aLapNumber)
    End Sub

  End Class

  ''' <summary>
  ''' Car ID and team name are constants and never move. The other indices are fields because
  ''' StartDataImport recomputes or shifts them from the header before any row is read.
  ''' </summary>
  Private Const CAR_ID_COLUMN_INDEX As Integer = 1
  Private Const TEAM_NAME_COLUMN_INDEX As Integer = 2
  Private IS_OUT_LAP_COLUMN_INDEX As Integer = 3
  Private OUT_TIME_COLUMN_INDEX As Integer = 4
  Private IS_IN_LAP_COLUMN_INDEX As Integer = 5
  Private IN_TIME_COLUMN_INDEX As Integer = 6
  Private TIME_OF_DAY_COLUMN_INDEX As Integer = 7
  Private LAP_NUMBER_COLUMN_INDEX As Integer = 8
  Private LAP_TIME_COLUMN_INDEX As Integer = 9
  Private SECTOR_1_COLUMN_INDEX As Integer = 10
  Private SPEED_TRAP_COLUMN_INDEX As Integer = 0
  Private CATEGORY_COLUMN_INDEX As Integer = 1
  Private SESSION_TIME_COLUMN_INDEX As Integer = 2
  Private DRIVER_NAME_COLUMN_INDEX As Integer = 3

  Private myCategoryAlias As New CategoryAlias

  Public Overridable ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
    Get
      Dim list As IProtocolImportDescription() =
          {
              New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)
          }
      Return list
    End Get
  End Property

  Public Overridable ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
    Get
      Dim list As IProtocolImportDescription() =
          {
              New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)
          }
      Return list
    End Get
  End Property

  Public Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
    Dim lListOfLaps As List(Of ImportLap)

    Dim lNumberOfSectors As Integer = 0
    Dim lNumberOfSpeedTraps As Integer = 0
    Dim lIsFullEventFromTiming As Boolean = False

    ' Only the first path is read. The first ReadFields consumes the header, so the While loop
    ' sees only data rows.
    Using lImportLaps As TextFieldParser = New TextFieldParser(aFilePaths(0))
      lImportLaps.SetDelimiters(",")
      lImportLaps.HasFieldsEnclosedInQuotes = True
      Dim lFieldsPerRow As String() = lImportLaps.ReadFields()


      ' Each pattern captures exactly one digit, and the highest number found becomes the count.
      ' For example, sector_1_time to sector_4_time give 4 sectors, while a two-digit header such
      ' as sector_12_time does not match. The match is case-sensitive.
      Dim lSectorTimeHeader As String = "sector_(\d)_time"
      Dim lSpeedTrapHeader As String = "speedTrap_(\d)_Speed"

      ' An extra manufacturer column at index 3 moves every column from the out-lap flag onward
      ' one place to the right. Car ID and team name keep their positions.
      If lFieldsPerRow(3).ToLower = "manufacturer" Then
        lIsFullEventFromTiming = True
      End If

      ' Determine the amount of Sectors and SpeedTraps
      For lIndex = 0 To lFieldsPerRow.Count - 1
        Dim lFieldText As String = lFieldsPerRow(lIndex)
        Dim lT = Regex.Matches(lFieldText, lSectorTimeHeader)
        Dim lSpeedTrapMatches = Regex.Matches(lFieldText, lSpeedTrapHeader)

        If lT.Count > 0 Then
          Dim aSector As Integer = CInt(lT(0).Groups(1).Value)
          If aSector > lNumberOfSectors Then
            lNumberOfSectors = aSector
          End If
        End If

        If lSpeedTrapMatches.Count > 0 Then
          Dim aSpeedTrap As Integer = CInt(lSpeedTrapMatches(0).Groups(1).Value)
          If aSpeedTrap > lNumberOfSpeedTraps Then
            lNumberOfSpeedTraps = aSpeedTrap
          End If
        End If
      Next

      'Reset the columns offsets
      SPEED_TRAP_COLUMN_INDEX = SECTOR_1_COLUMN_INDEX + lNumberOfSectors
      ' Speed traps follow the sectors directly, then come category, session time and driver. For
      ' example, 4 sectors and 2 traps put the traps at 14 and 15, category at 16, session time at
      ' 17 and driver at 18, before any manufacturer shift.
      CATEGORY_COLUMN_INDEX = SECTOR_1_COLUMN_INDEX + lNumberOfSectors + lNumberOfSpeedTraps
      SESSION_TIME_COLUMN_INDEX = CATEGORY_COLUMN_INDEX + 1
      DRIVER_NAME_COLUMN_INDEX = CATEGORY_COLUMN_INDEX + 2

      If lIsFullEventFromTiming Then
        IS_OUT_LAP_COLUMN_INDEX += 1
        OUT_TIME_COLUMN_INDEX += 1
        IS_IN_LAP_COLUMN_INDEX += 1
        IN_TIME_COLUMN_INDEX += 1
        TIME_OF_DAY_COLUMN_INDEX += 1
        LAP_NUMBER_COLUMN_INDEX += 1
        LAP_TIME_COLUMN_INDEX += 1
        SECTOR_1_COLUMN_INDEX += 1
        SPEED_TRAP_COLUMN_INDEX += 1
        CATEGORY_COLUMN_INDEX += 1
        SESSION_TIME_COLUMN_INDEX += 1
        DRIVER_NAME_COLUMN_INDEX += 1
      End If


      While Not lImportLaps.EndOfData
        Dim lRowFields = lImportLaps.ReadFields()

        ' Rows too short to reach the category column are skipped. The driver column may be
        ' missing.
        If lRowFields.Count > CATEGORY_COLUMN_INDEX Then
          Dim lCarId As String = lRowFields(CAR_ID_COLUMN_INDEX)

          Dim lCar As ImportCar = GetImportCar(lCarId)
          lCar.TeamName = lRowFields(TEAM_NAME_COLUMN_INDEX)
          ' The alias lookup is given the raw category as its fallback. Slashes are then replaced
          ' with hyphens.
          lCar.CarCategory = myCategoryAlias.GetCategoryDescription(lRowFields(CATEGORY_COLUMN_INDEX), lRowFields(CATEGORY_COLUMN_INDEX))
          lCar.CarCategory = lCar.CarCategory.Replace("/", "-")

          Dim lLapTime As Double = LapTimeStrings.ConvertTimeStringToDouble(lRowFields(LAP_TIME_COLUMN_INDEX))
          Dim lTimeOfDay As Double = LapTimeStrings.ConvertTimeStringToDouble(lRowFields(TIME_OF_DAY_COLUMN_INDEX))
          Dim lElapsedTime As Double = LapTimeStrings.ConvertTimeStringToDouble(lRowFields(SESSION_TIME_COLUMN_INDEX))

          Dim lLap As New TSLImportLap(lCarId, lLapTime) With {
              .ElapsedTime = lElapsedTime,
              .LapTime = lLapTime
          }

          ' If the row has no driver column, the team name is used as both the lap driver and the
          ' car's driver name.
          If DRIVER_NAME_COLUMN_INDEX < lRowFields.Count Then
            lLap.Driver = lRowFields(DRIVER_NAME_COLUMN_INDEX)
          Else
            lCar.DriverName = lCar.TeamName
            lLap.Driver = lCar.TeamName
          End If

          For lCount As Integer = 0 To lNumberOfSectors - 1
            lLap.ListOfSectors.Add(New ImportSector(LapTimeStrings.ConvertTimeStringToDouble(lRowFields(SECTOR_1_COLUMN_INDEX + lCount))))
          Next

          ' The flags count as set only when the cell is exactly the upper-case text TRUE.
          lLap.IsInLap = (lRowFields(IS_IN_LAP_COLUMN_INDEX) = "TRUE")
          lLap.IsOutLap = (lRowFields(IS_OUT_LAP_COLUMN_INDEX) = "TRUE")
          If lLap.IsInLap Then
            ' Time of day minus elapsed time gives the clock time at which the session started.
            ' Subtracting it turns a clock time into session time: with time of day 50400, elapsed
            ' 3600 and a pit-in clock of 50460, InTime is 3660.
            lLap.InTime = LapTimeStrings.ConvertTimeStringToDouble(lRowFields(IN_TIME_COLUMN_INDEX)) - (lTimeOfDay - lElapsedTime)
          End If
          If lLap.IsOutLap Then
            lLap.OutTime = LapTimeStrings.ConvertTimeStringToDouble(lRowFields(OUT_TIME_COLUMN_INDEX)) - (lTimeOfDay - lElapsedTime)
          End If

          For lCount As Integer = 0 To lNumberOfSpeedTraps - 1
            ' The cell is lower-cased so the unit check and the unit stripping match. A value with
            ' no mph marker is treated as km/h.
            Dim lSpeed As String = lRowFields(SPEED_TRAP_COLUMN_INDEX + lCount).ToLower
            'Assume kmh
            Dim lSpeedType As eSpeedType = eSpeedType.kmh
            If lSpeed.Contains("mph") Then
              lSpeedType = eSpeedType.mph
            End If

            Dim lSpeedValue As Double = ParseStringAsDouble(lSpeed.Replace("km/h", "").Replace("mph", ""))
            ' An unparseable speed becomes -1, and the positive check below keeps that -1 from
            ' being converted.
            If Double.IsNaN(lSpeedValue) Then
              lSpeedValue = -1
            End If

            'Convert to kmh
            If lSpeedValue > 0 AndAlso lSpeedType = eSpeedType.mph Then
              ' Converts mph to km/h; for example, 100 mph is stored as 160.934.
              lSpeedValue *= 1.60934
            End If

            ' The names Speed1, Speed2 and so on match the speed traps that
            ' CreateDefault4SectorTrack defines.
            lLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed" & lCount + 1, lSpeedValue))
          Next


          lCar.ListOfLaps.Add(lLap)
        End If
      End While
    End Using


    ' This pass runs after all rows are read because an out-lap sits on the next row of the same
    ' car. The cast relies on these laps having been created as TSLImportLap above. A pit stop
    ' gets its out time and out driver only when the very next lap is flagged as an out-lap.
    For Each lCar In myListOfCars
      For lLapIndex = 0 To lCar.ListOfLaps.Count - 1
        If lCar.ListOfLaps(lLapIndex).IsInLap Then
          'We have An InLap
          Dim lPitStop As New ImportPitStop(lCar.CarID, CType(lCar.ListOfLaps(lLapIndex), TSLImportLap).InTime,
                                            lCar.ListOfLaps(lLapIndex).Driver)
          lCar.ListOfLaps(lLapIndex).PitStop = lPitStop
          lCar.ListOfLaps(lLapIndex).PitInTime = lPitStop.PitInTime
          If lLapIndex < lCar.ListOfLaps.Count - 1 Then
            'Check the next lap if it is an OutLap
            Dim lNextLap As TSLImportLap = CType(lCar.ListOfLaps(lLapIndex + 1), TSLImportLap)
            If lNextLap.IsOutLap Then
              lPitStop.PitOutTime = lNextLap.OutTime
              lPitStop.OutDriver = lNextLap.Driver
            End If
          End If
        End If
      Next
    Next

    lListOfLaps = GetOrderedListOfLaps(myListOfCars)

    ' The result takes the file name without extension, the car-ordered laps and a track built
    ' from the counts found in the header.
    Dim lImportResult As New DataImportResult With {.TimingMessages = GetHHMessages(IO.Path.GetFileNameWithoutExtension(aFilePaths(0)), myListOfCars, lListOfLaps, CreateDefault4SectorTrack(lNumberOfSectors, lNumberOfSpeedTraps), aStartNewSession, aSessionType)}
    Return lImportResult
  End Function


  ''' <summary>
  ''' Builds a track for any number of sectors, each 1000 long, with one speed trap entry per trap
  ''' index.
  ''' </summary>
  Protected Function CreateDefault4SectorTrack(aNumberOfSectors As Integer, aNumberOfSpeedTraps As Integer) As AdvTrackInformationMessage
    Dim lSectors As New List(Of SectorInfo)
    ' S1 takes the last sector's number in the second argument and each later Sk chains k-1 to k,
    ' so the sectors form a closed loop. With zero sectors, only S1 is created, with 0 in that
    ' argument.
    lSectors.Add(New SectorInfo("S1", CStr(aNumberOfSectors), "1", 1000, False, True))
    For lCount As Integer = 2 To aNumberOfSectors
      lSectors.Add(New SectorInfo("S" & lCount, CStr(lCount - 1), CStr(lCount), 1000, False, False))
    Next
    ' The last sector is the one that gets BlockBestOnInLap; when there is one sector, that is S1.
    lSectors.Last.BlockBestOnInLap = True

    Dim lPreSectors As New List(Of SectorInfo)
    Dim lPostSectors As New List(Of SectorInfo)
    Dim lSpeedtraps As New List(Of SpeedTrapInfo)
    For lCount As Integer = 0 To aNumberOfSpeedTraps - 1
      lSpeedtraps.Add(New SpeedTrapInfo("Speed" & lCount + 1, lCount))
    Next

    ' The track length is 1000 per sector, so 4 sectors give 4000.
    Dim lTrackInfo As New AdvTrackInformationMessage(lSectors, lPreSectors, lPostSectors, lSpeedtraps, New List(Of SectorInfo), Guid.NewGuid.ToString, aNumberOfSectors * 1000, aNumberOfSectors, CStr(aNumberOfSectors), False)
    Return lTrackInfo
  End Function

End Class
