' Reads a fixed-layout CSV timing export with one lap per row and turns it into timing messages on
' a generated three-sector track. StartDataImport reads the whole first file and skips the header
' row. It filters rows by lap number and elapsed time, then adds one ImportLap per remaining row
' to the car found for that row's id. The laps are then ordered and passed to GetHHMessages
' together with a track from CreateDefault4SectorTrack. Every column position is a fixed constant
' or field; nothing is taken from the header.
Imports System.Collections.Generic

Imports BeldeVel.Core.NETStandard.Helpers

Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataImport.Interfaces

<DataImporterAttribute("{6B1BF1DC-74E0-4CB9-87DF-93F4EE8C403F}", "PWC 2016", "1.0.0")>
Public Class Pwc2016CsvImport
    Inherits AbstractCSVImporter
    Implements IDataImporter

    ''' <summary>
    ''' Zero-based positions in each comma-split row. The header is never parsed, so files must
    ''' follow this column order.
    ''' </summary>
    Private Const CAR_ID_COLUMN_INDEX = 2
    Private Const OUT_LAP_COLUMN_INDEX = 9
    Private Const IN_LAP_COLUMN_INDEX = 7
    Private Const ELAPSED_TIME_COLUMN_INDEX = 1
    Private Const LAP_NUMBER_COLUMN_INDEX = 5
    Private Const LAP_TIME_COLUMN_INDEX = 6
    Private Const SECTOR_1_COLUMN_INDEX = 10
    Private Const SECTOR_2_COLUMN_INDEX = 11
    Private Const SECTOR_3_COLUMN_INDEX = 12
    Private SPEED_TRAP_COLUMN_INDEX As Integer = 13
    Private CATEGORY_COLUMN_INDEX As Integer = 3
    Private DRIVER_NAME_COLUMN_INDEX As Integer = 4


    Public Overridable ReadOnly Property ProtocolImportDescriptionsTimedSession As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            Return New Object() {
                New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)
                                }
        End Get
    End Property

    Public Overridable ReadOnly Property ProtocolImportDescriptionsRaceSession As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return New Object() {
                New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)
                                }
        End Get
    End Property


    Public Function StartDataImport(aFilePaths As String(), aStartNewSession As Boolean, aSessionType As Definitions.Enums.eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport

        Dim strFileData As String() = IO.File.ReadAllLines(aFilePaths(0))

        ' Starting at 1 skips the header row. Rows are split on every comma and empty fields are
        ' kept, so column positions never shift.
        For i = 1 To strFileData.Count - 1

            Dim strData = strFileData(i).Split({","}, StringSplitOptions.None)

            Dim lLapNumber As Integer

            ' Rows whose lap number does not parse or equals 0 are skipped entirely, as are rows
            ' whose elapsed time converts to -1.
            If Integer.TryParse(strData(LAP_NUMBER_COLUMN_INDEX), lLapNumber) = True Then
                If lLapNumber <> 0 Then

                    Dim lElapsedTime As Double = LapTimeStrings.ConvertTimeStringToDouble(strData(ELAPSED_TIME_COLUMN_INDEX))

                    If lElapsedTime <> -1 Then


                        Dim strCarId As String = strData(CAR_ID_COLUMN_INDEX)
                        Dim strCarCategory As String = strData(CATEGORY_COLUMN_INDEX)

                        Dim lSector1Split As Double = LapTimeStrings.ConvertTimeStringToDouble(strData(SECTOR_1_COLUMN_INDEX))
                        Dim lSector2Split As Double = LapTimeStrings.ConvertTimeStringToDouble(strData(SECTOR_2_COLUMN_INDEX))
                        Dim lSector3Split As Double = LapTimeStrings.ConvertTimeStringToDouble(strData(SECTOR_3_COLUMN_INDEX))

                        Dim lAvgSpeed As Double = StringFunctions.ParseStringAsDouble(strData(SPEED_TRAP_COLUMN_INDEX))

                        ' An unparsable average speed is stored as -1 and the speed trap is still
                        ' added, so every kept lap has exactly one Speed1 trap.
                        If Double.IsNaN(lAvgSpeed) Then
                            lAvgSpeed = -1
                        End If

                        Dim lLapTime As Double = LapTimeStrings.ConvertTimeStringToDouble(strData(LAP_TIME_COLUMN_INDEX))

                        Dim lCar As ImportCar = GetImportCar(strCarId)
                        ' The category is overwritten on every row, so a car ends up with the
                        ' category from its last kept row.
                        lCar.CarCategory = strCarCategory

                        Dim importLap As ImportLap = New ImportLap(strCarId, lLapTime, lLapNumber)
                        importLap.ElapsedTime = lElapsedTime

                        ' Sector values are added as converted, with no validity check, always
                        ' three per lap.
                        importLap.ListOfSectors.Add(New ImportSector(lSector1Split))
                        importLap.ListOfSectors.Add(New ImportSector(lSector2Split))
                        importLap.ListOfSectors.Add(New ImportSector(lSector3Split))

                        importLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Speed1", lAvgSpeed))

                        lCar.ListOfLaps.Add(importLap)

                        'Set the driver for the lap
                        importLap.Driver = strData(DRIVER_NAME_COLUMN_INDEX)
                    End If
                End If
            End If
        Next

        Dim lListOfImportLaps As List(Of ImportLap) = GetOrderedListOfLaps(myListOfCars)

        ' The three sectors requested here match the three sectors added to every lap.
        Return New DataImportResult() With {
            .TimingMessages = GetHHMessages(System.IO.Path.GetFileNameWithoutExtension(aFilePaths(0)), myListOfCars, lListOfImportLaps, CreateDefault4SectorTrack(3, 1), aStartNewSession, aSessionType)
        }

    End Function

    ''' <summary>
    ''' Builds sectors S1 to Sn, and only the last one gets BlockBestOnInLap; with one sector that
    ''' is S1 itself. Speed traps are named Speed1 upward with indexes starting at 0. The track
    ''' length is the sector count times 1000, for example 3000 for three sectors, and the sector
    ''' count is also passed as two further arguments.
    ''' </summary>
    Protected Function CreateDefault4SectorTrack(aNumberOfSectors As Integer, aNumberOfSpeedTraps As Integer) As AdvTrackInformationMessage

        'track info
        Dim lSectors As List(Of SectorInfo) = New List(Of SectorInfo)
        lSectors.Add(New SectorInfo("S1", aNumberOfSectors, "1", 1000, False, True))

        For i As Integer = 2 To aNumberOfSectors
            lSectors.Add(New SectorInfo("S" & i, i - 1, i, 1000, False, False))
        Next

        lSectors.Last.BlockBestOnInLap = True

        Dim lLinkSectors As List(Of SectorInfo) = New List(Of SectorInfo)
        Dim lMiniSectors As List(Of SectorInfo) = New List(Of SectorInfo)
        Dim lSpeedTraps As List(Of SpeedTrapInfo) = New List(Of SpeedTrapInfo)

        For i As Integer = 0 To aNumberOfSpeedTraps - 1
            lSpeedTraps.Add(New SpeedTrapInfo("Speed" & (i + 1), i))
        Next

        Return New AdvTrackInformationMessage(lSectors, lLinkSectors, lMiniSectors, lSpeedTraps, New List(Of SectorInfo), Guid.NewGuid.ToString, aNumberOfSectors * 1000, aNumberOfSectors, aNumberOfSectors, False)
    End Function

End Class
