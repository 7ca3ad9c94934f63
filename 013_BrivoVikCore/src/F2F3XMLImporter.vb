' Reads F2/F3 timing exports in XML and turns them into timing messages for one session.
' StartDataImport takes the paths and parameters collected through the description arrays.
' ReadStandardF2F3XMLfile then builds cars, laps, sectors and speed traps into myListOfCars. For
' race sessions, HandlePitStops and HandleYellowFlags can then add pit stops and track status to
' those laps. mySessionStartTime is shared by all three readers and is subtracted from every time
' of day, so it must be set before any file is read. The result carries a fixed three-sector track
' from CreateDefault3SectorTrack.
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml.XPath
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages

<DataImporter("{F3A777C5-A592-4EAF-8AA4-FA6EA20CE221}", "F2/F3 XML", "1.0.0")>
Public Class F2F3XMLImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter

    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    Private myListOfSectors As New List(Of SectorCorrelation)
    Private myListOfSpeedTraps As New List(Of SectorCorrelation)
    Private myListOfNonTrackSectors As New List(Of SectorCorrelation)
    ''' <summary>
    ''' Session start as seconds of the day. Elapsed times are measured from it, so a lap at time of
    ''' day 50510 with a start of 50400 gets elapsed time 110. It stays 0 for race imports given
    ''' three or fewer paths, and elapsed time then equals time of day.
    ''' </summary>
    Private mySessionStartTime As Double = 0
    Private mySessionName As String
    ''' <summary>
    ''' Set once when the importer is built. Only its date part is used, as the day onto which each
    ''' lap's seconds of the day are added.
    ''' </summary>
    Private myTimeOfDayOfImport As DateTime = DateTime.Now
    Protected ReadOnly Property TimeOfDayOfImport As DateTime
        Get
            Return myTimeOfDayOfImport
        End Get
    End Property

    ''' <summary>
    ''' For timed sessions the array order fixes aFilePaths in StartDataImport: index 0 is the XML
    ''' file and index 1 is the start-time text.
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsTimedSession As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            Return {
                New ProtocolFileDescription("T&&S Import File", "XML|*.xml", True),
                New ProtocolImportParameterDescription("Session start time (HH:MM:SS.DDD)",
                    Function(aDescription As String, anInput As String)
                        ' Accepts one or two hour digits, two minute and second digits, optional
                        ' one to three decimals and surrounding spaces. So "9:05:30.5" passes and
                        ' "09:05" shows the message and returns False.
                        If Not Regex.IsMatch(anInput, "^\s*\d{1,2}:\d{2}:\d{2}(\.\d{1,3})?\s*$") Then
                            MessageBox.Show($"The {aDescription} was not entered in the correct format.  The format should be HH:MM:SS.DDD.")
                            Return False
                        Else
                            Return True
                        End If
                    End Function)
            }
        End Get
    End Property

    ''' <summary>
    ''' For race sessions the order gives index 0 timing file, 1 pit stop file, 2 yellow periods
    ''' file and 3 start time, as StartDataImport reads them.
    ''' </summary>
    Public ReadOnly Property ProtocolImportDescriptionsRaceSession As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return {
                New ProtocolFileDescription("T&&S Import File", "XML|*.xml", True),
                New ProtocolFileDescription("Pit Stop Summary", "XML|*.xml", False),
                New ProtocolFileDescription("Yellow Periods", "XML|*.xml", False),
                New ProtocolImportParameterDescription("Session start time (HH:MM:SS.DDD)",
                    Function(aDescription As String, anInput As String)
                        ' Same format check as for timed sessions.
                        If Not Regex.IsMatch(anInput, "^\s*\d{1,2}:\d{2}:\d{2}(\.\d{1,3})?\s*$") Then
                            MessageBox.Show($"The {aDescription} was not entered in the correct format.  The format should be HH:MM:SS.DDD.")
                            Return False
                        Else
                            Return True
                        End If
                    End Function)
            }
        End Get
    End Property

    ''' <summary>
    ''' Sets the start time and optional-file flags from the paths, then reads the main file. Next
    ''' it applies pit stops and yellow periods where chosen, sets elapsed time and builds the
    ''' messages. Pit stop and yellow handling need the laps already read, so the main file must
    ''' come first.
    ''' </summary>
    Public Function StartDataImport(ByVal aFilePaths() As String, ByVal aStartNewSession As Boolean, ByVal aSessionType As eSessionType, ByVal aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        Dim myPitStopFileFlag As Boolean
        Dim myYellowFlagFlag As Boolean

        ' For timed sessions aFilePaths(1) is the start-time text, not a file.
        If aSessionType = eSessionType.TimedSession Then
            'The time of day is entered in HH:MM:SS.DDD case is irrelevant.  This time is then converted into a time in seconds
            'Starts from the beginning of the race at 0, i.e. parc ferme
            mySessionStartTime = LapTimeStrings.ConvertTimeStringToDouble(aFilePaths(1))
        Else
            'There are more input files for race sessions
            If aFilePaths.Count > 2 Then
                ' An empty path means the optional file was not chosen, so its flag stays False
                ' and its step is skipped.
                If aFilePaths(1) <> "" Then
                    myPitStopFileFlag = True
                End If
                If aFilePaths(2) <> "" Then
                    myYellowFlagFlag = True
                End If
                ' The start time sits after the two optional files, at index 3.
                mySessionStartTime = LapTimeStrings.ConvertTimeStringToDouble(aFilePaths(3))
            End If
        End If

        'Reads in the standard XML file
        ReadStandardF2F3XMLfile(aFilePaths(0), aMergeSessions, myPitStopFileFlag, aSessionType)
        ' The ordered laps are taken once here and handed to GetHHMessages at the end.
        Dim myListOfLaps = GetOrderedListOfLaps(myListOfCars)
        ' The flag was also passed to ReadStandardF2F3XMLfile, which then leaves in and out lap
        ' flags for this file to supply.
        If myPitStopFileFlag Then
            HandlePitStops(aFilePaths(1))
        End If

        If myYellowFlagFlag Then
            HandleYellowFlags(aFilePaths(2))
        End If

        SetElapsedTime(myListOfCars)
        'Falls back to the file name when the file gives no session name
        If mySessionName = "" Then
            mySessionName = System.IO.Path.GetFileNameWithoutExtension(aFilePaths(0))
        End If

        ' A new default track is built for every import and sent with the timing messages.
        Return New DataImportResult With {.TimingMessages = GetHHMessages(mySessionName, myListOfCars, myListOfLaps, CreateDefault3SectorTrack(), aStartNewSession, aSessionType)}
    End Function

    ''' <summary>
    ''' Marks laps whose elapsed time falls strictly inside a yellow period. With a start of 50400,
    ''' a period from 51600 to 51900 becomes 1200 to 1500. A lap at 1350 is marked, a lap at exactly
    ''' 1500 is not, and a lap at 1600 ends the scan.
    ''' </summary>
    Private Sub HandleYellowFlags(aFilePath As String)
        Dim myYellowFlagElements As XElement
        Dim myYellowFlagStarTime As Double
        Dim myYellowFlagEndtime As Double
        Dim myYellowFlagType As String

        Dim myXMLDoc As XDocument = XDocument.Load(aFilePath)
        Dim myListOfLaps = GetOrderedListOfLaps(myListOfCars)

        ' The XPath is absolute, so the file must have report/yellowAnalysis. If it is missing the
        ' element is Nothing and the loop below throws.
        myYellowFlagElements = myXMLDoc.Root.XPathSelectElement("/report/yellowAnalysis")
        'Processes the elements that have information about yellow flag periods
        For Each myYellowPeriod In myYellowFlagElements.Elements
            ' Period bounds are shifted by the session start so they compare with lap elapsed
            ' times.
            myYellowFlagStarTime = LapTimeStrings.ConvertTimeStringToDouble(myYellowPeriod.Attribute("starttime").Value) - mySessionStartTime
            myYellowFlagEndtime = LapTimeStrings.ConvertTimeStringToDouble(myYellowPeriod.Attribute("endtime").Value) - mySessionStartTime
            myYellowFlagType = myYellowPeriod.Attribute("yellowtype").Value

            'Processes the laps against the information that is in the yellow flag periods xml file.  This assumes that single lap periods are enough and will not try to do further processing.
            For Each myLap In myListOfLaps
                If myLap.ElapsedTime > myYellowFlagStarTime AndAlso myLap.ElapsedTime < myYellowFlagEndtime Then
                    ' The type is compared exactly. Any value other than "VSC" or "SC" leaves the
                    ' lap status as it was.
                    If myYellowFlagType = "VSC" Then
                        myLap.TrackStatus = eTrackStatus.VirtualSafteyCar
                    ElseIf myYellowFlagType = "SC" Then
                        myLap.TrackStatus = eTrackStatus.SafteyCar
                    End If
                    'End of the yellow period
                ElseIf myLap.ElapsedTime > myYellowFlagEndtime Then
                    ' Stops at the first lap past the period end. This is only right if the lap
                    ' list is in elapsed-time order; otherwise later laps inside the period would
                    ' be skipped.
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Attaches each pit stop in the file to the car lap it was made on. It finds the car by the
    ''' same racing number and short name ID used by ReadStandardF2F3XMLfile.
    ''' </summary>
    Private Sub HandlePitStops(aFilePath As String)
        Dim myPitStopElements As XElement
        Dim myXMLPitStopDoc As XDocument = XDocument.Load(aFilePath)

        'Takes in the elements that have information about the pit stop procedure
        myPitStopElements = myXMLPitStopDoc.Root.XPathSelectElement("/report/pitstops")
        For Each myPitstop In myPitStopElements.Elements
            'Gets the key attributes
            Dim myPitStopDuration As Double = LapTimeStrings.ConvertTimeStringToDouble(myPitstop.Attribute("driverstotaltime").Value)
            Dim myPitStopTimeOfDay As String = myPitstop.Attribute("timeofday").Value
            Dim myRacingNumber As String = myPitstop.Attribute("racingnumber").Value
            Dim myLapNumber As Integer
            ' If onlap is not a number, TryParse leaves 0 and the stop is skipped below.
            Integer.TryParse(myPitstop.Attribute("onlap").Value, myLapNumber)
            Dim myDriverName As String = myPitstop.Attribute("driver").Value
            Dim myInitials As String = GetShortDriverName(myDriverName)
            ' Must match the ID format in ReadStandardF2F3XMLfile, for example "7_" plus the short
            ' name, or the stop lands on a different car.
            Dim myCarID As String = myRacingNumber & "_" & myInitials
            Dim myImportCar As ImportCar = GetImportCar(myCarID)
            'Calculates the elapsed time for the end of the lap when the driver stops
            Dim myPitStopStartTime As Double = LapTimeStrings.ConvertTimeStringToDouble(myPitStopTimeOfDay) - mySessionStartTime

            'Adds a pit stop to the relevant lap
            If myLapNumber > 0 Then
                ' onlap counts from 1 but the list from 0, so onlap 5 goes on ListOfLaps(4). This
                ' assumes the car's laps were added in lap order with none missing.
                Dim myLapStartNumber As Integer = myLapNumber - 1
                If myImportCar.ListOfLaps.Count > myLapStartNumber Then
                    ' The stop ends at start plus duration, for example elapsed 1870 plus 25
                    ' seconds gives 1895. The same driver is recorded going in and out.
                    myImportCar.ListOfLaps(myLapStartNumber).PitStop = New ImportPitStop(myCarID, myPitStopStartTime, myDriverName, myPitStopStartTime + myPitStopDuration, myDriverName)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads each car under report/sectoranalysis and each of its lap elements into an ImportLap
    ''' with three sectors and three speed traps. The code treats a time of -1 as missing and
    ''' repairs laps that lack timing where it can.
    ''' </summary>
    Protected Sub ReadStandardF2F3XMLfile(ByVal aFilePath As String, ByVal aMergeSessions As Boolean, ByVal aPitStopFile As Boolean, ByVal aSessionType As eSessionType)
        Dim myLap As ImportLap
        Dim myDriverName As String
        Dim myImportCar As ImportCar
        Dim myLapNumber As Integer

        'Inits the sector correlations
        myListOfSectors.Add(New SectorCorrelation(1, 0, "S1", "1"))
        myListOfSectors.Add(New SectorCorrelation(2, 1, "S2", "2"))
        myListOfSectors.Add(New SectorCorrelation(3, 2, "S3", "3"))
        myListOfSpeedTraps.Add(New SectorCorrelation(0, 0, "Intermediate1Speed"))
        myListOfSpeedTraps.Add(New SectorCorrelation(1, 0, "Intermediate2Speed"))
        myListOfSpeedTraps.Add(New SectorCorrelation(2, 0, "FinishLineSpeed"))


        Dim myXMLDoc As XDocument = XDocument.Load(aFilePath)

        'Tries to create a reference name of the session based on two names in the file
        Dim myRaceTitleAttrib As XAttribute = myXMLDoc.Root.XPathSelectElement("/report").Attribute("racetitle")
        Dim myTitleAttrib As XAttribute = myXMLDoc.Root.XPathSelectElement("/report").Attribute("title")
        ' Joins only the non-empty titles. So "Round 3" and "Race 1" give "Round 3 - Race 1", one
        ' title gives just that title, and none gives "", which StartDataImport replaces with the
        ' file name.
        mySessionName = String.Join(" - ", New String() {myRaceTitleAttrib?.Value, myTitleAttrib?.Value}.Where(Function(s) Not String.IsNullOrEmpty(s)))

        'Gets all the elements in the report
        Dim mySectorElement As XElement = myXMLDoc.Root.XPathSelectElement("/report/sectoranalysis")
        ' Each child element of sectoranalysis is one car, and its children are that car's laps.
        For Each myReportCar In mySectorElement.Elements
            'Selects and creates the car that is being inputted 
            Dim myShortName As String = myReportCar.Attribute("drivername").Value
            Dim myInitials As String = GetShortDriverName(myShortName)
            Dim myCarID As String = myReportCar.Attribute("racingnumber").Value & "_" & myInitials
            myImportCar = GetImportCar(myCarID)
            myImportCar.DriverName = myShortName
            ' Lap counting restarts for each car.
            myLapNumber = 0

            ' Carries across laps of one car. True means the previous lap had neither lap time nor
            ' time of day and is waiting to be rebuilt from the next timed lap.
            Dim myLastOutLap As Boolean = False

            'Creates the sectors or the required number of sectors
            For Each myLapInfo In myReportCar.Elements
                ' Timed sessions number laps by position in the file. Races take the "lap"
                ' attribute, which becomes 0 if it does not parse.
                If aSessionType = eSessionType.TimedSession Then
                    myLapNumber += 1
                Else
                    Integer.TryParse(myLapInfo.Attribute("lap").Value, myLapNumber)
                End If

                myLap = New ImportLap(myImportCar.CarID)
                Dim mySector1Time = LapTimeStrings.ConvertTimeStringToDouble(myLapInfo.Attribute("Sector1Time").Value)
                Dim mySector2Time = LapTimeStrings.ConvertTimeStringToDouble(myLapInfo.Attribute("Sector2Time").Value)
                Dim mySector3Time = LapTimeStrings.ConvertTimeStringToDouble(myLapInfo.Attribute("Sector3Time").Value)
                Dim mySpeedtrap1Value = StringFunctions.ParseStringAsDouble(myLapInfo.Attribute("Intermediate1Speed").Value)
                Dim mySpeedtrap2Value = StringFunctions.ParseStringAsDouble(myLapInfo.Attribute("Intermediate2Speed").Value)
                Dim mySpeedtrap3Value = StringFunctions.ParseStringAsDouble(myLapInfo.Attribute("FinishLineSpeed").Value)
                Dim myIsPitLap As String = myLapInfo.Attribute("PitLap").Value
                Dim myIsOutLap As String = myLapInfo.Attribute("OutLap").Value

                Dim myLapTime = LapTimeStrings.ConvertTimeStringToDouble(myLapInfo.Attribute("LapTime").Value)
                Dim myLapTimeOfDay As Double = LapTimeStrings.ConvertTimeStringToDouble(myLapInfo.Attribute("TimeOfDay").Value)
                Dim lapTimeOfDayDateTime As DateTime
                ' A negative time of day leaves the DateTime at its default value.
                If myLapTimeOfDay >= 0 Then
                    ' Seconds of the day are added to midnight of the import date, so 50400
                    ' becomes 14:00:00 on that day.
                    lapTimeOfDayDateTime = New DateTime(TimeOfDayOfImport.Year, TimeOfDayOfImport.Month, TimeOfDayOfImport.Day)
                    lapTimeOfDayDateTime = lapTimeOfDayDateTime.AddSeconds(myLapTimeOfDay)
                End If
                ' Used to handle the data import for the first generation of data import
                If mySector1Time = -1 AndAlso myLapTime = -1 AndAlso myLapNumber = 1 Then
                    myLapTime = myLapTimeOfDay - mySessionStartTime
                    mySector1Time = myLapTime - mySector3Time - mySector2Time
                End If

                Dim myElapsedTime = myLapTimeOfDay - mySessionStartTime
                myLap.ListOfSectors.Add(New ImportSector(mySector1Time))
                myLap.ListOfSectors.Add(New ImportSector(mySector2Time))
                myLap.ListOfSectors.Add(New ImportSector(mySector3Time))
                myLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Intermediate1Speed", mySpeedtrap1Value))
                myLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("Intermediate2Speed", mySpeedtrap2Value))
                myLap.ListOfSpeedTraps.Add(New ImportSpeedTrap("FinishLineSpeed", mySpeedtrap3Value))

                ' Splits the gap between the lap before the placeholder and this lap evenly over
                ' the two laps. For elapsed 1000 and 1240, each gets 120, and the placeholder's
                ' elapsed becomes 1120. This replaces the lap time read for the current lap. Count
                ' >= 2 ensures there is a lap before the placeholder.
                If myLastOutLap AndAlso myImportCar.ListOfLaps.Count >= 2 AndAlso myLapTimeOfDay <> -1 AndAlso myLapTime <> -1 Then
                    ' Because the F2F3 file loses the information that was the in lap it is useful to recreate in and out laps
                    Dim newLapTime = (myElapsedTime - myImportCar.ListOfLaps(myImportCar.ListOfLaps.Count - 2).ElapsedTime) / 2
                    myImportCar.ListOfLaps.Last.LapTime = newLapTime
                    myImportCar.ListOfLaps.Last.ElapsedTime = myElapsedTime - newLapTime
                    myLapTime = newLapTime
                    myLastOutLap = False

                End If

                ' A lap with no timing after an earlier lap gets an elapsed time one second later,
                ' which keeps lap order. It is flagged for rebuilding. A first lap with no timing
                ' keeps elapsed -1 minus the start time.
                If myLapTime = -1 AndAlso myLapTimeOfDay = -1 AndAlso myImportCar.ListOfLaps.Count > 0 Then
                    myElapsedTime = myImportCar.ListOfLaps.Last.ElapsedTime + 1
                    myLastOutLap = True
                End If

                myLap.ElapsedTime = myElapsedTime
                myLap.LapTimeOfDay = lapTimeOfDayDateTime
                myLap.LapTime = myLapTime
                myLap.LapNumber = myLapNumber
                ' Without a pit stop file, in and out laps come from the PitLap and OutLap
                ' attributes. Convert.ToBoolean accepts "True" or "False" in any case and throws
                ' FormatException on other text. Only lap 1 can be an out lap.
                If Not aPitStopFile Then
                    myLap.IsInLap = Convert.ToBoolean(myIsPitLap)
                    myLap.IsPitOut = Convert.ToBoolean(myIsOutLap) AndAlso myLapNumber = 1
                    myLap.PitOutRequiredAfterSF = myLap.IsInLap
                End If
                myImportCar.ListOfLaps.Add(myLap)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds three sectors S1 to S3 of 1000 each, no pit sectors and three speed traps. Trap names
    ''' and indexes 0 to 2 match those added to every lap in ReadStandardF2F3XMLfile. Non-timed
    ''' sectors come from myListOfNonTrackSectors, and each call makes a new GUID.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim mySector1 = New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim mySector2 = New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim mySector3 = New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim mySectors = New List(Of SectorInfo)
        mySectors.Add(mySector1)
        mySectors.Add(mySector2)
        mySectors.Add(mySector3)

        Dim myPitSectors = New List(Of SectorInfo)
        Dim myNonTimedSectors = New List(Of SectorInfo)
        Dim mySpeedTrap1 = New SpeedTrapInfo("Intermediate1Speed", 0)
        Dim mySpeedTrap2 = New SpeedTrapInfo("Intermediate2Speed", 1)
        Dim mySpeedTrap3 = New SpeedTrapInfo("FinishLineSpeed", 2)

        Dim mySpeedTraps = New List(Of SpeedTrapInfo)
        mySpeedTraps.Add(mySpeedTrap1)
        mySpeedTraps.Add(mySpeedTrap2)
        mySpeedTraps.Add(mySpeedTrap3)

        Dim myNonTimedSectorsSectorInfo As New List(Of SectorInfo)
        ' Each non-track sector uses its name for all three name arguments.
        For Each myNonTrackSector In myListOfNonTrackSectors
            myNonTimedSectorsSectorInfo.Add(New SectorInfo(myNonTrackSector.SectorName, myNonTrackSector.SectorName, myNonTrackSector.SectorName, 1.0, False, False))
        Next

        Return New AdvTrackInformationMessage(mySectors, myPitSectors, myNonTimedSectors, mySpeedTraps, myNonTimedSectorsSectorInfo, Guid.NewGuid.ToString(), 3000.0, 3, "3", False)
    End Function

End Class
