' Reads a lap-per-row CSV export into import cars and laps, then turns them into timing messages
' on a generated default track. StartDataImport calls ReadPerugiaCsvFile, which resets the session
' start and lets ParseHeader fix the sector count and the lap-time, validity, box, speed and
' local-time column indexes. It then passes each data row to ReadLine, which builds one lap per
' row and calls ReadSectors. Column indexes and the session start are instance state that these
' methods share, so the header must be parsed before any row is read. Errors are logged and
' swallowed separately for the file, for each row and for the sectors.
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports System.Linq

Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataImport.Interfaces

''' <summary>
''' Importer for Perugia CSV format with columns:
''' Number,Lap,S1,S1_IsValid,S2,S2_IsValid,S3,S3_IsValid,LapTime,LapTime_IsValid,IsBox,Speed,LocalTime
''' </summary>
<DataImporterAttribute("{37F1A7CF-146E-4F94-85ED-B3214656026B}", "Perugia CSV", "1.0.0")>
Public Class PerugiaCSVImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter

    Private Shared ReadOnly _logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Reset at the start of every file read. Until the first valid lap sets it, elapsed times are
    ''' measured from 0; that lap moves the rows read before it to the start it sets.
    ''' </summary>
    Private mySessionStartTime As Double = 0.0
    ''' <summary>
    ''' Becomes True once a row with a valid, positive lap time and a local time fixes
    ''' mySessionStartTime. After that the start is not moved again during the same file read.
    ''' </summary>
    Private _sessionStartTimeSet As Boolean = False

    ' Column indexes based on Perugia CSV format
    Private Const COL_NUMBER As Integer = 0
    ''' <summary>
    ''' Number and Lap are read at fixed positions whatever the header says, because ParseHeader
    ''' never remaps them.
    ''' </summary>
    Private Const COL_LAP As Integer = 1

    ' Indices that need to be determined from header
    Private _numberOfSectors As Integer = 3
    ''' <summary>
    ''' These defaults hold when the header line is empty or lacks the column; ParseHeader sets -1
    ''' for a missing IsBox or Speed column. The local-time index also sets the minimum row length.
    ''' </summary>
    Private _colLapTime As Integer = 8
    Private _colLapTimeValid As Integer = 9
    Private _colIsBox As Integer = 10
    Private _colSpeed As Integer = 11
    Private _colLocalTime As Integer = 12

    ''' <summary>
    ''' Timed and race sessions offer the same single CSV file description.
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsTimedSession As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            Return SessionImportObjects()
        End Get
    End Property

    Public ReadOnly Property ProtocolImportDescriptionsRaceSession As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return SessionImportObjects()
        End Get
    End Property

    Private Function SessionImportObjects() As Object()
        Return {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)}
    End Function

    ''' <summary>
    ''' Only the first path is read. An exception while ordering laps or building messages is logged
    ''' and Nothing is returned. Errors inside ReadPerugiaCsvFile are logged there, so the import
    ''' goes on with whatever rows were read before the failure.
    ''' </summary>
    Public Function StartDataImport(aFilePaths As String(), aStartNewSession As Boolean, aSessionType As Definitions.Enums.eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        Try
            Dim strFilePath As String = aFilePaths(0)

            ' Read the CSV file
            ReadPerugiaCsvFile(strFilePath)

            Dim lListOfImportLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)

            ' The track gets as many sectors as ParseHeader counted and one speed trap. That trap
            ' matches the single "Speed1" trap that ReadLine may add to each lap.
            Dim res As DataImportResult = New DataImportResult() With {
                .TimingMessages = GetHHMessages(System.IO.Path.GetFileNameWithoutExtension(strFilePath), myListOfCars, lListOfImportLaps, CreateDefaultTrack(_numberOfSectors, 1, 1000), aStartNewSession, aSessionType)
            }
            Return res
        Catch ex As Exception
            _logger.[Error](ex, "8A1B2C3D-4E5F-6G7H-8I9J-0K1L2M3N4O5P", "Error in StartDataImport: {0}", ex.Message)
        End Try
        Return Nothing
    End Function

    Protected Sub ReadPerugiaCsvFile(aFilePath As String)
        Try
            ' Both are reset here so that a second file read by the same instance again starts
            ' from a start of 0.
            mySessionStartTime = 0.0
            _sessionStartTimeSet = False

            Using reader As New System.IO.StreamReader(aFilePath)
                ' Read header line and determine column indexes
                Dim headerLine As String = reader.ReadLine()
                ' A missing or empty header leaves the column-index defaults and the sector count
                ' in place.
                If Not String.IsNullOrEmpty(headerLine) Then
                    ParseHeader(headerLine)
                End If

                ' Rows with fewer fields than the local-time index plus one are skipped. With the
                ' defaults, a row needs at least 13 fields.
                Dim minColumnCount As Integer = _colLocalTime + 1

                While Not reader.EndOfStream
                    Dim line As String = reader.ReadLine()

                    If Not String.IsNullOrEmpty(line) Then
                        'Split the line into fields
                        Dim fields = line.Split({","c}, StringSplitOptions.None)

                        ' Rows whose Lap field is PB or ALL are not lap rows and are dropped
                        ' before ReadLine sees them.
                        If fields.Length > 1 AndAlso fields.Length >= minColumnCount AndAlso
                       fields(1) <> "PB" AndAlso fields(1) <> "ALL" Then ReadLine(fields)
                    End If
                End While
            End Using
        Catch ex As Exception
            _logger.[Error](ex, "9B2C3D4E-5F6G-7H8I-9J0K-1L2M3N4O5P6Q", "Error reading CSV file {0}: {1}", aFilePath, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Header names are matched case-insensitively after trimming. If a name occurs twice, the
    ''' later column wins because the indexer overwrites the earlier entry.
    ''' </summary>
    Private Sub ParseHeader(headerLine As String)
        Dim headers() As String = headerLine.Split({","c}, StringSplitOptions.None)

        ' Create dictionary for faster lookup
        Dim headerIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To headers.Length - 1
            headerIndexes(headers(i).Trim()) = i
        Next

        ' Check number of sectors (S1, S2, S3...)
        _numberOfSectors = 0
        ' Sectors are counted as a consecutive run from S1 up to at most S10. A header with S1, S2
        ' and S4 gives 2, and one without S1 gives 0. Only the count is kept, because ReadSectors
        ' uses fixed positions.
        For sectorNumber As Integer = 1 To 10
            If headerIndexes.ContainsKey("S" & sectorNumber) Then
                _numberOfSectors += 1
            Else
                Exit For
            End If
        Next

        ' Find important columns
        Dim index As Integer
        If headerIndexes.TryGetValue("LapTime", index) Then _colLapTime = index
        If headerIndexes.TryGetValue("LapTime_IsValid", index) Then _colLapTimeValid = index
        ' Unlike the lap-time columns, IsBox and Speed fall back to -1 when absent, which ReadLine
        ' treats as a column that is not present.
        _colIsBox = If(headerIndexes.TryGetValue("IsBox", index), index, -1)
        _colSpeed = If(headerIndexes.TryGetValue("Speed", index), index, -1)
        If headerIndexes.TryGetValue("LocalTime", index) Then _colLocalTime = index

    End Sub

    ''' <summary>
    ''' Appends the new ImportLap to the car's list before filling it, so the box logic can find the
    ''' previous lap at Count - 2. An exception anywhere is logged with the whole row, and the lap
    ''' already added keeps whatever fields were set by then.
    ''' </summary>
    Protected Sub ReadLine(fields As String())
        Try
            Dim carId As String = fields(COL_NUMBER).Trim()

            If String.IsNullOrEmpty(carId) Then
                Return
            End If

            Dim importCar As ImportCar = GetImportCar(carId)

            ' Add lap
            Dim importLap As New ImportLap(importCar.CarID)
            importCar.ListOfLaps.Add(importLap)

            ' Add driver
            Dim driver As String = "Driver"
            ' Every car and lap get the same fixed driver name, since no driver column is read.
            importCar.DriverName = driver
            If Not importCar.DriverNames.Contains(driver) Then
                importCar.DriverNames.Add(driver)
            End If
            importLap.Driver = driver

            ' Lap number
            Dim lapNumber As Integer
            ' A non-numeric lap number is stored as -1 and the row is still kept.
            If Integer.TryParse(fields(COL_LAP), lapNumber) Then
                importLap.LapNumber = lapNumber
            Else
                importLap.LapNumber = -1
            End If

            ' In-lap / Out-lap
            If _colIsBox >= 0 AndAlso Not String.IsNullOrEmpty(fields(_colIsBox)) AndAlso
               fields(_colIsBox).Trim().ToUpper() = "YES" Then

                ' The current lap is already in the list, so Count - 2 is the previous lap and a
                ' car's first lap never gets a box flag. Box rows alternate: after a normal lap
                ' the row is an in-lap, after an in-lap it is a pit-out, and after a pit-out it is
                ' an in-lap again.
                If importCar.ListOfLaps.Count >= 2 Then
                    Dim previousLap As ImportLap = importCar.ListOfLaps(importCar.ListOfLaps.Count - 2)

                    If Not previousLap.IsInLap AndAlso Not previousLap.IsPitOut Then
                        importLap.IsInLap = True
                    ElseIf previousLap.IsInLap Then
                        importLap.IsPitOut = True
                    ElseIf previousLap.IsPitOut Then
                        importLap.IsInLap = True
                    End If
                End If
            End If

            ' Speed (optional)
            If _colSpeed >= 0 AndAlso _colSpeed < fields.Length AndAlso Not String.IsNullOrEmpty(fields(_colSpeed)) Then
                ' A value that does not parse yields NaN and is dropped, so a lap has at most one
                ' speed trap and it is always named Speed1.
                Dim speed As Double = StringFunctions.ParseStringAsDouble(fields(_colSpeed))
                If Not Double.IsNaN(speed) Then
                    importLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed1", speed))
                End If
            End If

            ' Sectors
            ReadSectors(fields, importLap)

            ' Lap time
            Dim isLapTimeValid As Boolean = Not String.IsNullOrEmpty(fields(_colLapTimeValid)) AndAlso
                                    fields(_colLapTimeValid).Trim().ToUpper() = "YES"

            ' An invalid lap gets Double.MaxValue as its lap time, and isLapTimeValid also stops
            ' it from fixing the session start below.
            If isLapTimeValid Then
                importLap.LapTime = LapTimeStrings.ConvertTimeStringToDouble(fields(_colLapTime))
            Else
                importLap.LapTime = Double.MaxValue
            End If

            ' Local time / elapsed time
            If Not String.IsNullOrEmpty(fields(_colLocalTime)) Then
                Dim currentTime As Double = LapTimeStrings.ConvertTimeStringToDouble(fields(_colLocalTime))

                ' If lap time is valid, set start time on first valid lap
                If Not _sessionStartTimeSet Then
                    ' The start is worked back from the first valid lap, so that lap's elapsed
                    ' time equals its lap time: local 3690.5 with lap 90.5 gives start 3600. Rows
                    ' before it were read with a start of 0 and are moved to this start too.
                    If isLapTimeValid AndAlso importLap.LapTime > 0 Then
                        mySessionStartTime = currentTime - importLap.LapTime
                        _sessionStartTimeSet = True
                        ' Rows read before this one got elapsed times against a start of 0, so
                        ' they are shifted by the new start. With a start of 3600, an earlier row
                        ' at local 3650 goes from 3650 to 50. Rows holding Double.MaxValue (no
                        ' local time) stay unchanged. The current lap's value is replaced right
                        ' after the loop anyway.
                        For Each car As ImportCar In myListOfCars
                            For Each lap As ImportLap In car.ListOfLaps
                                If lap.ElapsedTime <> Double.MaxValue Then lap.ElapsedTime -= mySessionStartTime
                            Next
                        Next
                    End If
                End If

                ' Always calculate elapsed time based on session start time
                importLap.ElapsedTime = currentTime - mySessionStartTime
            Else
                ' Double.MaxValue marks a row without a local time, and the start-time shift skips
                ' such laps.
                importLap.ElapsedTime = Double.MaxValue
            End If

        Catch ex As Exception
            _logger.[Error](ex, "7C3D4E5F-6G7H-8I9J-0K1L-2M3N4O5P6Q7R", "Error processing line: {0}. Details: {1}",
                           String.Join(",", fields), ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sector times sit in fixed column pairs starting at column 2, whatever the header says. With
    ''' 3 sectors, S1 and its flag are columns 2 and 3, and S3 and its flag are columns 6 and 7.
    ''' Each counted sector adds one entry, using -1 when the time is blank, not flagged YES or not
    ''' positive, so sector positions stay aligned. An index beyond the row is logged and ends the
    ''' loop with fewer sectors.
    ''' </summary>
    Protected Sub ReadSectors(fields As String(), lap As ImportLap)
        Try
            For i As Integer = 0 To _numberOfSectors - 1

                ' Calculate column indexes: S1 is at index 2, S1_IsValid at index 3
                Dim colSector As Integer = 2 + i * 2
                Dim colIsSectorValid As Integer = 3 + i * 2

                Dim sectorTimeStr As String = fields(colSector).Trim()
                Dim sectorIsValid As String = fields(colIsSectorValid).Trim()

                ' Only add if sector time is valid
                If Not String.IsNullOrEmpty(sectorTimeStr) AndAlso sectorIsValid.ToUpper() = "YES" Then
                    Dim sectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(sectorTimeStr)
                    lap.ListOfSectors.Add(New ImportSector(If(sectorTime > 0, sectorTime, -1)))
                Else
                    lap.ListOfSectors.Add(New ImportSector(-1))
                End If
            Next

        Catch ex As Exception
            _logger.[Error](ex, "6D4E5F6G-7H8I-9J0K-1L2M-3N4O5P6Q7R8S", "Error reading sectors: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For three sectors this yields S1, S2 and S3. The first sector is built on its own with the
    ''' sector count as its second argument, the loop adds the middle ones, and the last is added
    ''' only when there is more than one. Only the first sector has its final Boolean True, and only
    ''' the last has its fifth True. With one sector the list holds S1 alone. Speed traps are named
    ''' Speed1 upward, each with 0 as its second argument.
    ''' </summary>
    Private Function CreateDefaultTrack(aNumberOfSectors As Integer, aNumberOfSpeedTraps As Integer, aTrackLength As Double) As AdvTrackInformationMessage
        'track info
        Dim lSectors As List(Of SectorInfo) = New List(Of SectorInfo)
        lSectors.Add(New SectorInfo("S1", aNumberOfSectors, "1", 1000, False, True))

        For i As Integer = 1 To aNumberOfSectors - 2
            lSectors.Add(New SectorInfo("S" & (i + 1), i, i + 1, 1000, False, False))
        Next

        If aNumberOfSectors > 1 Then
            lSectors.Add(New SectorInfo("S" & aNumberOfSectors, aNumberOfSectors - 1, aNumberOfSectors, 1000, True, False))
        End If

        Dim lLinkSectors As List(Of SectorInfo) = New List(Of SectorInfo)
        Dim lMiniSectors As List(Of SectorInfo) = New List(Of SectorInfo)
        Dim lSpeedTraps As List(Of SpeedTrapInfo) = New List(Of SpeedTrapInfo)

        For i As Integer = 0 To aNumberOfSpeedTraps - 1
            lSpeedTraps.Add(New SpeedTrapInfo("Speed" & (i + 1), 0))
        Next

        Return New AdvTrackInformationMessage(lSectors, lLinkSectors, lMiniSectors, lSpeedTraps, New List(Of SectorInfo), Guid.NewGuid.ToString, aTrackLength, 10, aNumberOfSectors, False)
    End Function

End Class
