' Turns timing XML into BaseTimingMessage objects for the rest of the system. The XML comes from
' zipped files on an FTP, SFTP or WebDAV server, from replayed database strings or from text
' files. On each poll ProcessStream resolves the working directory and reads the newest entry
' list. It then loads the newest FullVersion file for a new directory, or otherwise the numbered
' Changes files after the last one read. Each file is downloaded, unzipped and loaded, its
' elements become XML records deduplicated by ID, and the Handle methods map those records to
' messages. Session state is shared by every entry point and reset by HandleSESSElement when the
' session name changes.
Imports System.Globalization
Imports System.IO
Imports System.Net.FtpClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETFramework.Helpers.WindowsFileHelpers
Imports NLog

''' <summary>
''' Attribute carrying an identifier, a display name and a version string for this parser.
''' </summary>
<TSMessageParserAttribute("{AEFE3427-02CB-4818-AA14-F8C801193CA9}", "Swiss Timing FTP", "1.0.0")>
Public Class SwissTimingMessageParser
    Implements IFtpWebDAVTSMessageParser
    Implements IDatabaseReplayTSMessageParser
    Implements ITextReplayTSMessageParser
    Implements ISetSessionStartTimeMessageParser


    ''' <summary>
    ''' Compared against one fixed ID to decide how the FTP directory option is encoded. Its string
    ''' form is also passed as the socket id in every error event this class raises.
    ''' </summary>
    Protected myInterfaceID As Guid

    ''' <summary>
    ''' Raised when a directory listing fails, when a Changes file cannot be parsed, or when the
    ''' working directory cannot be resolved or does not exist. Outside code can also raise it
    ''' through RaiseErrorReceivedFromTSServer.
    ''' </summary>
    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements IFtpWebDAVTSMessageParser.ErrorReceivedFromTSServer

    ''' <summary>
    ''' Root folder on the local disk into which archives are downloaded and next to or under which
    ''' they are extracted.
    ''' </summary>
    Private myTempDirectory As String
    Private myConnectionOptions As CommunicationInterfaceOptions
    ''' <summary>
    ''' Maps a class code from the entry list to a description; ProcessEntryXMLTag passes the raw
    ''' code as the fallback value.
    ''' </summary>
    Private myCategoryAlias As New CategoryAlias
    ''' <summary>
    ''' Configured "ftp directory" option. It may be the literal "AUTO" or end in "&lt;NEWEST&gt;",
    ''' in which case GetWorkingDirectory resolves a real folder from it on every poll.
    ''' </summary>
    Private myWorkingDirectory As String = ""

    'processing variables
    Private myCars As Dictionary(Of Integer, XMLCar)
    ''' <summary>
    ''' Keys are elapsed-session thresholds in seconds, built from the "reset tlw after" option
    ''' given in hours. Values record whether that threshold has already fired. For example, "1/2.5"
    ''' gives the keys 3600 and 9000, both starting False.
    ''' </summary>
    Private myResetTLWElapsedTimes As Dictionary(Of Double, Boolean)
    ''' <summary>
    ''' Class names already announced with a ClassInformationMessage, so each class is announced
    ''' once per session; cleared when the session changes.
    ''' </summary>
    Private myClasses As HashSet(Of String)
    ''' <summary>
    ''' Deduplication set for parsed XML records. BaseXMLMessage hashes and compares by its ID, so
    ''' an element whose ID was already seen is dropped. This happens, for example, when the same
    ''' passing appears in a Changes file and later in a FullVersion file. Cleared on a session
    ''' change.
    ''' </summary>
    Private myXMLMessages As HashSet(Of BaseXMLMessage)
    ''' <summary>
    ''' Date.MinValue means no start time is known yet. In that state the track status handler emits
    ''' only raw text, and the race control and track limits handlers report an elapsed time of
    ''' zero.
    ''' </summary>
    Private mySessionStartTime As DateTime = Date.MinValue
    ''' <summary>
    ''' Start time from the "session start time" option. It is used when a SESS element has no
    ''' StartTime child or an empty one.
    ''' </summary>
    Private myDefaultSessionStartTime As DateTime = Date.MinValue
    Private myMaxSessionTime As Double = 0.0
    ''' <summary>
    ''' Key of the current session, formed from the composite session name followed by the session
    ''' part; any change to it triggers the full state reset in HandleSESSElement. HandleXMLPassing
    ''' also checks it for "dtm" to choose its driver fallback.
    ''' </summary>
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Lower-case speed trap names. They are listed in the track message built by
    ''' CreateDefault3SectorTrack, and HandleXMLPassing leaves passings at these locations to the
    ''' speed trap handler instead of reporting a loop crossing.
    ''' </summary>
    Private mySpeedTraps As List(Of String)
    ''' <summary>
    ''' Speed traps from the connection options, kept apart so that each new session starts again
    ''' from exactly this list.
    ''' </summary>
    Private myInitialSpeedTraps As List(Of String)
    ''' <summary>
    ''' Crossing locations other than i1, i2 and f seen in passings, including the pit locations pi
    ''' and po. Each newly seen location causes a rebuilt track message, so the loop exists before
    ''' its first crossing is reported.
    ''' </summary>
    Private myOnTrackLoops As List(Of String)

    'Additional connection options
    Private myBlockedStrings() As String = {}

    'Stores the state of the race
    Private myIsRaceFinished As Boolean

    ''' <summary>
    ''' Shared logger; every call passes a GUID string as its first message argument.
    ''' </summary>
    Private Shared logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Constructor that reads no connection options: the working directory, blocked strings, speed
    ''' trap options and invalid-lap period keep their field defaults.
    ''' </summary>
    Public Sub New()
        myCars = New Dictionary(Of Integer, XMLCar)
        myClasses = New HashSet(Of String)
        myXMLMessages = New HashSet(Of BaseXMLMessage)
        ' Helper-provided temporary folder that every download and extraction of this instance
        ' uses.
        myTempDirectory = GetTemporaryDirectory("BrivoVik")
        mySpeedTraps = New List(Of String)
        myOnTrackLoops = New List(Of String)
    End Sub

    'track the most recent files or none and the most recent entry listing
    Private myMostRecentWorkingDirectory As String = ""
    ''' <summary>
    ''' Highest ENTRY_LIST_V_ number already parsed. -1 forces the next entry list to be read, and
    ''' ProcessStream sets it back to -1 whenever the working directory changes.
    ''' </summary>
    Private myMostRecentEntryList As Integer = -1
    ''' <summary>
    ''' Highest timing file number already consumed from FullVersion or Changes. Changes files with
    ''' a number at or below it are skipped. ReadFullTimingData overwrites it with the number of the
    ''' full file it picks.
    ''' </summary>
    Private myMostRecentTimingData As Integer = -1
    ''' <summary>
    ''' Number of polls between full re-reads that only look for invalidated laps. The option clamps
    ''' 0 to 19 up to 20: "5" becomes 20, and an unparsable value becomes 0 and then 20. Only a
    ''' negative value, which race sessions also set, turns the re-read off.
    ''' </summary>
    Private myInvalidedLapsPeriod As Integer = 20
    ''' <summary>
    ''' Polls completed on the current directory. ProcessStream compares it with
    ''' myInvalidedLapsPeriod, and a session change resets it to 0.
    ''' </summary>
    Private myCounter As Integer
    ''' <summary>
    ''' Set by GetSessionElapsedTime when a reset threshold is passed. The next message processed in
    ''' ParseTimingDataFile, or the next ProcessDatabaseStream call, consumes it by emitting
    ''' TrackLimitsWarningMessage(True) first.
    ''' </summary>
    Private myResetTLW As Boolean
    ''' <summary>
    ''' When True, each finish-line crossing with a lap number also sends a
    ''' SessionResultsUpdateMessage carrying the lap count from the feed.
    ''' </summary>
    Private myUseSwissTimingLapNumber As Boolean = True
    ''' <summary>
    ''' Receives every loop crossing through ProcessExternalLoopCrossing and adds its returned
    ''' messages to the output. Its speed traps and sectors are merged into the track message, and
    ''' it is reset on every session change.
    ''' </summary>
    Protected myFeedManager As BaseDoubleFeedManager = New BaseDoubleFeedManager

    ''' <summary>
    ''' True between a red flag with the clock stopped and the next flag that does not stop the
    ''' clock.
    ''' </summary>
    Private myIsSessionTimeStopped As Boolean = False
    ''' <summary>
    ''' Time of day of the first clock-stopping flag in the current stop; later stop flags do not
    ''' move it.
    ''' </summary>
    Private mySessionTimeStopped As DateTime = Date.MinValue
    ''' <summary>
    ''' Length in seconds of each completed clock stop. GetSessionElapsedTime subtracts their sum
    ''' from the elapsed time.
    ''' </summary>
    Private mySessionStoppedPeriods As List(Of Double) = New List(Of Double)
    ''' <summary>
    ''' Cars that crossed the finish line while myIsRaceFinished was set. All their later passings
    ''' produce only the raw XML text.
    ''' </summary>
    Private myListOfCarsThatCrossedTheChequeredFlag As New List(Of String)

    ''' <summary>
    ''' Reads every additional connection option, matching keys without regard to case, then creates
    ''' fresh collections and initialises the feed manager. Unknown keys are ignored.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions, InterfaceID As Guid)
        myInterfaceID = InterfaceID
        myConnectionOptions = aConnectionOptions

        myTempDirectory = GetTemporaryDirectory("BrivoVik")
        mySpeedTraps = New List(Of String)
        myOnTrackLoops = New List(Of String)

        'read various additional connection options
        For Each curOption As KeyValuePair(Of String, String) In myConnectionOptions.AdditionalConnectionInformation

            Select Case curOption.Key.ToLower

                Case "ftp directory"
                    ' For this one interface ID, spaces in the directory are sent as %20; every
                    ' other interface uses the value as typed.
                    If myInterfaceID = Guid.Parse("C3B32D0C-3B60-484E-A4DE-A9BA5D7F4528") Then 'simracingsystem
                        myWorkingDirectory = curOption.Value.Replace(" ", "%20")
                    Else
                        myWorkingDirectory = curOption.Value
                    End If

                Case "ftp block strings"
                    If curOption.Value Is Nothing OrElse String.IsNullOrEmpty(curOption.Value) Then Continue For
                    ' Entries are trimmed and lower-cased below, and callers pass lower-cased
                    ' folder names to ContainsBlockedString, so blocking is case-insensitive.
                    myBlockedStrings = curOption.Value.Split(",")
                    'convert all the individual blocked strings to lower and trim blanks
                    For i = 0 To myBlockedStrings.Length - 1
                        If Not myBlockedStrings(i) Is Nothing Then
                            myBlockedStrings(i) = myBlockedStrings(i).Trim().ToLower
                        End If
                    Next

                Case "speed trap lines"
                    If curOption.Value Is Nothing OrElse String.IsNullOrEmpty(curOption.Value) Then Continue For
                    ' Splits on commas, trims, drops blanks, removes duplicates ignoring case and
                    ' lower-cases the result: " T1, t1 ,,V2" becomes ["t1", "v2"]. Lower case
                    ' matches the crossing names that ProcessPASSXMLTag produces.
                    myInitialSpeedTraps = curOption.Value.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Distinct(StringComparer.OrdinalIgnoreCase).Select(Function(s) s.ToLowerInvariant()).ToList()
                    ' Copied so that traps discovered at run time are added to the working list
                    ' without changing the configured one.
                    mySpeedTraps = New List(Of String)(myInitialSpeedTraps)

                Case "use swiss timing lap number"
                    If (curOption.Value Is Nothing) Then Continue For
                    ' Only "true", in any letter case, turns the option on; any other text turns
                    ' it off.
                    myUseSwissTimingLapNumber = (curOption.Value.ToLower = "true")

                Case "session start time"
                    ' Needs exactly year-month-day with a 24-hour time. When parsing fails,
                    ' TryParseExact writes Date.MinValue, so the default stays "unknown".
                    DateTime.TryParseExact(curOption.Value, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, myDefaultSessionStartTime)

                Case "invalidated laps check period"
                    ' A failed parse leaves 0 here, which the next line raises to 20.
                    Int32.TryParse(curOption.Value, myInvalidedLapsPeriod)
                    If myInvalidedLapsPeriod > -1 AndAlso myInvalidedLapsPeriod < 20 Then myInvalidedLapsPeriod = 20

                Case "time zone delta"
                    Dim deltaHours As Integer = 0
                    If Integer.TryParse(curOption.Value, deltaHours) Then
                        ' Whole hours only; the value is attached as UTCOffset to the
                        ' SessionInfoMessage sent on each new session, and non-integer text leaves
                        ' the previous offset.
                        myTimezoneOffset = deltaHours
                    End If

                Case "reset tlw after"
                    myResetTLWElapsedTimes = New Dictionary(Of Double, Boolean)

                    ' Values are hours separated by "/"; each is stored in seconds, for example
                    ' "0.5/1" gives 1800 and 3600. Text that does not parse as a number is
                    ' skipped. A value given twice makes Dictionary.Add throw out of the
                    ' constructor.
                    Dim resetTimes = curOption.Value.Split("/")
                    Dim resetTime As Double = 0.0
                    For Each item In resetTimes
                        If Double.TryParse(item, resetTime) Then
                            myResetTLWElapsedTimes.Add(resetTime * 3600.0, False)
                        End If
                    Next

            End Select
        Next

        ' Hands the same connection options to the feed manager before any crossing is processed.
        Me.myFeedManager.Initialize(aConnectionOptions, 1)

        myCars = New Dictionary(Of Integer, XMLCar)
        myClasses = New HashSet(Of String)
        myXMLMessages = New HashSet(Of BaseXMLMessage)
    End Sub

    ''' <summary>
    ''' Finds the highest-numbered EVENT_LIST_TOTAL_V_ archive in &lt;directory&gt;/FullVersion,
    ''' records that number as the last timing file read, and parses it in full. The
    ''' aSearchForInvalidLapsOnly flag is passed through, so periodic scans only pick up INV
    ''' passings. Returns Nothing when the folder is missing or holds no numbered file.
    ''' </summary>
    Private Function ReadFullTimingData(aWorkingDirectory As String, aFTPClient As IHHFtpWebDAVClient, aSearchForInvalidLapsOnly As Boolean) As BaseTimingMessage()

        'Read the most recent "full version"
        Dim myFullResultsFiles As String = aWorkingDirectory.Trim().Trim("/"c) + "/FullVersion"
        Dim myMostRecentTimingFileNumber As Integer = -1
        Dim myMostRecentTimingFile As String = ""

        ' Special handling for WinSCP client
        If TypeOf aFTPClient Is HHWinSCPFtpClient Then
            ' For WinSCP, prefix path with "/" for root access if SFTP
            If aFTPClient.SessionOptions.PortNumber = 22 Then
                ' SFTP on port 22 needs an absolute path. For example, " /evt/ " has become
                ' "evt/FullVersion" above and becomes "/evt/FullVersion" here.
                myFullResultsFiles = "/" + myFullResultsFiles
            End If

            ' Check if directory exists
            If Not aFTPClient.Session.FileExists(myFullResultsFiles) Then
                Return Nothing
            End If

            ' Get directory listing using native WinSCP method
            Dim myDirectoryListing As List(Of String) = (From fileInfo In aFTPClient.Session.EnumerateRemoteFiles(myFullResultsFiles, "*EVENT_LIST_TOTAL_V_*", WinSCP.EnumerationOptions.None)
                                                       Select fileInfo.FullName).ToList()
            For Each curLine As String In myDirectoryListing
                Dim myRecordNumber As String = ""
                Dim myNumber As Integer
                Try
                    ' "EVENT_LIST_TOTAL_V_00042.zip" loses its extension and prefix, leaving
                    ' "00042", which parses as 42.
                    myRecordNumber = Path.GetFileNameWithoutExtension(curLine).Replace("EVENT_LIST_TOTAL_V_", "").Replace(".zip", "")
                Catch ex As Exception
                    ' Any failure while reading a listed name reports the error and reopens the
                    ' WinSCP session. The loop then continues with the next name.
                    logger.Debug(ex, "{526BFF64-84D2-4C1E-AE36-41A9D6E663FE}", "Could not retrieve directory listing")

                    'Notify the user that the directory listing failed
                    RaiseEvent ErrorReceivedFromTSServer(Me, New ErrorReceivedFromTSServerEventArgs("Could not retrieve directory listing: " & ex.Message, myInterfaceID.ToString))

                    'Restart the ftp client if possible
                    Try
                        If aFTPClient.Session.Opened Then
                            aFTPClient.Session.Close()
                        End If
                        aFTPClient.Session.Open(aFTPClient.SessionOptions)
                    Catch ex2 As Exception
                        logger.Debug(ex2, "{7876A7C0-29D5-4AAB-99CA-A2C75AE6C27C}", "Error restarting FTP client")
                    End Try
                End Try
                ' Names whose remainder is not an integer are ignored. With equal numbers, the
                ' first name listed is kept.
                If Integer.TryParse(myRecordNumber, myNumber) AndAlso myNumber > myMostRecentTimingFileNumber Then
                    myMostRecentTimingFileNumber = myNumber
                    myMostRecentTimingFile = curLine
                End If
            Next
        Else
            ' Non-WinSCP handling
            For Each curLine As String In aFTPClient.GetNameListing(myFullResultsFiles)
                ' A plain name listing is not filtered on the server, so names are filtered by
                ' substring here.
                If curLine.Contains("EVENT_LIST_TOTAL_V_") Then
                    Dim myRecordNumber As String = Path.GetFileNameWithoutExtension(curLine).Replace("EVENT_LIST_TOTAL_V_", "").Replace(".zip", "")
                    Dim myNumber As Integer
                    If Int32.TryParse(myRecordNumber, myNumber) AndAlso myNumber > myMostRecentTimingFileNumber Then
                        myMostRecentTimingFileNumber = myNumber
                        myMostRecentTimingFile = curLine
                    End If
                End If
            Next
        End If

        If myMostRecentTimingFileNumber = -1 Then Return Nothing

        ' The number is recorded before parsing, so an exception thrown by ParseTimingDataFile
        ' still leaves it advanced, and the Changes files up to it are skipped later.
        myMostRecentTimingData = myMostRecentTimingFileNumber

        logger.DebugExt("{CED901B2-A513-441F-91F5-43F0B0E22D11}", "Reading full timing file: " & myMostRecentTimingFile)
        ' useRaceFinish is False here, so a chequered flag inside a full file sets
        ' myIsRaceFinished to False. It also means that, outside invalid-lap scans, the result is
        ' wrapped in bulk-processing start and new-session markers.
        Return ParseTimingDataFile(myMostRecentTimingFile, aFTPClient, False, aSearchForInvalidLapsOnly)

    End Function

    ''' <summary>
    ''' Lists the EVENT_LIST_UPDATE_V_ archives in &lt;directory&gt;/Changes and parses, in
    ''' ascending number order, each one newer than myMostRecentTimingData. The marker advances
    ''' after each successful file. On the first failure it reports the error and returns what was
    ''' gathered so far, so the failed file is tried again on the next poll.
    ''' </summary>
    Private Function ReadMostRecentChangesFiles(aWorkingDirectory As String, aFTPClient As IHHFtpWebDAVClient) As BaseTimingMessage()

        Dim myStartTime As DateTime = Date.Now
        Dim myChangesDirectory As String = aWorkingDirectory.Trim().Trim("/"c) + "/Changes"

        Dim myChangesFilesList As New List(Of Tuple(Of Integer, String))()
        ' Special handling for WinSCP client

        If TypeOf aFTPClient Is HHWinSCPFtpClient Then
            ' For WinSCP, prefix path with "/" for root access if SFTP
            If aFTPClient.SessionOptions.PortNumber = 22 Then
                myChangesDirectory = "/" + myChangesDirectory
            End If

            ' Check if directory exists
            If Not aFTPClient.Session.FileExists(myChangesDirectory) Then
                Return Nothing
            End If

            ' Get directory listing using native WinSCP method
            Dim myDirectoryListing As List(Of String) = (From fileInfo In aFTPClient.Session.EnumerateRemoteFiles(myChangesDirectory, "*EVENT_LIST_UPDATE_V_*", WinSCP.EnumerationOptions.None)
                                                       Select fileInfo.FullName).ToList()
            For Each curline In myDirectoryListing
                Dim myNumber As Integer
                ' The extension is already removed, so only the prefix needs stripping. Files at
                ' or below the last number read are filtered out during listing in this branch and
                ' later in the loop for the other branch.
                If Int32.TryParse(Path.GetFileNameWithoutExtension(curline).Replace("EVENT_LIST_UPDATE_V_", ""), myNumber) Then
                    If myNumber > myMostRecentTimingData Then myChangesFilesList.Add(New Tuple(Of Integer, String)(myNumber, curline))
                End If
            Next
        Else
            ' Non-WinSCP directory listing
            For Each curline As String In aFTPClient.GetNameListing(myChangesDirectory)
                If curline.Contains("EVENT_LIST_UPDATE_V_") Then
                    Dim myNumber As Integer
                    If Int32.TryParse(Path.GetFileNameWithoutExtension(curline).Replace("EVENT_LIST_UPDATE_V_", ""), myNumber) Then
                        myChangesFilesList.Add(New Tuple(Of Integer, String)(myNumber, curline))
                    End If
                End If
            Next
        End If

        ' Ascending order applies updates in the order they were written and keeps
        ' myMostRecentTimingData rising. For example, with the last number read at 6 and files 7,
        ' 5 and 9, files 7 and 9 are read and the marker ends at 9.
        myChangesFilesList.Sort(Function(x1, x2) x1.Item1.CompareTo(x2.Item1))

        Dim myMidTime As DateTime = Date.Now

        logger.DebugExt("{1EFF9A7E-3EB3-4D17-963D-92943CC462DD}", "Files on FTP server: " & StringFunctions.ConvertListToCSVString(myChangesFilesList.Select(Function(x) x.Item1.ToString).ToList))

        'Now access each file in turn
        Dim myUpdatesSincePreviously As New List(Of BaseTimingMessage)
        For Each curFile In myChangesFilesList
            If curFile.Item1 > myMostRecentTimingData Then
                logger.DebugExt("{F00F24AD-0EA5-41AD-92A0-7DCC7A0D852F}", "Reading timing file: " & curFile.Item2)
                Try
                    ' useRaceFinish True lets a chequered flag in an update mark the race
                    ' finished, and it also keeps the bulk-processing markers out of incremental
                    ' updates.
                    Dim myNewMessagesFromChangeFile() As BaseTimingMessage = ParseTimingDataFile(curFile.Item2, aFTPClient, True, False)
                    If Not myNewMessagesFromChangeFile Is Nothing Then myUpdatesSincePreviously.AddRange(myNewMessagesFromChangeFile)
                    logger.DebugExt("{877DB2EC-BAB2-471E-BCC2-223965AC3211}", "Timing file: " & curFile.Item2 & " read & analyse")
                    myMostRecentTimingData = curFile.Item1
                Catch ex As Exception
                    logger.Debug(ex, "{D60C8CCB-FA2E-486F-96FC-F7450926BC4A}", "Error parsing changes file: " & curFile.Item2)
                    RaiseEvent ErrorReceivedFromTSServer(Me, New ErrorReceivedFromTSServerEventArgs("Error parsing changes file: " & curFile.Item2 & " - " & ex.Message, myInterfaceID.ToString))
                    Return myUpdatesSincePreviously.ToArray
                End Try
            End If
        Next

        Return myUpdatesSincePreviously.ToArray
    End Function


    ''' <summary>
    ''' Gets the XML for one archive, turns every child of the root into deduplicated XML records,
    ''' then maps each record to timing messages in document order. All elements are parsed before
    ''' any is handled. A chequered flag anywhere in the file therefore sets myIsRaceFinished before
    ''' the file's first passing is handled. Per-element failures are logged and skipped.
    ''' </summary>
    Public Function ParseTimingDataFile(anFtpPath As String, aFTPClient As IHHFtpWebDAVClient, useRaceFinish As Boolean, aSearchForInvalidLapsOnly As Boolean) As BaseTimingMessage()
        'Setup a list to hold all messages received from the event file
        Dim myCompleteMessageList As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)

        ' Download & unzip from FTP
        Dim myXMLFile As String
        ' With no client the path is treated as a local zip. A client without a WinSCP session
        ' downloads through its own method, and a client with a session uses WinSCP directly.
        If aFTPClient Is Nothing Then
            myXMLFile = UnzipDirectory(anFtpPath)
        ElseIf aFTPClient.Session Is Nothing Then
            myXMLFile = DownloadAndUnzipDirectory(anFtpPath, aFTPClient)
        Else
            myXMLFile = DownloadAndUnzipDirectory(anFtpPath, aFTPClient.Session, aFTPClient.SessionOptions)
        End If

        logger.TraceExt("{E479F60F-4C76-4B26-AAFE-E65BE808ADC2}", "Start to parse XML file")
        Dim myStartTime As DateTime = DateTime.Now
        Dim doc As XDocument = XDocument.Load(myXMLFile)

        logger.TraceExt("{1028077A-EFA4-4C44-BBE2-4DDFD721433D}", "Processing XML document")
        Dim allMessages As New List(Of BaseXMLMessage)
        For Each elem As XElement In doc.Root.Elements
            Dim myTagName As String = elem.Name.LocalName.ToLower()
            'when only searching for invalid laps, only the passings are of interest
            If aSearchForInvalidLapsOnly And myTagName <> "pass" Then Continue For

            Select Case myTagName
                Case "pass"
                    Try
                        Dim xmlPassMessage = ProcessPASSXMLTag(elem, aSearchForInvalidLapsOnly)
                        ' Every record built from one PASS tag shares that tag's ID, so testing
                        ' and storing the first record alone dedups the whole tag. The first one
                        ' is the speed trap record when the tag carries a speed.
                        If xmlPassMessage IsNot Nothing AndAlso xmlPassMessage.Count > 0 AndAlso Not myXMLMessages.Contains(xmlPassMessage.First()) Then
                            myXMLMessages.Add(xmlPassMessage.First())
                            allMessages.AddRange(xmlPassMessage)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{6496DA2C-666F-4798-A2D8-01DF62671C29}", "Error processing <PASS> tag")
                    End Try

                ' A tag missing a required child yields Nothing. Nothing is stored once in the set
                ' and is skipped by the null check in the handling loop.
                Case "msge"
                    Try
                        Dim xmlMessage = ProcessMSGEXMLTag(elem)
                        If Not myXMLMessages.Contains(xmlMessage) Then
                            myXMLMessages.Add(xmlMessage)
                            allMessages.Add(xmlMessage)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{89A310EF-B82F-44E3-90BE-A83C13A55705}", "Error processing <MSGE> tag")
                    End Try

                Case "flag"
                    Try
                        Dim xmlMessage = ProcessFLAGXMLTag(elem, useRaceFinish)
                        If Not myXMLMessages.Contains(xmlMessage) Then
                            myXMLMessages.Add(xmlMessage)
                            allMessages.Add(xmlMessage)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{D96F9D81-F91A-4B79-9944-956830EF226F}", "Error processing <FLAG> tag")
                    End Try

                Case "tlw"
                    Try
                        Dim xmlMessage = ProcessTLWXMLTag(elem)
                        If Not myXMLMessages.Contains(xmlMessage) Then
                            myXMLMessages.Add(xmlMessage)
                            allMessages.Add(xmlMessage)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{243CFA14-7081-4A09-A39B-FD5BB6C15B10}", "Error processing <TLW> tag")
                    End Try

            End Select
        Next

        logger.TraceExt("{A27F1F5F-1F85-4B72-BAC0-53DEB8ED3D4C}", "Finished processing XML document")
        ' Records are dispatched by runtime type, and each branch ends the iteration so a record
        ' is handled once.
        For Each curMessage In allMessages
            If curMessage IsNot Nothing Then
                ' The reset flag is checked before each record. A flag raised by an elapsed-time
                ' call while handling one record therefore emits its marker in front of the next
                ' record's messages.
                If myResetTLW Then
                    myResetTLW = False
                    myCompleteMessageList.Add(New TrackLimitsWarningMessage(True))
                End If
                If GetType(XMLPassings).IsAssignableFrom(curMessage.GetType) Then
                    Try
                        Dim xmlPassingMessage As XMLPassings = curMessage
                        ' Crossing locations are already lower case. A location seen for the first
                        ' time is registered and a rebuilt track message goes out before the
                        ' crossing itself, so the receiver knows the loop.
                        If Not myOnTrackLoops.Contains(xmlPassingMessage.CrossingLocation) AndAlso xmlPassingMessage.CrossingLocation.ToLower <> "i1" AndAlso xmlPassingMessage.CrossingLocation.ToLower <> "i2" AndAlso xmlPassingMessage.CrossingLocation.ToLower <> "f" Then
                            myOnTrackLoops.Add(xmlPassingMessage.CrossingLocation)
                            myCompleteMessageList.Add(CreateDefault3SectorTrack)
                        End If

                        Dim myMessagesFromHandleXMLPass As BaseTimingMessage() = HandleXMLPassing(xmlPassingMessage)
                        If Not myMessagesFromHandleXMLPass Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromHandleXMLPass.ToList)
                        Continue For
                    Catch ex As Exception
                        logger.Debug(ex, "{60410390-3D73-402E-A7D2-0B153A171F11}", "Error processing XMLPassing object")
                        Continue For
                    End Try
                End If

                If GetType(XMLInvalid).IsAssignableFrom(curMessage.GetType) Then
                    Try
                        Dim myMessagesFromHandleXMLInvalid() As BaseTimingMessage = HandleXMLInvalid(curMessage)
                        If Not myMessagesFromHandleXMLInvalid Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromHandleXMLInvalid.ToList)
                        Continue For
                    Catch ex As Exception
                        logger.Debug(ex, "{7117ED40-C6E6-4DEA-B9D3-097FB6E96B89}", "Error processing XMLInvalid object")
                        Continue For
                    End Try
                End If

                If GetType(XMLTrackStatus).IsAssignableFrom(curMessage.GetType) Then
                    Try
                        Dim myMessagesFromHandleXMLTrackStatus() As BaseTimingMessage = HandleXMLTrackStatus(curMessage)
                        If Not myMessagesFromHandleXMLTrackStatus Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromHandleXMLTrackStatus.ToList)
                        Continue For
                    Catch ex As Exception
                        logger.Debug(ex, "{CF131284-B8FB-482A-976C-3FFA95E042B4}", "Error processing XMLTrackStatus object")
                        Continue For
                    End Try
                End If

                If GetType(XMLSpeedTrap).IsAssignableFrom(curMessage.GetType) Then
                    Try
                        Dim xmlSpeedTrapMessage As XMLSpeedTrap = curMessage
                        ' Only traps reported with a lap number other than 0 are registered; traps
                        ' on lap 0 are still handled but add no track entry.
                        If Not mySpeedTraps.Contains(xmlSpeedTrapMessage.TrapName) AndAlso xmlSpeedTrapMessage.LapNumber <> 0 Then
                            mySpeedTraps.Add(xmlSpeedTrapMessage.TrapName)
                            'this is a fix for new speed traps appearing without addressing them in the track info message
                            myCompleteMessageList.Add(CreateDefault3SectorTrack)
                        End If

                        Dim myMessagesFromHandleXMLSpeedTrap() As BaseTimingMessage = HandleXMLSpeedTrap(curMessage)
                        If Not myMessagesFromHandleXMLSpeedTrap Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromHandleXMLSpeedTrap.ToList)
                        Continue For
                    Catch ex As Exception
                        logger.Debug(ex, "{F13D1929-076E-4256-B31B-0E0DFE55A80E}", "Error processing XMLSpeedTrap object")
                        Continue For
                    End Try
                End If

                If GetType(XMLRaceControlMessage).IsAssignableFrom(curMessage.GetType) Then
                    Try
                        Dim myMessagesFromXMLRaceControlMessage() As BaseTimingMessage = HandleXMLRaceControlMessage(curMessage)
                        If Not myMessagesFromXMLRaceControlMessage Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromXMLRaceControlMessage.ToList)
                        Continue For
                    Catch ex As Exception
                        logger.Debug(ex, "{0B92991C-9903-4A5B-966F-350E24EB55F8}", "Error processing XMLRaceControlMessage object")
                        Continue For
                    End Try
                End If

                If GetType(XMLTrackLimitWarnings).IsAssignableFrom(curMessage.GetType) Then
                    Try
                        Dim myMessagesFromXMLTLW() As BaseTimingMessage = HandleTrackLimitWarningsMessage(curMessage)
                        If Not myMessagesFromXMLTLW Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromXMLTLW.ToList)
                    Catch ex As Exception
                        logger.Debug(ex, "{0B92991C-9903-4A5B-966F-350E24EB55F8}", "Error processing XMLRaceControlMessage object")
                    End Try
                End If
            End If
        Next

        Dim myDateTime As DateTime = Date.Now

        ' Only a full read uses these markers, because it is the one case where both flags are
        ' False. Starting goes in front and NewSessionFound at the end of the batch.
        If (Not aSearchForInvalidLapsOnly AndAlso Not useRaceFinish) Then
            myCompleteMessageList.Insert(0, New BulkProcessingNotificationMessage(eBulkProcessingType.Starting))
            myCompleteMessageList.Add(New BulkProcessingNotificationMessage(eBulkProcessingType.NewSessionFound))
        End If

        Return myCompleteMessageList.ToArray

    End Function

    ''' <summary>
    ''' Returns Date.MinValue while no start time is known.
    ''' </summary>
    Public Function GetSessionStartTime() As DateTime Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    ''' <summary>
    ''' Overwrites the start time used for all later elapsed-time calculations. The next SESS
    ''' element that has meeting and session children replaces it again.
    ''' </summary>
    Public Sub UpdateSessionStartTime(aNewTime As DateTime) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        'update the value
        mySessionStartTime = aNewTime
    End Sub

    ''' <summary>
    ''' Function that will retrieve the date-time format as the user sees it
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        ' Pattern the user is shown for editing the start time; the parsers in this class read
        ' times with other patterns.
        Return "dd/MM/yyyy HH:mm:ss.fff"
    End Function

    ''' <summary>
    ''' Overload for the WinSCP path, whose listing was already filtered with the ENTRY_LIST_V_
    ''' mask, so no substring filter is applied. It picks the highest number and parses that file
    ''' only if the number is above myMostRecentEntryList. For example, with names ending _V_3 and
    ''' _V_12 and a marker at 3, file 12 is read and 12 is recorded.
    ''' </summary>
    Public Function ReadEntryList(aListOfFileNames As List(Of String), aFtpClient As IHHFtpWebDAVClient) As BaseTimingMessage()


        'Now retrieve the most recent file - this is done by sorting by the numbers in the file names
        Dim myMostRecentFileNumber As Integer = -1
        Dim myMostRecentFileName As String = ""
        For Each curString In aListOfFileNames
            Dim myNumber As Integer
            If Int32.TryParse(Path.GetFileNameWithoutExtension(curString).Replace("ENTRY_LIST_V_", ""), myNumber) Then
                If myNumber > myMostRecentFileNumber Then
                    myMostRecentFileNumber = myNumber
                    myMostRecentFileName = curString
                End If
            End If
        Next

        'if the file has already been read, do nothing
        If myMostRecentFileNumber > myMostRecentEntryList Then
            logger.DebugExt("{191C7EEB-4E1A-43FC-B7E8-E8EC51D97A4A}", "Reading new entry list: " & myMostRecentFileName)
            Try
                Dim myResult() As BaseTimingMessage = ParseEntryListFile(myMostRecentFileName, aFtpClient)
                myMostRecentEntryList = myMostRecentFileNumber
                Return myResult
            Catch ex As Exception
                logger.Debug(ex, "{902EEACD-3885-4A9E-948A-343914A77F4E}", "Error reading new entry list: " & myMostRecentFileName)
            End Try
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Interface overload for plain name listings. It first keeps only names containing
    ''' ENTRY_LIST_V_, then applies the same newest-file selection and marker check as the list
    ''' overload.
    ''' </summary>
    Public Function ReadEntryList(aListOfFileNames() As String, anFtpClient As IHHFtpWebDAVClient) As BaseTimingMessage() Implements IFtpWebDAVTSMessageParser.ReadEntryList
        'create as subset list of those entry list files
        Dim myCleanedupList() As String = (From s In aListOfFileNames Where s.Contains("ENTRY_LIST_V_") Select s).ToArray


        'Now retrieve the most recent file - this is done by sorting by the numbers in the file names
        Dim myMostRecentFileNumber As Integer = -1
        Dim myMostRecentFileName As String = ""
        For Each curString In myCleanedupList
            Dim myNumber As Integer
            If Int32.TryParse(Path.GetFileNameWithoutExtension(curString).Replace("ENTRY_LIST_V_", ""), myNumber) Then
                If myNumber > myMostRecentFileNumber Then
                    myMostRecentFileNumber = myNumber
                    myMostRecentFileName = curString
                End If
            End If
        Next

        'if the file has already been read, do nothing
        If myMostRecentFileNumber > myMostRecentEntryList Then
            logger.DebugExt("{191C7EEB-4E1A-43FC-B7E8-E8EC51D97A4A}", "Reading new entry list: " & myMostRecentFileName)
            Try
                Dim myResult() As BaseTimingMessage = ParseEntryListFile(myMostRecentFileName, anFtpClient)
                myMostRecentEntryList = myMostRecentFileNumber
                Return myResult
            Catch ex As Exception
                logger.Debug(ex, "{902EEACD-3885-4A9E-948A-343914A77F4E}", "Error reading new entry list: " & myMostRecentFileName)
            End Try
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Gets and loads one entry-list archive. It handles the SESS element first and the ENTR
    ''' elements after it. That order matters: a session change clears myCars, so every car of the
    ''' new list is announced again in full.
    ''' </summary>
    Public Function ParseEntryListFile(anFtpPath As String, aFtpClient As IHHFtpWebDAVClient) As BaseTimingMessage()
        Dim myMessagesList As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)

        ' Download & unzip FTP file
        Dim myXMLFile As String
        If aFtpClient Is Nothing Then
            myXMLFile = UnzipDirectory(anFtpPath)
        ElseIf aFtpClient.Session Is Nothing Then
            myXMLFile = DownloadAndUnzipDirectory(anFtpPath, aFtpClient)
        Else
            myXMLFile = DownloadAndUnzipDirectory(anFtpPath, aFtpClient.Session, aFtpClient.SessionOptions)
        End If

        ' Parse the XML
        Dim doc = XDocument.Load(myXMLFile)

        Dim sessElem As XElement = doc.Root.Element("SESS")
        If sessElem IsNot Nothing Then
            Try
                Dim sessMessages = HandleSESSElement(sessElem)
                If sessMessages IsNot Nothing Then myMessagesList.AddRange(sessMessages.ToList)
            Catch ex As Exception
                logger.Debug(ex, "{B7A25B98-F4B5-419D-8869-AE3293C37784}", "Error processing SESS Elem")
            End Try
        End If

        'Extract all the cars along with the drivers from the document
        Dim allCars As List(Of XMLCar) = doc.Root.Elements("ENTR").Select(Function(x As XElement) As XMLCar
                                                                               Try
                                                                                   Return ProcessEntryXMLTag(x)
                                                                               Catch ex As Exception
                                                                                   logger.Debug(ex, "{294DAADE-1448-413A-933A-BF166232302C}", "Error processing <Result> tag")
                                                                                   Return Nothing
                                                                               End Try
                                                                           End Function).ToList()


        For Each elem In allCars
            If elem IsNot Nothing Then
                Try
                    Dim r = HandleXMLCars(elem)
                    If r IsNot Nothing Then myMessagesList.AddRange(r)
                Catch ex As Exception
                    logger.Debug(ex, "{1106BB89-2E09-4312-BCC3-D00E2EA63CF9}", "Error processing XMLCar object")
                End Try
            End If
        Next
        logger.TraceExt("{40F6CBB3-0D84-4830-8514-7CA5734F924A}", "Processing XML document")

        ' Clean up temp file
        Try
            ' Only the extracted XML file is removed; a failure to delete it is ignored.
            System.IO.File.Delete(myXMLFile)
        Catch ex As Exception
        End Try

        Return myMessagesList.ToArray

    End Function

    ''' <summary>
    ''' Extracts a local zip into a folder named after the zip file, including its extension, under
    ''' the temporary directory. It returns the path of the XML inside it, assumed to share the
    ''' zip's base name. For example, "C:\x\ENTRY_LIST_V_4.zip" gives
    ''' "&lt;temp&gt;\ENTRY_LIST_V_4.zip\ENTRY_LIST_V_4.xml".
    ''' </summary>
    Private Function UnzipDirectory(aZipFile As String) As String
        Dim myFinalDirectoryName As String = myTempDirectory.TrimEnd("\"c) + "\" + Path.GetFileName(aZipFile)

        logger.TraceExt("{F9DB3AE3-E545-4C8B-ADFD-D8658B9DBE74}", "Starting to unzip file")
        ' ExtractToDirectory does not overwrite existing files, so extracting the same zip twice
        ' into this folder throws.
        System.IO.Compression.ZipFile.ExtractToDirectory(aZipFile, myFinalDirectoryName)
        logger.TraceExt("{52F0AA0C-F280-42BA-BA0F-FB297CCBEB48}", "File unzip complete")

        Return myFinalDirectoryName.TrimEnd("\"c) + "\" + Path.GetFileNameWithoutExtension(aZipFile) + ".xml"
    End Function

    ''' <summary>
    ''' Downloads the file (specified by the full path name) and unzips it in the temporary directory, returning the name of the final 
    ''' directory that contains the files
    ''' </summary>
    Private Function DownloadAndUnzipDirectory(aFileToDownload As String, aSession As WinSCP.Session, aSessionOptions As WinSCP.SessionOptions) As String
        Dim myFinalDirectoryName As String
        Dim myFinalUnzipedDirectory As String

        myFinalDirectoryName = myTempDirectory.TrimEnd("\"c) + "\"
        Try
            If File.Exists(myFinalDirectoryName) Then File.Delete(myFinalDirectoryName)
        Catch ex As Exception
            logger.Debug(ex, "{DD782627-41E1-4395-89B1-D8920F18C092}", "File exists/can't be deleted")
        End Try
        Dim myStartTime As DateTime = DateTime.Now


        If Not Directory.Exists(myFinalDirectoryName) Then Directory.CreateDirectory(myFinalDirectoryName)
        ' The remote file keeps its own name inside the temporary directory; False leaves the
        ' remote copy in place.
        aSession.GetFileToDirectory(aFileToDownload, myFinalDirectoryName, False, Nothing)
        Dim myEndTime As DateTime = DateTime.Now

        ' Trimming both ends and adding "_UNZIP" gives a sibling of the temporary directory:
        ' "C:\T\" becomes "C:\T_UNZIP". Every download through this overload reuses that folder,
        ' which is why it is deleted first.
        myFinalUnzipedDirectory = myFinalDirectoryName.Trim("\"c) + "_UNZIP"
        Try
            If Directory.Exists(myFinalUnzipedDirectory) Then Directory.Delete(myFinalUnzipedDirectory, True)
        Catch ex As Exception
            logger.Debug(ex, "{F5599393-F964-43A6-AC76-D13EEF9DDFA8}", "Directory exists/can't be deleted")
        End Try

        Try
            ' On failure the session is reopened and the path is still returned. The caller's XML
            ' load then fails for this file, and that failure goes up to the caller.
            System.IO.Compression.ZipFile.ExtractToDirectory(myFinalDirectoryName & Path.GetFileName(aFileToDownload), myFinalUnzipedDirectory)
        Catch ex As Exception
            logger.Debug(ex, "{FFE46985-0C3E-4EEC-80B8-FCE25405444B}", "Error extracting zip file")

            'we assume the client has expired
            Try
                If aSession.Opened Then aSession.Close()
                aSession.Open(aSessionOptions)

            Catch ex2 As Exception
                logger.Debug(ex2, "{29481B5C-5C82-4928-87B7-9998525E238D}", "Error restarting FTP client")
            End Try
        End Try

        Return myFinalUnzipedDirectory.TrimEnd("\"c) + "\" + Path.GetFileNameWithoutExtension(aFileToDownload) + ".xml"

    End Function

    ''' <summary>
    ''' Downloads through the client's own method to "&lt;temp&gt;\&lt;name&gt;.zip" and extracts it
    ''' to "&lt;temp&gt;\&lt;name&gt;.zip_UNZIP". The old file and folder are deleted first so the
    ''' same name can be fetched again. For example, "/evt/Changes/EVENT_LIST_UPDATE_V_7.zip"
    ''' returns "&lt;temp&gt;\EVENT_LIST_UPDATE_V_7.zip_UNZIP\EVENT_LIST_UPDATE_V_7.xml".
    ''' </summary>
    Private Function DownloadAndUnzipDirectory(aFileToDownload As String, anFtpClient As IHHFtpWebDAVClient) As String
        Dim myFinalDirectoryName As String
        Dim myFinalUnzipedDirectory As String

        myFinalDirectoryName = myTempDirectory.TrimEnd("\"c) + "\" + Path.GetFileName(aFileToDownload)
        logger.TraceExt("{4951E2C7-3DF6-4286-83F8-D71BE02554C1}", "Starting to download file: " & Path.GetFileName(aFileToDownload))
        Try
            If File.Exists(myFinalDirectoryName) Then File.Delete(myFinalDirectoryName)
        Catch ex As Exception
        End Try
        anFtpClient.DownloadFile(aFileToDownload, myFinalDirectoryName)
        logger.TraceExt("{EC1EEACB-7D09-40CF-80E7-49F3D76B29A8}", "File download complete")

        myFinalUnzipedDirectory = myFinalDirectoryName.Trim("\"c) + "_UNZIP"
        Try
            If Directory.Exists(myFinalUnzipedDirectory) Then Directory.Delete(myFinalUnzipedDirectory, True)
        Catch ex As Exception
        End Try
        logger.TraceExt("{3BAAB8E1-F387-428A-BDD0-B2952EA27EDB}", "Starting to unzip file")
        System.IO.Compression.ZipFile.ExtractToDirectory(myFinalDirectoryName, myFinalUnzipedDirectory)
        logger.TraceExt("{28D20909-90BF-400A-9ED9-176763D35356}", "File unzip complete")

        Return myFinalUnzipedDirectory.TrimEnd("\"c) + "\" + Path.GetFileNameWithoutExtension(aFileToDownload) + ".xml"

    End Function
    ''' <summary>
    ''' Resolves the folder to poll. Any value that is neither "AUTO" nor contains "&lt;NEWEST&gt;",
    ''' checked without regard to case, is returned unchanged. "AUTO" starts at "." and walks down
    ''' the newest folders until a session-like name appears. "&lt;NEWEST&gt;" strips the token and
    ''' takes the newest folder below once. Returns Nothing after a WinSCP failure, which makes
    ''' ProcessStream skip the poll.
    ''' </summary>
    Public Function GetWorkingDirectory(aWorkingDirectory As String, anFtpClient As IHHFtpWebDAVClient) As String

        If aWorkingDirectory.ToUpper() = "AUTO" OrElse aWorkingDirectory.ToUpper().Contains("<NEWEST>") Then
            Dim baseFolder = ""
            Dim findNewest = False

            If aWorkingDirectory.ToUpper() = "AUTO" Then
                baseFolder = "."
                findNewest = True
            Else
                baseFolder = GetBaseDirectoryToSearchForNewestFolder(aWorkingDirectory)
            End If

            ' handle winscp
            If TypeOf anFtpClient Is HHWinSCPFtpClient Then
                Try
                    ' The walk stops at the first path that contains one of these words in lower
                    ' case.
                    Dim priorityDirs = {"qualif", "bronze", "practice", "session", "race", "paid", "pole", "warm", "collective"}
                    ' Candidates are real subfolders only, excluding "TEST" in any case and any
                    ' folder whose lower-cased name contains a blocked string; the latest write
                    ' time wins.
                    Dim newest = anFtpClient.Session.ListDirectory(baseFolder).Files.
                Where(Function(x) x.IsDirectory AndAlso Not x.IsParentDirectory AndAlso Not x.IsThisDirectory AndAlso Not x.Name.ToUpper() = "TEST" AndAlso Not ContainsBlockedString(x.Name.ToLower())).
                OrderByDescending(Function(file) file.LastWriteTime).FirstOrDefault()

                    If findNewest Then
                        Dim traversalFtpPath = ""
                        traversalFtpPath = newest.FullName

                        ' For example, "./EventA" contains no listed word, so its newest child
                        ' "./EventA/Race 1" is taken, and "race" ends the walk there.
                        While Not priorityDirs.Any(Function(sessionName) traversalFtpPath.ToLower().Contains(sessionName))
                            newest = anFtpClient.Session.ListDirectory(traversalFtpPath).Files.
                        Where(Function(x) x.IsDirectory AndAlso Not x.IsParentDirectory AndAlso Not x.IsThisDirectory AndAlso Not x.Name.ToUpper() = "TEST" AndAlso Not ContainsBlockedString(x.Name.ToLower())).
                        OrderByDescending(Function(file) file.LastWriteTime).FirstOrDefault()

                            ' A folder without usable subfolders ends the walk at the deepest path
                            ' reached so far.
                            If newest Is Nothing Then
                                'no deeper directory - use the deepest one found
                                Return traversalFtpPath
                            Else
                                traversalFtpPath = newest.FullName
                            End If
                        End While
                    End If

                    ' With no usable folder at the start, newest is Nothing; the exception this
                    ' raises is caught below and turned into an error event and a Nothing result.
                    Return newest.FullName

                Catch ex As Exception
                    logger.Debug(ex, "{80B1F16B-925B-4A2C-A6FD-EEFDC6025E12}", "Error Getting working FTP Directory")
                    RaiseEvent ErrorReceivedFromTSServer(Me, New ErrorReceivedFromTSServerEventArgs("Error getting working FTP directory: " & ex.Message, myInterfaceID.ToString))
                    Return Nothing
                End Try
            Else
                ' For other clients every listed item counts, files included, with no
                ' blocked-string filter and no descent. Items that are Nothing sort as 1970. An
                ' empty listing makes First throw out of this method.
                Dim myDirectoryListing As List(Of IHHFtpWebDAVListItem) = anFtpClient.GetDetailedListing(baseFolder)

                If myDirectoryListing Is Nothing Then Return aWorkingDirectory

                Dim myNewest As IHHFtpWebDAVListItem = myDirectoryListing.OrderByDescending(Function(x) If(x IsNot Nothing, x.Modified, New DateTime(1970, 1, 1, 0, 0, 0))).First()

                If myNewest Is Nothing Then Return aWorkingDirectory

                Return myNewest.FullName
            End If
        Else
            Return aWorkingDirectory
        End If
    End Function

    ''' <summary>
    ''' Substring test. Callers pass lower-cased names and the stored strings were lower-cased when
    ''' read, so matching ignores case.
    ''' </summary>
    Private Function ContainsBlockedString(aFtpPath As String) As Boolean
        For Each curString In myBlockedStrings
            If aFtpPath.Contains(curString) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes a trailing "&lt;NEWEST&gt;" and one optional slash after it:
    ''' "/events/&lt;NEWEST&gt;/" becomes "/events/". The token is matched only in upper case and
    ''' only at the end.
    ''' </summary>
    Protected Function GetBaseDirectoryToSearchForNewestFolder(aPath As String) As String
        Dim path = aPath.Trim
        Dim pattern = "<NEWEST>/?$"
        Return Regex.Replace(path, pattern, String.Empty)
    End Function

    ''' <summary>
    ''' Hours added to session info as UTCOffset; set from the "time zone delta" option and 0 when
    ''' it is absent.
    ''' </summary>
    Dim myTimezoneOffset As Integer

    ''' <summary>
    ''' Turns a SESS element into a raw text message and, on a new session, into event, session info
    ''' and default track messages. It always updates the start time unless meeting or session is
    ''' missing. For example, Competition "GT", Meeting "Monza" and Session "Race 1" give the name
    ''' "GT - Monza" and the session key "GT - MonzaRace 1".
    ''' </summary>
    Private Function HandleSESSElement(aSessElem As XElement) As BaseTimingMessage()
        Dim myReturnList As New List(Of BaseTimingMessage)

        Dim myCompetitionNameElem As XElement = aSessElem.Elements("Competition").FirstOrDefault
        Dim myMeetingNameElem As XElement = aSessElem.Elements("Meeting").FirstOrDefault
        Dim mySessionNameElem As XElement = aSessElem.Elements("Session").FirstOrDefault
        Dim mySessionTimeElem As XElement = aSessElem.Elements("StartTime").FirstOrDefault

        Dim myEventMessage As New RawTextMessage(aSessElem.ToString)
        myReturnList.Add(myEventMessage)

        If Not myMeetingNameElem Is Nothing AndAlso Not mySessionNameElem Is Nothing Then
            Dim mySessionName As String = myMeetingNameElem.Value

            If Not myCompetitionNameElem Is Nothing Then
                mySessionName = myCompetitionNameElem.Value & " - " & mySessionName
            End If

            Dim mySessionPart As String = mySessionNameElem.Value

            'invalidated lap tracking reset for races
            If mySessionPart.ToLower.Contains("race") Then
                myInvalidedLapsPeriod = -1
                myUseSwissTimingLapNumber = True
            End If

            'if the session name has changed, clear the previous entry list
            If mySessionName & mySessionPart <> myCurrentSessionName Then
                ' Clearing the dedup set lets records from the new session through even if they
                ' repeat IDs that were seen before.
                myCars.Clear()
                myClasses.Clear()
                myXMLMessages.Clear()

                myListOfCarsThatCrossedTheChequeredFlag.Clear()
                myIsRaceFinished = False

                mySessionStartTime = Date.MinValue

                If myInitialSpeedTraps IsNot Nothing Then
                    mySpeedTraps = New List(Of String)(myInitialSpeedTraps)
                Else
                    mySpeedTraps.Clear()
                End If
                myOnTrackLoops.Clear()

                'reset feed manager - we could be on a new track
                myFeedManager.Reset()

                myCurrentSessionName = mySessionName & mySessionPart
                myIsSessionTimeStopped = False
                mySessionTimeStopped = Date.MinValue
                mySessionStoppedPeriods.Clear()

                myCounter = 0
                myResetTLW = False

                myReturnList.Add(New EventMessage(mySessionName, myEventMessage.MessageTime))
                ' Every session is reported as a race session with its part name as both names,
                ' carrying the configured hour offset.
                myReturnList.Add(New SessionInfoMessage(mySessionPart, mySessionPart, eSessionType.RaceSession, Me, myEventMessage.MessageTime) With {.UTCOffset = myTimezoneOffset})
                myReturnList.Add(CreateDefault3SectorTrack())
            End If
        Else
            ' Without a meeting and a session, only the raw text is returned and the start time is
            ' left as it was.
            Return myReturnList.ToArray
        End If

        If Not mySessionTimeElem Is Nothing Then
            Dim myStartTimeString As String = mySessionTimeElem.Value.Trim
            If String.IsNullOrEmpty(myStartTimeString) Then
                mySessionStartTime = myDefaultSessionStartTime
            Else
                ' Expects day.month.year with milliseconds. A failed parse writes Date.MinValue,
                ' which puts the handlers back into "no start time" mode.
                DateTime.TryParseExact(myStartTimeString, "dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, mySessionStartTime)
            End If
        Else
            mySessionStartTime = myDefaultSessionStartTime
        End If

        Return myReturnList.ToArray
    End Function

    ''' <summary>
    ''' Elapsed session seconds with clock stops taken out. Example: start 14:00:00, a stop from
    ''' 14:10:00 to 14:15:00 (300 s recorded), a call at 14:20:00 gives 1200 - 300 = 900. While
    ''' stopped it returns the stop instant minus the start, less earlier stops. The first call past each "reset tlw
    ''' after" threshold also sets myResetTLW.
    ''' </summary>
    Private Function GetSessionElapsedTime(aCurrentDateTime As DateTime) As Double
        ' While the clock is stopped the result stays fixed at the stop instant, however late the
        ' event is.
        If myIsSessionTimeStopped Then
            ' if stopped, return the difference between when it stopped & the start, less earlier stop periods
            GetSessionElapsedTime = (mySessionTimeStopped - mySessionStartTime).TotalSeconds - mySessionStoppedPeriods.Sum()
        Else
            Dim currentTime As Double = (aCurrentDateTime - mySessionStartTime).TotalSeconds
            currentTime -= mySessionStoppedPeriods.Sum()

            If myResetTLWElapsedTimes IsNot Nothing Then
                ' A copy is iterated because values are changed inside the loop. Each threshold
                ' fires once, and several passed in one call still set only the one flag.
                For Each item In myResetTLWElapsedTimes.ToList()
                    If currentTime > item.Key Then
                        If Not item.Value Then
                            myResetTLW = True
                            myResetTLWElapsedTimes(item.Key) = True
                        End If
                    End If
                Next
            End If
            GetSessionElapsedTime = currentTime
        End If
    End Function

    ''' <summary>
    ''' Builds a track limits record from a TLW element. TID, ID, BB and DT are required and any
    ''' missing or unparsable one gives Nothing. A TID that is not an integer gives corner 0.
    ''' </summary>
    Private Function ProcessTLWXMLTag(anElem As XElement) As XMLTrackLimitWarnings
        'we need the store the track status type so that we can send the correct message
        Dim curElem As XElement = anElem.Element("TID")
        If curElem Is Nothing Then Return Nothing
        If curElem.Value Is Nothing Then Return Nothing

        Dim corner As String = curElem.Value.Trim.ToLower

        curElem = anElem.Element("ID")
        If curElem Is Nothing Then Return Nothing
        Dim ID As Guid
        If Not Guid.TryParse(curElem.Value, ID) Then Return Nothing

        curElem = anElem.Element("BB")
        If curElem Is Nothing Then Return Nothing

        ' The fixed number is written back into the element before its text is captured on the
        ' next line, so the raw text sent on carries the corrected number.
        curElem.Value = FixCarNumber(curElem.Value)

        Dim myElem As New XMLTrackLimitWarnings(anElem.ToString, ID)
        myElem.CarID = curElem.Value

        Dim myList As New List(Of BaseXMLMessage)

        myElem.CornerNumber = 0
        Integer.TryParse(corner, myElem.CornerNumber)

        curElem = anElem.Element("DT")
        If curElem Is Nothing Then Return Nothing
        If Not DateTime.TryParseExact(curElem.Value, "dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, myElem.TimeOfDay) Then Return Nothing

        Return myElem
    End Function

    ''' <summary>
    ''' Emits the raw text, a TrackLimitsWarningMessage and a matching race control text. The time
    ''' is rounded to whole UTC seconds.
    ''' </summary>
    Private Function HandleTrackLimitWarningsMessage(anXMLTrackLimitWarningMessage As XMLTrackLimitWarnings) As BaseTimingMessage()
        Dim myMessagesList As New List(Of BaseTimingMessage)
        myMessagesList.Add(New RawTextMessage(anXMLTrackLimitWarningMessage.XMLTagString))

        Dim myTimeOfDay As Date = anXMLTrackLimitWarningMessage.TimeOfDay
        ' Assigning a Double to Long rounds to the nearest whole number: 10:00:01.600 UTC gives
        ' 36001.6, stored as 36002, so exactTime is 10:00:02.
        Dim seconds As Long = myTimeOfDay.ToUniversalTime().TimeOfDay.TotalSeconds
        Dim exactTime As Date = myTimeOfDay.ToUniversalTime().Date.AddSeconds(seconds)

        Dim myTimeTLW As Double = exactTime.TimeOfDay.TotalSeconds

        If mySessionStartTime = Date.MinValue Then
            'do not process any but the heartbeat message until we get this
            myMessagesList.Add(New TrackLimitsWarningMessage(anXMLTrackLimitWarningMessage.CarID, 0, myTimeTLW, anXMLTrackLimitWarningMessage.CornerNumber, "TLW", ""))
            myMessagesList.Add(New GeneralRaceControlMessage("CAR " & anXMLTrackLimitWarningMessage.CarID & ": TLW TURN " & anXMLTrackLimitWarningMessage.CornerNumber, 0, myTimeTLW))
        Else
            ' Converted back to local time because the session start time was parsed as local.
            Dim elapsedTime As Double = GetSessionElapsedTime(exactTime.ToLocalTime())
            myMessagesList.Add(New TrackLimitsWarningMessage(anXMLTrackLimitWarningMessage.CarID, elapsedTime, myTimeTLW, anXMLTrackLimitWarningMessage.CornerNumber, "TLW", ""))
            myMessagesList.Add(New GeneralRaceControlMessage("CAR " & anXMLTrackLimitWarningMessage.CarID & ": TLW TURN " & anXMLTrackLimitWarningMessage.CornerNumber, elapsedTime, myTimeTLW))
        End If

        Return myMessagesList.ToArray
    End Function

    ''' <summary>
    ''' Builds a flag record from a FLAG element. ID, DT, FL, LV and FI are all required, and the
    ''' method returns Nothing if any is missing even after the others were read. An FL value not
    ''' listed leaves TrackStatus at the enum's default.
    ''' </summary>
    Private Function ProcessFLAGXMLTag(anElem As XElement, useRaceFinish As Boolean) As XMLTrackStatus
        'we need the store the track status type so that we can send the correct message
        Dim curElem As XElement = anElem.Element("ID")
        If curElem Is Nothing Then Return Nothing

        Dim ID As Guid
        If Not Guid.TryParse(curElem.Value, ID) Then Return Nothing

        Dim myElem As New XMLTrackStatus(anElem.ToString, ID)
        myElem.ClockStopped = False

        curElem = anElem.Element("DT")
        If curElem Is Nothing Then Return Nothing
        If Not DateTime.TryParseExact(curElem.Value, "dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, myElem.TimeOfDay) Then Return Nothing

        curElem = anElem.Element("FL")
        If curElem Is Nothing Then Return Nothing
        Dim flag As String = curElem.Value.ToLower
        Select Case flag
            Case "green"
                myElem.TrackStatus = eTrackStatus.Green
            Case "yellow"
                myElem.TrackStatus = eTrackStatus.LocalYellow
            Case "safetycar"
                myElem.TrackStatus = eTrackStatus.SafetyCar
            Case "red"
                myElem.TrackStatus = eTrackStatus.Red
            Case "redandstoptime"
                myElem.TrackStatus = eTrackStatus.Red
                myElem.ClockStopped = True
            Case "chequered"
                ' Runs at parse time, not handling time, and can also clear the finished state: a
                ' full-file read passes False.
                myIsRaceFinished = useRaceFinish
                myElem.TrackStatus = eTrackStatus.FinishFlag
        End Select

        curElem = anElem.Element("LV")
        If curElem Is Nothing Then Return Nothing
        Select Case curElem.Value.ToLower
            Case "track"
                myElem.TrackStatusType = eTrackStatusType.FullTrack
                'a yellow over the whole track is a full course yellow
                If myElem.TrackStatus = eTrackStatus.LocalYellow Then
                    myElem.TrackStatus = eTrackStatus.Yellow
                End If
            Case "sector"
                myElem.TrackStatusType = eTrackStatusType.TrackSector
            Case "turn"
                myElem.TrackStatusType = eTrackStatusType.Corner
        End Select

        curElem = anElem.Element("FI")
        If curElem Is Nothing Then
            Return Nothing
        Else
            myElem.TrackStatusLocation = curElem.Value
            Return myElem
        End If
    End Function

    ''' <summary>
    ''' Updates the clock-stop bookkeeping, then, once a start time exists, emits heartbeat, sector
    ''' status and race control messages according to the flag's extent. For example, a
    ''' stopped-clock red at 14:10:00 followed by a green at 14:15:00 records a 300-second stop.
    ''' </summary>
    Private Function HandleXMLTrackStatus(anXMLTrackStatus As XMLTrackStatus) As BaseTimingMessage()
        'For a full flag add a heart beat message, otherwise for a corner send a global race control message as we can't send a yellow flag against a section

        Dim myMessagesList As New List(Of BaseTimingMessage)
        myMessagesList.Add(New RawTextMessage(anXMLTrackStatus.XMLTagString))

        If anXMLTrackStatus.ClockStopped Then
            ' Repeated stop flags keep the first stop instant, so the stop period is measured from
            ' its beginning.
            If Not myIsSessionTimeStopped Then
                myIsSessionTimeStopped = True
                mySessionTimeStopped = anXMLTrackStatus.TimeOfDay
            End If
        Else
            If myIsSessionTimeStopped Then
                myIsSessionTimeStopped = False
                mySessionStoppedPeriods.Add((anXMLTrackStatus.TimeOfDay - mySessionTimeStopped).TotalSeconds)
            End If
        End If

        ' The stop bookkeeping above runs even without a start time, so stops before the SESS
        ' element arrives still count later.
        If mySessionStartTime = Date.MinValue Then
            'do not process any race control messages until we get this
            Return myMessagesList.ToArray
        End If


        If anXMLTrackStatus.TrackStatusType = eTrackStatusType.FullTrack Then
            ' The finish flag gets no heartbeat, only its race control text; local yellow cannot
            ' reach this branch because full-track yellows were already converted.
            If (anXMLTrackStatus.TrackStatus <> eTrackStatus.FinishFlag) Then
                myMessagesList.Add(New HeartbeatMessage(anXMLTrackStatus.TrackStatus, -1, -1, -1, -1))
            End If

            Dim myElapsedTime As Double = 0
            If mySessionStartTime <> Date.MinValue Then
                myElapsedTime = GetSessionElapsedTime(anXMLTrackStatus.TimeOfDay)
            End If
            Select Case anXMLTrackStatus.TrackStatus
                Case eTrackStatus.Green
                    myMessagesList.Add(New GeneralRaceControlMessage("Green Flag", myElapsedTime, anXMLTrackStatus.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
                Case eTrackStatus.SafetyCar
                    myMessagesList.Add(New GeneralRaceControlMessage("Safety Car", myElapsedTime, anXMLTrackStatus.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
                Case eTrackStatus.Yellow
                    myMessagesList.Add(New GeneralRaceControlMessage("Full Course Yellow", myElapsedTime, anXMLTrackStatus.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
                Case eTrackStatus.Red
                    myMessagesList.Add(New GeneralRaceControlMessage("Red Flag", myElapsedTime, anXMLTrackStatus.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
                Case eTrackStatus.FinishFlag
                    myMessagesList.Add(New GeneralRaceControlMessage("Chequered Flag", myElapsedTime, anXMLTrackStatus.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
            End Select
        ElseIf anXMLTrackStatus.TrackStatusType = eTrackStatusType.Corner Then
            Dim myElapsedTime As Double = 0
            If mySessionStartTime <> Date.MinValue Then
                myElapsedTime = GetSessionElapsedTime(anXMLTrackStatus.TimeOfDay)
            End If

            Dim i As Integer
            Dim myTurnName As String
            ' Numeric locations are normalised through an integer, so "05" is reported as "5";
            ' other text is used as it stands.
            If Integer.TryParse(anXMLTrackStatus.TrackStatusLocation, i) Then
                myTurnName = i
            Else
                myTurnName = anXMLTrackStatus.TrackStatusLocation
            End If
            ' Only green and local yellow produce text for a corner; other statuses at a corner
            ' give just the raw text.
            Select Case anXMLTrackStatus.TrackStatus
                Case eTrackStatus.Green
                    myMessagesList.Add(New GeneralRaceControlMessage("Green Flag at Turn " & myTurnName, myElapsedTime, anXMLTrackStatus.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
                Case eTrackStatus.LocalYellow
                    myMessagesList.Add(New GeneralRaceControlMessage("Local Yellow at Turn " & myTurnName, myElapsedTime, anXMLTrackStatus.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
            End Select
        ElseIf anXMLTrackStatus.TrackStatusType = eTrackStatusType.TrackSector Then
            Dim myElapsedTime As Double = 0
            If mySessionStartTime <> Date.MinValue Then
                myElapsedTime = GetSessionElapsedTime(anXMLTrackStatus.TimeOfDay)
            End If

            Dim i As Integer
            Dim myTrackSectorName As String
            If Integer.TryParse(anXMLTrackStatus.TrackStatusLocation, i) Then
                myTrackSectorName = i
            Else
                myTrackSectorName = anXMLTrackStatus.TrackStatusLocation
            End If
            ' Sent for every status in a sector, while the race control text below exists only for
            ' green and yellow.
            myMessagesList.Add(New TrackSectorStatusMessage(myTrackSectorName, anXMLTrackStatus.TrackStatus, myElapsedTime))

            Select Case anXMLTrackStatus.TrackStatus
                Case eTrackStatus.Green
                    myMessagesList.Add(New GeneralRaceControlMessage("Green Flag in Sector " & myTrackSectorName, myElapsedTime, anXMLTrackStatus.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
                Case eTrackStatus.LocalYellow
                    myMessagesList.Add(New GeneralRaceControlMessage("Yellow in Sector " & myTrackSectorName, myElapsedTime, anXMLTrackStatus.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
            End Select
        End If

        Return myMessagesList.ToArray
    End Function

    ''' <summary>
    ''' Builds a race control record from an MSGE element. ID, DT and ME are required, otherwise the
    ''' result is Nothing.
    ''' </summary>
    Private Function ProcessMSGEXMLTag(anElem As XElement) As XMLRaceControlMessage
        Dim curElem As XElement = anElem.Element("ID")
        If curElem Is Nothing Then Return Nothing

        Dim ID As Guid
        If Not Guid.TryParse(curElem.Value, ID) Then Return Nothing

        Dim myMessage As New XMLRaceControlMessage(anElem.ToString, ID)

        curElem = anElem.Element("DT")
        If curElem Is Nothing Then Return Nothing
        If Not DateTime.TryParseExact(curElem.Value, "dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, myMessage.TimeOfDay) Then Return Nothing

        curElem = anElem.Element("ME")
        If curElem Is Nothing Then Return Nothing
        myMessage.MessageString = curElem.Value
        Return myMessage
    End Function

    ''' <summary>
    ''' Always emits the message text; without a start time its elapsed time is 0 but the UTC time
    ''' of day is still filled.
    ''' </summary>
    Private Function HandleXMLRaceControlMessage(anXMLRaceControlMessage As XMLRaceControlMessage) As BaseTimingMessage()
        Dim myMessagesList As New List(Of BaseTimingMessage)
        myMessagesList.Add(New RawTextMessage(anXMLRaceControlMessage.XMLTagString))

        If mySessionStartTime = Date.MinValue Then
            'do not process any race control messages until we get this
            myMessagesList.Add(New GeneralRaceControlMessage(anXMLRaceControlMessage.MessageString, 0, anXMLRaceControlMessage.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
        Else
            myMessagesList.Add(New GeneralRaceControlMessage(anXMLRaceControlMessage.MessageString, GetSessionElapsedTime(anXMLRaceControlMessage.TimeOfDay), anXMLRaceControlMessage.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))
        End If

        Return myMessagesList.ToArray

    End Function

    ''' <summary>
    ''' Turns one PASS element into up to two records that share its ID: a speed trap record when VE
    ''' is present, then the passing itself. In invalid-lap mode, a tag marked INV becomes a single
    ''' XMLInvalid record instead.
    ''' </summary>
    Private Function ProcessPASSXMLTag(anElem As XElement, aSearchForInvalidLapsOnly As Boolean) As BaseXMLMessage()
        'we need the store the track status type so that we can send the correct message
        Dim curElem As XElement = anElem.Element("ST")
        If curElem Is Nothing Then Return Nothing
        If curElem.Value Is Nothing Then Return Nothing
        ' ST becomes the lower-case crossing location, for example "i1", "f", "pi" or a loop name.
        Dim messageType As String = curElem.Value.Trim.ToLower

        curElem = anElem.Element("ID")
        If curElem Is Nothing Then Return Nothing
        Dim ID As Guid
        If Not Guid.TryParse(curElem.Value, ID) Then Return Nothing

        curElem = anElem.Element("BB")
        If curElem Is Nothing Then Return Nothing

        curElem.Value = FixCarNumber(curElem.Value)

        Dim myPassing As New XMLPassings(anElem.ToString, ID)
        myPassing.CarID = curElem.Value

        Dim myListOfMessages As New List(Of BaseXMLMessage)

        myPassing.CrossingLocation = messageType

        curElem = anElem.Element("DT")
        If curElem Is Nothing Then Return Nothing
        If Not DateTime.TryParseExact(curElem.Value, "dd.MM.yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, myPassing.TimeOfDay) Then Return Nothing

        curElem = anElem.Element("LP")
        If Not curElem Is Nothing Then
            ' A missing LP leaves the default -1 and a non-numeric LP sets -1. HandleXMLPassing
            ' drops both cases after raw text.
            If Not Integer.TryParse(curElem.Value, myPassing.LapNumber) Then myPassing.LapNumber = -1
        End If


        curElem = anElem.Element("VE")
        If Not curElem Is Nothing Then
            ' A decimal comma is normalised, so "312,5" becomes "312.5", before the shared parser
            ' runs. A NaN result means no speed record.
            If curElem.Value.Contains(",") Then curElem.Value = curElem.Value.Replace(",", ".")
            Dim myParsedValue = StringFunctions.ParseStringAsDouble(curElem.Value)
            If Not Double.IsNaN(myParsedValue) Then
                myListOfMessages.Add(New XMLSpeedTrap(anElem.ToString(), ID) With {.CarID = myPassing.CarID, .TimeOfDay = myPassing.TimeOfDay, .TrapSpeed = myParsedValue, .TrapName = myPassing.CrossingLocation, .LapNumber = myPassing.LapNumber})
            End If
        End If

        curElem = anElem.Element("IT")
        ' Without IT, a crossing at i1, i2 or f yields only a speed record, if any. Pit and loop
        ' crossings continue with a sector time of -1.
        If curElem Is Nothing Then
            'this happens when we have a line crossing but no sector times. We will be using the feed manager to track
            If {"i1", "i2", "f"}.Contains(myPassing.CrossingLocation) Then
                Return myListOfMessages.ToArray
            End If
            myPassing.SectorTime = -1
        Else
            Dim myParsedValue = StringFunctions.ParseStringAsDouble(curElem.Value)
            If Not Double.IsNaN(myParsedValue) Then
                ' IT is in milliseconds: "32456" becomes 32.456 seconds. Unparsable IT drops the
                ' passing but keeps any speed record.
                myPassing.SectorTime = myParsedValue / 1000.0
            Else
                Return myListOfMessages.ToArray
            End If
        End If

        curElem = anElem.Element("LT")
        If Not curElem Is Nothing Then
            Dim myParsedValue = StringFunctions.ParseStringAsDouble(curElem.Value)
            If Not Double.IsNaN(myParsedValue) Then
                ' LT is also in milliseconds; a missing LT keeps -1, which makes the finish branch
                ' skip lap messages.
                myPassing.LapTime = myParsedValue / 1000.0
            Else
                Return myListOfMessages.ToArray
            End If
        End If

        curElem = anElem.Element("DR")
        If Not curElem Is Nothing Then
            ' A missing DR keeps -1 and a non-numeric one sets -1; HandleXMLPassing uses it to
            ' find the driver.
            If Not Integer.TryParse(curElem.Value, myPassing.DriverID) Then myPassing.DriverID = -1
        End If

        curElem = anElem.Element("INV")
        If Not curElem Is Nothing Then
            'invalid lap, set to false
            myPassing.IsValid = False
            'need to consume the INVALID passings when not searching for invalid laps
            'so all laps that come out of here are considered valid
            If aSearchForInvalidLapsOnly Then
                Dim myRecord As New XMLInvalid(anElem.ToString, ID) With {.CarID = myPassing.CarID, .TimeOfDay = myPassing.TimeOfDay, .LapTime = myPassing.LapTime, .IsValid = myPassing.IsValid, .LapNumber = myPassing.LapNumber}
                ' The speed record is dropped so that the scan emits only the invalid record.
                myListOfMessages.Clear()
                myListOfMessages.Add(myRecord)
                Return myListOfMessages.ToArray
            End If
        End If
        ' In invalid-lap mode a tag without INV returns at most its speed record. That record
        ' shares an ID already in the dedup set, so it is usually discarded there.
        If Not aSearchForInvalidLapsOnly Then
            myListOfMessages.Add(myPassing)
        End If

        Return myListOfMessages.ToArray

    End Function

    ''' <summary>
    ''' Maps one passing to heartbeat, sector, lap, loop, pit, safety car, lap count and driver
    ''' messages, always starting with the raw text. Lap numbers of 0 or below stop after the raw
    ''' text.
    ''' </summary>
    Private Function HandleXMLPassing(anXMLPassing As XMLPassings) As BaseTimingMessage()
        Dim myMessageList As New List(Of BaseTimingMessage)
        myMessageList.Add(New RawTextMessage(anXMLPassing.XMLTagString))

        If anXMLPassing.LapNumber <= 0 Then Return myMessageList.ToArray

        'convert the time of day into the total number of seconds
        Dim myTimeOfDaySeconds As Double = anXMLPassing.TimeOfDay.Hour * 3600 + anXMLPassing.TimeOfDay.Minute * 60 + anXMLPassing.TimeOfDay.Second + anXMLPassing.TimeOfDay.Millisecond / 1000

        ' Any car ID containing "SC" is handled as the safety car. "i1" maps to "1", "i2" to "2",
        ' and "f", "pi" and "po" to "3", and no timing or driver messages follow.
        If anXMLPassing.CarID.Contains("SC") Then
            myMessageList.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, GetSessionElapsedTime(anXMLPassing.TimeOfDay), myTimeOfDaySeconds))
            Select Case anXMLPassing.CrossingLocation
                Case "i1"
                    myMessageList.Add(New SafetyCarMessage(anXMLPassing.CarID, "1", GetSessionElapsedTime(anXMLPassing.TimeOfDay), Double.MaxValue, False, False))

                Case "i2"
                    myMessageList.Add(New SafetyCarMessage(anXMLPassing.CarID, "2", GetSessionElapsedTime(anXMLPassing.TimeOfDay), Double.MaxValue, False, False))

                Case "f"
                    myMessageList.Add(New SafetyCarMessage(anXMLPassing.CarID, "3", GetSessionElapsedTime(anXMLPassing.TimeOfDay), Double.MaxValue, False, False))

                Case "pi"
                    myMessageList.Add(New SafetyCarMessage(anXMLPassing.CarID, "3", GetSessionElapsedTime(anXMLPassing.TimeOfDay), Double.MaxValue, True, True))

                Case "po"
                    myMessageList.Add(New SafetyCarMessage(anXMLPassing.CarID, "3", GetSessionElapsedTime(anXMLPassing.TimeOfDay), Double.MaxValue, False, False))
            End Select
            Return myMessageList.ToArray
        End If

        ' Once a car has taken the chequered flag, its later crossings are reduced to raw text.
        If myListOfCarsThatCrossedTheChequeredFlag.Contains(anXMLPassing.CarID) Then
            Return myMessageList.ToArray
        End If


        Dim myElapsedTime As Double = GetSessionElapsedTime(anXMLPassing.TimeOfDay)
        ' Seconds since 1970 in UTC, used as the exact time of every loop crossing.
        Dim myExactTime As Double = (anXMLPassing.TimeOfDay.ToUniversalTime - New DateTime(1970, 1, 1)).TotalSeconds

        Select Case anXMLPassing.CrossingLocation
            Case "i1"
                ' A sector crossing without a positive sector time, that is without IT, emits
                ' nothing beyond the raw text and driver.
                If anXMLPassing.SectorTime <= 0 Then Exit Select

                myMessageList.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, myElapsedTime, myTimeOfDaySeconds))

                myMessageList.Add(New AdvSectorTimeLineCrossing(anXMLPassing.CarID, "1", -1, anXMLPassing.SectorTime, False, myElapsedTime, False))

                myMessageList.Add(New LoopCrossingMessage(anXMLPassing.CarID, "I1", myExactTime, myElapsedTime, False))
                myMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(anXMLPassing.CarID, "I1", 0, myElapsedTime))

            Case "i2"
                If anXMLPassing.SectorTime <= 0 Then Exit Select

                myMessageList.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, myElapsedTime, myTimeOfDaySeconds))

                myMessageList.Add(New AdvSectorTimeLineCrossing(anXMLPassing.CarID, "2", -1, anXMLPassing.SectorTime, False, myElapsedTime, False))

                myMessageList.Add(New LoopCrossingMessage(anXMLPassing.CarID, "I2", myExactTime, myElapsedTime, False))
                myMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(anXMLPassing.CarID, "I2", 0, myElapsedTime))

            Case "f"
                ' Recorded before the lap time check, so even a finish crossing without a lap time
                ' freezes the car once the race is finished.
                If myIsRaceFinished Then myListOfCarsThatCrossedTheChequeredFlag.Add(anXMLPassing.CarID)

                If anXMLPassing.LapTime <= 0 Then Exit Select

                myMessageList.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, myElapsedTime, myTimeOfDaySeconds))

                myMessageList.Add(New AdvSectorTimeLineCrossing(anXMLPassing.CarID, "3", -1, anXMLPassing.SectorTime, True, myElapsedTime, False))
                ' Sector 3 is sent with the finish flag set, and the lap carries the exact UTC
                ' time and the invalid-lap markers.
                myMessageList.Add(New BasicTimeCrossingMessage(anXMLPassing.CarID, anXMLPassing.LapTime, myElapsedTime, False, False) With {.TimeOfDay = myExactTime, .IgnoreForBest = Not anXMLPassing.IsValid, .TrackLimits = Not anXMLPassing.IsValid})

                myMessageList.Add(New LoopCrossingMessage(anXMLPassing.CarID, "F", myExactTime, myElapsedTime, True))
                myMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(anXMLPassing.CarID, "F", 0, myElapsedTime))

                If anXMLPassing.LapNumber > 0 AndAlso myUseSwissTimingLapNumber Then
                    myMessageList.Add(New SessionResultsUpdateMessage(True, anXMLPassing.CarID, anXMLPassing.LapNumber, Double.MaxValue, myElapsedTime))
                End If

            Case "pi"
                myMessageList.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, GetSessionElapsedTime(anXMLPassing.TimeOfDay), myTimeOfDaySeconds))
                myMessageList.Add(New PitInMessage(anXMLPassing.CarID, GetSessionElapsedTime(anXMLPassing.TimeOfDay), anXMLPassing.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))

                myMessageList.Add(New LoopCrossingMessage(anXMLPassing.CarID, "PitIn", myExactTime, myElapsedTime, False))
                myMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(anXMLPassing.CarID, "PitIn", 0, myElapsedTime))

            Case "po"
                myMessageList.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, GetSessionElapsedTime(anXMLPassing.TimeOfDay), myTimeOfDaySeconds))
                myMessageList.Add(New PitOutMessage(anXMLPassing.CarID, GetSessionElapsedTime(anXMLPassing.TimeOfDay), Double.MaxValue, anXMLPassing.TimeOfDay.ToUniversalTime.TimeOfDay.TotalSeconds))

                myMessageList.Add(New LoopCrossingMessage(anXMLPassing.CarID, "PitOut", myExactTime, myElapsedTime, False))
                myMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(anXMLPassing.CarID, "PitOut", 0, myElapsedTime))

            Case Else
                ' Crossings at registered speed trap locations are left to HandleXMLSpeedTrap, so
                ' the loop is not reported twice.
                If Not mySpeedTraps.Contains(anXMLPassing.CrossingLocation.ToLower) Then
                    myMessageList.Add(New LoopCrossingMessage(anXMLPassing.CarID, anXMLPassing.CrossingLocation.ToUpper, myExactTime, myElapsedTime, False))
                    myMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(anXMLPassing.CarID, anXMLPassing.CrossingLocation.ToUpper, 0, myElapsedTime))
                End If
        End Select

        'Send the driver currently in the car
        For Each curCar In myCars.Values
            ' Drivers are matched by DR id. In sessions whose name contains "dtm", the car's first
            ' driver is the fallback. When no driver is found, a placeholder named after the id is
            ' added to the car, for example "DriverID 3", so the next passing finds it directly.
            If curCar.CarNumber = anXMLPassing.CarID Then
                Dim thisDriver = curCar.GetDriverByIndex(anXMLPassing.DriverID, myCurrentSessionName.ToLower.Contains("dtm"))
                If thisDriver IsNot Nothing Then
                    myMessageList.Add(New DriverMessage(thisDriver.FirstName, thisDriver.LastName, curCar.CarNumber, True))
                    Exit For
                End If

                'If we can't locate this driver, create it - for the driver name put the Driver ID in brackets. This will be replaced by something else when an entry list arrives and simply shows there was no driver in the car at the start of the race.
                curCar.Drivers.Add(New XMLDriver("", Guid.Empty) With {.LastName = "DriverID " & anXMLPassing.DriverID.ToString(), .DriverId = anXMLPassing.DriverID})
                myMessageList.Add(New DriverMessage("", "DriverID " & anXMLPassing.DriverID.ToString(), curCar.CarNumber, True))
                Exit For
            End If
        Next

        Return myMessageList.ToArray

    End Function

    ''' <summary>
    ''' Emits a deleted-lap message for an invalid record. The raw text has every "PASS" replaced by
    ''' "INVALID", so replaying that text reaches the "invalid" case of ProcessDatabaseStream and
    ''' ParseFile.
    ''' </summary>
    Private Function HandleXMLInvalid(anXMLInvalid As XMLInvalid) As BaseTimingMessage()

        Dim myMessageList As New List(Of BaseTimingMessage)

        Dim myXMLString As String = anXMLInvalid.XMLTagString.Replace("PASS", "INVALID")
        myMessageList.Add(New RawTextMessage(myXMLString))
        Dim myLapSeconds As Double = GetSessionElapsedTime(anXMLInvalid.TimeOfDay)

        ' The stored Double lap number is converted with CInt, which rounds to the nearest
        ' integer.
        myMessageList.Add(New DeletedLapMessage(anXMLInvalid.CarID, CInt(anXMLInvalid.LapNumber), anXMLInvalid.TimeOfDay, myLapSeconds))
        Return myMessageList.ToArray

    End Function

    ''' <summary>
    ''' Emits the speed, a feed manager crossing and a loop crossing for one trap. "v1" is sent as
    ''' "V1 Spd" and "V1", the names that CreateDefault3SectorTrack uses for the trap and its loop.
    ''' </summary>
    Private Function HandleXMLSpeedTrap(anXMLPassing As XMLSpeedTrap) As BaseTimingMessage()
        Dim myMessageList As New List(Of BaseTimingMessage)
        myMessageList.Add(New RawTextMessage(anXMLPassing.XMLTagString))

        Dim myLapSeconds As Double = GetSessionElapsedTime(anXMLPassing.TimeOfDay)
        Dim UnixTimeStamp As Double = (anXMLPassing.TimeOfDay.ToUniversalTime - New DateTime(1970, 1, 1)).TotalSeconds


        myMessageList.Add(New SpeedTrapCrossingMessage(anXMLPassing.CarID, anXMLPassing.TrapName.ToUpper & " Spd", anXMLPassing.TrapSpeed, -1, -1, myLapSeconds, True))

        myMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(anXMLPassing.CarID, anXMLPassing.TrapName.ToUpper(), 0, myLapSeconds))

        myMessageList.Add(New LoopCrossingMessage(anXMLPassing.CarID, anXMLPassing.TrapName.ToUpper(), UnixTimeStamp, myLapSeconds, False))

        Return myMessageList.ToArray
    End Function

    ''' <summary>
    ''' Trims the number and replaces the exact value "--" with "XX"; every other value passes
    ''' through trimmed.
    ''' </summary>
    Private Function FixCarNumber(aCarNumber As String) As String
        Dim myCarNumber As String = aCarNumber.Trim
        If myCarNumber = "--" Then 'cater for a swiss timing bug when dealing with removing spaces
            myCarNumber = "XX"
        End If
        Return myCarNumber

    End Function

    ''' <summary>
    ''' Builds a car from an ENTR element. Bib is required. A missing Car or Team gives a fixed
    ''' marker string, and a missing or empty Class gives "Unknown", which HandleXMLCars reports as
    ''' "PRO". Up to four drivers are read, skipping repeated names, and none is marked as in the
    ''' car here.
    ''' </summary>
    Private Function ProcessEntryXMLTag(anElem As XElement) As XMLCar

        Dim myCarNumberElem As XElement = anElem.Element("Bib")
        If myCarNumberElem Is Nothing Then Return Nothing

        'fudge to fix up an error between the timing and the practice - reflected in the entry list
        myCarNumberElem.Value = FixCarNumber(myCarNumberElem.Value)

        Dim myCar = New XMLCar(anElem.ToString, Guid.Empty)
        myCar.CarNumber = myCarNumberElem.Value

        Dim myCarModelElem As XElement = anElem.Element("Car")
        If myCarModelElem Is Nothing Then
            myCar.CarMake = "%^&*&^%"
        Else
            myCar.CarMake = myCarModelElem.Value
        End If

        Dim myCarTeamElem = anElem.Element("Team")
        If myCarTeamElem Is Nothing Then
            myCar.TeamName = "%^&*&^%"
        Else
            myCar.TeamName = myCarTeamElem.Value
        End If

        Dim myCarClassElem As XElement = anElem.Element("Class")
        If myCarClassElem Is Nothing Then
            myCar.CarClass = "Unknown"
        ElseIf myCarClassElem.Value = "" Then
            myCar.CarClass = "Unknown"
        Else
            ' The raw class code is its own fallback when the alias has no description for it.
            myCar.CarClass = myCategoryAlias.GetCategoryDescription(myCarClassElem.Value, myCarClassElem.Value)
        End If

        'get all the drivers of the car
        Dim myDriver As XMLDriver = ReadDriverElem(anElem.Element("Driver1"), 1)
        If Not myDriver Is Nothing AndAlso Not CarContainsDriver(myCar.Drivers, myDriver) Then myCar.Drivers.Add(myDriver)

        Dim myAlternateDriver As XMLDriver = ReadDriverElem(anElem.Element("Driver2"), 2)
        If Not myAlternateDriver Is Nothing AndAlso Not CarContainsDriver(myCar.Drivers, myAlternateDriver) Then myCar.Drivers.Add(myAlternateDriver)

        Dim myThirdDriver As XMLDriver = ReadDriverElem(anElem.Element("Driver3"), 3)
        If Not myThirdDriver Is Nothing AndAlso Not CarContainsDriver(myCar.Drivers, myThirdDriver) Then myCar.Drivers.Add(myThirdDriver)

        Dim myFourthDriver As XMLDriver = ReadDriverElem(anElem.Element("Driver4"), 4)
        If Not myFourthDriver Is Nothing AndAlso Not CarContainsDriver(myCar.Drivers, myFourthDriver) Then myCar.Drivers.Add(myFourthDriver)

        Return myCar
    End Function

    ''' <summary>
    ''' Emits class, competitor and driver messages for a car not seen this session, keyed by its
    ''' car-number hash. For a known car, only a change of the driver marked as in the car emits a
    ''' message. Raw text is put first only when something else is emitted. For example, a second
    ''' GT3 car gives competitor and drivers but no class message.
    ''' </summary>
    Private Function HandleXMLCars(anXMLCar As XMLCar) As BaseTimingMessage()
        Dim myResultsList As New List(Of BaseTimingMessage)
        Dim AtLeastOneMessage As Boolean = False

        'class update
        If anXMLCar.CarClass <> "Unknown" Then
            If Not myClasses.Contains(anXMLCar.CarClass) Then
                myClasses.Add(anXMLCar.CarClass)
                myResultsList.Add(New ClassInformationMessage(anXMLCar.CarClass, anXMLCar.CarClass))
                AtLeastOneMessage = True
            End If
        ElseIf Not myClasses.Contains("PRO") Then
            'default all unknowns to PRO
            myClasses.Add("PRO")
            myResultsList.Add(New ClassInformationMessage("PRO", "PRO"))
            AtLeastOneMessage = True
        End If

        Dim myOldCar As XMLCar = Nothing

        If myCars.TryGetValue(anXMLCar.GetHashCode, myOldCar) Then

            Dim OldDriver As XMLDriver = myOldCar.GetDriverInCar
            Dim NewDriver As XMLDriver = anXMLCar.GetDriverInCar

            ' Only acts when both the stored and the new car mark a driver in the car; a driver is
            ' identified by full name here.
            If Not OldDriver Is Nothing AndAlso Not NewDriver Is Nothing AndAlso OldDriver.LastName <> NewDriver.LastName Then
                myResultsList.Add(New DriverMessage(NewDriver.FirstName, NewDriver.LastName, anXMLCar.CarNumber, True))
                myOldCar.UpdateDriverInCar(NewDriver.LastName)
                AtLeastOneMessage = True
            End If


        Else
            'add to the current list
            myCars.Add(anXMLCar.GetHashCode, anXMLCar)

            'generate the relevant messages
            myResultsList.Add(New CompetitorMessage(anXMLCar.CarNumber, anXMLCar.CarNumber, 0, 0, If(anXMLCar.CarClass = "Unknown", "PRO", anXMLCar.CarClass), anXMLCar.TeamName, anXMLCar.CarMake))


            For Each curDriver As XMLDriver In anXMLCar.Drivers
                myResultsList.Add(New DriverMessage(curDriver.FirstName, curDriver.LastName, anXMLCar.CarNumber, curDriver.IsInCar))
            Next

            AtLeastOneMessage = True
        End If


        If AtLeastOneMessage Then
            myResultsList.Insert(0, New RawTextMessage(anXMLCar.XMLTagString))
        End If

        Return myResultsList.ToArray
    End Function

    ''' <summary>
    ''' Matches on both name fields. ReadDriverElem stores the full name in LastName and leaves
    ''' FirstName empty, so in effect this compares full names.
    ''' </summary>
    Private Function CarContainsDriver(aListOfDrivers As List(Of XMLDriver), aDriver As XMLDriver) As Boolean
        For Each curDriver As XMLDriver In aListOfDrivers
            If curDriver.LastName = aDriver.LastName AndAlso curDriver.FirstName = aDriver.FirstName Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Reads one driver element. Both First and Last children must exist and must not both be
    ''' empty. First "X" and Last "Y" give LastName "X Y". A missing or non-numeric Id falls back to
    ''' the driver's position, 1 to 4.
    ''' </summary>
    Private Function ReadDriverElem(aDriverElem As XElement, aDefaultId As Integer) As XMLDriver
        If aDriverElem Is Nothing Then
            Return Nothing
        Else
            Dim myDriverFirstNameElem As XElement = aDriverElem.Element("First")
            Dim myDriverLastNameElem As XElement = aDriverElem.Element("Last")

            If myDriverFirstNameElem Is Nothing OrElse myDriverLastNameElem Is Nothing Then
                Return Nothing
            ElseIf myDriverFirstNameElem.Value = "" AndAlso myDriverLastNameElem.Value = "" Then
                Return Nothing
            End If

            Dim myDriver As New XMLDriver("", Guid.Empty)
            myDriver.LastName = myDriverFirstNameElem.Value & " " & myDriverLastNameElem.Value
            myDriver.FirstName = ""

            Dim myDriverIdElem = aDriverElem.Element("Id")

            If Not myDriverIdElem Is Nothing Then
                Dim i As Integer = aDefaultId
                If Integer.TryParse(myDriverIdElem.Value, i) Then
                    myDriver.DriverId = i
                Else
                    myDriver.DriverId = aDefaultId
                End If
            Else
                myDriver.DriverId = aDefaultId
            End If

            Return myDriver
        End If
    End Function


    ''' <summary>
    ''' Builds the track message: three fixed sectors, then the I1, I2 and F loops, the on-track
    ''' loops, the configured and discovered speed traps, the feed manager's traps and sectors, and
    ''' the pit loops. Loop indexes run in order of insertion. With loop "m1" and trap "v1" the
    ''' order is I1 0, I2 1, F 2, M1 3, V1 4, PitIn 5, PitOut 6.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim mySector1 As SectorInfo = New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim mySector2 As SectorInfo = New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim mySector3 As SectorInfo = New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim mySectorList As New List(Of SectorInfo)
        mySectorList.Add(mySector1)
        mySectorList.Add(mySector2)
        mySectorList.Add(mySector3)

        Dim myLoops As New List(Of LoopInfo)
        myLoops.Add(New LoopInfo("I1", -1, myLoops.Count, TrackDefinition.eLoopType.SectorLineTime))
        myLoops.Add(New LoopInfo("I2", -1, myLoops.Count, TrackDefinition.eLoopType.SectorLineTime))
        myLoops.Add(New LoopInfo("F", -1, myLoops.Count, TrackDefinition.eLoopType.FinishLine))

        'add in any on track loops
        For count = 0 To myOnTrackLoops.Count - 1
            ' Pit passings put "pi" and "po" in this list, so they also appear here as non-scoring
            ' loops "PI" and "PO".
            myLoops.Add(New LoopInfo(myOnTrackLoops.Item(count).ToUpper, -1, myLoops.Count, TrackDefinition.eLoopType.NonScoringLoop))
        Next

        Dim myEmptySectorList As New List(Of SectorInfo)
        Dim myEmptySectionList As New List(Of SectorInfo)

        Dim mySpeedTrapList As New List(Of SpeedTrapInfo)

        For count = 0 To mySpeedTraps.Count - 1
            ' Trap names match the "NAME Spd" form used in HandleXMLSpeedTrap, and the index is
            ' the trap's position in this list.
            mySpeedTrapList.Add(New SpeedTrapInfo(mySpeedTraps(count).ToUpper + " Spd", count))
            myLoops.Add(New LoopInfo(mySpeedTraps(count).ToUpper(), -1, myLoops.Count, TrackDefinition.eLoopType.SpeedTrap))
        Next

        For Each curSpeedTrap In myFeedManager.GetSpeedTraps()
            mySpeedTrapList.Add(curSpeedTrap)
        Next

        Dim lReducedSectors As New List(Of SectorInfo)

        For Each curSector In myFeedManager.GetSectors()
            ' Feed manager sectors are deduplicated by name; the first with a given name is kept.
            If Not lReducedSectors.Any(Function(x) x.SectorName = curSector.SectorName) Then lReducedSectors.Add(curSector)
        Next

        'add the pit in and out loops for the SWT track map
        myLoops.Add(New LoopInfo("PitIn", -1, myLoops.Count, TrackDefinition.eLoopType.PitEntry))
        myLoops.Add(New LoopInfo("PitOut", -1, myLoops.Count, TrackDefinition.eLoopType.PitExit))

        Return New AdvTrackInformationMessage(mySectorList, myEmptySectorList, myEmptySectionList, mySpeedTrapList, lReducedSectors, myLoops, "Swiss Timing Track", 3000, 3, "3", False)
    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.GetInitializationMessages
        ' Replay starts without initialization messages.
        Return Nothing
    End Function

    ''' <summary>
    ''' Handles one XML element per call, its root name choosing the handler. Records are handled
    ''' immediately, so a flag affects only later passings. A threshold marker set during the
    ''' previous call goes first.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Dim myCompleteMessageList As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)
        Using M As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(streamData))

            Dim doc = XDocument.Load(M)

            If myResetTLW Then
                myResetTLW = False
                myCompleteMessageList.Add(New TrackLimitsWarningMessage(True))
            End If
            'Now process each type of message
            Select Case doc.Root.Name.ToString().ToLower()
                Case "sess"
                    Try
                        Dim myMessagesFromSessEvent() As BaseTimingMessage = HandleSESSElement(doc.Root)
                        If Not myMessagesFromSessEvent Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromSessEvent)
                    Catch ex As Exception
                        logger.Debug(ex, "{CBCDE660-2A93-447E-9D62-7243BFAF476D}", "Error processing <SESS> tag")
                    End Try

                Case "entr"
                    Try
                        Dim aNewCar As XMLCar = ProcessEntryXMLTag(doc.Root)
                        If Not aNewCar Is Nothing Then
                            Dim myMessagesFromENTR() As BaseTimingMessage = HandleXMLCars(aNewCar)
                            If Not myMessagesFromENTR Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromENTR)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{B4CB859E-599F-4BF8-AA59-B032E45936DF}", "Error processing <ENTR> tag")
                    End Try

                Case "pass"
                    Try
                        Dim myMessagesFromPASS As BaseXMLMessage() = ProcessPASSXMLTag(doc.Root, False)
                        ' Same dedup and loop or trap registration as in file parsing, applied to
                        ' the records of a single tag.
                        If myMessagesFromPASS IsNot Nothing AndAlso myMessagesFromPASS.Count > 0 AndAlso Not myXMLMessages.Contains(myMessagesFromPASS.First()) Then
                            myXMLMessages.Add(myMessagesFromPASS.First())

                            For Each myMessage In myMessagesFromPASS
                                If TypeOf myMessage Is XMLPassings Then

                                    Dim xmlPassingMessage As XMLPassings = myMessage

                                    If Not myOnTrackLoops.Contains(xmlPassingMessage.CrossingLocation) AndAlso xmlPassingMessage.CrossingLocation.ToLower <> "i1" AndAlso xmlPassingMessage.CrossingLocation.ToLower <> "i2" AndAlso xmlPassingMessage.CrossingLocation.ToLower <> "f" Then
                                        myOnTrackLoops.Add(xmlPassingMessage.CrossingLocation)
                                        myCompleteMessageList.Add(CreateDefault3SectorTrack)
                                    End If

                                    Dim myMessagesFromHandleXMLPass As BaseTimingMessage() = HandleXMLPassing(xmlPassingMessage)
                                    If Not myMessagesFromHandleXMLPass Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromHandleXMLPass.ToList)
                                ElseIf TypeOf myMessage Is XMLSpeedTrap Then
                                    Dim xmlSpeedTrapMessage As XMLSpeedTrap = myMessage

                                    If Not mySpeedTraps.Contains(xmlSpeedTrapMessage.TrapName) AndAlso xmlSpeedTrapMessage.LapNumber <> 0 Then
                                        mySpeedTraps.Add(xmlSpeedTrapMessage.TrapName)
                                        'this is a fix for new speed traps appearing without addressing them in the track info message
                                        myCompleteMessageList.Add(CreateDefault3SectorTrack)
                                    End If

                                    Dim myMessagesFromHandleXMLSpeedTrap() As BaseTimingMessage = HandleXMLSpeedTrap(myMessage)
                                    If Not myMessagesFromHandleXMLSpeedTrap Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromHandleXMLSpeedTrap.ToList)
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{E54BC64B-1282-40BF-B77E-C52EDE2B470E}", "Error processing <PASS> tag")
                    End Try

                Case "invalid"
                    Try
                        ' An INVALID root is raw text written by HandleXMLInvalid, parsed in
                        ' invalid-lap mode so it yields an XMLInvalid record.
                        Dim myMessagesFromINVALID As BaseXMLMessage() = ProcessPASSXMLTag(doc.Root, True)
                        If myMessagesFromINVALID IsNot Nothing AndAlso myMessagesFromINVALID.Count > 0 AndAlso Not myXMLMessages.Contains(myMessagesFromINVALID.First()) Then
                            myXMLMessages.Add(myMessagesFromINVALID.First())

                            For Each myMessage In myMessagesFromINVALID
                                If TypeOf myMessage Is XMLInvalid Then
                                    Dim myMessagesFromHandleXMLInvalid() As BaseTimingMessage = HandleXMLInvalid(myMessage)
                                    If Not myMessagesFromHandleXMLInvalid Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromHandleXMLInvalid.ToList)
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{45FF6F89-CAB0-4550-9981-30B98D218811}", "Error processing <INVALID> tag")
                    End Try

                Case "msge"
                    Try
                        Dim xmlMessage = ProcessMSGEXMLTag(doc.Root)
                        If xmlMessage IsNot Nothing AndAlso Not myXMLMessages.Contains(xmlMessage) Then
                            myXMLMessages.Add(xmlMessage)

                            Dim myMessagesFromXMLRaceControlMessage() As BaseTimingMessage = HandleXMLRaceControlMessage(xmlMessage)
                            If Not myMessagesFromXMLRaceControlMessage Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromXMLRaceControlMessage.ToList)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{5120AC77-25A4-4257-A279-4F745F2A1902}", "Error processing <MSGE> tag")
                    End Try


                Case "flag"
                    Try
                        'we assume that the flags cannot change once the race has finished. Otherwise, the feed could mess up...
                        Dim xmlMessage = ProcessFLAGXMLTag(doc.Root, True)
                        If xmlMessage IsNot Nothing AndAlso Not myXMLMessages.Contains(xmlMessage) Then
                            myXMLMessages.Add(xmlMessage)

                            Dim myMessagesFromXMLTrackStatus() As BaseTimingMessage = HandleXMLTrackStatus(xmlMessage)
                            If Not myMessagesFromXMLTrackStatus Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromXMLTrackStatus.ToList)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{8D044ECA-08B8-41F5-B2E5-1DC114AF9480}", "Error processing <FLAG> tag")
                    End Try

                Case "tlw"
                    Try
                        Dim xmlMessage = ProcessTLWXMLTag(doc.Root)
                        If xmlMessage IsNot Nothing AndAlso Not myXMLMessages.Contains(xmlMessage) Then
                            myXMLMessages.Add(xmlMessage)

                            Dim myMessageFromXMLTrackLimitWarning() As BaseTimingMessage = HandleTrackLimitWarningsMessage(xmlMessage)
                            If Not myMessageFromXMLTrackLimitWarning Is Nothing Then myCompleteMessageList.AddRange(myMessageFromXMLTrackLimitWarning.ToList)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{4BE4E5D0-FA22-4FCE-8107-7F7DCBF24203}", "Error processing <TLW> tag")
                    End Try
            End Select
        End Using
        Return myCompleteMessageList.ToArray

    End Function


    ''' <summary>
    ''' Returns the index of the first lap or sector crossing, or 0 when there is none, which looks
    ''' the same as a crossing at index 0.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements ITextReplayTSMessageParser.FastForwardToBeginningOfSession
        For i As Integer = 0 To completeMessageList.Count - 1
            If TypeOf completeMessageList(i) Is BasicTimeCrossingMessage OrElse
                TypeOf completeMessageList(i) Is AdvSectorTimeLineCrossing Then Return i
        Next
        Return 0
    End Function


    ''' <summary>
    ''' Replays a whole saved file with the same per-tag rules as ProcessDatabaseStream. There is no
    ''' threshold marker check, and each child node is cast to XElement, so the root must hold only
    ''' elements.
    ''' </summary>
    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        'Setup a list to hold all messages received from the event file
        Dim myCompleteMessageList As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)
        Dim doc As XDocument = XDocument.Load(aFilePath)

        For Each curElemValue As XElement In doc.Root.Nodes

            'Now process each type of message
            Select Case curElemValue.Name.ToString().ToLower()
                Case "sess"
                    Try
                        Dim myMessagesFromSessEvent() As BaseTimingMessage = HandleSESSElement(curElemValue)
                        If Not myMessagesFromSessEvent Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromSessEvent)
                    Catch ex As Exception
                        logger.Debug(ex, "{CBCDE660-2A93-447E-9D62-7243BFAF476D}", "Error processing <SESS> tag")
                    End Try

                Case "entr"
                    Try
                        Dim aNewCar As XMLCar = ProcessEntryXMLTag(curElemValue)
                        If Not aNewCar Is Nothing Then
                            Dim myMessagesFromENTR() As BaseTimingMessage = HandleXMLCars(aNewCar)
                            If Not myMessagesFromENTR Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromENTR)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{B4CB859E-599F-4BF8-AA59-B032E45936DF}", "Error processing <ENTR> tag")
                    End Try

                Case "pass"
                    Try
                        Dim myMessagesFromPASS As BaseXMLMessage() = ProcessPASSXMLTag(curElemValue, False)

                        If myMessagesFromPASS IsNot Nothing AndAlso myMessagesFromPASS.Count > 0 AndAlso Not myXMLMessages.Contains(myMessagesFromPASS.First()) Then
                            myXMLMessages.Add(myMessagesFromPASS.First())

                            For Each myMessage In myMessagesFromPASS
                                If TypeOf myMessage Is XMLPassings Then

                                    Dim xmlPassingMessage As XMLPassings = myMessage

                                    If Not myOnTrackLoops.Contains(xmlPassingMessage.CrossingLocation) AndAlso xmlPassingMessage.CrossingLocation.ToLower <> "i1" AndAlso xmlPassingMessage.CrossingLocation.ToLower <> "i2" AndAlso xmlPassingMessage.CrossingLocation.ToLower <> "f" Then
                                        myOnTrackLoops.Add(xmlPassingMessage.CrossingLocation)
                                        myCompleteMessageList.Add(CreateDefault3SectorTrack)
                                    End If

                                    Dim myMessagesFromHandleXMLPass As BaseTimingMessage() = HandleXMLPassing(xmlPassingMessage)
                                    If Not myMessagesFromHandleXMLPass Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromHandleXMLPass.ToList)
                                ElseIf TypeOf myMessage Is XMLSpeedTrap Then
                                    Dim xmlSpeedTrapMessage As XMLSpeedTrap = myMessage

                                    If Not mySpeedTraps.Contains(xmlSpeedTrapMessage.TrapName) AndAlso xmlSpeedTrapMessage.LapNumber <> 0 Then
                                        mySpeedTraps.Add(xmlSpeedTrapMessage.TrapName)
                                        'this is a fix for new speed traps appearing without addressing them in the track info message
                                        myCompleteMessageList.Add(CreateDefault3SectorTrack)
                                    End If

                                    Dim myMessagesFromHandleXMLSpeedTrap() As BaseTimingMessage = HandleXMLSpeedTrap(myMessage)
                                    If Not myMessagesFromHandleXMLSpeedTrap Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromHandleXMLSpeedTrap.ToList)
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{E54BC64B-1282-40BF-B77E-C52EDE2B470E}", "Error processing <PASS> tag")
                    End Try

                Case "invalid"
                    Try
                        Dim myMessagesFromINVALID As BaseXMLMessage() = ProcessPASSXMLTag(curElemValue, True)
                        If myMessagesFromINVALID IsNot Nothing AndAlso myMessagesFromINVALID.Count > 0 AndAlso Not myXMLMessages.Contains(myMessagesFromINVALID.First()) Then
                            myXMLMessages.Add(myMessagesFromINVALID.First())

                            For Each myMessage In myMessagesFromINVALID
                                If TypeOf myMessage Is XMLInvalid Then
                                    Dim myMessagesFromHandleXMLInvalid() As BaseTimingMessage = HandleXMLInvalid(myMessage)
                                    If Not myMessagesFromHandleXMLInvalid Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromHandleXMLInvalid.ToList)
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{45FF6F89-CAB0-4550-9981-30B98D218811}", "Error processing <INVALID> tag")
                    End Try

                Case "msge"
                    Try
                        Dim xmlMessage = ProcessMSGEXMLTag(curElemValue)
                        If xmlMessage IsNot Nothing AndAlso Not myXMLMessages.Contains(xmlMessage) Then
                            myXMLMessages.Add(xmlMessage)

                            Dim myMessagesFromXMLRaceControlMessage() As BaseTimingMessage = HandleXMLRaceControlMessage(xmlMessage)
                            If Not myMessagesFromXMLRaceControlMessage Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromXMLRaceControlMessage.ToList)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{5120AC77-25A4-4257-A279-4F745F2A1902}", "Error processing <MSGE> tag")
                    End Try


                Case "flag"
                    Try
                        'we assume that the flags cannot change once the race has finished. Otherwise, the feed could mess up...
                        Dim xmlMessage = ProcessFLAGXMLTag(curElemValue, True)
                        If xmlMessage IsNot Nothing AndAlso Not myXMLMessages.Contains(xmlMessage) Then
                            myXMLMessages.Add(xmlMessage)

                            Dim myMessagesFromXMLTrackStatus() As BaseTimingMessage = HandleXMLTrackStatus(xmlMessage)
                            If Not myMessagesFromXMLTrackStatus Is Nothing Then myCompleteMessageList.AddRange(myMessagesFromXMLTrackStatus.ToList)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{8D044ECA-08B8-41F5-B2E5-1DC114AF9480}", "Error processing <FLAG> tag")
                    End Try

                Case "tlw"
                    Try
                        Dim xmlMessage = ProcessTLWXMLTag(curElemValue)
                        If xmlMessage IsNot Nothing AndAlso Not myXMLMessages.Contains(xmlMessage) Then
                            myXMLMessages.Add(xmlMessage)

                            Dim myMessageFromXMLTrackLimitWarning() As BaseTimingMessage = HandleTrackLimitWarningsMessage(xmlMessage)
                            If Not myMessageFromXMLTrackLimitWarning Is Nothing Then myCompleteMessageList.AddRange(myMessageFromXMLTrackLimitWarning.ToList)
                        End If
                    Catch ex As Exception
                        logger.Debug(ex, "{B7BD3083-478E-4C56-91D1-D88ED7D5CBE3}", "Error processing <TLW> tag")
                    End Try
            End Select
        Next
        Return myCompleteMessageList.ToArray

    End Function

    ''' <summary>
    ''' One poll: resolve the folder, read a newer entry list, then either do a full read on a new
    ''' folder or read the Changes files and, every myInvalidedLapsPeriod polls, run an invalid-lap
    ''' scan. Returns Nothing when the folder cannot be resolved or, with WinSCP, listed.
    ''' </summary>
    Public Function ProcessStream(anFtpClient As IHHFtpWebDAVClient) As BaseTimingMessage() Implements IFtpWebDAVTSMessageParser.ProcessStream

        'Setup a list to hold all messages received from the event file
        Dim myCompleteMessageList As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)

        'Work out the proper "working directory" if we are looking for the "newest"
        'i.e. is the working directory for the stream all the newest stuff
        Dim newWorkingDirectory As String = GetWorkingDirectory(myWorkingDirectory, anFtpClient)
        If newWorkingDirectory Is Nothing Then Return Nothing


        'Get the directory listing for "changes" & "fullversion"
        Dim AreWeOnANewDirectory As Boolean = (myMostRecentWorkingDirectory <> newWorkingDirectory)
        ' A new folder forces its entry list to be read, whatever number was reached in the
        ' previous folder.
        If AreWeOnANewDirectory Then myMostRecentEntryList = -1

        ' Read entry list for new directory.
        Dim myResults As BaseTimingMessage()
        If TypeOf anFtpClient Is HHWinSCPFtpClient Then
            Try

                ' Check if directory exists
                If Not anFtpClient.Session.FileExists(newWorkingDirectory) Then
                    logger.DebugExt("{E5C6A8F1-9B4E-4C2E-8D3A-1F2B3C4D5E6F}", "Working directory does not exist: " & newWorkingDirectory)
                    RaiseEvent ErrorReceivedFromTSServer(Me, New ErrorReceivedFromTSServerEventArgs("Working directory does not exist: " & newWorkingDirectory, myInterfaceID.ToString))
                    Return Nothing
                End If

                ' Get directory listing using native WinSCP method
                Dim myDirectoryListing As List(Of String) = (From fileInfo In anFtpClient.Session.EnumerateRemoteFiles(newWorkingDirectory, "*ENTRY_LIST_V_*", WinSCP.EnumerationOptions.None)
                                                       Select fileInfo.FullName).ToList()
                myResults = ReadEntryList(myDirectoryListing, anFtpClient)
            Catch ex As System.Exception
                logger.Debug(ex, "{E5C6A8F1-9B4E-4C2E-8D3A-1F2B3C4D5E6F}", "Error enumerating remote files in directory: " & newWorkingDirectory)
                RaiseEvent ErrorReceivedFromTSServer(Me, New ErrorReceivedFromTSServerEventArgs("Error listing directory: " & ex.Message, myInterfaceID.ToString))
                Return Nothing
            End Try
        Else
            ' Non-WinSCP directory listing
            myResults = ReadEntryList(anFtpClient.GetNameListing(newWorkingDirectory), anFtpClient)
        End If
        If Not myResults Is Nothing Then myCompleteMessageList.AddRange(myResults)

        ' If we have a new directory, get new FullVersion file and read through all the stuff in the Changes directory
        If AreWeOnANewDirectory Then
            'In this case, check whether the session has in fact moved to a new directory, i.e. the entry list has changed
            If myResults Is Nothing OrElse myResults.Any = False Then
                'We have a new directory but no race change (no new entry file, so ignore the session.
                Return myCompleteMessageList.ToArray
            End If

            Dim myNewSessionResults As BaseTimingMessage() = ReadFullTimingData(newWorkingDirectory, anFtpClient, False)
            If Not myNewSessionResults Is Nothing Then myCompleteMessageList.AddRange(myNewSessionResults)
            ' Set only after the full read, so a failed full read leaves the next poll on the
            ' new-folder path.
            myMostRecentWorkingDirectory = newWorkingDirectory
        Else
            Dim myNewSessionResults As BaseTimingMessage() = ReadMostRecentChangesFiles(newWorkingDirectory, anFtpClient)
            If Not myNewSessionResults Is Nothing Then myCompleteMessageList.AddRange(myNewSessionResults)
            'run at the user specified nomination
            If myInvalidedLapsPeriod > 0 AndAlso myCounter Mod myInvalidedLapsPeriod = 0 Then
                myNewSessionResults = ReadFullTimingData(newWorkingDirectory, anFtpClient, True)
                If Not myNewSessionResults Is Nothing Then myCompleteMessageList.AddRange(myNewSessionResults)
            End If
            myCounter += 1
        End If

        Return myCompleteMessageList.ToArray
    End Function

    ''' <summary>
    ''' Lets code outside the class raise the same error event, with any message and socket id.
    ''' </summary>
    Public Sub RaiseErrorReceivedFromTSServer(message As String, socketId As String) Implements IFtpWebDAVTSMessageParser.RaiseErrorReceivedFromTSServer
        RaiseEvent ErrorReceivedFromTSServer(Me, New ErrorReceivedFromTSServerEventArgs(message, socketId))
    End Sub

    ''' <summary>
    ''' Driver of a car. The whole name is kept in LastName, and DriverId is matched against the DR
    ''' value of passings.
    ''' </summary>
    Public Class XMLDriver
        Inherits BaseXMLMessage

        Public Property FirstName As String = ""
        Public Property LastName As String = ""
        Public Property IsInCar As Boolean = False
        Public Property DriverId As Integer = 0

        Public Sub New(anXMLTagString As String, anID As Guid)
            MyBase.New(anXMLTagString, anID)
        End Sub
    End Class

    ''' <summary>
    ''' Invalid-lap record built only in invalid-lap mode; its ID is the PASS tag's.
    ''' </summary>
    Public Class XMLInvalid
        Inherits BaseXMLMessage

        Public Property CarID As String = ""
        Public Property TimeOfDay As DateTime
        ''' <summary>
        ''' Kept as Double and converted with CInt when the deleted-lap message is built.
        ''' </summary>
        Public Property LapNumber As Double = -1
        Public Property LapTime As Double = -1
        Public Property IsValid As Boolean = True

        Public Sub New(anXMLTagString As String, anID As Guid)
            MyBase.New(anXMLTagString, anID)
        End Sub
    End Class

    ''' <summary>
    ''' Passing record; the -1 defaults mean the value was absent or unparsable.
    ''' </summary>
    Public Class XMLPassings
        Inherits BaseXMLMessage

        Public Property CarID As String = ""
        Public Property TimeOfDay As DateTime
        Public Property SectorTime As Double = -1
        Public Property LapTime As Double = -1
        Public Property CrossingLocation As String = ""
        Public Property LapNumber As Integer = -1
        Public Property DriverID As Integer = -1
        Public Property IsValid As Boolean = True

        Public Sub New(anXMLTagString As String, anID As Guid)
            MyBase.New(anXMLTagString, anID)
        End Sub
    End Class

    ''' <summary>
    ''' Speed measured at a loop, named after the passing's lower-case crossing location.
    ''' </summary>
    Private Class XMLSpeedTrap
        Inherits BaseXMLMessage

        Public Property CarID As String = ""
        Public Property TimeOfDay As DateTime
        Public Property TrapSpeed As Double = -1
        Public Property TrapName As String = ""
        Public Property LapNumber As Integer = -1

        Public Sub New(anXMLTagString As String, anID As Guid)
            MyBase.New(anXMLTagString, anID)
        End Sub
    End Class

    Private Class XMLRaceControlMessage
        Inherits BaseXMLMessage

        Public Property TimeOfDay As DateTime
        Public Property MessageString As String

        Public Sub New(anXMLTagString As String, anID As Guid)
            MyBase.New(anXMLTagString, anID)
        End Sub
    End Class

    ''' <summary>
    ''' Track limits warning; CornerNumber is 0 when TID is not an integer.
    ''' </summary>
    Private Class XMLTrackLimitWarnings
        Inherits BaseXMLMessage

        Public Property TimeOfDay As DateTime
        Public Property CarID As String
        Public Property CornerNumber As Integer

        Public Sub New(anXMLTagString As String, anID As Guid)
            MyBase.New(anXMLTagString, anID)
        End Sub
    End Class

    ''' <summary>
    ''' Entry-list car. Equality and hash come from CarNumber rather than the base ID, which is
    ''' empty for every car, so HandleXMLCars can find a car by its number.
    ''' </summary>
    Public Class XMLCar
        Inherits BaseXMLMessage

        Public Property Drivers As List(Of XMLDriver)
        Public Property CarNumber As String
        Public Property CarClass As String
        Public Property CarMake As String
        Public Property TeamName As String

        Public Sub New(anXMLTagString As String, anID As Guid)
            MyBase.New(anXMLTagString, anID)
            Drivers = New List(Of XMLDriver)
        End Sub

        Public Overrides Function GetHashCode() As Integer
            ' Throws if CarNumber is Nothing; ProcessEntryXMLTag always sets it from Bib before
            ' the car is stored.
            Return CarNumber.GetHashCode
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is XMLCar Then Return False

            Dim otherCar As XMLCar = obj
            Return otherCar.CarNumber = CarNumber

        End Function

        ''' <summary>
        ''' First driver marked as in the car, or Nothing when none is.
        ''' </summary>
        Public Function GetDriverInCar() As XMLDriver
            For Each curDriver As XMLDriver In Drivers
                If curDriver.IsInCar Then Return curDriver
            Next

            Return Nothing

        End Function

        ''' <summary>
        ''' Driver whose DriverId equals the index. When none matches and the flag is set, the first
        ''' driver is used, and Nothing is returned for a car with no drivers.
        ''' </summary>
        Public Function GetDriverByIndex(aDriverIndex As Integer, anIsDTM As Boolean) As XMLDriver
            Dim driver = Drivers.FirstOrDefault(Function(x) x.DriverId = aDriverIndex)

            If driver Is Nothing Then
                If (anIsDTM AndAlso Drivers.Count > 0) Then
                    driver = Drivers.Item(0)
                End If
            End If

            Return driver
        End Function

        ''' <summary>
        ''' Marks every driver whose LastName equals the name and clears the mark on all others.
        ''' </summary>
        Public Sub UpdateDriverInCar(aNewDriverName As String)
            For Each curDriver As XMLDriver In Drivers
                If curDriver.LastName = aNewDriverName Then
                    curDriver.IsInCar = True
                Else
                    curDriver.IsInCar = False
                End If
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return CarNumber

        End Function

    End Class

    ''' <summary>
    ''' Extent of a flag. ProcessFLAGXMLTag sets Corner, TrackSector or FullTrack from LV, and an
    ''' unrecognised LV leaves None.
    ''' </summary>
    Public Enum eTrackStatusType
        None = 0
        Corner = 1
        MarshallSector = 2
        TrackSector = 3
        FullTrack = 4
    End Enum

    ''' <summary>
    ''' Parsed FLAG element. ClockStopped is True only for a red flag that also stops the session
    ''' clock.
    ''' </summary>
    Public Class XMLTrackStatus
        Inherits BaseXMLMessage

        Public Property TimeOfDay As DateTime
        Public Property TrackStatus As eTrackStatus
        Public Property TrackStatusType As eTrackStatusType
        Public Property TrackStatusLocation As String
        Public Property ClockStopped As Boolean = False

        Public Sub New(anXMLTagString As String, anID As Guid)
            MyBase.New(anXMLTagString, anID)
        End Sub

    End Class

    ''' <summary>
    ''' Base of every parsed record. It keeps the element's text and compares and hashes by the
    ''' element's ID, which drives the dedup set.
    ''' </summary>
    Public Class BaseXMLMessage

        Public ReadOnly Property XMLTagString As String
            Get
                Return myXMLTagString
            End Get
        End Property

        Private ReadOnly Property ID As Guid
            Get
                Return myID
            End Get
        End Property

        Private myXMLTagString As String
        Private myHash As Integer
        Private myID As Guid

        Public Sub New(anXMLTagString As String, anID As Guid)
            myXMLTagString = anXMLTagString
            myID = anID
            ' The hash is taken once from the ID, which never changes after construction.
            myHash = myID.GetHashCode
        End Sub

        Public Overrides Function GetHashCode() As Integer
            Return myHash
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean

            ' Objects that are not parsed records never compare equal.
            If Not GetType(BaseXMLMessage).IsAssignableFrom(obj.GetType) Then Return False

            ' When the argument is an invalid-lap record, equality also requires this instance to
            ' be one, so a stored passing does not match an invalid record with the same ID.
            If GetType(XMLInvalid).IsAssignableFrom(obj.GetType) AndAlso Not GetType(XMLInvalid).IsAssignableFrom(Me.GetType()) Then
                Return False
            End If

            Return CType(obj, BaseXMLMessage).ID = ID

        End Function

    End Class

End Class
