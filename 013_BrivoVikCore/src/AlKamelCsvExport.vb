' Exports one session's laps to a semicolon-separated text file, with one line for each lap whose
' lap time is positive. ProcessExport reads the track definition, the active cars, and the lap,
' sector and speed-trap tables from the database. It builds one row object per lap, keyed by the
' lap's GUID, and then fills in each row's sector and trap values by matching each record's LapID.
' The rows are sorted and passed to WriteFile, which writes a header line and then each row's
' GetLineString. The row arrays are sized from the track definition, so out-of-range sector or
' trap indices are skipped instead of throwing.
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.DataContainers

Public Class AlKamelCsvExport

#Region "Variables"

    ''' <summary>
    ''' Holds one lap's values. Sector and trap slots that no record fills keep the -1 set in the
    ''' constructor, so they can be told apart from a real zero.
    ''' </summary>
    Private Class ImsaCsvExportRow
        Public Property CarID As String
        Public Property CarCategory As String
        Public Property Team As String
        Public Property Manufacturer As String
        Public Property Driver As String
        Public Property LapNumber As Integer
        Public Property LapTime As Double
        Public Property SessionTime As Double
        Public Property TrackStatus As Definitions.Enums.eTrackStatus
        Public Property CrossSFLineInPit As Boolean
        Public Property OutLapPitStopTime As Double

        Public Property SectorTimes As Double()
        Public Property SpeedTraps As Double()
        Public Property NonTrackSectorTimes As Double()

        ''' <summary>
        ''' A count of zero gives New Double(-1) {}, which is an empty array, not Nothing, so the
        ''' later Count and Length checks still work.
        ''' </summary>
        Sub New(aNumberOfSectors As Integer, aNumberOfSpeedTraps As Integer, aNumberOfNonTrackSectors As Integer)
            SectorTimes = New Double(aNumberOfSectors - 1) {}
            SpeedTraps = New Double(aNumberOfSpeedTraps - 1) {}
            NonTrackSectorTimes = New Double(aNumberOfNonTrackSectors - 1) {}
            SectorTimes.Populate(-1)
            SpeedTraps.Populate(-1)
            NonTrackSectorTimes.Populate(-1)
        End Sub

#Region "Methods"

        ''' <summary>
        ''' Builds the columns in the fixed order of the header in WriteFile. The driver number is
        ''' always 1, every improvement field is 0, and the in-pit column is "B" or empty.
        ''' </summary>
        Public Function GetLineString() As String
            '4000;1;78;1:58.999;;0;;117;1:51.984;;0;;0;1:51.984;;;0;CL2;0;0;0;0;0;1:51.984;-;0;0;;1:51.369;PRO;;TestingDriver9;Test Team;Test Vehicle B;;;;;;;;000;;000;;000;;000;;000;;
            Dim line As String = $"{CarID};1;{LapNumber};" & LapTime.ToString("0.000") & ";0;" & If(CrossSFLineInPit, "B", "") & ";"

            ' Always writes exactly three sector slots so the columns line up with S1 to S3. With
            ' two sectors, the third slot becomes ";0;", which is an empty time with a 0
            ' improvement, and any sector past the third is not written.
            For i As Integer = 0 To 2
                If i >= SectorTimes.Count Then
                    line &= $";0;"
                Else
                    line &= $"{SectorTimes(i).ToString("0.000")};0;"
                End If
            Next

            ' Only the first trap slot reaches the KPH column. With speed sectors plus traps
            ' summing to 3, slots 1 and 2 are stored on the row but never printed.
            If SpeedTraps.Count = 0 Then
                line &= ";"
            Else
                line &= $"{SpeedTraps(0).ToString("0.0")};"
            End If

            ' ELAPSED and HOUR both get the same elapsed time, written with default number
            ' formatting rather than a fixed number of decimals.
            line = line & SessionTime & ";" & SessionTime & ";"

            ' Repeats the three sector times as formatted strings for the large columns. An
            ' unfilled sector passes -1 to the helper unchanged.
            For i As Integer = 0 To 2
                If i >= SectorTimes.Count Then
                    line &= $";"
                Else
                    line &= $"{LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(SectorTimes(i))};"
                End If
            Next

            ' TOP_SPEED repeats the same first-slot value as KPH.
            If SpeedTraps.Count = 0 Then
                line &= ";"
            Else
                line &= $"{SpeedTraps(0).ToString("0.0")};"
            End If

            line = line & Driver & ";"

            ' PIT_TIME stays empty when the out-lap pit stop time is exactly zero.
            If OutLapPitStopTime <> 0 Then line = line & OutLapPitStopTime.ToString

            ' The doubled separator leaves the GROUP column empty.
            line &= ";" & CarCategory & ";;" & Team & ";" & Manufacturer & ";"

            ' Writes one column per non-track sector, each followed by ';', so the line ends with
            ' a separator. The count equals the names WriteFile adds to the header, because both
            ' come from ListOfNonTrackSectors.
            For Each time As Double In NonTrackSectorTimes
                line &= $"{time.ToString("0.000")};"
            Next

            Return line
        End Function

