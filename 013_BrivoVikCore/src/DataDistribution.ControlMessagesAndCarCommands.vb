' Covers four jobs of DataDistribution: removing cars from the live scoreboard, answering the UI
' update interface, issuing manual pit commands, and replaying a session's stored raw messages to
' a client. Scoreboard, car and category changes happen under myLockObject. Timing messages and
' database messages are built while holding that lock and then dispatched or queued after it is
' released. ReadInTable is a lazy iterator, so its database query runs only as the caller
' enumerates it. For client version 4 and up, its output is wrapped in bulk-processing start and
' end notifications.
Imports System.Security.Cryptography
Imports BeldeVel.Core.Configuration.ConfigurationItems
Imports BeldeVel.Core.Logging
Imports BeldeVel.DataManagement.Api.PostModels
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.Communication.MessageSerialization
Imports BrivoVik.Core.Implementations.Utilities
Imports BrivoVik.DAL
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Microsoft.EntityFrameworkCore

Partial Public Class DataDistribution
    Implements IUIUpdateControl

    ''' <summary>
    ''' Holds a database name, connection string and protocol ID together with a NewDatabase flag.
    ''' The three-argument constructor sets that flag to True.
    ''' </summary>
    Private Class DatabaseInformation
        Public DatabaseName As String
        Public ConnectionString As String
        Public ProtocolID As Guid
        Public NewDatabase As Boolean = True

        Public Sub New(aDatabaseName As String, aConnectionString As String, aProtocolID As Guid)
            Me.New(aDatabaseName, aConnectionString, aProtocolID, True)
        End Sub

        Public Sub New(aDatabaseName As String, aConnectionString As String, aProtocolID As Guid, aNewDatabase As Boolean)
            DatabaseName = aDatabaseName
            ConnectionString = aConnectionString
            ProtocolID = aProtocolID
            NewDatabase = aNewDatabase
        End Sub
    End Class

    ''' <summary>
    ''' Pairs a driver ID with a single double value.
    ''' </summary>
    Private Class DoubleStorage
        Public Property DriverID() As String
        Public Property Value() As Double

        Public Sub New(aDriverID As String, aValue As Double)
            DriverID = aDriverID
            Value = aValue
        End Sub
    End Class


#Region "Delete from data Scoreboard and GUI"

    ''' <summary>
    ''' Returns False without changing anything when the car is not in the scoreboard's list of all
    ''' cars. Otherwise it removes the car from its category, from ListOfCars and from the
    ''' scoreboard, all under the shared lock.
    ''' </summary>
    Public Function DeleteCar(aCarID As String) As Boolean
        SyncLock myLockObject
            Dim carToDelete As CarDataItem = myDataScoreboard.FindFromListOfAllCars(aCarID)
            If carToDelete Is Nothing Then
                Return False
            End If

            ' Only the first category found to contain the car has it removed.
            Dim categoriesOfCar As IEnumerable(Of CategoryCorrelationItem) = CategoryList.Where(Function(x) x.ListOfCompetitors.Contains(carToDelete))
            If categoriesOfCar.Count > 0 Then
                categoriesOfCar(0).ListOfCompetitors.Remove(carToDelete)
            End If

            ListOfCars.Remove(carToDelete)
            myDataScoreboard.RemoveCarFromListOfAllCars(carToDelete)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs the recalculation under the shared lock so that it does not interleave with other
    ''' scoreboard updates.
    ''' </summary>
    Public Sub RefreshAllDriveTimeCalculations()
        SyncLock myLockObject
            myDataScoreboard.RefreshAllDriveTimeCalculations()
        End SyncLock
    End Sub

#End Region

#Region "IUIUpdateControl Interface"


    ''' <summary>
    ''' Builds the messages in this order: any from the injected delegate, then the cached IndyCar
    ''' qualifying messages, then the software status, then the red time if the session has one.
    ''' </summary>
    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages
        Dim messages As New List(Of IUIUpdateMessage)
        If _getInitializationMessages IsNot Nothing Then
            messages.AddRange(_getInitializationMessages.Invoke(aTargetControlID))
        End If

        Dim indyCarMessages As List(Of IndyCarQualifyingUIUpdateMessage)
        ' The cache values are copied into a list under the lock, so the later AddRange does not
        ' read the live dictionary.
        SyncLock myLockObject
            indyCarMessages = _indyCarQualifyingCache.Values.ToList()
        End SyncLock
        messages.AddRange(indyCarMessages)

        messages.Add(New SoftwareStatusUIUpdateMessage(aTargetControlID, ControlID, mySoftwareState, mySoftwareStatus, myConnectionInterfaceStatusString, myDatabaseInterfaceStatusString))

        If SessionInfo.RedMaxSeconds.HasValue Then
            ' Unlike the status message, this one is addressed with an empty target ID and uses
            ' DATA_DISTRIBUTION_UI_ID as its source.
            messages.Add(New SupercarsRedTimeUIUpdateMessage(Guid.Empty, DATA_DISTRIBUTION_UI_ID, SessionInfo.RedMaxSeconds))
        End If

        Return messages
    End Function

    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list when nothing is queued. Otherwise it copies the
    ''' queue and then clears it, so each database message is handed out once.
    ''' </summary>
    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        If _dbMessagesForSending.Count = 0 Then
            Return Nothing
        Else
            Dim messagesToSend As New List(Of IUIDbMessage)
            messagesToSend.AddRange(_dbMessagesForSending)
            _dbMessagesForSending.Clear()
            Return messagesToSend
        End If
    End Function

