' Converts an X2 CSV of loop passings into an ordered list of timing messages. The importer
' declares three inputs: the CSV, a JSON track definition and a session start time.
' StartDataImport receives these as aFilePaths(0), (1) and (2). It first loads the track
' definition, which replaces the default loop-name sets in the fields and is kept in
' myTrackDefinition for the GetListOf helpers that CreateTrackMessage calls. It then walks the CSV
' rows in file order, and a private Car per car ID remembers the last time it crossed each loop,
' so derived sectors and speed traps are computed when their end loop is crossed.
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports BrivoVik.Core.Definitions
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports System.IO
Imports Newtonsoft.Json

<DataImporterAttribute("{6E36D308-A256-46A2-999A-FCAFA2231CE4}", "X2 CSV", "1.0.0")> Public Class x2Import

    Implements IDataImporter


    ''' <summary>
    ''' This function is quite complicated and convoluted.
    ''' Below is an explanation.
    ''' Protocol files have parameters.  Some of these parameters are files and some are other types of parameters, like configuration items.
    ''' These parameters determine how this data importer will work.  So the
    ''' parameters are dynamically determined - "what parameters are needed for this importer to work?"
    ''' These parameters are defined and returned from this function.
    ''' Any parameter can have an input validator to give the user immediate feedback.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            ' The order of these three descriptors matches how StartDataImport indexes aFilePaths:
            ' CSV path, then JSON path, then start-time text.
            Return {New ProtocolFileDescription("X2 CSV", "CSV|*.csv", True), New ProtocolFileDescription(
                "X2 Track Definition", "JSON|*.json",
                True),
            New ProtocolImportParameterDescription("Session start time (HH:MM:SS.DDD)",
                                                   Function(aDescription As String, anInput As String)
                                                       ' Needs H or HH, then MM and SS, with an optional
                                                       ' fraction of one to three digits, and whitespace is
                                                       ' allowed around it. For example, " 9:05:30.5 "
                                                       ' passes, while "09:05" and "9:05:30.1234" fail.
                                                       Dim myRegex = "^\s*\d{1,2}:\d{2}:\d{2}(\.\d{1,3})?\s*$"
                                                       If Not Regex.IsMatch(anInput, myRegex) Then
                                                           ' On failure the user is told at once, and False
                                                           ' rejects the input.
                                                           MessageBox.Show($"The {aDescription} was not entered in the correct format.  The format should be HH:MM:SS.DDD.")
                                                           Return False
                                                       End If

                                                       Return True
                                                   End Function)}
        End Get
    End Property


    ''' <summary>
    ''' This function is quite complicated and convoluted.
    ''' Below is an explanation.
    ''' Protocol files have parameters.  Some of these parameters are files and some are other types of parameters, like configuration items.
    ''' These parameters determine how this data importer will work.  So the
    ''' parameters are dynamically determined - "what parameters are needed for this importer to work?"
    ''' These parameters are defined and returned from this function.
    ''' Any parameter can have an input validator to give the user immediate feedback.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            ' Timed sessions take the same three inputs with the same validation as race sessions.
            Return {New ProtocolFileDescription("X2 CSV", "CSV|*.csv", True), New ProtocolFileDescription(
                "X2 Track Definition", "JSON|*.json",
                True),
            New ProtocolImportParameterDescription("Session start time (HH:MM:SS.DDD)",
                                         Function(aDescription As String, anInput As String)
                                             Dim myRegex = "^\s*\d{1,2}:\d{2}:\d{2}(\.\d{1,3})?\s*$"
                                             If Not Regex.IsMatch(anInput, myRegex) Then
                                                 MessageBox.Show($"The {aDescription} was not entered in the correct format.  The format should be HH:MM:SS.DDD.")
                                                 Return False
                                             End If

                                             Return True
                                         End Function)}
        End Get
    End Property

    ''' <summary>
    ''' Default loop names, replaced by StartDataImport from the track definition. Any listed loop
    ''' counts as start/finish, but crossing messages and the track message always use the first
    ''' entry's name.
    ''' </summary>
    Private myStartFinishLines As IEnumerable(Of String) = {"FL", "PITFL"}
    ''' <summary>
    ''' Start/finish loops in this set mark the resulting crossing as an in-pit crossing.
    ''' </summary>
    Private myInPitStartFinishLines As IEnumerable(Of String) = {"PITFL"}
    Private mySectorTimeLines As IEnumerable(Of String) = {"IP1", "IP2"}
    Private myPitInTimeLines As IEnumerable(Of String) = {"PITIN"}
    Private myPitOutTimeLines As IEnumerable(Of String) = {"PITOUT"}
    ''' <summary>
    ''' Derived sectors: on reaching EndTimeLine, the time since the car's last StartTimeLine
    ''' crossing is reported under SectorName.
    ''' </summary>
    Private myAdditionalSectors As IEnumerable(Of SectorDefinition) = {New SectorDefinition("PDST1", "PL1", "IP1"),
        New SectorDefinition("PDST2", "IP2", "VMAX1")}

    ''' <summary>
    ''' Speed is DistanceBetweenLines divided by the time between StartTimeLine and EndTimeLine
    ''' crossings, times 3.6.
    ''' </summary>
    Private mySpeedTraps As IEnumerable(Of SpeedTrapDefinition) = {New SpeedTrapDefinition() With
        {.SpeedTrapName = "Speed1",
        .StartTimeLine = "VMAX1",
        .EndTimeLine = "VMAX2", .DistanceBetweenLines = 30.0}}

    ''' <summary>
    ''' Replaced by the third import input. All crossing times are made relative to it.
    ''' </summary>
    Private mySessionStartTimeString As String = "11:45:00.000"


    Public Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean, aSessionType As Enums.eSessionType, aMergeSessions As Boolean) _
            As DataImportResult Implements IDataImporter.StartDataImport

        ' Taken as passed. The regex validator on the parameter description is the only format
        ' check shown.
        mySessionStartTimeString = aFilePaths(2)

        Dim myTrackDefinition As X2ConfigDefinition2
        myTrackDefinition = JsonConvert.DeserializeObject(Of X2ConfigDefinition2)(File.ReadAllText(aFilePaths(1)))

        myStartFinishLines = myTrackDefinition.StartFinishLines
        myInPitStartFinishLines = myTrackDefinition.InPitStartFinishLines

        ' Only sector start lines are matched as sector loops. Select is lazy, so this query
        ' re-reads Sectors each time Contains is evaluated.
        mySectorTimeLines = myTrackDefinition.Sectors.Select(Of String)(Function(x) x.StartTimeLine)
        myPitInTimeLines = myTrackDefinition.PitInTimeLines
        myPitOutTimeLines = myTrackDefinition.PitOutTimeLines
        myAdditionalSectors = myTrackDefinition.AdditionalSectors
        mySpeedTraps = myTrackDefinition.SpeedTraps


        ' Must be assigned before CreateTrackMessage, because the GetListOf functions read this
        ' field.
        Me.myTrackDefinition = myTrackDefinition

        Dim myContent As List(Of String) = File.ReadAllLines(aFilePaths(0)).ToList

        Dim myMessages As New List(Of BaseTimingMessage)
        Dim myFilePath As String = Path.GetFileName(aFilePaths(0))

        ' Each crossing's relative time is its parsed time of day minus this base.
        Dim myBaseTime As Double = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(mySessionStartTimeString)

        ' The stream opens with session info, the track layout and a neutral heartbeat, before any
        ' car data.
        myMessages.Add(New SessionInfoMessage(myFilePath, myFilePath, aSessionType, New BrivoVikJSONInterface, DateTime.Now))

        myMessages.Add(CreateTrackMessage())
        myMessages.Add(New HeartbeatMessage(Enums.eTrackStatus.None, -1, -1, -1, -1))

        ' One Car per car ID, created on that car's first accepted crossing.
        Dim myCarsDict As New Dictionary(Of String, Car)

        ' Drops a header row only when it is the first line and contains "Time of Day".
        If myContent.Count > 0 AndAlso myContent(0).Contains("Time of Day") Then
            myContent.RemoveAt(0)
        End If

        For Each myLine In myContent
            ' Splits on every comma. Surrounding quotes are trimmed from each field afterwards
            ' rather than parsed.
            Dim myItemArray As String() = myLine.Split({","}, StringSplitOptions.None)
            ' Rows with fewer than six fields are ignored. Column 0 is the time of day, column 1
            ' the car ID and column 5 the loop name.
            If myItemArray.Count >= 6 Then
                Dim myTimeLine As String = myItemArray(0).Trim().Trim(CChar("""")) 'time of day
                Dim myCarID As String = myItemArray(1).Trim().Trim(CChar(""""))

                Dim myPDDynamic As String = myItemArray(5).Trim().Trim(CChar(""""))

                ' Car IDs containing "_M" are skipped entirely.
                If Not myCarID.Contains("_M") Then
                    Dim myLoopName As String = myPDDynamic
                    Dim myCrossingTime As Double = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(myTimeLine)

                    If myCrossingTime > 0 Then
                        Dim myTODRelative As Double = myCrossingTime - myBaseTime

                        ' Crossings before the session start are dropped. For example, with base
                        ' 11:45:00.000 a passing at 11:44:59.900 gives a negative relative time.
                        If myTODRelative >= 0 Then
                            If Not myCarsDict.ContainsKey(myCarID) Then

                                ' The first kept crossing of a car emits a competitor and driver
                                ' with placeholder values before any of its timing messages.
                                myMessages.Add(New CompetitorMessage(myCarID, myCarID, 1, 0, "Unknown", "%^&*&^%", "%^&*&^%"))
                                myMessages.Add(New DriverMessage("", "Unknown", myCarID, True))

                                myCarsDict.Add(myCarID, New Car() With {
                                    .CarID = myCarID
                                })
                            End If

                            Dim myCar As Car = myCarsDict(myCarID)

                            ' Each category check below is independent, so a loop listed in
                            ' several sets emits messages for each one, always preceded by a green
                            ' heartbeat. A PITFL crossing is reported on the first start/finish
                            ' line name, flagged as in-pit only by BasicTimeCrossingMessage.
                            If myStartFinishLines.Contains(myLoopName) Then
                                myMessages.Add(New HeartbeatMessage(Enums.eTrackStatus.Green, -1, -1, myTODRelative, myCrossingTime))
                                myMessages.Add(New AdvSectorTimeLineCrossing(myCarID, myStartFinishLines(0), myCrossingTime, -1, True, myTODRelative, False))
                                myMessages.Add(New BasicTimeCrossingMessage(myCarID, Double.MaxValue, myTODRelative,
                                                                            myInPitStartFinishLines.Contains(myLoopName),
                                                                            False))
                            End If


                            ' Main sectors send only the loop name; no sector time is computed
                            ' here.
                            If mySectorTimeLines.Contains(myLoopName) Then
                                myMessages.Add(New HeartbeatMessage(Enums.eTrackStatus.Green, -1, -1, myTODRelative, myCrossingTime))
                                myMessages.Add(New AdvSectorTimeLineCrossing(myCarID, myLoopName, myCrossingTime, -1, False, myTODRelative, False))
                            End If

                            If myPitInTimeLines.Contains(myLoopName) Then
                                myMessages.Add(New HeartbeatMessage(Enums.eTrackStatus.Green, -1, -1, myTODRelative, myCrossingTime))
                                myMessages.Add(New PitInMessage(myCarID, myTODRelative, myCrossingTime))
                            End If

                            If myPitOutTimeLines.Contains(myLoopName) Then
                                myMessages.Add(New HeartbeatMessage(Enums.eTrackStatus.Green, -1, -1, myTODRelative, myCrossingTime))
                                myMessages.Add(New PitOutMessage(myCarID, myTODRelative, -1, myCrossingTime))
                            End If

                            ' For every derived sector ending at this loop, elapsed time is
                            ' measured from the car's latest start-loop crossing. For example, PL1
                            ' at 100.0 then IP1 at 104.5 gives PDST1 = 4.5.
                            For Each mySectorDef In myAdditionalSectors.Where(Function(x) x.EndTimeLine = myLoopName)
                                Dim myStartLoop = mySectorDef.StartTimeLine

                                Dim myLastCrossingTime = myCar.GetLastCrossingTime(myStartLoop)

                                ' Double.MaxValue is Car's marker for a loop never crossed, so no
                                ' sector is emitted until the start loop has been seen.
                                If myLastCrossingTime <> Double.MaxValue Then
                                    Dim mySectorTime = myTODRelative - myLastCrossingTime

                                    myMessages.Add(New AdvSectorTimeLineCrossing(myCarID, mySectorDef.SectorName, myCrossingTime, mySectorTime, False, myTODRelative, False))
                                End If

                            Next

                            For Each mySpeedTrapDef In mySpeedTraps.Where(Function(x) x.EndTimeLine = myLoopName)
                                Dim myStartLoop = mySpeedTrapDef.StartTimeLine

                                Dim myLastCrossingTime = myCar.GetLastCrossingTime(myStartLoop)

                                If myLastCrossingTime <> Double.MaxValue Then
                                    Dim myTime = myTODRelative - myLastCrossingTime

                                    ' Example: 30.0 / 1.2 * 3.6 = 90. A zero interval gives Double
                                    ' infinity rather than an exception.
                                    Dim mySpeed As Double = mySpeedTrapDef.DistanceBetweenLines / (myTime) * 3.6


                                    myMessages.Add(New SpeedTrapCrossingMessage(myCarID, mySpeedTrapDef.SpeedTrapName, mySpeed, -1, -1, myTODRelative, True))
                                End If

                            Next

                            ' Recorded after the sector and speed-trap lookups, so those lookups
                            ' see the previous crossing of each loop, not this one.
                            myCar.AddCrossing(myLoopName, myTODRelative)
                        End If
                    End If
                End If
            End If

        Next


        ' Returns success with every message built, in CSV row order after the three opening
        ' messages.
        Return New DataImportResult(True, myMessages, Nothing)
    End Function


    ''' <summary>
    ''' Builds the track layout from myTrackDefinition. The other-sectors and pit-lane lists are
    ''' sent empty, and the start/finish line is the first configured name.
    ''' </summary>
    Private Function CreateTrackMessage() As AdvTrackInformationMessage
        Dim myOtherSectorsList As New List(Of SectorInfo)(), myPitLanes As New List(Of SectorInfo)


        Dim mySpeedTraps As New List(Of SpeedTrapInfo)
        mySpeedTraps = GetListOfSpeedTrapInfos()

        Dim myNonTrackSectors As New List(Of SectorInfo)
        myNonTrackSectors = GetListOfNonTrackSectorInfos()

        Dim mySectors As List(Of SectorInfo) = GetListOfSectorInfos()

        Dim myMessage As New AdvTrackInformationMessage(mySectors, myOtherSectorsList, myPitLanes, mySpeedTraps, myNonTrackSectors, System.Guid.NewGuid.ToString, 3000, 3, myStartFinishLines(0), False)

        Return myMessage
    End Function

    ''' <summary>
    ''' One SectorInfo per main sector in definition order, carrying its start and end lines.
    ''' </summary>
    Public Function GetListOfSectorInfos() As List(Of SectorInfo)
        Dim mySectors As New List(Of SectorInfo)

        For Each myMainSectorDefinition In myTrackDefinition.Sectors
            mySectors.Add(New SectorInfo(myMainSectorDefinition.SectorName, myMainSectorDefinition.StartTimeLine, myMainSectorDefinition.EndTimeLine, 1000, False, False))
        Next

        Return mySectors
    End Function

    ''' <summary>
    ''' Derived sectors have no physical lines here, so the sector name fills all three name and
    ''' line arguments.
    ''' </summary>
    Public Function GetListOfNonTrackSectorInfos() As List(Of SectorInfo)
        Dim mySectors As New List(Of SectorInfo)

        For Each myOtherSectorDefinition In myTrackDefinition.AdditionalSectors
            mySectors.Add(New SectorInfo(myOtherSectorDefinition.SectorName, myOtherSectorDefinition.SectorName, myOtherSectorDefinition.SectorName, 1000, False, False))
        Next

        Return mySectors
    End Function

    ''' <summary>
    ''' Speed traps are numbered 0, 1, 2 and so on in definition order.
    ''' </summary>
    Public Function GetListOfSpeedTrapInfos() As List(Of SpeedTrapInfo)
        Dim mySpeedTraps As New List(Of SpeedTrapInfo)

        Dim mySpeedTrapSectorNumber As Integer = 0

        For Each mySpeedTrapDefinition In myTrackDefinition.SpeedTraps
            mySpeedTraps.Add(New SpeedTrapInfo(mySpeedTrapDefinition.SpeedTrapName, mySpeedTrapSectorNumber))
            mySpeedTrapSectorNumber += 1
        Next

        Return mySpeedTraps
    End Function

    ''' <summary>
    ''' Nothing until StartDataImport assigns it. The GetListOf functions dereference it.
    ''' </summary>
    Private myTrackDefinition As X2ConfigDefinition2

    ''' <summary>
    ''' Per-car memory of the latest relative time at each loop, used to measure derived sectors and
    ''' speed traps.
    ''' </summary>
    Private Class Car

        Public Property CarID As String

        Private myDictionaryOfCrossings As New Dictionary(Of String, Double)

        ''' <summary>
        ''' Overwrites any earlier time, so only the most recent crossing of a loop is kept.
        ''' </summary>
        Public Sub AddCrossing(aLoopName As String, aTime As Double)
            If myDictionaryOfCrossings.ContainsKey(aLoopName) Then
                myDictionaryOfCrossings(aLoopName) = aTime
            Else
                myDictionaryOfCrossings.Add(aLoopName, aTime)
            End If
        End Sub

        ''' <summary>
        ''' Returns Double.MaxValue for a loop this car has not crossed, and callers compare against
        ''' that value.
        ''' </summary>
        Public Function GetLastCrossingTime(aLoopName As String) As Double
            If myDictionaryOfCrossings.ContainsKey(aLoopName) Then
                Return myDictionaryOfCrossings(aLoopName)
            Else
                Return Double.MaxValue
            End If
        End Function


    End Class

    Private Const TIME_OF_DAY_COLUMN_INDEX As Integer = 0
    Private Const CAR_ID_COLUMN_INDEX As Integer = 1
    Private Const LOOP_ID_COLUMn_INDEX As Integer = 2

End Class
