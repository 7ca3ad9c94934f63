' Builds a CSV of per-lap timing for one session. ProcessExport reads the track layout, car
' classes, laps, sectors, speed traps and, when asked, numeric lap tags, then creates one
' ImsaCsvExportRow for each lap with a positive time, keyed by lap GUID. Sector, non-track sector
' and speed-trap records are then copied into those rows' arrays by lap id. When Supercars output
' is on, track-limit warnings are flagged by car and lap number, and the rows are sorted by
' elapsed session time. WriteFile emits a header whose column order must match
' ImsaCsvExportRow.GetLineString, then one quoted, comma-separated line per row.
Imports BrivoVik.Core.Definitions.DataContainers
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers

Public Class ImsaCsvExport

  ''' <summary>
  ''' Warning type texts are matched case-insensitively in AssignTrackLimitsWarningsToLaps; a
  ''' warning of any other type sets no flag.
  ''' </summary>
  Private Const NATSOFT_CURB_HOP_WARNING_TYPE = "Curb hop"
  Private Const NATSOFT_SHORTCUT_WARNING_TYPE = "Shortcut"

#Region "Subs & Functions"

  Public Sub ProcessExport(aConnectionString As String, aSessionID As Guid, aTargetFile As String, anExportSpeedAsMph As Boolean, anExportTyres As Boolean, anExportTelemetry As Boolean, Optional anExportSupercars As Boolean = False)

    ' Work with the track definition that should be in the Session History table.
    Dim loadedTrackInfo = SessionInformation.BuildTrackInfoFromDatabse(aConnectionString, aSessionID)

    ' Make the car-driver-class list - used to map the car id to the class.
    Dim carsInLists = SessionInformation.GetListOfCarsActiveInSession(aConnectionString, aSessionID)

    ' Get the laps, sectors and speedtraps from the databse.
    Dim listOfLaps As Dictionary(Of String, List(Of LapDTO)) = SQLCeSessionDataAccess.ReadLapTable(aConnectionString, aSessionID)
    Dim listOfSectors As Dictionary(Of String, List(Of LapSectorDTO)) = SQLCeSessionDataAccess.ReadSectorTable(aConnectionString, aSessionID)
    Dim listOfSpeedTraps As Dictionary(Of String, List(Of LapSpeedTrapDTO)) = SQLCeSessionDataAccess.ReadSpeedTrapTable(aConnectionString, aSessionID)

    ' Empty defaults keep the lookups below working when telemetry is off: no tag columns are
    ' produced and the per-lap tag lookup never matches.
    Dim listOfNumericTagValues As Dictionary(Of Guid, Dictionary(Of Guid, Double)) = New Dictionary(Of Guid, Dictionary(Of Guid, Double))
    Dim listOfNumericTagNames As List(Of LapNumericTagInfo) = New List(Of LapNumericTagInfo)
    If anExportTelemetry = True Then
      listOfNumericTagValues = SQLCeSessionDataAccess.ReadLapNumericTagTable(aConnectionString, aSessionID)
      ' Keeps only tags that occur on at least one lap, in the order of the global tag list; that
      ' order fixes both the header column order and the index into each row's NumericTags array.
      listOfNumericTagNames = (From t In Globals.LAP_NUMERIC_TAG_INFOS Where listOfNumericTagValues.Values.Any(Function(x) x.ContainsKey(t.ID))).ToList
    End If

    ' Lookup of the export rows by lap id.
    Dim rowLookup As Dictionary(Of Guid, ImsaCsvExportRow)

    ' Build the car - class lookup.
    Dim carClassLookup = New Dictionary(Of String, String)
    For Each item In carsInLists
      ' Dictionary.Add raises an exception if the same car id is listed twice.
      carClassLookup.Add(item.CarID, item.ClassID)
    Next

    ' Iterate the laps and create the exports lap items.
    rowLookup = New Dictionary(Of Guid, ImsaCsvExportRow)
    For Each listOfLapsForCar In listOfLaps.Values
      ' Laps with a zero or negative time get no row, so their sectors, speed traps and warnings
      ' are dropped later because the lookup by lap fails.
      For Each item In listOfLapsForCar

        ' Only process valid laps. 
        If item.LapTime > 0 Then

          ' Create and add the item to the dictionary.
          Dim newItem As ImsaCsvExportRow = New ImsaCsvExportRow(loadedTrackInfo.ListOfOnTrackSectors.Count, loadedTrackInfo.ListOfSpeedSectors.Count + loadedTrackInfo.ListOfSpeedTraps.Count, loadedTrackInfo.ListOfNonTrackSectors.Count, anExportTyres, listOfNumericTagNames.Count, anExportSupercars)
          newItem.CarID = item.CarID
          newItem.Driver = item.DriverID
          ' A car missing from the active list gets the class Unknown instead of failing the
          ' export.
          newItem.CarCategory = If(carClassLookup.ContainsKey(item.CarID), carClassLookup(item.CarID), "Unknown")
          newItem.LapNumber = item.LapNumber
          newItem.LapTime = item.LapTime
          newItem.Location = If(item.IsInLap, "Pit", "Track")
          ' The four corner tyre ids are joined with no separator, e.g. A, A, B, B gives AABB.
          newItem.TyreSet = item.FLTyreId & item.FRTyreId & item.RLTyreId & item.RRTyreId
          newItem.TrackStatus = item.TrackStatus
          newItem.SessionTime = item.ElapsedTime

          ' Get any numeric tags for this lap.
          Dim laplapid = Guid.Parse(item.LapID)
          Dim lapvals As Dictionary(Of Guid, Double) = Nothing
          ' Tags with no value for this lap keep their NaN placeholder and are written as empty
          ' cells.
          If listOfNumericTagValues.TryGetValue(laplapid, lapvals) Then
            For index = 0 To listOfNumericTagNames.Count - 1
              Dim tag As Double
              If lapvals.TryGetValue(listOfNumericTagNames(index).ID, tag) Then
                newItem.NumericTags(index) = tag
              End If
            Next
          End If

          ' Indexer assignment means a repeated lap id replaces the earlier row rather than
          ' throwing.
          rowLookup(laplapid) = newItem
        End If
      Next
    Next

    ' Iterate the sectors and add these values.
    For Each listOfSectorsForCar In listOfSectors.Values
      For Each item In listOfSectorsForCar
        ' Only SECTOR and NON_TRACK_SECTOR records are copied; any other sector type is ignored.
        If item.SectorType = TrackDefinition.SectorType.SECTOR _
               AndAlso rowLookup.ContainsKey(item.LapID) Then
          Dim targetLap = rowLookup(item.LapID)
          ' An index outside the array is skipped, so a record that doesn't fit the current track
          ' layout leaves the -1 placeholder, which is printed as 0.
          If targetLap.SectorTimes IsNot Nothing AndAlso item.SectorIndex >= 0 AndAlso item.SectorIndex < targetLap.SectorTimes.Length Then
            targetLap.SectorTimes(item.SectorIndex) = item.SectorTime
          End If
        ElseIf item.SectorType = TrackDefinition.SectorType.NON_TRACK_SECTOR _
               AndAlso rowLookup.ContainsKey(item.LapID) Then
          Dim targetLap = rowLookup(item.LapID)
          If targetLap.NonTrackSectorTimes IsNot Nothing AndAlso item.SectorIndex >= 0 AndAlso item.SectorIndex < targetLap.NonTrackSectorTimes.Length Then
            targetLap.NonTrackSectorTimes(item.SectorIndex) = item.SectorTime
          End If
        End If
      Next
    Next

    ' Iterate the speed traps and add these values.
    For Each listOfSpeedTrapsForCar In listOfSpeedTraps.Values
      For Each item In listOfSpeedTrapsForCar
        If rowLookup.ContainsKey(item.LapID) Then
          Dim targetLap = rowLookup(item.LapID)
          If targetLap.SpeedTraps IsNot Nothing AndAlso item.TrapIndex >= 0 AndAlso item.TrapIndex < targetLap.SpeedTraps.Length Then
            ' When mph is requested the speed is multiplied by 0.6214, e.g. 200 becomes 124.28;
            ' otherwise it is stored unchanged.
            targetLap.SpeedTraps(item.TrapIndex) = item.TrapSpeed * If(anExportSpeedAsMph, 0.6214, 1)
          End If
        End If
      Next
    Next

    ' Add Supercars events into csv
    If anExportSupercars Then
      ' The row objects themselves are passed, so flags set there are present in the list that is
      ' sorted and written below.
      AssignTrackLimitsWarningsToLaps(SQLCeSessionDataAccess.ReadTLWTable(aConnectionString, aSessionID), rowLookup.Values)
    End If

    ' Sort the rows.
    Dim listOfRows As List(Of ImsaCsvExportRow) = rowLookup.Values.ToList
    ' Rows are ordered by elapsed session time across all cars, so laps from different cars
    ' interleave rather than being grouped by car.
    listOfRows.Sort(Function(x, y) x.SessionTime.CompareTo(y.SessionTime))

    ' Export the CSV
    WriteFile(aTargetFile, loadedTrackInfo.ListOfOnTrackSectors.Count, loadedTrackInfo.ListOfSpeedSectors.Count + loadedTrackInfo.ListOfSpeedTraps.Count, loadedTrackInfo, listOfRows, anExportTyres, listOfNumericTagNames, anExportSupercars)

  End Sub  'ProcessExport

  ' Writes the Natsoft warnings onto the matching export rows so supercar CSVs can surface them.
  Private Shared Sub AssignTrackLimitsWarningsToLaps(aWarnings As List(Of TLWDTO), aRows As IEnumerable(Of ImsaCsvExportRow))
    Dim rowLookup = New Dictionary(Of String, ImsaCsvExportRow)
    ' Rows are keyed by car id and lap number joined with a pipe, e.g. car 7 lap 12 gives 7|12; if
    ' two rows share a key, the later one wins.
    For Each row In aRows : rowLookup(row.CarID & "|" & row.LapNumber) = row : Next
    For Each warning In aWarnings
      Dim targetRow As ImsaCsvExportRow = Nothing
      ' Warnings for laps without a row are ignored, and flags are only ever set to True, so
      ' several warnings on one lap still give a single True.
      If rowLookup.TryGetValue(warning.CarID & "|" & warning.LapNumber, targetRow) Then
        If String.Equals(warning.WarningType, NATSOFT_CURB_HOP_WARNING_TYPE, StringComparison.OrdinalIgnoreCase) Then
          targetRow.KerbHops = True
        ElseIf String.Equals(warning.WarningType, NATSOFT_SHORTCUT_WARNING_TYPE, StringComparison.OrdinalIgnoreCase) Then
          targetRow.Shortcuts = True
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Header columns are appended in the same order GetLineString uses: fixed fields, optional tyre
  ''' set, optional Supercars flags, then sector, speed-trap, non-track sector and numeric tag
  ''' columns.
  ''' </summary>
  Private Sub WriteFile(aTargetFile As String, aNumberOfSectors As Integer, aNumberOfSpeedTraps As Integer, aTrackInfo As TrackDefinition, aListOfRows As List(Of ImsaCsvExportRow), anExportTyres As Boolean, aListOfNumericTags As List(Of LapNumericTagInfo), anExportSupercars As Boolean)

    ' Open the target file.
    Using writer As New System.IO.StreamWriter(aTargetFile, False)

      ' Write the header line.
      Dim dataLine As String = """Car"",""Class"",""Driver"",""Lap"",""Lap Time"",""Session Time"",""Flag"",""Location"","
      If anExportTyres = True Then
        dataLine &= """Tyre Set"","
      End If
      If anExportSupercars = True Then
        dataLine &= """Kerb Hops"",""Shortcuts"","
      End If
      For nCount As Integer = 0 To aNumberOfSectors - 1
        ' Sector headers are zero-padded to two digits, e.g. S01 to S12, while speed-trap headers
        ' are not, e.g. SP1.
        dataLine &= """S" & (nCount + 1).ToString("D2") & ""","
      Next
      For nCount As Integer = 0 To aNumberOfSpeedTraps - 1
        dataLine &= """SP" & (nCount + 1).ToString & ""","
      Next
      For Each infoItem In aTrackInfo.ListOfNonTrackSectors
        dataLine &= """" & infoItem.SectorName & ""","
      Next
      For Each tagItem In aListOfNumericTags
        dataLine &= """" & tagItem.Name & ""","
      Next
      ' Every column is appended with a trailing comma, so only the final one is trimmed here.
      dataLine = dataLine.TrimEnd(",")
      writer.WriteLine(dataLine)

      ' Write the rows.
      For Each item In aListOfRows
        writer.WriteLine(item.GetLineString)
      Next

    End Using
  End Sub

#End Region

#Region "Classes & Structures"

  ''' <summary>
  ''' Holds one lap's output; array lengths are fixed at construction to the same counts as the
  ''' header, so every line has the same number of columns.
  ''' </summary>
  Private Class ImsaCsvExportRow

    Private myExportTyres As Boolean
    Private myExportSupercars As Boolean

    Public Sub New(aNumberOfSectors As Integer, aNumberOfSpeedTraps As Integer, aNumberOfNonTrackSectors As Integer, anExportTyres As Boolean, aNumberOfNumericTags As Integer, anExportSupercars As Boolean)
      ' ReDim with count - 1 gives an array of exactly that count; a count of zero gives an empty
      ' array and no columns.
      ReDim SectorTimes(aNumberOfSectors - 1)
      ReDim SpeedTraps(aNumberOfSpeedTraps - 1)
      ReDim NonTrackSectorTimes(aNumberOfNonTrackSectors - 1)
      ReDim NumericTags(aNumberOfNumericTags - 1)
      myExportTyres = anExportTyres
      myExportSupercars = anExportSupercars
      ' -1 marks a missing time or speed and NaN a missing tag; GetLineString prints these as 0
      ' and as an empty cell.
      SectorTimes.Populate(-1.0)
      SpeedTraps.Populate(-1.0)
      NonTrackSectorTimes.Populate(-1.0)
      NumericTags.Populate(Double.NaN)
    End Sub

    Public Function GetLineString() As String
      GetLineString = """" & Me.CarID & ""","
      GetLineString &= """" & Me.CarCategory & ""","
      GetLineString &= """" & Me.Driver & ""","
      GetLineString &= """" & Me.LapNumber & ""","
      GetLineString &= """" & LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(Me.LapTime) & ""","
      GetLineString &= """" & LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(Me.SessionTime) & ""","
      ' Any status that isn't green is written as Yellow.
      GetLineString &= """" & If(BrivoVik.Core.Definitions.TrackStatusHelpers.IsTrackStatusGreen(Me.TrackStatus), "Green", "Yellow") & ""","
      GetLineString &= """" & Me.Location & ""","
      If myExportTyres = True Then
        GetLineString &= """" & Me.TyreSet & ""","
      End If
      If myExportSupercars = True Then
        GetLineString &= """" & If(Me.KerbHops, "True", "False") & ""","
        GetLineString &= """" & If(Me.Shortcuts, "True", "False") & ""","
      End If
      For Each item In Me.SectorTimes
        ' Values not above zero print as 0 and others with three decimals, e.g. 32.1 gives 32.100.
        GetLineString &= """" & If(item > 0, item.ToString("0.000"), "0") & ""","
      Next
      For Each item In Me.SpeedTraps
        GetLineString &= """" & If(item > 0, item.ToString("0.000"), "0") & ""","
      Next
      For Each item In Me.NonTrackSectorTimes
        GetLineString &= """" & If(item > 0, item.ToString("0.000"), "0") & ""","
      Next
      For Each item In Me.NumericTags
        GetLineString &= """" & If(Double.IsNaN(item), "", item.ToString("0.000")) & ""","
      Next
      GetLineString = GetLineString.TrimEnd(",")
    End Function

    Public Property CarID As String
    Public Property CarCategory As String
    Public Property Driver As String
    Public Property LapNumber As Integer
    Public Property LapTime As Double
    Public Property SessionTime As Double
    Public Property TrackStatus As BrivoVik.Core.Definitions.Enums.eTrackStatus
    Public Property Location As String
    Public Property TyreSet As String
    Public Property KerbHops As Boolean
    Public Property Shortcuts As Boolean
    Public Property SectorTimes As Double()
    Public Property SpeedTraps As Double()
    Public Property NonTrackSectorTimes As Double()
    Public Property NumericTags As Double()

  End Class

#End Region

End Class
