' Imports a sector-analysis XML file and turns it into timing messages for a new or ongoing
' session. StartDataImport reads the heat's start time, builds one car per result element through
' ReadCarElem, and ReadCarElem builds each lap through ReadLapElem, which reads five sector times
' through ReadSectorTime. Each lap's elapsed time is its time of day minus the session start, so
' the start time must be read before any car is parsed. The laps of all cars are then merged and
' sorted by elapsed time, and passed with the cars and a fixed five-sector track from
' CreateDefault5SectorTrack to GetHHMessages.
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Globalization
Imports System.Xml.XPath
Imports BeldeVel.Core.NETStandard.Helpers

Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataContainers
Imports GalveZa.Core.Definitions.Communication.Messages


''' <summary>
''' Registers the importer under a fixed identifier, display name and version string.
''' </summary>
<DataImporterAttribute("{96E97004-C8B4-42FC-B841-FF105C90B087}",
                         "Wige Sector XML",
                         "1.0.0")>
Public Class WigeSectorXMLImport
	Inherits AbstractCSVImporter
	Implements IDataImporter


	''' <summary>
	''' Timed sessions accept one XML sector analysis file.
	''' </summary>
	Public ReadOnly Property ProtocolImportDescriptionsTimedSession() _
	  As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
		Get
               Return {New ProtocolFileDescription("Sector Analysis File", "XML|*.xml", True)}
		End Get
	End Property

	''' <summary>
	''' Race sessions offer the same single file description as timed sessions.
	''' </summary>
	Public ReadOnly Property ProtocolImportDescriptionsRaceSession() _
	  As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
		Get
               Return {New ProtocolFileDescription("Sector Analysis File", "XML|*.xml", True)}
		End Get
	End Property


	''' <summary>
	''' Only the first path in aFilePaths is read, so any further files are ignored.
	''' </summary>
	Public Function StartDataImport(ByVal aFilePaths As String(),
                                       ByVal aStartNewSession As Boolean,
                                       ByVal aSessionType As eSessionType,
                                       aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport

		Const SESSION_START_TIME_XPATH = "/SectorAnalysis/Event/Heat/actual_start"

           ' XDocument.Load throws if the file is missing or is not well-formed XML, and the
           ' exception leaves this method.
           Dim tImportFileRoot As XDocument = XDocument.Load(aFilePaths(0))


           Dim tEventName As XElement = _
		    tImportFileRoot.Root.XPathSelectElement("/SectorAnalysis/Event/Name")

           Dim tSessionName As String = ""
           Dim tSessionNameElement As XElement = _
		  tImportFileRoot.Root.XPathSelectElement("/SectorAnalysis/Event/Heat/Name")
           If tSessionNameElement IsNot Nothing Then
               tSessionName = tSessionNameElement.Value
           End If

           Dim tSessionStartTimeElement As XElement = _
               tImportFileRoot.Root.XPathSelectElement(SESSION_START_TIME_XPATH)

           ' MinValue is only a placeholder, because a failed parse returns early.
           Dim tSessionStartTime As DateTime = DateTime.MinValue

           ' A start time that does not parse fails the import as a missing one does, since
           ' every lap's elapsed time is measured from it.
           If (tSessionStartTimeElement Is Nothing) OrElse Not DateTime.TryParse(tSessionStartTimeElement.Value, tSessionStartTime) Then
               ' The failure result has no timing messages, only the information element for the
               ' user.
               Dim tResult As DataImportResult = New DataImportResult With {
             .IsSuccessful = False,
             .ImportInformation = New List(Of DataImportInformationElement)
           }
               tResult.ImportInformation.Add(New DataImportInformationElement() With {
                   .Level = eDataImportInformationLevel.IMPORTANT_INFORMATION,
                   .UserInformation = "No session start time was provided in the file."
               })
               Return tResult
           End If

           ' Each result element under the heat is treated as one car.
           Dim CarElements As IEnumerable(Of XElement) = _
               tImportFileRoot.Root.XPathSelectElements("/SectorAnalysis/Event/Heat/result")

           Dim tNewCars As IEnumerable(Of ImportCar) = CarElements.Select(Function(x)
                                                                               Return ReadCarElem(x,
                                                                                                  tSessionStartTime)
                                                                           End Function)

           Dim tNewLaps As New List(Of ImportLap)

           ' ReadCarElem returns Nothing for a car without a number, and ReadLapElem returns
           ' Nothing for a lap without a usable TOD or lapTime, so both are skipped here.
           For Each tCar As ImportCar In tNewCars
               If tCar IsNot Nothing Then
                   For Each tLap As ImportLap In tCar.ListOfLaps
                       If tLap IsNot Nothing Then
                           tNewLaps.Add(tLap)
                       End If
                   Next
               End If
           Next


           ' Laps of all cars are merged into one timeline. OrderBy is stable, so laps with equal
           ' elapsed times stay in car order and then document order.
           tNewLaps = tNewLaps.OrderBy(Function(l) l.ElapsedTime).ToList

           ' The file name without extension is passed along, and null cars are filtered out
           ' before GetHHMessages is called.
           Dim tResults = New DataImportResult() With {
               .TimingMessages = GetHHMessages(Path.GetFileNameWithoutExtension(aFilePaths(0)),
                                               tNewCars.Where(Function(c) c IsNot Nothing).ToList(),
                                               tNewLaps,
                                               CreateDefault5SectorTrack(),
                                               aStartNewSession,
                                               aSessionType)
                                      }

           Return tResults

	End Function


	''' <summary>
	''' Builds a car from its nr and name children and its Lap children. The result is Nothing if nr
	''' is missing.
	''' </summary>
	Private Function ReadCarElem(ByVal anElem As XElement,
                                    ByVal aSessionStartTime As DateTime) As ImportCar

		Dim tResult As ImportCar = New ImportCar()

           Dim tElem As XElement = anElem.Element("nr")
           If tElem Is Nothing Then
               Return Nothing
           Else
               ' The car number is kept as text, and every lap of this car carries it.
               tResult.CarID = tElem.Value

               tElem = anElem.Element("name")
               If tElem IsNot Nothing Then
                   tResult.DriverName = tElem.Value
               End If

               ' Laps keep document order, not lapNum order, and the in-lap pass below depends on
               ' that order.
               tResult.ListOfLaps = anElem.Elements("Lap").Select(Function(y) ReadLapElem(y,
                                                                                          tResult.CarID,
                                                                                          aSessionStartTime)).ToList()

               ' A pit-out lap marks the lap before it as an in-lap. For laps A, B, C where C is
               ' pit-out, B becomes an in-lap. The loop starts at 1 because the first lap has no
               ' predecessor.
               For i As Integer = 1 To tResult.ListOfLaps.Count - 1
                   If (tResult.ListOfLaps(i) IsNot Nothing AndAlso tResult.ListOfLaps(i).IsPitOut AndAlso tResult.ListOfLaps(i - 1) IsNot Nothing) Then
                       tResult.ListOfLaps(i - 1).IsInLap = True
                   End If
               Next

               Return tResult
           End If
	End Function

	''' <summary>
	''' Builds one lap of a car. It returns Nothing if TOD is missing or unparseable, or if lapTime
	''' is missing.
	''' </summary>
	Private Function ReadLapElem(ByVal anElem As XElement,
                                    ByVal aCarID As String,
                                    ByVal aSessionStartTime As DateTime) As ImportLap

		Dim tResult As ImportLap = New ImportLap(aCarID)


           Dim tElem As XElement = anElem.Element("lapNum")
           If tElem IsNot Nothing Then
               ' CInt throws on a non-numeric lapNum. If the element is missing, LapNumber keeps
               ' its default.
               tResult.LapNumber = CInt(tElem.Value)
           End If

           ' TOD is the time of day the lap ended. Its three accepted layouts are tried in turn,
           ' and the first that parses wins.
           tElem = anElem.Element("TOD")
           If tElem Is Nothing Then
               Return Nothing
           Else
               Dim tLapEnd As DateTime = DateTime.MinValue

               'TOD: 2019-01-07 - 14:31:39.023			
               If (DateTime.TryParseExact(tElem.Value,
                                          "yyyy-MM-dd - HH:mm:ss.fff",
                                          CultureInfo.InvariantCulture,
                                          DateTimeStyles.None,
                                          tLapEnd)) Then
                   ' With a start of 14:00:00 and a TOD of 14:31:39.023 on the same day,
                   ' ElapsedTime is 1899.023 seconds.
                   tResult.ElapsedTime = (tLapEnd - aSessionStartTime).TotalSeconds
                   'TOD: 2023-09-24 - 3:15.871
               ElseIf (DateTime.TryParseExact(tElem.Value,
                                          "yyyy-MM-dd - m:ss.fff",
                                          CultureInfo.InvariantCulture,
                                          DateTimeStyles.None,
                                          tLapEnd)) Then
                   ' This layout has no hour, so the parsed time is midnight of the given date
                   ' plus minutes and seconds, and the start time is subtracted from that.
                   tResult.ElapsedTime = (tLapEnd - aSessionStartTime).TotalSeconds
                   'TOD: 2025-11-02 - 4.725
               ElseIf (DateTime.TryParseExact(tElem.Value,
                                          "yyyy-MM-dd - s.fff",
                                          CultureInfo.InvariantCulture,
                                          DateTimeStyles.None,
                                          tLapEnd)) Then
                   ' This layout has only seconds, so minutes and hours default to zero before the
                   ' start time is subtracted.
                   tResult.ElapsedTime = (tLapEnd - aSessionStartTime).TotalSeconds
               Else
                   Return Nothing
               End If


               tElem = anElem.Element("lapTime")
               If tElem Is Nothing Then
                   Return Nothing
               Else
                   ' lapTime is required. Sector and pit times use the same string converter.
                   tResult.LapTime = LapTimeStrings.ConvertTimeStringToDouble(tElem.Value)

                   Dim tSector As ImportSector

                   ' Sectors are always added in order 1 to 5, so each index matches its sector. A
                   ' missing sector element becomes -1 rather than dropping the slot.
                   tSector = New ImportSector(ReadSectorTime("sectTime1", anElem))
                   tResult.ListOfSectors.Add(tSector)

                   tSector = New ImportSector(ReadSectorTime("sectTime2", anElem))
                   tResult.ListOfSectors.Add(tSector)

                   tSector = New ImportSector(ReadSectorTime("sectTime3", anElem))
                   tResult.ListOfSectors.Add(tSector)

                   tSector = New ImportSector(ReadSectorTime("sectTime4", anElem))
                   tResult.ListOfSectors.Add(tSector)

                   tSector = New ImportSector(ReadSectorTime("sectTime5", anElem))
                   tResult.ListOfSectors.Add(tSector)

                   ' LapType is compared after trimming and lowercasing, so "OutLap " also counts.
                   ' Any other value leaves both flags unchanged.
                   Dim tLapTypeElem As XElement = anElem.Element("LapType")
                   If tLapTypeElem IsNot Nothing Then
                       Select Case tLapTypeElem.Value.Trim().ToLower()
                           Case "inlap"
                               tResult.IsInLap = True

                           Case "outlap"
                               tResult.IsPitOut = True

                       End Select
                   End If

                   ' A positive pitDuration makes the lap a pit-out lap whether or not LapType
                   ' said so, and stores that duration.
                   Dim tPitStopElem As XElement = anElem.Element("pitDuration")
                   If tPitStopElem IsNot Nothing Then
                       Dim tPitStopTime As Double = LapTimeStrings.ConvertTimeStringToDouble(tPitStopElem.Value)

                       If tPitStopTime > 0 Then
                           tResult.IsPitOut = True
                           tResult.PitStopTimeIfPitOut = tPitStopTime
                       Else
                           ' An out-lap with a zero or non-positive pitDuration gets a fixed 120
                           ' as its pit stop time. Without a pitDuration element, the pit stop
                           ' time is left unset.
                           If tResult.IsPitOut Then
                               tResult.PitStopTimeIfPitOut = 120
                           End If
                       End If

                   End If

                   Return tResult
               End If
           End If
	End Function

	''' <summary>
	''' Returns -1 when the named sector element is absent, which marks that sector as not timed.
	''' </summary>
	Private Function ReadSectorTime(ByVal aSectorName As String,
                                       ByVal anElem As XElement) As Double

           Dim tElem As XElement = anElem.Element(aSectorName)
           If tElem IsNot Nothing Then
               Return LapTimeStrings.ConvertTimeStringToDouble(tElem.Value)
           Else
               Return -1
           End If

	End Function

       ''' <summary>
       ''' Builds a fixed track of five sectors, S1 to S5, each given 1000. The second and third
       ''' text arguments chain from one sector to the next: S1 runs "5" to "1", S2 runs "1" to "2",
       ''' and so on to S5, which runs "4" to "5", closing the loop.
       ''' </summary>
       Protected Function CreateDefault5SectorTrack() As AdvTrackInformationMessage
           Dim oTimingSection1 As New SectorInfo("S1", "5", "1", 1000, False, True)
           Dim oTimingSection2 As New SectorInfo("S2", "1", "2", 1000, False, False)
           Dim oTimingSection3 As New SectorInfo("S3", "2", "3", 1000, False, False)
           Dim oTimingSection4 As New SectorInfo("S4", "3", "4", 1000, False, False)
           ' The two flags on S5 are the reverse of those on S1, and S2 to S4 have both flags
           ' False.
           Dim oTimingSection5 As New SectorInfo("S5", "4", "5", 1000, True, False)

           Dim lSectorInfos As New List(Of SectorInfo) From {oTimingSection1,
                                                             oTimingSection2,
                                                             oTimingSection3,
                                                             oTimingSection4,
                                                             oTimingSection5}

           Dim lStartSectorInfos As New List(Of SectorInfo)
           Dim lFinishSectorInfos As New List(Of SectorInfo)
           ' The start, finish and speed trap lists are left empty.
           Dim lTrapInfos As New List(Of SpeedTrapInfo)

           ' 5000 equals the sum of the five 1000 values and 5 equals the sector count. A new Guid
           ' string is made on each call, so each import gets its own track identifier.
           Return New AdvTrackInformationMessage(lSectorInfos,
                                                 lStartSectorInfos,
                                                 lFinishSectorInfos,
                                                 lTrapInfos,
                                                 New List(Of SectorInfo),
                                                 Guid.NewGuid.ToString,
                                                 5000,
                                                 5,
                                                 "5",
                                                 False)
       End Function

End Class
