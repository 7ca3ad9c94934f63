' Imports a timing feed made of two XML files, a driver list and a stream of timing records, and
' turns them into one session for the host program. StartDataImport loads both files, builds one
' ImportCar per DRIVER element with ReadDriverrElem, then feeds every TIME record, in document
' order, to ReadTimeElem, which files laps, sector times and pit stops under the matching car.
' ReadTimeElem shares mySessionStartTime across calls, so records that set the session start must
' come before the records that rely on it. The result pairs the cars and their timed laps with a
' fixed five-sector track from CreateDefault5SectorTrack.
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BeldeVel.Core.NETStandard.Helpers
Imports System.Xml
Imports System.Xml.XPath

<DataImporterAttribute("{7EA9AE68-5AC3-4791-8BF8-318921436A09}", "Wige Timing Feed", "1.0.0")>
Public Class WigeTimingFeedImport
    Inherits AbstractCSVImporter
    Implements Definitions.DataImport.Interfaces.IDataImporter

    ''' <summary>
    ''' Session start on the DAYTIME clock, taken from the first usable lap record; 0 means not
    ''' known yet, and pit records are ignored until it is set.
    ''' </summary>
    Private mySessionStartTime As Double = 0

    Public Overridable ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements Definitions.DataImport.Interfaces.IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            ' Order matters: StartDataImport reads the driver file from aFilePaths(0) and the data
            ' file from aFilePaths(1).
            Return {New ProtocolFileDescription("XML Driver File", "XML|*.xml", True), _
                    New ProtocolFileDescription("XML Data File", "XML|*.xml", True)}
        End Get
    End Property
    Public Overridable ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements Definitions.DataImport.Interfaces.IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            ' Same two files, in the same order, as for timed sessions.
            Return {New ProtocolFileDescription("XML Driver File", "XML|*.xml", True), _
                    New ProtocolFileDescription("XML Data File", "XML|*.xml", True)}
        End Get
    End Property

    Public Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean, aSessionType As Definitions.Enums.eSessionType, aMergeSessions As Boolean) As DataImportResult Implements Definitions.DataImport.Interfaces.IDataImporter.StartDataImport

        Dim wigeDriverXMLPath = aFilePaths(0)
        Dim wigeDataXMLPath = aFilePaths(1)

        Dim xmlDriverDoc As XDocument
        ' A load failure ends the import with a single FATAL_ERROR entry and no data; only an
        ' XmlException passes its message on to the user.
        Try
            xmlDriverDoc = XDocument.Load(wigeDriverXMLPath)
        Catch ex As XmlException
            Return New DataImportResult(False, Nothing, New List(Of DataImportInformationElement) From {New DataImportInformationElement With {.Level = eDataImportInformationLevel.FATAL_ERROR, .UserInformation = "There was an error reading the Driver XML file: " & ex.Message}})
        Catch ex As Exception
            Return New DataImportResult(False, Nothing, New List(Of DataImportInformationElement) From {New DataImportInformationElement With {.Level = eDataImportInformationLevel.FATAL_ERROR, .UserInformation = "There was an unknown error reading the Driver XML file"}})
        End Try


        Dim xmlDataDoc As XDocument
        Try
            xmlDataDoc = XDocument.Load(wigeDataXMLPath)
        Catch ex As XmlException
            Return New DataImportResult(False, Nothing, New List(Of DataImportInformationElement) From {New DataImportInformationElement With {.Level = eDataImportInformationLevel.FATAL_ERROR, .UserInformation = "There was an error reading the Data XML file: " & ex.Message}})
        Catch ex As Exception
            Return New DataImportResult(False, Nothing, New List(Of DataImportInformationElement) From {New DataImportInformationElement With {.Level = eDataImportInformationLevel.FATAL_ERROR, .UserInformation = "There was an unknown error reading the Data XML file"}})
        End Try

        ' The absolute XPath is evaluated from the document root, so the Root context does not
        ' narrow it. Drivers without STNR come back as Nothing and are dropped here.
        Dim listOfCars = (From x In xmlDriverDoc.Root.XPathSelectElements("/WIGE/SESSION/DRIVER")
                         Select car = ReadDriverrElem(x) Where car IsNot Nothing).ToList
        Dim lapTimeElems = xmlDataDoc.Root.XPathSelectElements("/FILE/WIGE/TIME")

        For Each lapTimeElem In lapTimeElems
            ' Records are handled strictly in file order, because ReadTimeElem fixes the session
            ' start from the first usable lap record.
            ReadTimeElem(lapTimeElem, listOfCars, aSessionType)
        Next

        Dim sessionName = ""
        Dim sessionNameElem = xmlDriverDoc.Root.XPathSelectElement("/WIGE/SESSION/EVENT")
        If sessionNameElem IsNot Nothing Then
            sessionName = sessionNameElem.Value.Trim()
        Else
            sessionName = "Unnamed Wige Timing Feed Import"
        End If

        ' Laps that never got an elapsed time still hold the Double.MaxValue placeholder from
        ' ReadTimeElem and are left out. This covers laps seen only through sector or pit records,
        ' and race laps without a usable DAYTIME.
        Return New DataImportResult(True, GetHHMessages(sessionName, listOfCars.ToList, (From x In GetOrderedListOfLaps(listOfCars.ToList) Where x.ElapsedTime <> Double.MaxValue).ToList, CreateDefault5SectorTrack(), aStartNewSession, aSessionType), Nothing)

    End Function

    ''' <summary>
    ''' Any record that lacks STNR, LAP or TYPE, names an unknown car, or has a LAP that is not an
    ''' integer is skipped without error.
    ''' </summary>
    Private Sub ReadTimeElem(aTimeElem As XElement, aListOfCars As IEnumerable(Of ImportCar), aSessionType As Definitions.Enums.eSessionType)

        Dim carID = ""
        Dim lapNumber As Integer = -1
        Dim elem As XElement = aTimeElem.Element("STNR")
        If elem IsNot Nothing Then
            carID = elem.Value
        Else
            Return
        End If

        Dim importCar = aListOfCars.FirstOrDefault(Function(x) x.CarID = carID)
        If importCar Is Nothing Then Return

        elem = aTimeElem.Element("LAP")
        If elem IsNot Nothing Then
            If Integer.TryParse(elem.Value, lapNumber) = False Then Return
        Else
            Return
        End If

        elem = aTimeElem.Element("TYPE")
        If elem IsNot Nothing Then
            Dim lapType = elem.Value.Trim
            Select Case lapType
                ' Intermediate times count toward the lap after the LAP value. For example, an IT2
                ' record with LAP 0 fills sector 2 of lap 1, while an ITZ record with LAP 1
                ' completes lap 1.
                Case "IT1", "IT2", "IT3", "IT4"
                    lapNumber += 1
            End Select
            ' Lap 0 and negative laps are dropped, which also drops lap-end and pit records with
            ' LAP 0.
            If lapNumber < 1 Then Return

            Dim importLap = importCar.ListOfLaps.FirstOrDefault(Function(x) x.LapNumber = lapNumber)
            If importLap Is Nothing Then
                ' The placeholder lap keeps ElapsedTime at Double.MaxValue until a lap-end record
                ' sets it, so laps that never get one are filtered out in StartDataImport.
                importLap = New ImportLap(carID, -1, lapNumber)
                importLap.ElapsedTime = Double.MaxValue
                importCar.ListOfLaps.Add(importLap)
            End If

            Select Case lapType
                Case "ITZ", "PF"
                    Dim lapTime As Double
                    elem = aTimeElem.Element("LAPTIME")
                    If elem IsNot Nothing Then
                        lapTime = LapTimeStrings.ConvertTimeStringToDouble(elem.Value)
                        ' A negative converted lap time leaves the lap without a lap time, sector
                        ' 5 or elapsed time.
                        If lapTime >= 0 Then
                            importLap.LapTime = lapTime
                        Else
                            Return
                        End If
                    Else
                        Return
                    End If

                    Dim sector5time = -1.0
                    elem = aTimeElem.Element("INTTIME")
                    If elem IsNot Nothing Then
                        sector5time = LapTimeStrings.ConvertTimeStringToDouble(elem.Value)
                    End If
                    ' The lap-end INTTIME is the fifth sector, so the list is padded with -1
                    ' sectors to reach index 4 even when IT1 to IT4 were missing.
                    Do While importLap.ListOfSectors.Count < 5
                        importLap.ListOfSectors.Add(New ImportSector(-1))
                    Loop
                    importLap.ListOfSectors(4).SectorTime = sector5time

                    If aSessionType = Definitions.Enums.eSessionType.RACE Then
                        Dim dayTime = -1.0
                        elem = aTimeElem.Element("DAYTIME")
                        If elem IsNot Nothing Then
                            dayTime = LapTimeStrings.ConvertTimeStringToDouble(elem.Value)
                            If dayTime > 0 Then
                                If mySessionStartTime = 0 Then
                                    ' The race start is back-calculated once from the first
                                    ' completed lap. For example, a DAYTIME of 36090 with a lap
                                    ' time of 90 gives a start of 36000, and a later lap ending at
                                    ' 36185 gets an elapsed time of 185.
                                    mySessionStartTime = dayTime - lapTime
                                End If
                                importLap.ElapsedTime = dayTime - mySessionStartTime
                            End If
                        End If
                    Else
                        Dim totalTime As Double
                        elem = aTimeElem.Element("TOTALTIME")
                        If elem IsNot Nothing Then
                            totalTime = LapTimeStrings.ConvertTimeStringToDouble(elem.Value)
                            ' Outside races the feed's running total is used directly, and the
                            ' start is derived only so that pit records can be placed on the same
                            ' scale.
                            importLap.ElapsedTime = totalTime
                            If mySessionStartTime = 0 Then
                                Dim dayTime = -1.0
                                elem = aTimeElem.Element("DAYTIME")
                                If elem IsNot Nothing Then
                                    dayTime = LapTimeStrings.ConvertTimeStringToDouble(elem.Value)
                                    If dayTime > 0 Then
                                        mySessionStartTime = dayTime - totalTime
                                    End If
                                End If
                            End If
                        End If
                    End If

                Case "IT1", "IT2", "IT3", "IT4"
                    elem = aTimeElem.Element("INTTIME")
                    If elem IsNot Nothing Then
                        Dim sectorTime = LapTimeStrings.ConvertTimeStringToDouble(elem.Value)
                        ' The digit in IT1 to IT4 gives a zero-based index, so IT3 maps to index
                        ' 2, and any missing earlier sectors are padded with -1.
                        Dim sectorNumber = Integer.Parse(lapType.Chars(2)) - 1
                        Do While importLap.ListOfSectors.Count < (sectorNumber + 1)
                            importLap.ListOfSectors.Add(New ImportSector(-1))
                        Loop
                        importLap.ListOfSectors(sectorNumber).SectorTime = sectorTime
                    Else
                        Return
                    End If

                ' A pit entry is stored on the lap named by LAP itself, with no +1 shift, and its
                ' time is relative to the session start. If the start is not known yet, the record
                ' is lost.
                Case "PT"
                    Dim dayTime = -1.0
                    elem = aTimeElem.Element("DAYTIME")
                    If elem IsNot Nothing Then
                        dayTime = LapTimeStrings.ConvertTimeStringToDouble(elem.Value)
                        If dayTime > 0 And mySessionStartTime > 0 Then
                            importLap.PitStop = New ImportPitStop(carID, dayTime - mySessionStartTime, "Unknown")
                        End If
                    End If

                Case "OU"
                    ' A pit exit is recorded only when a PT record has already created a stop on
                    ' the same lap.
                    If importLap.PitStop IsNot Nothing Then
                        Dim dayTime = -1.0
                        elem = aTimeElem.Element("DAYTIME")
                        If elem IsNot Nothing Then
                            dayTime = LapTimeStrings.ConvertTimeStringToDouble(elem.Value)
                            If dayTime > 0 And mySessionStartTime > 0 Then
                                importLap.PitStop.OutDriver = "Unknown"
                                importLap.PitStop.PitOutTime = dayTime - mySessionStartTime
                            End If
                        End If
                    End If
            End Select
        Else

            Return
        End If

    End Sub

    ''' <summary>
    ''' A driver without STNR yields Nothing. CLASS falls back to "Unknown", and ENTRANT and CAR are
    ''' applied only when they are not blank after trimming.
    ''' </summary>
    Private Function ReadDriverrElem(x As XElement) As ImportCar

        Dim carID As String
        Dim carCategory = "Unknown"

        Dim elem = x.Element("STNR")
        If elem Is Nothing Then Return Nothing
        carID = elem.Value
        elem = x.Element("CLASS")
        If elem IsNot Nothing Then carCategory = elem.Value

        Dim newCar = New ImportCar(carID) With {.CarCategory = carCategory}

        elem = x.Element("ENTRANT")
        If elem IsNot Nothing AndAlso Not String.IsNullOrEmpty(elem.Value.Trim) Then
            newCar.TeamName = elem.Value.Trim
        End If

        elem = x.Element("CAR")
        If elem IsNot Nothing AndAlso Not String.IsNullOrEmpty(elem.Value.Trim) Then
            newCar.CarMake = elem.Value.Trim
        End If

        Return newCar

    End Function

    ''' <summary>
    ''' The track is fixed: five sectors of 1000 each, which sum to the 5000 passed to the message.
    ''' The string pairs chain the sectors, with each sector's second value equal to the previous
    ''' sector's third, and S1 takes "5" from S5, so the chain closes into a ring.
    ''' </summary>
    Protected Function CreateDefault5SectorTrack() As GalveZa.Core.Definitions.Communication.Messages.AdvTrackInformationMessage

        Dim startFinishSector = New SectorInfo("S1", "5", "1", 1000, False, True)
        Dim sector2 = New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim sector3 = New SectorInfo("S3", "2", "3", 1000, False, False)
        Dim sector4 = New SectorInfo("S4", "3", "4", 1000, False, False)
        Dim sector5 = New SectorInfo("S5", "4", "5", 1000, True, False)

        Dim listOfSectors = New List(Of SectorInfo)
        listOfSectors.Add(startFinishSector)
        listOfSectors.Add(sector2)
        listOfSectors.Add(sector3)
        listOfSectors.Add(sector4)
        listOfSectors.Add(sector5)

        Dim listOfPitOutConnectors = New List(Of SectorInfo)
        Dim listOfPitInConnectors = New List(Of SectorInfo)
        Dim listOfSpeedTrapInfos = New List(Of SpeedTrapInfo)

        ' A new Guid is generated on each call, so two imports never share a track identifier.
        Return New GalveZa.Core.Definitions.Communication.Messages.AdvTrackInformationMessage(listOfSectors, listOfPitOutConnectors, listOfPitInConnectors, listOfSpeedTrapInfos, New List(Of SectorInfo), Guid.NewGuid.ToString, 5000, 5, "5", False)
    End Function

End Class
