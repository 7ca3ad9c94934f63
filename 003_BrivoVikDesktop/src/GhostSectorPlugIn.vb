' Turns live sector and speed-trap crossings, delivered as UI update messages, into ghost sector
' timings, where each ghost sector is defined by a start timeline, an end timeline and a
' reconstructed sector name. Both live messages and rows replayed from the lap and sector tables
' funnel into UpdateGhostSector. For each crossing it passes reconstructed-sector times first,
' then end-timeline crossings, whose resulting messages are queued to the UI, and then
' start-timeline crossings. The live state is myListOfGhostSectors, while a database replay runs
' on fresh copies built from it, so replayed crossings leave the live sectors untouched. Every
' change to the list is followed by a reset and one row message per sector, and
' GetInitializationMessages rebuilds that same picture for one newly attached control.
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BeldeVel.Core.NETStandard.Helpers

Public Class GhostSectorPlugIn
    Implements IUIUpdateControl, ISelectStatementReceiver

    ''' <summary>
    ''' Identifier reported through ControlID; it is fixed for the lifetime of the instance.
    ''' </summary>
    Private myID As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Live ghost sectors; a sector's index in this list is the row number sent to the UI, so list
    ''' order must stay in step with every row-based message.
    ''' </summary>
    Private myListOfGhostSectors As New List(Of GhostSector)()
    Private myUIUpdateMessageManager As UIUpdateMessageManager

    Public Property TrackDefinition As Core.Definitions.DataContainers.TrackDefinition

    ''' <summary>
    ''' The inbox and shared memory are kept only for SubmitSQLStatement; their fields are declared
    ''' further down the class.
    ''' </summary>
    Public Sub New(ByVal aUIMessageUpdateManager As UIUpdateMessageManager, ByVal aDbInbox As SelectResultInbox, ByVal aDbSharedMem As DatabaseSharedMem)
        myUIUpdateMessageManager = aUIMessageUpdateManager
        myDbInbox = aDbInbox
        myDbSharedMem = aDbSharedMem
    End Sub

    Public Sub ClearGhostSectorList()
        myListOfGhostSectors.Clear()

        ' The reset goes to both queues so displays drop their rows even though no new rows
        ' follow.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New GhostSectorResetUIUpdateMessage())
    End Sub

    ''' <summary>
    ''' Replaces the list wholesale with new GhostSector objects, so any timing state held by the
    ''' previous objects is discarded.
    ''' </summary>
    Public Sub ResetGhostSectorList(ByVal aListOfGhostSectors As List(Of Core.GhostSectorDescription))
        myListOfGhostSectors.Clear()

        For Each aGhostSectorDescription As Core.GhostSectorDescription In aListOfGhostSectors
            myListOfGhostSectors.Add(New GhostSector(aGhostSectorDescription.GhostSectorName, aGhostSectorDescription.StartTimeLine, aGhostSectorDescription.EndTimeLine, aGhostSectorDescription.ReconstructionSector))
        Next

        ' The reset precedes the rows so displays rebuild from scratch; each row message targets
        ' "All" with lap -1, time Double.MaxValue and type None, giving a name-only row with no
        ' timing at index aRowNumber.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New GhostSectorResetUIUpdateMessage())

        Dim aRowNumber As Integer = 0
        For Each aGhostSector As GhostSector In myListOfGhostSectors
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New GhostSectorUIUpdateMessage(
                                                                "All",
                                                                Nothing,
                                                                -1,
                                                                Double.MaxValue,
                                                                aRowNumber,
                                                                aGhostSector.GhostSectorName,
                                                                GhostSectorUIUpdateMessage.GhostSectorType.None,
                                                                ""))
            aRowNumber += 1
        Next
    End Sub

    ''' <summary>
    ''' Appends one sector and then re-sends the whole table rather than a single row, so row
    ''' numbers on screen always match list order.
    ''' </summary>
    Public Sub AddNewGhostSector(ByVal aGhostSectorName As String, ByVal aStartTimeLine As String, ByVal anEndTimeLine As String, ByVal aReconstructionSector As String)

        myListOfGhostSectors.Add(New GhostSector(aGhostSectorName, aStartTimeLine, anEndTimeLine, aReconstructionSector))

        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New GhostSectorResetUIUpdateMessage())

        Dim aRowNumber As Integer = 0
        For Each aGhostSector As GhostSector In myListOfGhostSectors
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New GhostSectorUIUpdateMessage(
                                                                "All",
                                                                Nothing,
                                                                -1,
                                                                Double.MaxValue,
                                                                aRowNumber,
                                                                aGhostSector.GhostSectorName,
                                                                GhostSectorUIUpdateMessage.GhostSectorType.None,
                                                                ""))
            aRowNumber += 1
        Next

    End Sub


    ''' <summary>
    ''' Handles one crossing of aTimelineName by aCarID and does nothing without a TrackDefinition.
    ''' The three passes run in a fixed order, so a ghost sector ending at this timeline is finished
    ''' before any ghost sector starting at the same timeline is restarted by the same crossing.
    ''' </summary>
    Private Sub UpdateGhostSector(ByVal aCarID As String, ByVal aLapNumber As Integer, ByVal aCrossingTime As Double, ByVal aTimelineName As String, ByVal aListOfGhostSectors As List(Of GhostSector), ByVal aTargetControlID As Guid, ByVal aSectorName As String, ByVal aSectorTime As Double, ByVal aDriverName As String)
        If Not TrackDefinition Is Nothing Then
            For Each aGhostSector As GhostSector In aListOfGhostSectors
                If aGhostSector.ReconstructedSector = aSectorName Then
                    aGhostSector.HandleReconstructedSectorCrossing(aCarID, aSectorTime)
                End If
            Next
            ' i counts every sector in the list, not only the matches, so it equals the UI row
            ' number of the sector being finished.
            Dim i As Integer = 0
            For Each aGhostSector As GhostSector In aListOfGhostSectors
                If aGhostSector.EndTimeLine = aTimelineName Then
                    Dim aUIUpdateMessageArray As IUIUpdateMessage() = aGhostSector.HandleFinishTimeLineCrossing(aCarID, aCrossingTime, i, aTargetControlID, aDriverName)
                    ' A null result means this end crossing produced nothing to display.
                    If Not aUIUpdateMessageArray Is Nothing Then
                        myUIUpdateMessageManager.EnqueueMessageToBothQueues(aUIUpdateMessageArray)
                    End If
                End If
                i += 1
            Next
            For Each aGhostSector As GhostSector In aListOfGhostSectors
                If aGhostSector.StartTimeLine = aTimelineName Then
                    aGhostSector.HandleStartTimeLineCrossing(aCarID, aLapNumber, aCrossingTime)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Speed-trap-mode sector messages use their own sector name as the timeline. Other sectors are
    ''' mapped to their end timeline through TrackDefinition, and an empty mapping drops the
    ''' message.
    ''' </summary>
    Private Sub HandleSectorMessage(ByVal aMessage As SectorUIUpdateMessage, ByVal aListOfGhostSectors As List(Of GhostSector), ByVal aTargetControlID As Guid)
        If aMessage.SectorMode = Enums.eSectorTypes.SpeedTrap Then
            UpdateGhostSector(aMessage.ItemID, aMessage.LapNumber, aMessage.SectorExitTime, aMessage.SectorName, aListOfGhostSectors, aTargetControlID, aMessage.SectorName, aMessage.SectorTime, aMessage.DriverName)
        Else
            If Not TrackDefinition Is Nothing Then
                Dim aTimelineName As String = TrackDefinition.GetEndTimeLineFromSectorName(aMessage.SectorName)
                Dim isStartFinishSectorFlag As Boolean = (aTimelineName = TrackDefinition.GetStartFinishTimeLine)

                If aTimelineName <> "" Then
                    Dim aLapNumber As Integer = aMessage.LapNumber
                    ' The start/finish line that ends lap N begins lap N+1, so lap 4 is passed on
                    ' as 5; the lap number is only consumed by HandleStartTimeLineCrossing.
                    If isStartFinishSectorFlag = True Then
                        aLapNumber += 1
                    End If
                    UpdateGhostSector(aMessage.ItemID, aLapNumber, aMessage.SectorExitTime, aTimelineName, aListOfGhostSectors, aTargetControlID, aMessage.SectorName, aMessage.SectorTime, aMessage.DriverName)
                End If
            End If
        End If
    End Sub

    Private Sub HandleSpeedTrapMessage(ByVal aMessage As SpeedTrapUIUpdateMessage, ByVal aListOfGhostSectors As List(Of GhostSector), ByVal aTargetControlID As Guid)
        ' The trap name serves as the timeline; no sector name is passed, and Double.MaxValue
        ' stands for the sector time.
        UpdateGhostSector(aMessage.ItemID, aMessage.LapNumber, aMessage.TrapCrossingTime, aMessage.TrapName, aListOfGhostSectors, aTargetControlID, "", Double.MaxValue, aMessage.DriverName)
    End Sub

    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.ReceiveUIUpdateMessage
        ' Best-sector messages are excluded before the type tests; live messages act on the shared
        ' list with Guid.Empty as the target control.
        If Not (TypeOf anUpdateMessage Is BestSectorUIUpdateMessage) Then
            If TypeOf anUpdateMessage Is SectorUIUpdateMessage Then
                HandleSectorMessage(anUpdateMessage, myListOfGhostSectors, Guid.Empty)
            ElseIf TypeOf anUpdateMessage Is SpeedTrapUIUpdateMessage Then
                HandleSpeedTrapMessage(anUpdateMessage, myListOfGhostSectors, Guid.Empty)
            End If
        End If
    End Sub

    Public ReadOnly Property ControlID As Guid Implements Interfaces.IUIUpdateControl.ControlID
        Get
            Return myID
        End Get
    End Property

    ''' <summary>
    ''' IDs of select statements submitted by this instance, exposed through TransactionIDList.
    ''' </summary>
    Dim myTransactionIDList As New List(Of Guid)()
    Dim myDbInbox As SelectResultInbox
    Dim myDbSharedMem As DatabaseSharedMem

    ''' <summary>
    ''' Queues a query for one car's stored laps in one session, and the results arrive later in
    ''' ReceiveData. Each placeholder gets a random numeric suffix, and both values travel as
    ''' parameters rather than inside the SQL text.
    ''' </summary>
    Public Sub SubmitSQLStatement(ByVal aCarID As String, ByVal aSessionID As Guid)

        Dim aGenericParameterList As New List(Of GenericParameter)()

        Dim aPlaceHolder As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
        Dim aValue As Object = aCarID
        aGenericParameterList.Add(New GenericParameter(aPlaceHolder, aValue))
        Dim aWhereClause As String = "CarID" & "=" & aPlaceHolder

        aPlaceHolder = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
        ' The session Guid is bound in its string form.
        aValue = aSessionID.ToString
        aGenericParameterList.Add(New GenericParameter(aPlaceHolder, aValue))
        aWhereClause &= " AND " & "SessionID" & "=" & aPlaceHolder

        Dim aTransactionID As Guid = Guid.NewGuid
        myTransactionIDList.Add(aTransactionID)
        ' The column order here fixes the indexes ReceiveData reads, 0 to 7. Rows are sorted by
        ' LapNumber, then SectorExitTime, so replay feeds crossings in time order, which the
        ' start/end handling in UpdateGhostSector depends on. Nothing passed as the target
        ' converts to Guid.Empty in the routing tag.
        Dim aSelectMessage As New DB_SubmitSelectMessage(myClientID, aTransactionID, "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID", {"LapNumber", "SectorName", "SectorExitTime", "SectorType", "SectorTime", "DriverID", "StintID", "LapID"}, {GetType(Integer), GetType(String), GetType(Double), GetType(Integer), GetType(Double), GetType(String), GetType(Guid), GetType(Guid)}, aWhereClause, Me, -1, "LapNumber, SectorExitTime", {"LapNumber", "SectorName", "SectorExitTime", "SectorType", "SectorTime", "DriverID", "StintID", "LapID"}, New RoutingTagObject_GhostSector(aCarID, Nothing), aGenericParameterList)
        myTransactionIDList.Add(aTransactionID)

        ' The receiver is registered with the inbox before the statement is queued for execution.
        myDbInbox.RegisterSelectStatement(Me)
        myDbSharedMem.AddSQLStatementSubmissionMessageToQueue(aSelectMessage)
    End Sub

    ''' <summary>
    ''' Travels with the query as its routing tag, so ReceiveData can recognise its own results and
    ''' recover the car and target control.
    ''' </summary>
    Private Class RoutingTagObject_GhostSector
        Public Property CarID As String
        Public Property TargetControlID As Guid

        Public Sub New(ByVal aCarID As String, ByVal aTargetControlID As Guid)
            Me.CarID = aCarID
            Me.TargetControlID = aTargetControlID
        End Sub
    End Class

    Public Sub HandleRecipientDeregistration() Implements ISelectStatementReceiver.HandleRecipientDeregistration

    End Sub

    ''' <summary>
    ''' Replays stored rows through the same handlers as live messages, but on copies of the live
    ''' sectors. DataStruct(0).Count gives the row count, and each column is read by its position in
    ''' the select list.
    ''' </summary>
    Public Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean Implements ISelectStatementReceiver.ReceiveData

        If Not message.RoutingTagObject Is Nothing AndAlso TypeOf message.RoutingTagObject Is RoutingTagObject_GhostSector Then

            Dim aListOfGhostSectors As New List(Of GhostSector)
            For Each aGhostSector As GhostSector In myListOfGhostSectors
                aListOfGhostSectors.Add(New GhostSector(aGhostSector.GhostSectorName, aGhostSector.StartTimeLine, aGhostSector.EndTimeLine, aGhostSector.ReconstructedSector))
            Next

            For aRowNumber As Integer = 0 To message.DataStruct(0).Count - 1
                Dim aLapNumber As Integer = message.DataStruct(0)(aRowNumber)
                Dim aSectorName As String = message.DataStruct(1)(aRowNumber)
                Dim aSectorExitTime As Double = message.DataStruct(2)(aRowNumber)
                Dim aSectorType As Integer = message.DataStruct(3)(aRowNumber)
                Dim aSectorTime As Double = message.DataStruct(4)(aRowNumber)
                Dim aDriverID As String = message.DataStruct(5)(aRowNumber)
                Dim aStintID As Guid = message.DataStruct(6)(aRowNumber)
                Dim aLapID As Guid = message.DataStruct(7)(aRowNumber)

                ' The tag is shared by the whole result, so the car and target are the same for
                ' every row.
                Dim aCarID As String = DirectCast(message.RoutingTagObject, RoutingTagObject_GhostSector).CarID
                Dim aTargetControlID As Guid = DirectCast(message.RoutingTagObject, RoutingTagObject_GhostSector).TargetControlID

                ' Rows with SectorType 3 are rebuilt as sector messages in SpeedTrap mode, so
                ' their own name becomes the timeline.
                If aSectorType = 3 Then
                    Dim aSectorUIUpdateMessage As New SectorUIUpdateMessage(aCarID, Nothing, Nothing, aLapNumber, aSectorTime, -1, aSectorName, aDriverID, Enums.eTrackStatus.Undefined, aSectorExitTime, -1, Enums.eSectorTypes.SpeedTrap, -1, -1, aStintID)
                    HandleSectorMessage(aSectorUIUpdateMessage, aListOfGhostSectors, aTargetControlID)
                Else
                    ' Other rows are checked against TrackDefinition's trap names; without a
                    ' TrackDefinition the row is skipped entirely.
                    If Not TrackDefinition Is Nothing Then
                        Dim aSpeedTrapInfoFoundFlag As Boolean = False
                        For Each aSpeedTrapInfo As Core.Definitions.DataContainers.SpeedTrapInfo In TrackDefinition.ListOfSpeedTraps
                            If aSpeedTrapInfo.SpeedTrapName = aSectorName Then
                                ' A name that matches several traps sends one message per match.
                                Dim aSpeedTrapUIMessage As New SpeedTrapUIUpdateMessage(aCarID, Nothing, aLapNumber, aLapID, -1, -1, aSectorName, aDriverID, Enums.eTrackStatus.Undefined, aSectorExitTime, Enums.eSectorTypes.Trap, Enums.eBestType.None, -1, -1, aStintID)
                                HandleSpeedTrapMessage(aSpeedTrapUIMessage, aListOfGhostSectors, aTargetControlID)
                                aSpeedTrapInfoFoundFlag = True
                            End If
                        Next
                        If aSpeedTrapInfoFoundFlag = False Then
                            ' Track sectors are replayed with their stored sector time, as on the
                            ' live path.
                            Dim aSectorUIUpdateMessage As New SectorUIUpdateMessage(aCarID, Nothing, Nothing, aLapNumber, aSectorTime, -1, aSectorName, aDriverID, Enums.eTrackStatus.Undefined, aSectorExitTime, -1, Enums.eSectorTypes.Track, -1, -1, aStintID)
                            HandleSectorMessage(aSectorUIUpdateMessage, aListOfGhostSectors, aTargetControlID)
                        End If
                    End If
                End If
            Next
        End If

    End Function

    Public ReadOnly Property TransactionIDList As List(Of Guid) Implements ISelectStatementReceiver.TransactionIDList
        Get
            Return myTransactionIDList
        End Get
    End Property

    ''' <summary>
    ''' Builds row messages for one control, with the same layout as those queued whenever the list
    ''' changes.
    ''' </summary>
    Public Function GetAllSectorDefinitions(ByVal aControlID As Guid) As GhostSectorUIUpdateMessage()
        Dim aUIUpdateMessageList As New List(Of GhostSectorUIUpdateMessage)
        Dim aRowNumber As Integer = 0
        For Each aGhostSector As GhostSector In myListOfGhostSectors
            aUIUpdateMessageList.Add(New GhostSectorUIUpdateMessage(
                                     "All",
                                     aControlID,
                                     -1,
                                     Double.MaxValue,
                                     aRowNumber,
                                     aGhostSector.GhostSectorName,
                                     GhostSectorUIUpdateMessage.GhostSectorType.None,
                                     ""))
            aRowNumber += 1
        Next

        Return aUIUpdateMessageList.ToArray
    End Function

    ''' <summary>
    ''' Each sector receives its list index so its messages land on its own row; sectors that return
    ''' nothing are skipped.
    ''' </summary>
    Public Function GetAllBestLaps(ByVal aControlID As Guid) As GhostSectorUIUpdateMessage()
        Dim aUIUpdateMessageList As New List(Of GhostSectorUIUpdateMessage)
        For i As Integer = 0 To myListOfGhostSectors.Count - 1

            Dim aUIUpdateArr As GhostSectorUIUpdateMessage() = myListOfGhostSectors(i).GetAllBestLaps(aControlID, i)
            If aUIUpdateArr.Count > 0 Then
                aUIUpdateMessageList.AddRange(aUIUpdateArr)
            End If
        Next

        Return aUIUpdateMessageList.ToArray
    End Function

    Public Function GetAllLastLaps(ByVal aControlID As Guid) As GhostSectorUIUpdateMessage()
        Dim aUIUpdateMessageList As New List(Of GhostSectorUIUpdateMessage)
        For i As Integer = 0 To myListOfGhostSectors.Count - 1

            Dim aUIUpdateArr As GhostSectorUIUpdateMessage() = myListOfGhostSectors(i).GetAllLastLaps(aControlID, i)
            If aUIUpdateArr.Count > 0 Then
                aUIUpdateMessageList.AddRange(aUIUpdateArr)
            End If
        Next
        Return aUIUpdateMessageList.ToArray
    End Function

    ''' <summary>
    ''' Returns False; this class only queues and returns messages and draws nothing, in line with
    ''' RequiresPaint and the empty PaintControl.
    ''' </summary>
    Public ReadOnly Property RunsInUIThread As Boolean Implements Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The order is reset, rows, last laps, then best laps, so the control has its rows before any
    ''' timing fills them.
    ''' </summary>
    Public Function GetInitializationMessages(ByVal aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.GetInitializationMessages
        Dim aUIUpdateMessageList As New List(Of IUIUpdateMessage)
        aUIUpdateMessageList.Add(New GhostSectorResetUIUpdateMessage(aTargetControlID))
        aUIUpdateMessageList.AddRange(GetAllSectorDefinitions(aTargetControlID))
        aUIUpdateMessageList.AddRange(GetAllLastLaps(aTargetControlID))
        aUIUpdateMessageList.AddRange(GetAllBestLaps(aTargetControlID))
        Return aUIUpdateMessageList
    End Function

    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, ByVal aFlashFlag As Boolean) Implements Interfaces.IUIUpdateControl.PaintControl

    End Sub

    Public ReadOnly Property RequiresPaint As Boolean Implements Interfaces.IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property

    Public Function GetDatabaseRequests() As Implementations.DatabaseRequest() Implements Interfaces.IUIUpdateControl.GetDatabaseRequests

    End Function

    Public ReadOnly Property UseBulkInitialization As Boolean Implements Interfaces.IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    Public Property ReinitializationFlag As Boolean = False Implements Interfaces.IUIUpdateControl.ReinitializationFlag

    ''' <summary>
    ''' Identifies this instance as a select client in submitted statements and through ClientID.
    ''' </summary>
    Private myClientID As Guid = Guid.NewGuid

    Public ReadOnly Property ClientID As Guid Implements ISelectStatementReceiver.ClientID
        Get
            Return myClientID
        End Get
    End Property

    Public Function BroadcastUIUpdateMessages() As List(Of Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements Interfaces.IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function
End Class
