' Turns a timing feed into timing messages and answers socket connections with an authentication
' message. The feed can arrive as live socket text, replayed database text or a text file. Each
' entry point sets the replay flag and hands its text to one shared routine. That routine passes
' the text through a receive buffer built with the "<EOM>" marker and deserializes each piece: as
' JSON when it begins with "{", as a compressed message otherwise. It then filters the message,
' sends loop crossings to the feed manager for extra messages and appends a raw text copy. Options
' read by the constructor decide GPS recording, history on first connect, and whether track
' configuration is rebuilt from the feed manager and configured micro sectors.
Imports System.IO
Imports BeldeVel.Core.Logging
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.MessageSerialization
Imports Newtonsoft.Json

<TSMessageParser("{CAF7608F-FB53-4A77-BC91-4C4FB212FB77}", "BrivoVik", "1.0.0")>
Public Class BrivoVikJSONInterface
    Implements ISocketTSMessageParser
    Implements IDatabaseReplayTSMessageParser
    Implements ITextReplayTSMessageParser

    ''' <summary>
    ''' Only initialized by the constructor that receives non-null options, so with the
    ''' parameterless constructor its sector, speed trap and loop crossing calls run on an
    ''' uninitialized manager.
    ''' </summary>
    Protected myFeedManager As New BaseDoubleFeedManager
    Private myRecordGPS As Boolean = False
    Private myOverrideTrackConfig As Boolean = False
    Private myListOfMicroSectorDefinitions As New List(Of MicroSectorDefinition)

    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer
    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = CType(CObj(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)
    ''' <summary>
    ''' Raw text of the latest EventMessage, kept so it can be re-emitted just before each
    ''' SessionInfoMessage's raw copy.
    ''' </summary>
    Private mySavedEventMessage As String
    ''' <summary>
    ''' Built with the same "&lt;EOM&gt;" marker that this class appends to outgoing authentication
    ''' text and to raw text copies.
    ''' </summary>
    Private myStringReceiveBuffer As New StringReceiveBuffer("<EOM>")
    Private myConnectionOptions As CommunicationInterfaceOptions = Nothing
    Private myReadHistoricalDataOnStart As Boolean = False
    ''' <summary>
    ''' Separates the first connection, which requests full or live-only data, from reconnections,
    ''' which request resubscription.
    ''' </summary>
    Private myHasConnectedOnce As Boolean = False
    ''' <summary>
    ''' TypeNameHandling.All lets incoming JSON name its own types, and the binder below limits
    ''' which of those names can resolve.
    ''' </summary>
    Private mySerializerSettings As New JsonSerializerSettings() With {.TypeNameHandling = TypeNameHandling.All, .SerializationBinder = New TimingMessageSerializationBinder()}
    ''' <summary>
    ''' Written by each public entry point before it calls the shared routine, so the routine's
    ''' handling of reset messages depends on which entry point ran last.
    ''' </summary>
    Private myIsReplay As Boolean
    Public ReadOnly Property Timeout As Integer Implements IBaseSocketTSMessageParser.Timeout
        Get
            ' Fixed value of 10000, not taken from the connection options.
            Return 10 * 1000
        End Get
    End Property

    Public Sub New()

    End Sub


    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        If aConnectionOptions IsNot Nothing Then
            myConnectionOptions = aConnectionOptions

            ' Keys are compared in lower case, so "Read History" and "read history" match the same
            ' case; unknown keys are ignored.
            For Each aSingleOption In myConnectionOptions.AdditionalConnectionInformation
                Select Case aSingleOption.Key.ToLower
                    Case "read history"
                        If aSingleOption.Value IsNot Nothing Then
                            ' Only a value equal to "true" in any letter case sets the flag; any
                            ' other text clears it, and a null value leaves the default false.
                            myReadHistoricalDataOnStart = aSingleOption.Value.ToLower = "true"
                        End If
                    Case "record gps"
                        If aSingleOption.Value IsNot Nothing Then
                            myRecordGPS = aSingleOption.Value.ToLower = "true"
                        End If
                    Case "override track config"
                        If aSingleOption.Value IsNot Nothing Then
                            myOverrideTrackConfig = aSingleOption.Value.ToLower = "true"
                        End If
                    Case "micro sectors"
                        ' Cleared before parsing, so if the key appears more than once only the
                        ' last value's sectors remain.
                        myListOfMicroSectorDefinitions.Clear()
                        If aSingleOption.Value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(aSingleOption.Value) Then

                            'Expected format is: Name,StartLine,EndLine;
                            Dim ThisMicroSector() As String = aSingleOption.Value.Split(";")
                            ' For "A,1,2;3,4;" the entries give A(1,2) and MS2(3,4); the trailing
                            ' empty entry has one field and is skipped. The generated name uses
                            ' the entry's position, so skipped entries still advance the
                            ' numbering.
                            For MicroSectorIndex As Integer = 0 To ThisMicroSector.Count() - 1
                                Dim SectorFields = ThisMicroSector(MicroSectorIndex).Split(",")
                                If SectorFields.Count() = 3 Then
                                    myListOfMicroSectorDefinitions.Add(New MicroSectorDefinition(SectorFields(0).Trim, SectorFields(1).Trim, SectorFields(2).Trim))
                                ElseIf SectorFields.Count = 2 Then
                                    myListOfMicroSectorDefinitions.Add(New MicroSectorDefinition("MS" & (MicroSectorIndex + 1).ToString, SectorFields(0).Trim, SectorFields(1).Trim))
                                End If
                            Next
                        End If

                End Select
            Next

            myFeedManager.Initialize(aConnectionOptions, 1)
        End If
    End Sub


    ''' <summary>
    ''' Don't believe we need anything in here
    ''' </summary>
    ''' <returns></returns>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements ISocketTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    Private Function ProcessStreamInternal(streamData As String, socketID As String) As BaseTimingMessage()
        Dim myMessageList As New List(Of BaseTimingMessage)
        ' Every piece is handled in its own Try, so one bad line is logged and skipped without
        ' stopping the rest. Any messages added for it before the failure stay in the list.
        For Each SingleLine In myStringReceiveBuffer.ReceiveData(streamData)
            Try
                Dim newMessage As BaseTimingMessage
                If SingleLine.StartsWith("{") Then
                    newMessage = JsonConvert.DeserializeObject(Of BaseTimingMessage)(SingleLine, mySerializerSettings)
                Else
                    newMessage = MessageSerializer.DeserializeCompressedMessage(SingleLine)
                End If

                ' Saved as raw text, not as the parsed object, because it is only ever re-emitted
                ' as a RawTextMessage.
                If TypeOf newMessage Is EventMessage Then
                    mySavedEventMessage = SingleLine
                End If
                If TypeOf newMessage Is SessionInfoMessage Then
                    ' Stamps the same identifier that the class attribute declares, so session
                    ' info carries this parser's protocol.
                    CType(newMessage, SessionInfoMessage).ProtocolID = Guid.Parse("{CAF7608F-FB53-4A77-BC91-4C4FB212FB77}")
                End If

                If myOverrideTrackConfig AndAlso TypeOf newMessage Is AdvTrackInformationMessage Then
                    ' The replaced message goes into the output, but the raw copy appended below
                    ' is still the original line.
                    newMessage = ApplyTrackOverride(CType(newMessage, AdvTrackInformationMessage))
                End If
                If TypeOf newMessage Is LoopCrossingMessage Then
                    Dim loopCrossingMessage As LoopCrossingMessage = CType(newMessage, LoopCrossingMessage)
                    ' The crossing itself is emitted first, followed by whatever messages the feed
                    ' manager derives from it; the zero argument is passed unchanged.
                    myMessageList.Add(newMessage)
                    Dim SubMessages() = myFeedManager.ProcessExternalLoopCrossing(loopCrossingMessage.CompetitorNumber, loopCrossingMessage.LoopNumber.ToString, 0, loopCrossingMessage.CrossingSessionTime)
                    If SubMessages IsNot Nothing AndAlso SubMessages.Any Then
                        myMessageList.AddRange(SubMessages)
                    End If
                ElseIf TypeOf newMessage Is AdvSectorTimeLineCrossing Then
                    ' With the track override active, feed-supplied sector line crossings are
                    ' dropped and only the feed manager's derived messages remain.
                    If Not myOverrideTrackConfig Then
                        myMessageList.Add(newMessage)
                    End If
                ElseIf TypeOf newMessage Is SessionResetUpdateMessage Then
                    ' Reset updates pass only on the live socket path; database and file replays
                    ' drop them.
                    If Not myIsReplay Then
                        myMessageList.Add(newMessage)
                    End If
                Else
                    myMessageList.Add(newMessage)
                End If


                ' A raw text copy follows almost every parsed message, with the "<EOM>" marker
                ' restored so the stored text can be fed back through the buffer. GPS lines are
                ' copied only when GPS recording is on.
                If TypeOf newMessage Is CarGpsPointMessage OrElse TypeOf newMessage Is BulkCarGpsPointMessage Then
                    If myRecordGPS Then
                        myMessageList.Add(New RawTextMessage(SingleLine & "<EOM>"))
                    End If
                ElseIf TypeOf newMessage Is SessionInfoMessage Then
                    ' Places the saved event line ahead of the session line, so stored raw text
                    ' has event data before each session. A session before any event gets no event
                    ' copy.
                    If mySavedEventMessage IsNot Nothing Then
                        myMessageList.Add(New RawTextMessage(mySavedEventMessage & "<EOM>"))
                    End If
                    myMessageList.Add(New RawTextMessage(SingleLine & "<EOM>"))
                Else
                    myMessageList.Add(New RawTextMessage(SingleLine & "<EOM>"))
                End If

            Catch ex As Exception
                logger.Error(ex, "{6E2140A8-34BE-4237-B271-F79B63E911C8}", $"Error parsing HH JSON message: {SingleLine}")
            End Try
        Next
        Return myMessageList.ToArray
    End Function


    Public Function ProcessSocketStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream
        myIsReplay = False
        Return ProcessStreamInternal(streamData, socketID)
    End Function

    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        myIsReplay = True
        Return ProcessStreamInternal(streamData, socketID)
    End Function


    Private Function GetAuthMessageString(initMode As eBrivoVikInitializationMode) As String
        ' Client version is fixed at 4, and the result ends with "<EOM>" like every other message
        ' this class sends.
        Return JsonConvert.SerializeObject(New BrivoVikJsonAuthenticationMessage With {.BrivoVikInitializationMode = initMode, .ClientVersion = 4}, mySerializerSettings) & "<EOM>"
    End Function

    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade
        ' Reconnects always resubscribe. On the first connection, the "read history" option picks
        ' full initialization over live one-way data. The flag is set after sending, so only the
        ' very first call takes the first-connection branch.
        If myHasConnectedOnce Then
            RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(GetAuthMessageString(eBrivoVikInitializationMode.ResubscriptionMode)))
        Else
            If myReadHistoricalDataOnStart Then
                RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(GetAuthMessageString(eBrivoVikInitializationMode.FullInitializationMode)))
            Else
                RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(GetAuthMessageString(eBrivoVikInitializationMode.LiveDataOnewayMode)))
            End If
        End If
        myHasConnectedOnce = True
    End Sub


    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded

    End Sub


    ''' <summary>
    ''' Returns the index of the first basic time crossing, sector line crossing or speed trap
    ''' crossing. An empty list gives 0, and a list without any of these gives its Count.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim FilteredListIndex = 0
        Try
            ' Uses Or, so all three type tests run for each element. The Catch returns whatever
            ' index the loop had reached.
            While FilteredListIndex < completeMessageList.Count AndAlso Not (TypeOf completeMessageList(FilteredListIndex) Is BasicTimeCrossingMessage Or TypeOf completeMessageList(FilteredListIndex) Is AdvSectorTimeLineCrossing Or TypeOf completeMessageList(FilteredListIndex) Is SpeedTrapCrossingMessage)
                FilteredListIndex += 1
            End While

        Catch e As Exception
        End Try

        Return FilteredListIndex
    End Function


    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        ' Marks the run as replay, so session reset updates in the file are dropped.
        myIsReplay = True
        Dim myMessageList As New List(Of BaseTimingMessage)
        ' ReadAllLines removes line breaks, and each line goes through the shared routine on its
        ' own with socket id "1". Buffer state still carries over between calls.
        For Each singleLine In File.ReadAllLines(aFilePath)
            myMessageList.AddRange(ProcessStreamInternal(singleLine, "1"))
        Next
        Return myMessageList.ToArray
    End Function

    Private Class MicroSectorDefinition
        Public SectorName As String
        Public SectorStartLine As String
        Public SectorEndLine As String

        ''' <summary>
        ''' Start and end lines stay as the trimmed text from the option value; they are not checked
        ''' or converted here.
        ''' </summary>
        Public Sub New(aName As String, aStartLine As String, aEndLine As String)
            SectorName = aName
            SectorStartLine = aStartLine
            SectorEndLine = aEndLine
        End Sub
    End Class

    ''' <summary>
    ''' Limits type names in incoming JSON to types from the assemblies of the message and container
    ''' types listed below, plus common framework value types.
    ''' </summary>
    Private Class TimingMessageSerializationBinder
        Inherits Newtonsoft.Json.Serialization.DefaultSerializationBinder

        ''' <summary>
        ''' Several listed types may share an assembly; the HashSet keeps each assembly once.
        ''' </summary>
        Private Shared ReadOnly AllowedAssemblies As New HashSet(Of System.Reflection.Assembly) From {
            GetType(BaseTimingMessage).Assembly,
            GetType(EventMessage).Assembly,
            GetType(SessionInfoMessage).Assembly,
            GetType(AdvTrackInformationMessage).Assembly,
            GetType(LoopCrossingMessage).Assembly,
            GetType(AdvSectorTimeLineCrossing).Assembly,
            GetType(SessionResetUpdateMessage).Assembly,
            GetType(CarGpsPointMessage).Assembly,
            GetType(BulkCarGpsPointMessage).Assembly,
            GetType(BrivoVik.Core.Definitions.DataContainers.SectorInfo).Assembly,
            GetType(BrivoVikJsonAuthenticationMessage).Assembly
        }

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            ' The base binder resolves the name first, and the resolved type is then checked. A
            ' name the base cannot resolve, or one outside the allowed set, throws, and the shared
            ' routine logs that line and skips it.
            Dim resolvedType = MyBase.BindToType(assemblyName, typeName)
            If Not IsAllowedType(resolvedType) Then
                Throw New JsonSerializationException($"Type '{typeName}' is not a timing message type.")
            End If
            Return resolvedType
        End Function

        Private Shared Function IsAllowedType(aType As Type) As Boolean
            If aType Is Nothing Then Return False
            ' Arrays are judged by their element type, so an array of LoopCrossingMessage passes
            ' when LoopCrossingMessage does.
            If aType.IsArray Then Return IsAllowedType(aType.GetElementType())
            If aType.IsGenericType Then
                Dim genericDefinition = aType.GetGenericTypeDefinition()
                ' A generic type passes only if its definition comes from
                ' System.Collections.Generic, is Nullable, or lies in an allowed assembly, and
                ' every type argument passes in turn. For example, List(Of SessionInfoMessage)
                ' passes, but a Dictionary whose value type is in another assembly fails.
                If Not (genericDefinition.Namespace = "System.Collections.Generic" OrElse genericDefinition Is GetType(Nullable(Of )) OrElse AllowedAssemblies.Contains(genericDefinition.Assembly)) Then
                    Return False
                End If
                Return aType.GetGenericArguments().All(AddressOf IsAllowedType)
            End If
            If aType.IsPrimitive OrElse aType Is GetType(String) OrElse aType Is GetType(Decimal) OrElse aType Is GetType(DateTime) OrElse
               aType Is GetType(DateTimeOffset) OrElse aType Is GetType(TimeSpan) OrElse aType Is GetType(Guid) Then
                Return True
            End If
            Return AllowedAssemblies.Contains(aType.Assembly)
        End Function
    End Class

    ''' <summary>
    ''' Used to override the existing track configuration stored in Firebase. Basically, apply the track definition from the UDP config.
    ''' </summary>
    ''' <returns></returns>
    ''' <param name="trackMessage"></param>
    ''' <remarks></remarks>
    Private Function ApplyTrackOverride(trackMessage As AdvTrackInformationMessage) As AdvTrackInformationMessage
        Dim calculatedSectors As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)
        Dim calculatedMicroSectors As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)
        ' Speed traps from the feed manager are preferred. The message's own list is used only
        ' when the manager returns none or an empty list.
        Dim calculatedSpeedTraps = myFeedManager.GetSpeedTraps()
        If calculatedSpeedTraps Is Nothing OrElse calculatedSpeedTraps.Count = 0 Then
            calculatedSpeedTraps = trackMessage.OrderedListOfSpeedTraps
        End If
        ' With micro sectors configured, they become the main sectors (built with 0, False,
        ' False), and the feed manager's sectors become the micro sectors.
        If myListOfMicroSectorDefinitions IsNot Nothing AndAlso myListOfMicroSectorDefinitions.Count > 0 Then
            For Each microSector In myListOfMicroSectorDefinitions
                calculatedSectors.Add(New BrivoVik.Core.Definitions.DataContainers.SectorInfo(microSector.SectorName, microSector.SectorStartLine, microSector.SectorEndLine, 0, False, False))
            Next
            calculatedMicroSectors = myFeedManager.GetSectors()
        Else
            ' Without configured micro sectors, the feed manager's sectors fill the list here and
            ' are sent below as micro sectors, with an empty main sector list.
            calculatedSectors = myFeedManager.GetSectors()
        End If
        'Protect vs. clearing out the setup from Firebase if the connection to Segment Pipeline doesn't happen as expected
        If calculatedSectors.Count = 0 Then
            Return trackMessage
        Else
            Dim SectorsToSend As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)
            Dim MicroSectorsToSend As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)

            If myListOfMicroSectorDefinitions IsNot Nothing AndAlso myListOfMicroSectorDefinitions.Count > 0 Then
                SectorsToSend = calculatedSectors
                MicroSectorsToSend = calculatedMicroSectors
            Else
                SectorsToSend = New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)
                MicroSectorsToSend = calculatedSectors
            End If
            ' Pit sectors, top speed sectors, loops, name, length, corner count and pit strip are
            ' copied unchanged from the incoming message; only sectors, micro sectors and speed
            ' traps are replaced.
            Return New AdvTrackInformationMessage(SectorsToSend, trackMessage.OrderedListOfInPitSectors, trackMessage.OrderedListOfTopSpeedSectors, calculatedSpeedTraps,
                                                               MicroSectorsToSend, trackMessage.OnTrackLoops, trackMessage.TrackName, trackMessage.TrackLength, trackMessage.NumberOfCorners, trackMessage.PitStartFinishTimeStrip, True)

        End If
    End Function


End Class
