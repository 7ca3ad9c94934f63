' Replays a preloaded list of timing messages into a message receiver, pacing delivery by the
' session times the messages carry. A subclass fills myBaseTimingMessageList. StartInterface then
' queues everything before the session start and arms a one-shot replay timer and a two-second
' initialization timer. Each replay tick runs under myReplayLockObject: it calls AdvanceReplay,
' which queues one batch and returns the delay before the next batch, and re-arms the timer with
' that delay. Pause, resume and seek share myCurrentIndexInList and myCurrentSessionTime with the
' tick. A seek pauses, sends the skipped messages as one bulk message, then resumes if the replay
' was running.
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports NLog

Public Class BaseReplayInterface
  Implements IReplayInterface

  ''' <summary>
  ''' Pairs a timing message with a date value.
  ''' </summary>
  Protected Class BaseTimingMessageContainer
    Public Property MessageTime As Date
    Public Property Message As BaseTimingMessage
  End Class


  ''' <summary>
  ''' Both flags are read at the start of each replay tick; they do not cancel a pending timer, they
  ''' make the next tick return without advancing or re-arming, which ends the timer chain.
  ''' </summary>
  Private myIsPaused As Boolean = False
  Private myStopReplay As Boolean = False

  ''' <summary>
  ''' myLockObject guards only myConnectionStatus; myReplayLockObject keeps replay ticks and seeks
  ''' from moving myCurrentIndexInList at the same time.
  ''' </summary>
  Private myLockObject As New Object
  Private myReplayLockObject As New Object
  Private myConnectionStatus As eCommunicationInterfaceStatus = eCommunicationInterfaceStatus.Disconnected

  ''' <summary>
  ''' Both timers are created one-shot (period -1) and are re-armed with Change after each tick.
  ''' </summary>
  Private myReplayTimer As Threading.Timer
  Private myInitializationRequestTimer As Threading.Timer
  Private myStopInitializationRequestTimer As Boolean = False

  Protected myMessageReceiver As ITandSMessageRecevier
  Protected myMessageParser As IReplayTSMessageParser
  ''' <summary>
  ''' myCurrentIndexInList is the index of the next message not yet queued; myCurrentSessionTime is
  ''' the session time of the current replay position.
  ''' </summary>
  Protected myCurrentIndexInList As Integer = 0
  Protected myCurrentSessionTime As Double = 0.0
  Protected myBaseTimingMessageList As New List(Of BaseTimingMessage)

  Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

  Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements IReplayInterface.ConnectionStatusChanged
  Public Event ReplayFinished As EventHandler(Of ReplayFinishedEventArgs) Implements IReplayInterface.ReplayFinished

  Public ReadOnly Property MessageParser As IMessageParser Implements IReplayInterface.MessageParser
    Get
      Return myMessageParser
    End Get
  End Property

  ''' <summary>
  ''' Returns a fresh one-item list built from the status read under the lock.
  ''' </summary>
  Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements IReplayInterface.ConnectionStatus
    Get
      Dim Status As eCommunicationInterfaceStatus
      SyncLock myLockObject
        Status = myConnectionStatus
      End SyncLock
      Return New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {New CommunicationInterfaceConnectionStatusChangedItem(Status, "", "")}
    End Get
  End Property

  ''' <summary>
  ''' Raises ConnectionStatusChanged only when the status differs from the previous one, so pausing
  ''' twice raises it once; the event runs on the caller's thread, outside the lock.
  ''' </summary>
  Protected Sub SetCommunicationStatus(aStatus As eCommunicationInterfaceStatus)
    Dim CommunicationStatusUnchanged As Boolean = (myConnectionStatus = aStatus)

    SyncLock myLockObject
      myConnectionStatus = aStatus
    End SyncLock

    If CommunicationStatusUnchanged = False Then
      Dim CommunicationInterfaceConnectionStatusChangedItemList As New List(Of CommunicationInterfaceConnectionStatusChangedItem)
      CommunicationInterfaceConnectionStatusChangedItemList.Add(New CommunicationInterfaceConnectionStatusChangedItem(aStatus, "", ""))
      RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(CommunicationInterfaceConnectionStatusChangedItemList, ""))
    End If
  End Sub

  Public Sub New(aMessageReceiver As ITandSMessageRecevier, aMessageParser As IReplayTSMessageParser)
    myMessageParser = aMessageParser
    myMessageReceiver = aMessageReceiver
  End Sub

  ''' <summary>
  ''' Only sets the flag; an already scheduled tick still fires but exits without re-arming, so
  ''' ResumeReplay has to restart the chain.
  ''' </summary>
  Public Sub PauseReplay() Implements IReplayInterface.PauseReplay
    myIsPaused = True
    SetCommunicationStatus(eCommunicationInterfaceStatus.Paused)
  End Sub

  Public Sub ResumeReplay() Implements IReplayInterface.ResumeReplay
    myIsPaused = False
    SetCommunicationStatus(eCommunicationInterfaceStatus.Connected)
    ' Calls the tick handler directly on the caller's thread, because the paused tick did not
    ' re-arm the timer.
    HandleDatabaseReplayTimerTick(Nothing)
  End Sub

  ''' <summary>
  ''' Pauses first so no tick advances the index while the seek walks the list.
  ''' </summary>
  Public Sub SeekToSessionTime(sessionTime As Double) Implements IReplayInterface.SeekToSessionTime
    Dim IsPausedAtStartOfSeek As Boolean = myIsPaused
    PauseReplay()

    SyncLock myReplayLockObject
    Dim IsBackwardsSeek As Boolean = False
    Dim SeekBufferMessageList As New List(Of BaseTimingMessage)

    ' A seek to the current time or earlier rewinds to index 0, and the bulk message is built with
    ' IsBackwardsSeek = True.
    If sessionTime <= myCurrentSessionTime Then
      'reset the messages and start from beginning when the selected time is before the current time
      IsBackwardsSeek = True
      myCurrentIndexInList = 0
    End If

    ' Collects messages until the first valid timed message later than the target. For example,
    ' seeking to 120 with timed messages at 100, 118 and 125 stops on the 125 message, which
    ' becomes the next one to send, and leaves myCurrentSessionTime at 118.
    Do Until myCurrentIndexInList >= myBaseTimingMessageList.Count - 1 OrElse
     (TypeOf myBaseTimingMessageList(myCurrentIndexInList) Is ISessionTimeMessage AndAlso CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime > sessionTime AndAlso
      CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime.IsValid AndAlso
      CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).ValidForReplayTimeCalculation = True)
      SeekBufferMessageList.Add(myBaseTimingMessageList(myCurrentIndexInList))

      'most messages have a good session time tickcount, but not all do.  We know that the session time value should never decrease
      'So only update the session time value with good session times.  
      If TypeOf myBaseTimingMessageList(myCurrentIndexInList) Is ISessionTimeMessage Then
        If CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime.IsValid Then
          myCurrentSessionTime = CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime
        End If
      End If

      myCurrentIndexInList += 1
    Loop

    ' The skipped messages reach the receiver as one BulkTimingMessage rather than one by one.
    myMessageReceiver.AddSingleMessageToQueue(New BulkTimingMessage(IsBackwardsSeek, SeekBufferMessageList))
    End SyncLock

    ' A replay that was paused before the seek stays paused at the new position.
    If IsPausedAtStartOfSeek = False Then
      ResumeReplay()
    End If
  End Sub

  ''' <summary>
  ''' Only sets flags; the next tick of each timer sees its flag and returns without re-arming, so
  ''' both timer chains end.
  ''' </summary>
  Public Sub StopInterface() Implements IReplayInterface.StopInterface
    myStopInitializationRequestTimer = True
    myStopReplay = True
  End Sub

  ''' <summary>
  ''' Messages without a session time count as -1; on an empty list, LINQ Max throws
  ''' InvalidOperationException.
  ''' </summary>
  Public Function GetMaxSessionTime() As Double Implements IReplayInterface.GetMaxSessionTime
    Return myBaseTimingMessageList.Max(
      Function(aMessage As BaseTimingMessage) As Double
        If TypeOf aMessage Is ISessionTimeMessage Then
          Return CType(aMessage, ISessionTimeMessage).SessionTime
        Else
          Return -1.0
        End If
      End Function)
  End Function

  ''' <summary>
  ''' The subclass must have loaded myBaseTimingMessageList before this call, because the list is
  ''' read right away.
  ''' </summary>
  Public Function StartInterface() As Boolean Implements IReplayInterface.StartInterface
    myStopInitializationRequestTimer = False
    myStopReplay = False
    'start the timer to send the initialization messages
    myInitializationRequestTimer = New Threading.Timer(AddressOf HandleInitializationRequestTimerTick, Nothing, 2000, -1)

    SetCommunicationStatus(eCommunicationInterfaceStatus.Connected)

    myCurrentIndexInList = 0
    myCurrentSessionTime = 0.0

    ' The parser returns the index where the session begins; if it returns 5, indexes 0 to 4 are
    ' queued at once below and replay starts at 5. Math.Min keeps the loop inside the list when
    ' the index exceeds the count.
    myCurrentIndexInList = myMessageParser.FastForwardToBeginningOfSession(myBaseTimingMessageList)

    'queue the messages before the start of the session:
    For Index = 0 To Math.Min((myBaseTimingMessageList.Count() - 1), (myCurrentIndexInList - 1))
      myMessageReceiver.AddSingleMessageToQueue(myBaseTimingMessageList(Index))
    Next

    ' The first tick fires after 1 ms on a thread-pool thread; later ticks use the interval
    ' returned by AdvanceReplay.
    myReplayTimer = New Threading.Timer(AddressOf HandleDatabaseReplayTimerTick, Nothing, 1, -1)
    Return True
  End Function

  ''' <summary>
  ''' Returns the next timer interval in milliseconds, or -1 after raising ReplayFinished when the
  ''' list is used up. One call queues the untimed messages up to the next valid timed message, that
  ''' message, and everything up to the first valid timed message more than ReplaySpeed seconds
  ''' later.
  ''' </summary>
  Protected Overridable Function AdvanceReplay() As Integer
    'send all the old messages
    Do Until myCurrentIndexInList >= myBaseTimingMessageList.Count OrElse
              (TypeOf myBaseTimingMessageList(myCurrentIndexInList) Is ISessionTimeMessage AndAlso
              CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime.IsValid AndAlso
              CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).ValidForReplayTimeCalculation = True)
      myMessageReceiver.AddSingleMessageToQueue(myBaseTimingMessageList(myCurrentIndexInList))
      myCurrentIndexInList += 1
    Loop

    If myCurrentIndexInList >= myBaseTimingMessageList.Count Then
      HandleReplayFinished()
      Return -1
    Else
      Dim NextTimerInterval As Integer = 1
      ' The cast holds because the loop above only stops before the end of the list on a valid timed
      ' message.
      Dim PreviousSessionTime As Double = CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime
      myCurrentSessionTime = CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime

      ' Read once per call; it also sets the batch window, so at speed 10 one batch covers 10
      ' seconds of session time.
      Dim DesiredSpeed As Integer = myMessageReceiver.ReplaySpeed
      myMessageReceiver.AddSingleMessageToQueue(myBaseTimingMessageList(myCurrentIndexInList))

      myCurrentIndexInList += 1

      'keep adding messages until we reach another message that has a session time i.e. one we care about the timing of
      Do Until myCurrentIndexInList >= myBaseTimingMessageList.Count OrElse
              (TypeOf myBaseTimingMessageList(myCurrentIndexInList) Is ISessionTimeMessage AndAlso
              CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime > PreviousSessionTime + DesiredSpeed AndAlso
              CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime.IsValid AndAlso
              CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).ValidForReplayTimeCalculation = True)

        myMessageReceiver.AddSingleMessageToQueue(myBaseTimingMessageList(myCurrentIndexInList))
        myCurrentIndexInList += 1
      Loop

      'if we got to the end of the messages then don't schedule another time out
      If myCurrentIndexInList < myBaseTimingMessageList.Count Then
        ' The loop only ends before the end of the list on a timed message, so this cast holds.
        myCurrentSessionTime = CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime

        'the new message is the first message that we have no seen, and we care about the time of.  Set the timer based on the message, 
        'bearing in mind the replay speed
        Dim DueTime As Double = CType(myBaseTimingMessageList(myCurrentIndexInList), ISessionTimeMessage).SessionTime - PreviousSessionTime
        ' A non-increasing time gets a 1-second gap, and a gap is capped at 10,000 seconds of
        ' session time.
        If DueTime <= 0.0 Then
          DueTime = 1.0
        End If
        DueTime = Math.Min(10000, DueTime)
        Try
          'replay speed is the number of seconds of session time covered every second.
          If DesiredSpeed > 0 Then
            ' Previous time 100, next time 105, speed 2 gives DueTime 5 and an interval of 5 *
            ' 1000 / 2 = 2500 ms; a speed of 0 or less uses real time, and a failed conversion
            ' falls back to 1 ms.
            NextTimerInterval = CInt(DueTime * 1000 / DesiredSpeed)
          Else
            NextTimerInterval = CInt(DueTime * 1000)
          End If
        Catch ex As Exception
          NextTimerInterval = 1
        End Try
        logger.DebugExt("{5F3EF788-F4D7-4E00-AE5E-9FDD880C139F}", $"Due time of replay: {DueTime} at session time {PreviousSessionTime}")
      Else
        HandleReplayFinished()
        Return -1
      End If
      Return NextTimerInterval
    End If
  End Function

  ''' <summary>
  ''' Runs on a timer thread or from ResumeReplay; the lock keeps it from running at the same time
  ''' as SeekToSessionTime.
  ''' </summary>
  Protected Overridable Sub HandleDatabaseReplayTimerTick(state As Object)
    SyncLock myReplayLockObject
    If myStopReplay = True Then
      Exit Sub
    End If

    If myIsPaused = True Then
      Exit Sub
    End If

    ' Passing the last index counts as finished. Each tick that gets here raises ReplayFinished
    ' again.
    If myCurrentIndexInList >= myBaseTimingMessageList.Count Then
      HandleReplayFinished()
      Exit Sub
    End If

    Dim NextTimerInterval As Integer = AdvanceReplay()
    ' Only a positive interval re-arms the timer; -1 at the end leaves it idle.
    If NextTimerInterval > 0 Then
      myReplayTimer.Change(NextTimerInterval, -1)
    End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' Called while the replay lock is held, so handlers run on the ticking thread inside the lock.
  ''' </summary>
  Protected Sub HandleReplayFinished()
    RaiseEvent ReplayFinished(Me, New ReplayFinishedEventArgs("REPLAY NAME HERE"))
  End Sub

  ''' <summary>
  ''' While not stopped, queues the parser's initialization messages whenever the receiver's
  ''' initialization flag is set, then re-arms itself for 2 seconds even when nothing was sent, so
  ''' it keeps polling until StopInterface.
  ''' </summary>
  Private Sub HandleInitializationRequestTimerTick(state As Object)
    If myStopInitializationRequestTimer Then
      Return
    End If

    Dim InitMessages As BaseTimingMessage()
    If myMessageReceiver.GetInitializationFlag Then
      InitMessages = myMessageParser.GetInitializationMessages
      If Not InitMessages Is Nothing AndAlso InitMessages.Count > 0 Then
        myMessageReceiver.AddMessagesToQueue(InitMessages.ToList)
      End If
    End If
    myInitializationRequestTimer.Change(2000, -1)
  End Sub

End Class