#End Region

#Region "UIUpdateControl"

    ''' <summary>
    ''' The scoreboard works out the stint message under the lock. Queuing the database insert
    ''' happens after the lock is released, and only if a message was produced.
    ''' </summary>
    Public Sub UpdateStintNumberForCar(aCarID As String, aStintNumber As Integer, aStartingLapNumber As Integer)
        Dim stintMessage As DB_StintMessage
        SyncLock myLockObject
            stintMessage = myDataScoreboard.UpdateStintNumberForCar(aCarID, aStintNumber, aStartingLapNumber)
        End SyncLock

        If stintMessage IsNot Nothing Then
            myDatabaseSharedMem.AddInsertMessageToQueue(stintMessage)
        End If
    End Sub

    ''' <summary>
    ''' A null or empty CarIDList targets every car. Commas and semicolons are turned into pipes
    ''' before splitting, so "12,7;3" becomes {"12","7","3"}. Empty entries are kept, for example
    ''' from "12,,7", and match no car unless a car ID is itself empty.
    ''' </summary>
    Public Sub SetAllCarsToPitIn(CarIDList As String, addManualSfAndPitOut As Boolean)
        Dim carIDs As String() = Nothing
        If Not String.IsNullOrEmpty(CarIDList) Then
            CarIDList = CarIDList.Replace(",", "|").Replace(";", "|")
            carIDs = CarIDList.Split({"|"}, StringSplitOptions.None)
        End If

        Dim messages As New List(Of BaseTimingMessage)
        SyncLock myLockObject
            ' Both times are read once, so every generated message carries the same timestamp.
            Dim sessionTime As Double = SessionInfo.GetCorrectedSessionTime()
            Dim timeOfDay As Double = SessionInfo.GetCorrectedTimeOfDay()

            For Each car As CarDataItem In myDataScoreboard.ListOfCars
                If carIDs Is Nothing OrElse carIDs.Count = 0 OrElse carIDs.Contains(car.CarID) Then
                    messages.Add(New PitInMessage(car.CarID, sessionTime, timeOfDay))
                    ' When requested, each car's pit-in is followed by a line crossing with
                    ' Double.MaxValue and then a pit-out with -1. This keeps the order pit-in,
                    ' crossing, pit-out for each car.
                    If addManualSfAndPitOut Then
                        messages.Add(New BasicTimeCrossingMessage(car.CarID, Double.MaxValue, sessionTime, True, False))
                        messages.Add(New PitOutMessage(car.CarID, sessionTime, -1, timeOfDay))
                    End If
                End If
            Next
        End SyncLock

        ' The messages are handled after the lock is released, in the order they were built,
        ' through the same handlers used for incoming messages.
        For Each message As BaseTimingMessage In messages
            If TypeOf message Is PitInMessage Then
                HandlePitInMessage(DirectCast(message, PitInMessage))
            ElseIf TypeOf message Is PitOutMessage Then
                HandlePitOutMessage(DirectCast(message, PitOutMessage))
            ElseIf TypeOf message Is BasicTimeCrossingMessage Then
                HandleBasicTimeCrossingMessage(DirectCast(message, BasicTimeCrossingMessage))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Yields the serialized string of each message for one session. The database context lives
    ''' only while the caller enumerates, and it is disposed when enumeration finishes or the
    ''' enumerator is disposed.
    ''' </summary>
    Private Iterator Function ReadInTable(aSessionID As Guid, clientVersion As Integer) As IEnumerable(Of String)
        If clientVersion >= 4 Then
            Yield CommunicationServer.GetStringForMessage(New Definitions.Communication.Messages.BulkProcessingNotificationMessage(Definitions.Communication.Messages.eBulkProcessingType.StartProcessing), clientVersion)
        End If

        Try
            ' In direct mode the stored strings are already serialized messages. In the other mode
            ' they are raw input that has to go back through the communication interface's parser.
            If myTSServerTakeMessagesDirectly Then
                Using dbContext As IBrivoVikContext = BaseDatabaseInterface.GetDBContext(Definitions.BrivoVikCoreGlobals.eSoftwareMode.Normal)
                    Dim rawMessageStrings = dbContext.RawMessagesTables.Where(Function(rawMessages) rawMessages.SessionID = aSessionID.ToString()).Select(Function(rawMessages) rawMessages.MessageString)

                    If clientVersion <= 2 Then
                        For Each rawMessage As String In rawMessageStrings
                            ' For clients at version 2 or lower, the last five characters of each
                            ' stored string are dropped before decompressing. The message is then
                            ' serialized again in that client's format.
                            Dim timingMessage As BaseTimingMessage = MessageSerialization.MessageSerializer.DeserializeCompressedMessage(rawMessage.Substring(0, rawMessage.Length - 5))
                            Yield CommunicationServer.GetStringForMessage(timingMessage, clientVersion)
                        Next
                    Else
                        ' Clients at version 3 and up receive the stored strings unchanged.
                        For Each rawMessage As String In rawMessageStrings
                            Yield rawMessage
                        Next
                    End If
                End Using
            Else
                Using dbContext As IBrivoVikContext = BaseDatabaseInterface.GetDBContext(Definitions.BrivoVikCoreGlobals.eSoftwareMode.Normal)
                    Dim sessionMessages = dbContext.RawMessagesTables.Where(Function(rawMessages) rawMessages.SessionID = aSessionID.ToString())
                    Dim storedMessages = sessionMessages.Select(Function(rawMessages) New MessageModel With {.Message = rawMessages.MessageString, .SessionID = rawMessages.SessionID, .SocketId = rawMessages.SocketId})

                    Dim initializationMessagesSent As Boolean = False
                    Dim commInterfaceDefinition As CommunicationInterfaceDefinition = Nothing
                    ' With no interface definition for myCommId, there is no parser. The end
                    ' notification is yielded here because Return leaves the iterator before the
                    ' closing notification at the end.
                    If Not CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.TryGetValue(myCommId, commInterfaceDefinition) Then
                        If clientVersion >= 4 Then
                            Yield CommunicationServer.GetStringForMessage(New Definitions.Communication.Messages.BulkProcessingNotificationMessage(Definitions.Communication.Messages.eBulkProcessingType.EndProcessing), clientVersion)
                        End If
                        Return
                    End If

                    Dim messageParser As IMessageParser = commInterfaceDefinition.MessageParserCreator.Invoke(myCommOptions)

                    For Each storedMessage As MessageModel In storedMessages
                        ' Stored messages are skipped unless the parser supports database replay.
                        ' Parsers that read server history get an extra Nothing argument.
                        If TypeOf messageParser Is IDatabaseReplayTSMessageParser Then
                            Dim replayParser As IDatabaseReplayTSMessageParser = DirectCast(messageParser, IDatabaseReplayTSMessageParser)
                            Dim parsedMessages As BaseTimingMessage()
                            If TypeOf messageParser Is IServerReadHistoryTSMessageParser Then
                                parsedMessages = DirectCast(messageParser, IServerReadHistoryTSMessageParser).ProcessDatabaseStream(storedMessage.Message, storedMessage.SocketId, Nothing)
                            Else
                                parsedMessages = replayParser.ProcessDatabaseStream(storedMessage.Message, storedMessage.SocketId)
                            End If

                            If parsedMessages IsNot Nothing Then
                                For Each parsedMessage As BaseTimingMessage In parsedMessages
                                    ' Null entries and RawTextMessage entries are never sent to
                                    ' the client.
                                    If parsedMessage IsNot Nothing AndAlso Not TypeOf parsedMessage Is RawTextMessage Then
                                        Yield CommunicationServer.GetStringForMessage(parsedMessage, clientVersion)
                                    End If
                                Next

                                ' The parser's initialization messages follow the first parsed
                                ' batch that contains a SessionInfoMessage. If the parser returns
                                ' none, the flag stays False and they are requested again at the
                                ' next SessionInfoMessage.
                                If Not initializationMessagesSent AndAlso parsedMessages.OfType(Of SessionInfoMessage)().Any() Then
                                    Dim initializationMessages As BaseTimingMessage() = replayParser.GetInitializationMessages()
                                    If initializationMessages IsNot Nothing AndAlso initializationMessages.Any() Then
                                        For Each initializationMessage As BaseTimingMessage In initializationMessages
                                            If initializationMessage IsNot Nothing AndAlso Not TypeOf initializationMessage Is RawTextMessage Then
                                                Yield CommunicationServer.GetStringForMessage(initializationMessage, clientVersion)
                                            End If
                                        Next
                                        initializationMessagesSent = True
                                    End If
                                End If
                            End If
                        End If
                    Next
                End Using
            End If
        Catch ex As Exception
            ' A failure ends the replay early but is only logged. Enumeration then continues to
            ' the closing notification, so version 4 clients still receive EndProcessing.
            logger.Error(ex, "{354984BF-2283-4C78-857E-CD1DA41BDBF7}", "Error processing messages for communication server")
        End Try

        If clientVersion >= 4 Then
            Yield CommunicationServer.GetStringForMessage(New Definitions.Communication.Messages.BulkProcessingNotificationMessage(Definitions.Communication.Messages.eBulkProcessingType.EndProcessing), clientVersion)
        End If
    End Function

#End Region

End Class