#End Region

    End Class

#End Region

#Region "Methods"

    ''' <summary>
    ''' When anExportSpeedAsMph is set, trap speeds are multiplied by 0.6214. For example, 200
    ''' becomes 124.28.
    ''' </summary>
    Public Sub ProcessExport(aConnectionString As String, aSessionID As Guid, aTargetFile As String, anExportSpeedAsMph As Boolean)
        Dim trackInfo = SessionInformation.BuildTrackInfoFromDatabse(aConnectionString, aSessionID)
        Dim carAndDriverList = SessionInformation.GetListOfCarsActiveInSession(aConnectionString, aSessionID)
        Dim lapDict = SQLCeSessionDataAccess.ReadLapTable(aConnectionString, aSessionID)
        Dim sectorDict = SQLCeSessionDataAccess.ReadSectorTable(aConnectionString, aSessionID)
        Dim speedTrapDict = SQLCeSessionDataAccess.ReadSpeedTrapTable(aConnectionString, aSessionID)

        'CarID/CategoryString
        Dim carIDToCategoryString As New Dictionary(Of String, String)

        ' Dictionary.Add throws ArgumentException on a repeated CarID, so each car must appear
        ' once in the active list. The same rule holds for the next two maps.
        For Each carAndDriver In carAndDriverList
            carIDToCategoryString.Add(carAndDriver.CarID, carAndDriver.ClassID)
        Next

        'CarID, TeamName
        Dim carIDToTeamName As New Dictionary(Of String, String)

        For Each carAndDriver In carAndDriverList
            carIDToTeamName.Add(carAndDriver.CarID, carAndDriver.TeamName)
        Next

        'CarID/CarMake
        Dim carIDToCarMake As New Dictionary(Of String, String)

        For Each carAndDriver In carAndDriverList
            carIDToCarMake.Add(carAndDriver.CarID, carAndDriver.CarMake)
        Next

        'Convert laps to exportRow
        Dim exportRows As New Dictionary(Of Guid, ImsaCsvExportRow)

        ' Laps with LapTime of zero or less get no row, so their sector and trap records find no
        ' match later and are dropped. Guid.Parse throws on a malformed LapID, and Add throws if
        ' two laps share a LapID.
        For Each lapList In lapDict.Values
            For Each lap In lapList
                If lap.LapTime > 0 Then
                    ' The trap array size is speed sectors plus speed traps, the same figure that
                    ' is passed to WriteFile.
                    Dim exportRow As New ImsaCsvExportRow(trackInfo.ListOfOnTrackSectors.Count, trackInfo.ListOfSpeedSectors.Count + trackInfo.ListOfSpeedTraps.Count, trackInfo.ListOfNonTrackSectors.Count)

                    exportRow.CarID = lap.CarID
                    exportRow.Driver = lap.DriverID
                    ' A lap whose car is not in the active list gets "Unknown" for team, make and
                    ' class.
                    exportRow.Team = If(carIDToTeamName.ContainsKey(lap.CarID), carIDToTeamName(lap.CarID), "Unknown")
                    exportRow.Manufacturer = If(carIDToCarMake.ContainsKey(lap.CarID), carIDToCarMake(lap.CarID), "Unknown")
                    exportRow.CarCategory = If(carIDToCategoryString.ContainsKey(lap.CarID), carIDToCategoryString(lap.CarID), "Unknown")
                    exportRow.LapNumber = lap.LapNumber
                    exportRow.LapTime = lap.LapTime
                    ' In-lap status drives the "B" flag in CROSSING_FINISH_LINE_IN_PIT.
                    exportRow.CrossSFLineInPit = lap.IsInLap
                    exportRow.TrackStatus = lap.TrackStatus
                    exportRow.SessionTime = lap.ElapsedTime
                    exportRow.OutLapPitStopTime = lap.OutLapPitStopTime
                    exportRows.Add(Guid.Parse(lap.LapID), exportRow)
                End If
            Next
        Next

        'Add data to export rows for all sectors (incl. NonTrack sectors)
        For Each sectorList In sectorDict.Values
            ' Sector types other than OnTrack and NonTrack are ignored. A record for a skipped
            ' lap, or with an index outside the row's array, changes nothing.
            For Each sector In sectorList
                If sector.SectorType = TrackDefinition.SectorType.OnTrack Then
                    Dim lapIDAsGuid As Guid = sector.LapID
                    If exportRows.ContainsKey(lapIDAsGuid) Then
                        Dim exportRow As ImsaCsvExportRow = exportRows(lapIDAsGuid)
                        If exportRow.SectorTimes IsNot Nothing Then
                            If sector.SectorIndex >= 0 AndAlso sector.SectorIndex < exportRow.SectorTimes.Length Then
                                exportRow.SectorTimes(sector.SectorIndex) = sector.SectorTime
                            End If
                        End If
                    End If
                ElseIf sector.SectorType = TrackDefinition.SectorType.NonTrack Then
                    Dim lapIDAsGuid As Guid = sector.LapID
                    If exportRows.ContainsKey(lapIDAsGuid) Then
                        Dim exportRow As ImsaCsvExportRow = exportRows(lapIDAsGuid)
                        If exportRow.NonTrackSectorTimes IsNot Nothing Then
                            If sector.SectorIndex >= 0 AndAlso sector.SectorIndex < exportRow.NonTrackSectorTimes.Length Then
                                exportRow.NonTrackSectorTimes(sector.SectorIndex) = sector.SectorTime
                            End If
                        End If
                    End If
                End If
            Next
        Next

        'Add data to export rows for all Speedtraps
        For Each speedTrapList In speedTrapDict.Values
            For Each speedTrap In speedTrapList
                ' Trap records are matched to rows the same way as sectors, by LapID, and a
                ' TrapIndex outside the array is skipped.
                Dim lapIDAsGuid As Guid = speedTrap.LapID
                If exportRows.ContainsKey(lapIDAsGuid) Then
                    Dim exportRow As ImsaCsvExportRow = exportRows(lapIDAsGuid)
                    If exportRow.SpeedTraps IsNot Nothing Then
                        If speedTrap.TrapIndex >= 0 AndAlso speedTrap.TrapIndex < exportRow.SpeedTraps.Length Then
                            exportRow.SpeedTraps(speedTrap.TrapIndex) = speedTrap.TrapSpeed * If(anExportSpeedAsMph, 0.6214, 1.0)
                        End If
                    End If
                End If
            Next
        Next

        'Order by CarID, SessionTime ascending
        Dim listOfExportRows As List(Of ImsaCsvExportRow) = exportRows.Values.
            OrderBy(Function(x) x.CarID).
            ThenBy(Function(x) x.SessionTime).
            ToList

        ' Rows are ordered by CarID as text and then by elapsed time, so car "10" comes before car
        ' "9".
        WriteFile(aTargetFile, trackInfo.ListOfOnTrackSectors.Count, trackInfo.ListOfSpeedSectors.Count + trackInfo.ListOfSpeedTraps.Count, trackInfo, listOfExportRows)
    End Sub

    Private Sub WriteFile(aTargetFile As String, aNumberOfSectors As Integer, aNumberOfSpeedTraps As Integer, aTrackInfo As TrackDefinition, aListOfRows As List(Of ImsaCsvExportRow))
        ' Passing False overwrites any existing file. The Using block closes the writer even if a
        ' row throws.
        Using writer As New IO.StreamWriter(aTargetFile, False)
            'Write Header
            Dim headerString As String = "NUMBER; DRIVER_NUMBER; LAP_NUMBER; LAP_TIME; LAP_IMPROVEMENT; CROSSING_FINISH_LINE_IN_PIT; S1; S1_IMPROVEMENT; S2; S2_IMPROVEMENT; S3; S3_IMPROVEMENT; KPH; ELAPSED; HOUR;S1_LARGE;S2_LARGE;S3_LARGE;TOP_SPEED;DRIVER_NAME;PIT_TIME;CLASS;GROUP;TEAM;MANUFACTURER"
            ' Adds one header name per non-track sector, matching the number of time columns each
            ' row appends at the end.
            For Each sector In aTrackInfo.ListOfNonTrackSectors
                headerString = headerString & ";" & sector.SectorName
            Next
            writer.WriteLine(headerString)

            For Each row In aListOfRows
                writer.WriteLine(row.GetLineString)
            Next
        End Using
    End Sub

#End Region

End Class
