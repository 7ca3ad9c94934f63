Imports BrivoVik.Core.CS
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions
Imports Newtonsoft.Json
Imports ValraviaSDK.ValraviaSDKLibrary
Imports ValraviaSDK.Objects

''' <summary>
''' This is a class that connects to a Valravia X2 Server and then monitors passings and sends them
''' to the TandSProvider results.
''' It needs the configuration of x2 server: loops, sectors and which car ID's correspond to which cars
''' </summary>
''' <remarks></remarks>
Public Class ValraViaX2Interface
    Implements ICommunicationInterface

    Private Shared ReadOnly logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(
GetType(ExtendedLogger))

    Private ReadOnly myConnectionStatusLockObject As New Object
    Private ReadOnly myIsRunningLock As New Object

    Private Shared ReadOnly myProtocolID As Guid = Guid.Parse("{39E2AAA6-0969-456C-AFF7-C80BDFF676DC}")

    ''' <summary>
    ''' Event that is raised when the connection status changes
    ''' </summary>
    Public Event ConnectionStatusChanged(sender As Object, e As CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

    Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            Dim aList As New List(Of CommunicationInterfaceConnectionStatusChangedItem)
            SyncLock myConnectionStatusLockObject
                ' Always a single item, read under the lock so the status and its message
                ' belong together.
                aList.Add(New CommunicationInterfaceConnectionStatusChangedItem(myHHConnectionStatus, "",
                                                                                 myConnectionErrorMessage))
            End SyncLock
            Return aList
        End Get
    End Property

    Private ReadOnly myTandSMessageReceiver As ITandSMessageRecevier

    Private myUserName As String = "user@mail.example"
    Private myPassword As String = "YOUR_PASSWORD"
    Private myHost As String = "203.0.113.10"
    Private myConfigFilePath As String = ""
    Private mySessionStartTime As DateTime
    Private mySDK As SDK
    Private myMTA As MTA 'main X2 interface

    Private mySessionType As Enums.eSessionType = Enums.eSessionType.Practice
    Private myForcedSessionName As String = ""

    Private mySkipX2Cars As Boolean = False    'do we send info on all cars processed

    Private myX2Config As New X2ConfigDefinition2
    Private mySessionName As String = ""

    Private myReadSessionHistory As Boolean = False

    Private mySDKProcessMessageTimer As System.Threading.Timer
    Private myGetSessionDataTimer As System.Threading.Timer

    ''' <summary>
    ''' Car numbers and transponder IDs whose competitor messages have been sent; never cleared.
    ''' </summary>
    Private myKnownCars As New HashSet(Of String)

    Private myIsRunning As Boolean = False

    Private myCars As New Dictionary(Of String, Car)

    ''' <summary>
    ''' Per-car state kept across passings. MostRecentSessionTimes maps a loop name to the
    ''' session seconds of the car's latest crossing there.
    ''' </summary>
    Private Class Car
        Property CarId As String
        Public MostRecentSessionTimes As New Dictionary(Of String, Double)
    End Class

    '' keeps track of which cars have a pit in and need a pit out
    Protected myListOfCarsThatNeedPitOutCrossing As New List(Of String)

    ''' <summary>
    ''' Creates an instance of this intervace that connects to the X2server in X2config, and then
    ''' interfaces and sends output to aTandSMessageRecevier
    ''' </summary>
    ''' <param name="aTandSMessageReceiver">Where all output is to go</param>
    ''' <param name="aHost">The IP address or name of the X2 server</param>
    ''' <param name="anUserName">The username to use when connecting to X2 server</param>
    ''' <param name="aPassword">The password for the X2 server</param>
    ''' <param name="aX2Config">The configuration to use: loops, sectors, cars, drivers, etc</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aTandSMessageReceiver As ITandSMessageRecevier,
                   ByVal aHost As String,
                   ByVal anUserName As String,
                   ByVal aPassword As String,
                   ByVal aX2Config As X2ConfigDefinition2,
                   ByVal aStartTime As Date,
                   ByVal anIsRaceMode As Boolean,
                   ByVal aForcedSessionName As String,
                   ByVal aSkipX2Cars As Boolean)
        myTandSMessageReceiver = aTandSMessageReceiver
        myHost = aHost
        myUserName = anUserName
        myPassword = aPassword
        myX2Config = aX2Config
        ' This constructor takes no parser argument, so one is built here.
        myMessageParser = New X2MessageParser(Nothing)
        If (anIsRaceMode = True) Then mySessionType = Enums.eSessionType.Race
        myForcedSessionName = aForcedSessionName

        RefreshConfigurationMessages()

        mySessionStartTime = aStartTime
        mySkipX2Cars = aSkipX2Cars
    End Sub

    Public Sub New(aTandSMessageReceiver As ITandSMessageRecevier,
                   aMessageParser As IMessageParser,
                   aSocketConnectionInformation As SocketConnectionInformation,
                   ByVal anOptions As CommunicationInterfaceOptions)

        myTandSMessageReceiver = aTandSMessageReceiver
        myMessageParser = aMessageParser
        myHost = aSocketConnectionInformation.Host

        Try
            If anOptions IsNot Nothing Then
                If anOptions.AdditionalConnectionInformation.ContainsKey("Username") Then
                    myUserName = anOptions.AdditionalConnectionInformation.Item("Username")
                End If
                If anOptions.AdditionalConnectionInformation.ContainsKey("Password") Then
                    myPassword = anOptions.AdditionalConnectionInformation.Item("Password")
                End If
                If anOptions.AdditionalConnectionInformation.ContainsKey("X2 Config File Path") Then
                    myConfigFilePath = anOptions.AdditionalConnectionInformation.Item("X2 Config File Path")
                    ' A missing file or bad JSON is logged here, and the start time and history
                    ' options read after it are still applied.
                    Try
                        Dim jsonText As String = System.IO.File.ReadAllText(myConfigFilePath)
                        myX2Config = JsonConvert.DeserializeObject(Of X2ConfigDefinition2)(jsonText)
                        RefreshConfigurationMessages()
                    Catch ex As Exception
                        logger.Error(ex, "{7D2E4A91-3C5B-4F08-9A6E-2B1C8D5F4E73}",
                                     "Error reading the X2 config file")
                    End Try
                End If
                If anOptions.AdditionalConnectionInformation.ContainsKey("Session Start Time") Then
                    ' The text must match this exact format. On failure TryParseExact sets
                    ' mySessionStartTime to DateTime.MinValue, and session times then become
                    ' very large.
                    DateTime.TryParseExact(anOptions.AdditionalConnectionInformation.Item("Session Start Time"), "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeLocal, mySessionStartTime)
                End If
                If anOptions.AdditionalConnectionInformation.ContainsKey("Read Session History") Then
                    ' Only "true" in any casing enables history; any other value leaves it
                    ' False.
                    If anOptions.AdditionalConnectionInformation.Item("Read Session History").ToLower = "true" Then
                        myReadSessionHistory = True
                    End If
                End If
            End If
        Catch ex As Exception
            logger.Error(ex, "{0BE050C5-6B38-44C5-89AA-0FC029BCB77F}",
                         "Error processing the CommunicationInterfaceOptions")

        End Try
    End Sub

    Private myMessageParser As IMessageParser

    Public ReadOnly Property MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
        Get
            Return myMessageParser
        End Get
    End Property

    Public Sub RefreshConfigurationMessages()
        ' add the config and track messages
        Dim aMessages As New List(Of BaseTimingMessage)
        For Each aCar In myX2Config.ManualCarDefinitions
            aMessages.AddRange(GetManualCarMessages(aCar, False))
        Next
        ' Sends the class, a competitor with status Unknown, and a driver for every manual
        ' car.
        myTandSMessageReceiver.AddMessagesToQueue(aMessages)
    End Sub

    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface

        Dim aReturnValue As Boolean
        'Connect to X2 server
        'create SDK, note: this has to be called through the main thread, in a blocking GUI application.
        mySDK = SDK.CreateSDK("BrivoVik")

        'create the MTA (connection to X2 server) this will start worker thread
        myMTA = mySDK.CreateMTA()

        ' Set the notify handlers (where to send output)
        myMTA.NotifyConnectHandlers = New ValraviaSDK.NotifyHandlers.OnNotifyConnectHandler(AddressOf NotifyConnection)
        myMTA.NotifyConnectionStateHandlers = New ValraviaSDK.NotifyHandlers.OnNotifyConnectionStateHandler(AddressOf _
                HandleNotifyConnectionStateHandlers)

        ' And we want to be notified of following data:
        myMTA.SubscribeToObjectData(MTAOBJECTDATA.MTAOBJECTDATA_SYSTEM_SETUP)
        myMTA.SubscribeToObjectData(MTAOBJECTDATA.MTAOBJECTDATA_LOOP)
        myMTA.SubscribeToObjectData(MTAOBJECTDATA.MTAOBJECTDATA_COMPETITOR)
        myMTA.SubscribeToObjectData(MTAOBJECTDATA.MTAOBJECTDATA_SESSION_COMMANDS_STATUS)

        'Connect to the X2 server
        logger.InfoExt("{6AAB92B1-754B-4357-8B78-31F5A6A7198D}",
                           String.Format("Connecting to X2 server: {0} (user: {1}, readHistory: {2})", myHost,
                                         myUserName, myReadSessionHistory))
        Dim res = myMTA.Connect(myHost, myUserName, myPassword)
        logger.InfoExt("{9A574927-6F2A-4C26-B50B-4CBAA6FF4211}", String.Format("myMTA.Connect result: {0}", res))

        myIsRunning = True

        ' One-shot timer (period -1) that re-arms itself after each ProcessMessageQueue call,
        ' so ticks never overlap however long processing takes.
        mySDKProcessMessageTimer = New System.Threading.Timer(AddressOf ProcessSDKMessageTimerTick, Nothing, 100, -1)

        ' Created disabled; the synchronous poll further down arms it.
        myGetSessionDataTimer = New System.Threading.Timer(AddressOf SessionDataTimerTick, Nothing, -1, -1)

        'create an event data object to pick up data during the session. We read history for training
        Dim aData As EventData
        If myReadSessionHistory = True Then
            Try
                'GetLocalTimeAsDateTime returns the wrong time (it subtracts an hour!). So compare this time with our local time and work out the offset
                Dim aNowUTC = myMTA.GetUTCTimeAsDateTime()
                Dim aNowLocal = myMTA.GetLocalTimeAsDateTime()
                ' The server's local clock is only used through a difference, so the server's
                ' own UTC offset cancels out. Example: session start 10:00, server local now
                ' 10:30 and server UTC now 09:30 give aDiff of 30 minutes and aStartTimeUTC of
                ' 09:00.
                Dim aDiff = aNowLocal - mySessionStartTime
                Dim aStartTimeUTC = aNowUTC - aDiff

                aData = myMTA.CreateEventDataLiveWithResend(aStartTimeUTC)
            Catch ex As Exception
                logger.Error(ex, "{A4C61E2F-8B37-4D95-B0E2-6F1D3C7A9B58}", "Error creating the session history event data")
                StopInterface()
                Return False
            End Try
        Else
            aData = myMTA.CreateEventDataLive()
        End If

        ' put the passings into the aData object 
        aData.PassingContainer.NotifyHandlers = New  _
        Action(Of MDP_NOTIFY_TYPE, List(Of Passing), EventData)(AddressOf Me.NotifyPassing)

        ' subscribe for passings
        aData.SubscribeToEventData(MTAEVENTDATA.MTAEVENTDATA_PASSING, UInt32.MaxValue, False) 'subscribe for old passings.

        ' The first poll runs synchronously here, and that poll also arms the 6 second timer.
        ' It must stay after myIsRunning is set, or the tick exits early and the timer is
        ' never started.
        SessionDataTimerTick(Nothing)

        ' Set the track message
        myTandSMessageReceiver.AddSingleMessageToQueue(X2Helpers.GetTrackMessage(myX2Config))

        aReturnValue = True
        Return aReturnValue

    End Function

    ' This timer tick will try to get the competitor, loop and session information
    ' from the X2 server. This eliminates a timing issue on startup. Sometimes the information 
    ' would not be available at startup.
    Private Sub SessionDataTimerTick(state As Object)
        logger.InfoExt("{83482B7F-6D0F-461D-8512-29E9967E6854}", "SessionDataTimerTick")
        ' Both timer ticks hold this lock. Session polling and SDK message processing
        ' therefore never overlap, and StopInterface waits for a running tick to finish before
        ' disposing the SDK.
        SyncLock myIsRunningLock
            If myIsRunning = False Then Exit Sub

            ' First send the session name
            ' This timing details are dependent on a change in My Laps SDK 
            Try
                Dim aSystemSetups = myMTA.SystemSetupContainer.All
                ' Only the first system setup is used, and its Description becomes the session
                ' name. Session info and track messages are resent on every poll.
                If aSystemSetups.Count > 0 Then
                    Dim aSessionName = aSystemSetups.Item(0).Description
                    ' Overwrite the current session name (if we want to). 
                    If Not String.IsNullOrEmpty(myForcedSessionName) Then aSessionName = myForcedSessionName

                    Dim aSessionInfoMessage As SessionInfoMessage = New  _
                            SessionInfoMessage(aSessionName, aSessionName, mySessionType, MessageParser, Date.Now)
                    logger.DebugExt("{5615B267-CABA-41B6-86FF-10A47D2ECA7F}",
                                    String.Format("SessionInfoMessage sent: '{0}' type={1}", aSessionName,
                                                  mySessionType))
                    myTandSMessageReceiver.AddSingleMessageToQueue(aSessionInfoMessage)

                    ' Send the track info
                    myTandSMessageReceiver.AddSingleMessageToQueue(X2Helpers.GetTrackMessage(myX2Config))
                Else
                    logger.InfoExt("{FB218F7B-2BE9-4075-BCE0-771DF463EEA8}", "No session data on server yet")
                End If
            Catch ex As Exception
                logger.Error(ex, "{C62F19BE-42DC-4139-B848-93E8E072DDF0}", "Error reading session data")
            End Try

            ' Now send the cars
            Try
                If mySkipX2Cars = False Then
                    Dim aCompetitors = myMTA.CompetitorContainer.All
                    If aCompetitors.Count > 0 Then

                        Dim aClassesFound As New List(Of String)
                        Dim aClassMessages As New List(Of BaseTimingMessage)
                        Dim aCarMessages As New List(Of BaseTimingMessage)

                        For Each aCompetitor In aCompetitors
                            ' Classes are deduplicated within one poll but resent on every
                            ' poll, while car messages go out once per number.
                            If Not String.IsNullOrEmpty(aCompetitor.CompetitorClass) AndAlso
                           Not aClassesFound.Contains(aCompetitor.CompetitorClass) Then

                                ' first time we see this class, include it in the definitions
                                aClassesFound.Add(aCompetitor.CompetitorClass)
                                aClassMessages.Add(New ClassInformationMessage(aCompetitor.CompetitorClass,
                                                                                aCompetitor.CompetitorClass))
                            End If

                            ' Get the competitor messages
                            Dim aCompetitorMessages = GetCompetitorMessage(aCompetitor)
                            If aCompetitorMessages IsNot Nothing Then aCarMessages.AddRange(aCompetitorMessages)
                        Next

                        ' Class messages are queued before car messages so each class exists
                        ' before a car refers to it.
                        myTandSMessageReceiver.AddMessagesToQueue(aClassMessages)
                        myTandSMessageReceiver.AddMessagesToQueue(aCarMessages)
                    End If
                Else
                    logger.InfoExt("{373606B2-6911-4EBD-B46D-EE303637FDE1}", "No competitors on server")
                End If
            Catch ex As Exception
                logger.Error(ex, "{3C4E6C78-4C7F-43AB-81D3-DD7E390DB00C}", "Error reading competitor data")
            End Try

            ' Re-armed only while running, which gives a 6 second gap after each finished
            ' poll. After StopInterface the tick exits above and the timer stays idle.
            myGetSessionDataTimer.Change(6000, -1)
        End SyncLock
    End Sub

    Private Function GetManualCarMessages(item As CarDefinition, ignoreUpdate As Boolean) As BaseTimingMessage()
        Dim aReturnValue As New List(Of BaseTimingMessage)

        ' Make sure class information message is sent out first
        aReturnValue.Add(New ClassInformationMessage(item.CarCategory, item.CarCategory))

        Dim aStatus As Enums.eCarStatus = Enums.eCarStatus.Unknown
        If ignoreUpdate Then aStatus = Enums.eCarStatus.Ignore
        aReturnValue.Add(New CompetitorMessage(item.HHCarID, item.HHCarID, Enums.eOptionalBool.True, aStatus,
                                               item.CarCategory, item.TeamName, item.CarMake))

        If String.IsNullOrEmpty(item.DefaultDriver) Then
            ' Without a default driver, the car gets a driver named "Unknown".
            aReturnValue.Add(New DriverMessage("", "Unknown", item.HHCarID, True, "Unknown"))
        Else
            aReturnValue.Add(New DriverMessage("", item.DefaultDriver, item.HHCarID, True, item.DefaultDriver))
        End If
        Return aReturnValue.ToArray
    End Function

    Private Function GetCompetitorMessage(item As Competitor) As BaseTimingMessage()
        ' Messages for a competitor number go out only once. Later changes to that competitor
        ' on the server are not resent.
        If myKnownCars.Contains(item.Number) Then
            Return Nothing
        Else
            logger.InfoExt("{DC124FC7-8DF0-48D8-BDF5-51805E9FCE75}", "Processing competitor: " & item.Number)
            Dim aReturnValue As New List(Of BaseTimingMessage)
            aReturnValue.Add(New CompetitorMessage(item.Number, item.Number, Enums.eOptionalBool.True,
                                                   Enums.eCarStatus.Unknown,
                                                   If(String.IsNullOrEmpty(item.CompetitorClass), "Unknown", item.CompetitorClass), "", ""))

            If Not String.IsNullOrEmpty(item.LastName) Then
                aReturnValue.Add(New DriverMessage("", item.LastName, item.Number, True, item.LastName))
            Else
                aReturnValue.Add(New DriverMessage("", "Unknown", item.Number, True, "Unknown"))
            End If
            myKnownCars.Add(item.Number)
            Return aReturnValue.ToArray
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for any ID already sent, and callers check for that. This shares
    ''' myKnownCars with GetCompetitorMessage, so a transponder ID equal to a car number already
    ''' sent also returns Nothing.
    ''' </summary>
    Private Function GetDefaultCompetitorMessage(aTransponderId As String) As BaseTimingMessage()
        If myKnownCars.Contains(aTransponderId) Then
            Return Nothing
        Else
            logger.InfoExt("{DC124FC7-8DF0-48D8-BDF5-51805E9FCE75}", "Processing transponder ID: " & aTransponderId)
            Dim aReturnValue As New List(Of BaseTimingMessage)
            aReturnValue.Add(New CompetitorMessage(aTransponderId, aTransponderId, Enums.eOptionalBool.True,
                                                   Enums.eCarStatus.Unknown, "Unknown", "", ""))

            aReturnValue.Add(New DriverMessage("", "Unknown", aTransponderId, True, "Unknown"))
            myKnownCars.Add(aTransponderId)
            Return aReturnValue.ToArray
        End If
    End Function

    Private Sub ProcessSDKMessageTimerTick(state As Object)
        SyncLock myIsRunningLock
            If myIsRunning = False Then Exit Sub

            'this processes the SDK message queue
            mySDK.ProcessMessageQueue(True, TimeSpan.FromMilliseconds(100))
            ' Re-armed only after processing finishes. Once myIsRunning is False the tick
            ' exits before this line and the timer stops.
            mySDKProcessMessageTimer.Change(100, -1) ' reset the timer

        End SyncLock
    End Sub

    Private Sub NotifyConnection(isConnected As Boolean,
                                 subject As MTA)
        ' Converting a Boolean to String gives "True" or "False".
        logger.InfoExt("{8C9C5890-51AE-4360-AAD3-16F7D4277F22}", "NotifyConnection: " & CType(isConnected, String))
    End Sub

    Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
        logger.InfoExt("{E4158257-18D2-48AA-B7B0-118154323BA8}", "StopInterface called")
        SyncLock myIsRunningLock
            myIsRunning = False
            ' Disposing under the lock means no tick can be inside the SDK while it is
            ' disposed. Any tick that runs afterwards sees myIsRunning False and does not
            ' re-arm.
            If mySDK IsNot Nothing Then mySDK.Dispose()
        End SyncLock
        logger.InfoExt("{441647CA-C02F-4397-8DF1-B329234E1379}", "StopInterface completed")
    End Sub

    ' Notifies of passing
    Private Sub NotifyPassing(ByVal nType As MDP_NOTIFY_TYPE, ByVal passingList As List(Of Passing),
                              ByVal subject As EventData)
        logger.InfoExt("{E6F2B8D6-0535-43C1-9D16-DC0C9668B1D5}", "Passing detected")
        Try

            Dim aPassingMessages As New List(Of BaseTimingMessage)

            For Each item In passingList

                ' first process the passing time information
                Dim aCurrentCarId As String
                Dim aCarList = myMTA.CompetitorContainer.All
                ' Seconds since the configured session start. For example, a passing at
                ' 10:05:30 with a start of 10:00:00 gives 330. These values also feed
                ' MostRecentSessionTimes.
                Dim aSessionTime As Double = (item.TimeOfDayAsDateTime - mySessionStartTime).TotalSeconds
                ' Seconds since midnight; for example, 10:05:30 gives 36330.
                Dim aTimeOfDay As Double = item.TimeOfDayAsDateTime.TimeOfDay.TotalSeconds

                ' Set track status and heartbeat info
                Dim aHeartbeatMessage = New HeartbeatMessage(Enums.eTrackStatus.Unknown, -1, -1, aSessionTime,
                                                             aTimeOfDay)
                ' A heartbeat is queued for every passing, even one later skipped because
                ' mySkipX2Cars is set.
                aPassingMessages.Add(aHeartbeatMessage)

                ' See if there is a defined manual car for this passing
                Dim aManualCar = myX2Config.ManualCarDefinitions.FirstOrDefault(
                    Function(x) Not String.IsNullOrEmpty(x.MainTransponder) AndAlso
                                CDbl(x.MainTransponder) = item.TransponderID)
                If aManualCar Is Nothing Then
                    aManualCar = myX2Config.ManualCarDefinitions.FirstOrDefault(
                        Function(x) Not String.IsNullOrEmpty(x.SecondaryTransponder) AndAlso
                                    CDbl(x.SecondaryTransponder) = item.TransponderID)
                    If aManualCar IsNot Nothing Then
                        ' Continue For skips only this item; the remaining passings in
                        ' passingList and the messages already in aPassingMessages are kept.
                        ' This path is taken whenever a manual car reaches the same loop twice
                        ' in a row, for example when its main and secondary transponders are
                        ' both read there.
                        If aManualCar.LastTransponderCrossing = item.LoopID Then
                            Continue For
                        Else
                            aManualCar.LastTransponderCrossing = item.LoopID
                        End If
                    End If
                Else
                    ' Same rule for the main transponder. LastTransponderCrossing is shared by
                    ' both transponders of the car.
                    If aManualCar.LastTransponderCrossing = item.LoopID Then
                        Continue For
                    Else
                        aManualCar.LastTransponderCrossing = item.LoopID
                    End If
                End If

                aCurrentCarId = ""
                Dim bFoundCar As Boolean = False
                If aManualCar IsNot Nothing Then
                    ' We found an manual car, or group of cars. Return handle it.
                    aCurrentCarId = aManualCar.HHCarID

                    ' Send car configuration information
                    Dim aCarMessages = GetManualCarMessages(aManualCar, True)
                    If aCarMessages IsNot Nothing Then aPassingMessages.AddRange(aCarMessages)
                Else
                    ' With mySkipX2Cars set, transponders not in ManualCarDefinitions produce
                    ' no car, pit or crossing messages.
                    If mySkipX2Cars Then
                        Continue For
                    End If

                    bFoundCar = False
                    logger.InfoExt("{2f6c6257-c4a4-499b-a47c-bc7d366bf331}",
                                   "No manual car found for transponder " & item.TransponderID.ToString)

                    ' Search for a car in the x2 competitor config
                    If aCarList.Count > 0 Then
                        ' Matches either the main or the backup transponder; the first
                        ' competitor found wins.
                        Dim aMatchingCar = aCarList.FirstOrDefault(Function(x) x.MainTransponder = _
                                                                   item.TransponderID OrElse
                                                                   x.BackupTransponder =
                                                                   item.TransponderID)
                        If aMatchingCar IsNot Nothing Then
                            'prepare to record stuff for this car and send it
                            aCurrentCarId = aMatchingCar.Number
                            Dim aCarMessages = GetCompetitorMessage(aMatchingCar)
                            If aCarMessages IsNot Nothing Then aPassingMessages.AddRange(aCarMessages)
                            bFoundCar = True
                        Else
                            ' we have found cars but not this car. Maybe it was removed?
                            logger.InfoExt("{DD0D79F2-05C9-4C53-B64D-9DCCE1FED419}", "No car found")
                        End If
                    Else
                        ' No car on system
                        logger.InfoExt("{8F4E7D4C-B20D-469D-94AD-B2E60F547992}",
                                       "No competitors defined on server")
                    End If

                    If bFoundCar = False Then
                        ' No car found on car configuration, use the transponder ID as the default
                        aCurrentCarId = item.TransponderID
                        Dim aCarMessages = GetDefaultCompetitorMessage(aCurrentCarId)
                        If aCarMessages IsNot Nothing Then aPassingMessages.AddRange(aCarMessages)
                    End If
                End If

                If String.IsNullOrEmpty(aCurrentCarId) = False Then
                    ' Entries are created on a car's first passing and never removed.
                    If myCars.ContainsKey(aCurrentCarId) = False Then
                        myCars.Add(aCurrentCarId, New Car)
                    End If

                    'X2 server uses ID's instead of names. Hmmm. for some reason they want to have multiple cars with the same name
                    'and number. So we need to sort thru loops to get the name of the current loop
                    Dim aLoopList = myMTA.LoopContainer.All
                    If aLoopList.Count > 0 Then

                        Dim aCurrentLoop = aLoopList.FirstOrDefault(Function(x) x.ID = item.LoopID)
                        If aCurrentLoop IsNot Nothing Then

                            ' Process the requested loop
                            Dim aCurrentLoopName As String = aCurrentLoop.Name

                            ' Is there a Pit in?
                            If myX2Config.PitInTimeLines.Contains(aCurrentLoopName) Then
                                ' Yes this is a pit in
                                Dim aPitInMessage As PitInMessage = New PitInMessage(aCurrentCarId, aSessionTime, aTimeOfDay)
                                aPassingMessages.Add(aPitInMessage)

                                ' We need to process a pit out when we see the start finish
                                ' Add this car to the list of cars to process
                                myListOfCarsThatNeedPitOutCrossing.Add(aCurrentCarId)
                            ElseIf myX2Config.PitOutTimeLines.Contains(aCurrentLoopName) Then
                                ' Nope, this is a pit out
                                Dim aPitOutMessage As PitOutMessage = New PitOutMessage(aCurrentCarId, aSessionTime, -1, aTimeOfDay)
                                aPassingMessages.Add(aPitOutMessage)

                                If myListOfCarsThatNeedPitOutCrossing.Contains(aCurrentCarId) Then myListOfCarsThatNeedPitOutCrossing.Remove(aCurrentCarId)
                            End If

                            ' See if this is a start finish line  
                            If myX2Config.InPitStartFinishLines.Any AndAlso aCurrentLoopName = myX2Config.InPitStartFinishLines(0) Then
                                ' Use the regular start finish line
                                aCurrentLoopName = myX2Config.StartFinishLines(0)
                            End If


                            ' Is this loop generating a sector?
                            Dim aSector = myX2Config.Sectors.FirstOrDefault(Function(x) x.EndTimeLine = aCurrentLoopName)
                            If aSector IsNot Nothing Then
                                ' Check to see if this is the start finish line
                                If myListOfCarsThatNeedPitOutCrossing.Contains(aCurrentCarId) AndAlso Not myX2Config.StartFinishLines.Contains(aCurrentLoopName) Then
                                    ' The car has had a pit in, and then a pit out,but has not recrosed the start finish line before coming to the 
                                    ' sector crossing.
                                    Dim aPitOutMessage As PitOutMessage = New PitOutMessage(aCurrentCarId, aSessionTime, -1, aTimeOfDay)
                                    aPassingMessages.Add(aPitOutMessage)

                                    myListOfCarsThatNeedPitOutCrossing.Remove(aCurrentCarId)
                                End If

                                Dim aSectorCrossing As AdvSectorTimeLineCrossing = New AdvSectorTimeLineCrossing(aCurrentCarId, aCurrentLoopName, aTimeOfDay, -1,
                                                                                                                 myX2Config.StartFinishLines.Contains(aCurrentLoopName),
                                                                                                                 aSessionTime, False)
                                aPassingMessages.Add(aSectorCrossing)
                            Else
                                logger.InfoExt("{5603B3BA-7511-4A20-8EB1-8BF5286D5A5B}",
                                               "Sector is nothing: " & aCurrentLoop.Name)
                            End If


                            If myX2Config.StartFinishLines.Any AndAlso aCurrentLoopName =
                                myX2Config.StartFinishLines(0) Then

                                ' Make sure that if we find a pit in and a start finish line at the same 
                                ' position.
                                Dim isPit As Boolean = myX2Config.InPitStartFinishLines.Any AndAlso
                                aCurrentLoop.Name = myX2Config.InPitStartFinishLines(0)

                                ' Send the start finish crossing 
                                Dim aTimeLineCrossing As BasicTimeCrossingMessage = _
                                        New BasicTimeCrossingMessage(aCurrentCarId, Double.MaxValue, aSessionTime, isPit, False)
                                aPassingMessages.Add(aTimeLineCrossing)
                            End If

                            ' Is this a speed trap?
                            If myX2Config.SpeedTraps Is Nothing = False Then
                                Dim aList As IEnumerable(Of SpeedTrapDefinition) = myX2Config.SpeedTraps.
                                    Where(Function(x) x.EndTimeLine = aCurrentLoopName)
                                If aList.Count > 0 Then
                                    For Each aSpeedTrapItem In aList
                                        Dim priorTimeLine As String = aSpeedTrapItem.StartTimeLine
                                        If myCars(aCurrentCarId).MostRecentSessionTimes.ContainsKey(priorTimeLine) Then
                                            ' We can add the detection
                                            Dim aSpeedInKph As Double = aSpeedTrapItem.DistanceBetweenLines / (aSessionTime - myCars(aCurrentCarId).MostRecentSessionTimes(priorTimeLine)) * 3.6
                                            Dim m As New SpeedTrapCrossingMessage(aCurrentCarId, aSpeedTrapItem.SpeedTrapName,
                                                                                  aSpeedInKph, -1, -1, aSessionTime, True)
                                            aPassingMessages.Add(m) 'make sure to send the time of loop crossing so other calcs work
                                        End If
                                    Next
                                End If
                            End If

                            ' Record the most recent crossign.
                            If myCars(aCurrentCarId).MostRecentSessionTimes.ContainsKey(aCurrentLoopName) = False Then
                                myCars(aCurrentCarId).MostRecentSessionTimes.Add(aCurrentLoopName, aSessionTime)
                            Else
                                myCars(aCurrentCarId).MostRecentSessionTimes(aCurrentLoopName) = aSessionTime
                            End If
                        Else
                            logger.InfoExt("{C7BAB778-A2FD-4CF2-AD93-991A05C24671}", "No loop found for crossing")
                        End If
                    Else
                        logger.InfoExt("{8B8FECB2-58B7-40C2-ADBA-93B63CF00DCA}",
                                       "No loops defined on the X2 Server")
                    End If
                End If
            Next
            myTandSMessageReceiver.AddMessagesToQueue(aPassingMessages)
        Catch ex As Exception
            logger.Error(ex, "{10E5C8AB-3738-42B7-990E-0025FF0B1653}", "Error in NotifyPassing")

        End Try
    End Sub

    Private myConnectionState As CONNECTIONSTATE = CONNECTIONSTATE.CONNECTIONSTATE_NO_NET 'keeps track of last ValraVia connection state
    Private myHHConnectionStatus As eSocketConnectionStatus = eSocketConnectionStatus.NotConnected
    Private myConnectionErrorMessage As String = ""

    Private Sub HandleNotifyConnectionStateHandlers(ByVal connectionState As CONNECTIONSTATE,
                                                    ByVal subject As MTA)
        logger.InfoExt("{3B088B22-A282-438D-927F-27F6796E81CA}",
                       "HandleNotifyConnectionStateHandlers: " & CType(connectionState, String))

        ' Only changes are reported. Since the start value is NO_NET, a first NO_NET
        ' notification raises no event.
        If connectionState <> myConnectionState Then
            myConnectionState = connectionState
            'raise a connection status event for other main form object to see
            Call SetHHConnectionStateFromValraViaConnectionState()
            RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(Me.ConnectionStatus, "X2 Server"))

        End If
    End Sub

    Private Sub SetHHConnectionStateFromValraViaConnectionState()
        SyncLock myConnectionStatusLockObject
            ' States not listed keep the previous status and message. Only an authentication
            ' failure carries an error message.
            Select Case myConnectionState
                Case CONNECTIONSTATE.CONNECTIONSTATE_AUTHENTICATION_ERROR
                    myHHConnectionStatus = eSocketConnectionStatus.AuthenticationFailed
                    myConnectionErrorMessage = "Authentication failed"

                Case CONNECTIONSTATE.CONNECTIONSTATE_SERVER_ACCESSIBLE
                    myHHConnectionStatus = eSocketConnectionStatus.Connecting
                    myConnectionErrorMessage = ""

                Case CONNECTIONSTATE.CONNECTIONSTATE_AUTHENTICATION_REQUEST
                    myHHConnectionStatus = eSocketConnectionStatus.Authenticating
                    myConnectionErrorMessage = ""

                Case CONNECTIONSTATE.CONNECTIONSTATE_NO_NET
                    myHHConnectionStatus = eSocketConnectionStatus.NotConnected
                    myConnectionErrorMessage = ""

                Case CONNECTIONSTATE.CONNECTIONSTATE_SERVER_NOT_ACCESSIBLE
                    myHHConnectionStatus = eSocketConnectionStatus.NotConnected
                    myConnectionErrorMessage = ""

                Case CONNECTIONSTATE.CONNECTIONSTATE_CONNECTED
                    myHHConnectionStatus = eSocketConnectionStatus.Connected
                    myConnectionErrorMessage = ""

                ' FAILED maps to NotConnected, while NO_LICENSE and SESSION_NOT_FOUND map to
                ' ConnectionFailed.
                Case CONNECTIONSTATE.CONNECTIONSTATE_FAILED
                    myHHConnectionStatus = eSocketConnectionStatus.NotConnected
                    myConnectionErrorMessage = ""
                Case CONNECTIONSTATE.CONNECTIONSTATE_NO_LICENSE
                    myHHConnectionStatus = eSocketConnectionStatus.ConnectionFailed
                    myConnectionErrorMessage = ""
                Case CONNECTIONSTATE.CONNECTIONSTATE_SESSION_NOT_FOUND
                    myHHConnectionStatus = eSocketConnectionStatus.ConnectionFailed
                    myConnectionErrorMessage = ""
            End Select
        End SyncLock
    End Sub

End Class
