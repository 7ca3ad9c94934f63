' Reads one timing XML file of riders, runs and laps into the importer's cars and laps, then turns
' them into timing messages for a fixed four-sector track. StartDataImport reads only the first
' path through ReadStandardMotoGPfile, which fills myListOfCars, the sector and speed-trap lists
' and mySessionName. It then orders the laps, sets elapsed times and builds the messages with the
' track from CreateDefault4SectorTrack. The reading step has to run first, since every later call
' works on the cars it fills.
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages

<DataImporter("{1E81A905-61AF-4EB9-8727-332E05F510DC}", "MotoGP XML", "1.0.0")>
Public Class DornaXMLImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter

    ''' <summary>
    ''' Filled in ReadStandardMotoGPfile, which appends four sectors on every call, so a second call
    ''' on the same instance adds four more entries.
    ''' </summary>
    Private myListOfSectors As List(Of SectorCorrelation) = New List(Of SectorCorrelation)
    Private myListOfSpeedTraps As List(Of SectorCorrelation) = New List(Of SectorCorrelation)
    ''' <summary>
    ''' Stays Nothing unless the file has both an event_name and a session_name attribute in its
    ''' header.
    ''' </summary>
    Private mySessionName As String
    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' Timed and race sessions offer the same single XML file description.
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            Return {
                New ProtocolFileDescription("T&&S Import File", "XML|*.xml", True)
            }
        End Get
    End Property
    
    Public ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return {
                New ProtocolFileDescription("T&&S Import File", "XML|*.xml", True)
            }
        End Get
    End Property

    ''' <summary>
    ''' Only aFilePaths(0) is read, so an empty array throws here and any further paths are ignored.
    ''' </summary>
    Public Function StartDataImport(aFilePaths As String(), aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        '' 1st step start normal import
        ReadStandardMotoGPfile(aFilePaths(0), aMergeSessions, False, aSessionType)

        '' read the laps for the ordered list
        Dim anOrderedListOfLaps = GetOrderedListOfLaps(myListOfCars)

        '' set elapsed time
        SetElapsedTime(myListOfCars)

        Return New DataImportResult() With {
            .TimingMessages = GetHHMessages(mySessionName, myListOfCars, anOrderedListOfLaps, CreateDefault4SectorTrack(), aStartNewSession, aSessionType)
        }
    End Function
   
    protected Sub ReadStandardMotoGPfile(aFilePath As String, aMergeSessions As Boolean, aPitStopFile As Boolean, aSessionType As eSessionType)
        Dim aDoc As XDocument = XDocument.Load(aFilePath)
        ' If the header event or session element is missing, reading an attribute from the Nothing
        ' result throws.
        Dim anEventName As XAttribute = aDoc.Root.XPathSelectElement("/XML_DOCUMENT/header/event").Attribute("event_name")
        Dim aSessionName As XAttribute = aDoc.Root.XPathSelectElement("/XML_DOCUMENT/header/session").Attribute("session_name")
        If (anEventName IsNot Nothing And aSessionName IsNot Nothing) Then
            mySessionName = $"{anEventName.Value} - {aSessionName.Value}"
        End If

        ' Sectors are numbered 1 to 4, with the second argument running from 0 to 3.
        myListOfSectors.Add(New SectorCorrelation(1, 0, "S1", "1"))
        myListOfSectors.Add(New SectorCorrelation(2, 1, "S2", "2"))
        myListOfSectors.Add(New SectorCorrelation(3, 2, "S3", "3"))
        myListOfSectors.Add(New SectorCorrelation(4, 3, "S4", "4"))


        myListOfSpeedTraps.Add(New SectorCorrelation(0, 0, "Speed"))

        Dim anAnalysisInfoNode As XElement = aDoc.Root.XPathSelectElement("/XML_DOCUMENT/body/analysis_info")
        ' Every child of analysis_info is treated as a rider, whatever its element name.
        For Each aRider As XElement In anAnalysisInfoNode.Elements()

            Dim aDriverName As String = aRider.Attribute("rider_name")?.Value
            Dim aDriverSurname As String = aRider.Attribute("rider_surname")?.Value
            Dim aDriverNumber As String = aRider.Attribute("rider_number")?.Value

            Dim anImportCar = GetImportCar(aDriverNumber)
            anImportCar.DriverName = $"{aDriverName} {aDriverSurname}"

            For Each aRun As XElement In aRider.Elements().Where(Function(x) x.Name = "run")
                ' A flag is True only when the attribute is exactly "1". A missing attribute
                ' compares as an empty string and gives False.
                Dim aTyreRearIsNew As Boolean = aRun.Attribute("tyre_rear_IsNew")?.Value = "1"
                Dim aTyreFrontIsNew As Boolean = aRun.Attribute("tyre_front_IsNew")?.Value = "1"

                Dim aTyreRearName As String = aRun.Attribute("tyre_rear_Compound")?.Value
                Dim aTyreRearId As String = aRun.Attribute("tyre_rear_CompoundId")?.Value
                Dim aTyreFrontName As String = aRun.Attribute("tyre_front_Compound")?.Value
                Dim aTyreFrontId As String = aRun.Attribute("tyre_front_CompoundId")?.Value

                Dim aStintFrontTyre As StintTyre = New StintTyre(aTyreFrontId, aTyreFrontName, aTyreFrontIsNew)
                Dim aStintRearTyre As StintTyre = New StintTyre(aTyreRearId, aTyreRearName, aTyreRearIsNew)

                ' The front tyre fills the first two slots and the rear tyre fills the last two.
                Dim aStintTyreSet As StintTyreSet = New StintTyreSet(aStintFrontTyre, aStintFrontTyre, aStintRearTyre, aStintRearTyre)
                ' The run's tyre set is attached to the first lap with a valid number only, so the
                ' set marks the start of the stint.
                Dim aTyreSetAdded = False
                For Each aLapNode As XElement In aRun.Elements().Where(Function(x) x.Name = "lap")
                    '' this is a lap
                    Dim anImportLap As ImportLap = New ImportLap(anImportCar.CarID)

                    Dim aLapNumber = 0
                    ' Laps with a missing or non-integer num are skipped before the tyre set is
                    ' attached, so the set falls to the next valid lap.
                    If Not Integer.TryParse(aLapNode.Attribute("num")?.Value, aLapNumber) Then
                        Continue For
                    End If
                    If (Not aTyreSetAdded) Then
                        anImportLap.StintTyreSet = aStintTyreSet
                        aTyreSetAdded = True
                    End If

                    Dim aIsPitout As Boolean = aLapNode.Attribute("pit")?.Value = "1"

                    ' Times are stored in ten-thousandths of a second, e.g. "1023456" becomes
                    ' 102.3456 s. The time, time_1 to time_4, speed and day_time attributes are
                    ' required, because .Value on a missing attribute throws.
                    Dim aLapTime As Double = StringFunctions.ParseStringAsDouble(aLapNode.Attribute("time").Value) / 10000.0
                    Dim aListOfSplitsInSec As List(Of Double) = New List(Of Double)
                    For aSplit As Integer = 1 To 4
                        aListOfSplitsInSec.Add(StringFunctions.ParseStringAsDouble(aLapNode.Attribute($"time_{aSplit}").Value) / 10000.0)
                    Next
                    ' Speed is scaled by 1000, e.g. "345678" becomes 345.678.
                    Dim aSpeed = StringFunctions.ParseStringAsDouble(aLapNode.Attribute("speed").Value) / 1000.0

                    Dim aDateTime As Date
                    '17:40:42:6670
                    Dim aDayTimeInSec = LapTimeStrings.ConvertTimeStringToDouble(aLapNode.Attribute("day_time").Value) / 10000.0
                    ' For a negative day time, aDateTime keeps its default value, so ToOADate
                    ' later gives 0 and LapTimeOfDay is the minimum date.
                    If (aDayTimeInSec >= 0) Then
                        ' The date part is the local date at import time, not a date read from the
                        ' file, and the parsed seconds are added on top of it.
                        aDateTime = New Date(Now.Date.Year, Now.Date.Month, Now.Date.Day)

                        aDateTime = aDateTime.AddSeconds(aDayTimeInSec)
                    End If


                    For Each aSplit In aListOfSplitsInSec
                        anImportLap.ListOfSectors.Add(New ImportSector(aSplit))
                    Next

                    anImportLap.ListOfSpeedTraps.Add(new ImportSpeedTrap("Speed", aSpeed))

                    ' The OLE Automation date counts days as a double, e.g. noon on a given day
                    ' ends in .5.
                    anImportLap.ElapsedTime = aDateTime.ToOADate()
                    anImportLap.LapTimeOfDay = aDateTime
                    anImportLap.LapTime = aLapTime
                    anImportLap.LapNumber = aLapNumber
                    ' A lap flagged pit="1" is marked as an in-lap and also requires a pit-out
                    ' after the start/finish line.
                    anImportLap.IsInLap = Convert.ToBoolean(aIsPitout)
                    anImportLap.PitOutRequiredAfterSF = anImportLap.IsInLap
                    anImportCar.ListOfLaps.Add(anImportLap)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' The track is fixed whatever the file contains: four sectors of 1000 m each, adding up to the
    ''' 4000 m track length. S1 gets 4 as its second value while S2 to S4 get 1 to 3. Only S1 has
    ''' the last flag set, and only S4 blocks bests on an in-lap.
    ''' </summary>
    Protected Overridable Function CreateDefault4SectorTrack() As AdvTrackInformationMessage
        '' 2nd set the real track length, in our case it is 4000 m
        Dim aListOfRacingSectorInfo As New List(Of SectorInfo)
     
        aListOfRacingSectorInfo.Add(New SectorInfo("S1", 4, "1", 1000, False, True))
        For i = 2 To 4
            aListOfRacingSectorInfo.Add(New SectorInfo("S" & i, i - 1, i, 1000, False, False))
        Next
        aListOfRacingSectorInfo.Last.BlockBestOnInLap = True

        Dim aTrackSplitsForSession As List(Of SectorInfo) = New List(Of SectorInfo)
        Dim aTrackSectorsForSession As List(Of SectorInfo) = New List(Of SectorInfo)


        ' The single speed trap is named "Speed", which matches the name used for each lap's
        ' ImportSpeedTrap.
        Dim aTrackSpeedtrapsForSession As List(Of SpeedTrapInfo) = New List(Of SpeedTrapInfo) From {
            New SpeedTrapInfo("Speed", 0)
        }

        Dim aListOfGridSectorInfo As New List(Of SectorInfo)
        ' The split, sector and grid lists are left empty. A new GUID is made on each call, so
        ' every import gets a different track id.
        Dim aTrackInfoMessage As New AdvTrackInformationMessage(aListOfRacingSectorInfo, aTrackSplitsForSession, aTrackSectorsForSession, aTrackSpeedtrapsForSession, aListOfGridSectorInfo, Guid.NewGuid.ToString, 4000, 4, "4", False)

        Return aTrackInfoMessage
    End Function

End Class
