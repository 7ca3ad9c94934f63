' Keeps the running best-lap and average-lap statistics for one competitor (driver, class or car,
' as set at construction) and turns changes in them into UI update messages. The owner feeds each
' finished lap through HandleEndOfLap and each sector or lap time through the HandleBest*
' functions. Those functions return this competitor's eBestType when a new best is set, or None.
' The X-best and X-percent-best average managers, and the best-lap item, can also raise events
' that queue messages on their own. Sector lists must be filled by UpdateTrackInfo before sector
' bests can register, and ResetVariables empties them again.
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions

Public Class BaseCompetitorItem


    ''' <summary>
    ''' Set once in the constructor from aCarID and anID. nb is the first argument and nc the
    ''' twelfth of each XBestAverageUIUpdateMessage built in this class.
    ''' </summary>
    Protected nb As String
    Protected nc As String
    ''' <summary>
    ''' myCompetitorLevel is placed in average messages. myCompetitorLevel2 is the eBestType the
    ''' HandleBest* functions return on a new best, and it also goes into best-lap messages.
    ''' </summary>
    Protected myCompetitorLevel As Definitions.Enums.eCompetitorLevel
    Protected myCompetitorLevel2 As Enums.eBestType
    ''' <summary>
    ''' Created inline, unlike myBestLap, so rolling-lap calls work before any track info exists;
    ''' UpdateTrackInfo later gives it the sector count.
    ''' </summary>
    Protected myBestRollingLap As New BestRollingLapItem()
    Protected myBestLap As BestLapItem
    Private myXBestLapsAverageManager As XBestAverage
    Private myXPercentBestLapsAverageManager As XPercentBestAverage
    Private myListOfXBestSectorAverageManagers As New List(Of XBestAverage)
    Protected myUIUpdateMessageManager As UIUpdateMessageManager
    Protected myNumberOfLapsCompleted As Integer
    ''' <summary>
    ''' Zero after construction and after ResetVariables; only HandleBestSector recomputes it, and
    ''' only when a sector best improves.
    ''' </summary>
    Protected myTheoreticalBestLap As Double


    ''' <summary>
    ''' A sector's position in these lists is the aSectorIndex the HandleBest*Sector functions take,
    ''' so the order must match the caller's indexing.
    ''' </summary>
    Protected mySectorInfoList As New List(Of SectorTimeInfo)
    Protected myNonTrackSectorInfoList As New List(Of SectorTimeInfo)

    ''' <summary>
    ''' Browsable(False) hides these delegating properties from designer property grids.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property NumberOfLaps As Integer
        Get
            Return myNumberOfLapsCompleted
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property TheoreticalBestLap As Double
        Get
            Return myTheoreticalBestLap
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property BestLap As Double
        Get
            Return myBestLap.BestTime
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property BestLapIn As Integer
        Get
            Return myBestLap.BestLapIn
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property BestLapElapsedTime As Integer
        Get
            ' CInt rounds half to even, so 12.5 becomes 12 and 13.5 becomes 14, and it throws
            ' OverflowException above the Integer range.
            Return CInt(myBestLap.BestLapElapsedTime)
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property BestLapID As Guid
        Get
            Return myBestLap.BestLapID
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property BestLapStintID As Guid
        Get
            Return myBestLap.BestLapStintID
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property SectorsFromBestLap As BestLapBestSectorsInformation
        Get
            Return myBestLap.GetBestLapBestSectorsInformation()
        End Get
    End Property

    Public Sub New(ByVal aUIUpdateManager As UIUpdateMessageManager, ByVal aCompetitorLevel As Definitions.Enums.eCompetitorLevel, ByVal aStatColumns() As String, ByVal aStatColumnVals() As String,
                   ByVal aDBInbox As SelectResultInbox, ByVal aCarID As String, ByVal anID As String, aStatsSettingsContainer As StatisticsSettingsContainer, aBestLapIDColumn As String)
        myUIUpdateMessageManager = aUIUpdateManager
        myCompetitorLevel = aCompetitorLevel
        nb = aCarID
        nc = anID
        ' Driver, Class and Car map one to one; any other level leaves myCompetitorLevel2 at the
        ' enum's default value.
        Select Case aCompetitorLevel
            Case Enums.eCompetitorLevel.Driver
                myCompetitorLevel2 = Enums.eBestType.Driver
            Case Enums.eCompetitorLevel.Class
                myCompetitorLevel2 = Enums.eBestType.Class
            Case Enums.eCompetitorLevel.Car
                myCompetitorLevel2 = Enums.eBestType.Car
        End Select
        myBestLap = New BestLapItem(aStatColumns, aStatColumnVals, aBestLapIDColumn, aDBInbox, "driver")

        ' The handlers are wired right after each object is built, so events they raise later
        ' reach this instance's UI queue.
        AddHandler myBestLap.UpdateRequired, AddressOf HandleBestLapUpdateRequired
        ' Both managers read "LapTable" with the same subject columns and values, sorted ascending
        ' on "Laptime", so lower times count as better.
        myXBestLapsAverageManager = New XBestAverage("Lap", aStatsSettingsContainer.XBestLapsQuantity, "LapNumber", "Laptime", "LapTable", aStatColumnVals, aStatColumns, aDBInbox, System.ComponentModel.ListSortDirection.Ascending, True, True)
        AddHandler myXBestLapsAverageManager.AverageUpdateRequired, AddressOf HandleXBestAverageUpdate
        myXPercentBestLapsAverageManager = New XPercentBestAverage("Lap", aStatsSettingsContainer.XPercentBestLapsPercentage, "LapNumber", "Laptime", "LapTable", aStatColumnVals, aStatColumns, aDBInbox, System.ComponentModel.ListSortDirection.Ascending, True, True)
        AddHandler myXPercentBestLapsAverageManager.AverageUpdateRequired, AddressOf HandleXPercentBestAverageUpdate
    End Sub

    Private Sub HandleBestLapUpdateRequired(aBestLap As BestLapItem)
        ' A competitor built without a message manager still tracks bests but sends nothing to the
        ' UI.
        If Not myUIUpdateMessageManager Is Nothing Then
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New BestLapUIUpdateMessage(Guid.Empty, aBestLap.CarFromDatabase,
               aBestLap.CategoryFromDatabase,
               aBestLap.BestTime, myCompetitorLevel2, aBestLap.DriverFromDatabase, aBestLap.BestLapIn, aBestLap.BestLapElapsedTime, aBestLap.BestLapID, aBestLap.BestLapStintID, aBestLap.GetBestLapBestSectorsInformation()))
        End If
    End Sub

    Public Sub ForceUpdateBestLap()
        myBestLap.ForceDatabaseUpdate()
    End Sub

    ''' <summary>
    ''' Unlike the percent handler, this one forwards every value, including Double.MaxValue. The
    ''' message is flagged ready only when the manager is not waiting for the database and the
    ''' average is not MaxValue. Component names other than "Lap" are ignored.
    ''' </summary>
    Private Sub HandleXBestAverageUpdate(ByVal aComponentName As String, ByVal aNewAverage As Double, aWorstValue As Double)
        If Not myUIUpdateMessageManager Is Nothing Then
            Select Case aComponentName
                Case "Lap"

                    myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(nb, Guid.Empty, aNewAverage, myXBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1,
                                "", Not myXBestLapsAverageManager.WaitingForDatabase And aNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, myCompetitorLevel, nc, aWorstValue))
            End Select
        End If
    End Sub

    Private Sub HandleXPercentBestAverageUpdate(ByVal aComponentName As String, ByVal aNewAverage As Double, ByVal numberOfItemsInPercentage As Integer)
        Select Case aComponentName
            Case "Lap"
                ' Averages at or below zero, or equal to MaxValue, are dropped, so the UI only
                ' ever gets a usable percent average from this handler.
                If aNewAverage < Double.MaxValue And aNewAverage > 0 Then
                    If Not myUIUpdateMessageManager Is Nothing Then
                        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(nb, Guid.Empty, aNewAverage, myXPercentBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1,
                                                "", Not myXPercentBestLapsAverageManager.WaitingForDatabase And aNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, myCompetitorLevel, nc, myXPercentBestLapsAverageManager.WorstValue))
                    End If
                End If
        End Select


    End Sub

    ''' <summary>
    ''' After a new count is applied, a not-ready message is queued only while the manager still
    ''' waits for the database, so the display can show the pending state. If the manager can answer
    ''' at once, nothing is sent here.
    ''' </summary>
    Public Sub UpdateNumberOfBestLapsToKeep(ByVal newNumber As Integer)
        myXBestLapsAverageManager.UpdateNumberOfBestLapsToKeep(newNumber)
        If Not myUIUpdateMessageManager Is Nothing Then
            If myXBestLapsAverageManager.WaitingForDatabase = True Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(nb, Guid.Empty, myXBestLapsAverageManager.Average, myXBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap,
                                -1, "", False, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, myCompetitorLevel, nc, myXBestLapsAverageManager.WorstValue))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The parameter has the same name as the field and shadows it, so the caller's lap count
    ''' reaches the manager, not the field.
    ''' </summary>
    Public Sub UpdateNumberOfBestPercentLapsToKeep(ByVal newPercentage As Integer, myNumberOfLapsCompleted As Integer)

        myXPercentBestLapsAverageManager.UpdatePercentageForXPercentBestLaps(newPercentage, myNumberOfLapsCompleted)
        If Not myUIUpdateMessageManager Is Nothing Then
            If myXPercentBestLapsAverageManager.WaitingForDatabase = True Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(nb, Guid.Empty, myXPercentBestLapsAverageManager.Average, myXPercentBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap,
                                -1, "", False,
                                XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent,
                                myCompetitorLevel, nc, myXPercentBestLapsAverageManager.WorstValue))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Uses the already incremented counter. On a first lap the count is 1, so 1 &gt; 1 fails and
    ''' the lap is left out unless anAllowFirstLapAsBest is set. From the second lap (count 2) every
    ''' lap is fed in.
    ''' </summary>
    Protected Sub UpdateBestXLaps(ByVal aLapTime As Double, anAllowFirstLapAsBest As Boolean)
        If anAllowFirstLapAsBest = True OrElse myNumberOfLapsCompleted > 1 Then
            Dim lNewAverage As Double = myXBestLapsAverageManager.UpdateXBestAverage(myNumberOfLapsCompleted, aLapTime)
            If Not myUIUpdateMessageManager Is Nothing Then
                ' Because values equal to MaxValue are filtered out here, readiness in the message
                ' depends only on WaitingForDatabase.
                If lNewAverage < Double.MaxValue And lNewAverage > 0 Then
                    myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(nb, Guid.Empty, lNewAverage, myXBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1,
                    "", Not myXBestLapsAverageManager.WaitingForDatabase And lNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, myCompetitorLevel, nc, myXBestLapsAverageManager.WorstValue))


                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Same first-lap rule as UpdateBestXLaps. The lap count is passed twice because the percentage
    ''' manager needs the total number of laps to size its percentage.
    ''' </summary>
    Protected Sub UpdateBestXPercentLaps(ByVal aLapTime As Double, anAllowFirstLapAsBest As Boolean)
        If anAllowFirstLapAsBest = True OrElse myNumberOfLapsCompleted > 1 Then
            Dim lNewAverage As Double = myXPercentBestLapsAverageManager.UpdateXPercentBestLapsAverage(myNumberOfLapsCompleted, aLapTime, myNumberOfLapsCompleted)
            If Not myUIUpdateMessageManager Is Nothing Then
                If lNewAverage < Double.MaxValue And lNewAverage > 0 Then
                    myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(nb, Guid.Empty, lNewAverage, myXPercentBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1,
                    "", Not myXPercentBestLapsAverageManager.WaitingForDatabase And lNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, myCompetitorLevel, nc, myXPercentBestLapsAverageManager.WorstValue))
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the current X-best average, without recalculating it, to the given control ID instead
    ''' of Guid.Empty.
    ''' </summary>
    Private Sub GetBestXLapsUIMessage(ByVal aControlID As Guid)
        Dim lNewAverage As Double = myXBestLapsAverageManager.Average
        If Not myUIUpdateMessageManager Is Nothing Then
            If lNewAverage < Double.MaxValue And lNewAverage > 0 Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(nb, aControlID, lNewAverage,
                                myXBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update, XBestAverageUIUpdateMessage.ValueTypeEnum.Lap,
                                -1, "", Not myXBestLapsAverageManager.WaitingForDatabase And lNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest,
                                myCompetitorLevel, nc, myXBestLapsAverageManager.WorstValue))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Order matters: the counter must go up before the calculations, because both UpdateBestX*
    ''' methods test and pass myNumberOfLapsCompleted.
    ''' </summary>
    Public Overridable Sub HandleEndOfLap(ByVal aLapTime As Double, anAllowFirstLapAsBest As Boolean)
        IncrementLapVariables()
        UpdateLapCalculations(aLapTime, anAllowFirstLapAsBest)
    End Sub

    Public Sub IncrementLapVariables()
        myNumberOfLapsCompleted += 1
    End Sub

    ''' <summary>
    ''' Can be called on its own after IncrementLapVariables when a subclass needs work between the
    ''' two steps.
    ''' </summary>
    Public Sub UpdateLapCalculations(ByVal aLapTime As Double, anAllowFirstLapAsBest As Boolean)

        UpdateBestXLaps(aLapTime, anAllowFirstLapAsBest)
        UpdateBestXPercentLaps(aLapTime, anAllowFirstLapAsBest)
    End Sub


    ''' <summary>
    ''' Only the X-best manager gets the new subject here. UpdateCalculationSessionID updates all
    ''' three objects. The managers take (values, columns) while BestLapItem takes (columns,
    ''' values).
    ''' </summary>
    Public Sub UpdateCalculationParams(aStatColumns() As String, ByVal aStatColumnVals() As String)
        myXBestLapsAverageManager.UpdateSubjectIDAndColumn(aStatColumnVals, aStatColumns)
    End Sub

    ''' <summary>
    ''' A Nothing list leaves the matching stored list untouched, while an empty list clears it.
    ''' Entries are stored as clones rather than the caller's instances. Only the track list resets
    ''' the rolling lap's sector count.
    ''' </summary>
    Public Sub UpdateTrackInfo(ByVal aSectorInfoList As List(Of SectorTimeInfo), ByVal aNonTrackSectorList As List(Of SectorTimeInfo))

        If Not aSectorInfoList Is Nothing Then
            myBestRollingLap.SetNumberOfSectors(aSectorInfoList)
            mySectorInfoList.Clear()
            For Each lSectorInfo In aSectorInfoList
                mySectorInfoList.Add(lSectorInfo.Clone())
            Next
        End If
        If Not aNonTrackSectorList Is Nothing Then
            myNonTrackSectorInfoList.Clear()
            For Each lSectorInfo In aNonTrackSectorList
                myNonTrackSectorInfoList.Add(lSectorInfo.Clone())
            Next
        End If

    End Sub

    Public Function HandleBestSector(ByVal aSectorTime As Double, ByVal aSectorIndex As Integer, aLapIn As Integer, aCurrentLapID As Guid,
                                     aCurrentStintID As Guid, ByVal anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As Enums.eBestType
        ' An index outside the stored list returns None rather than throwing. This is also the
        ' result after ResetTrackVariables, until UpdateTrackInfo runs again.
        If aSectorIndex >= mySectorInfoList.Count OrElse aSectorIndex < 0 Then Return Enums.eBestType.None
        ' SetBestTime gets a snapshot of every sector's last time, built before the new best is
        ' stored. When it reports a new best, the theoretical best lap is rebuilt from all track
        ' sectors' bests.
        If mySectorInfoList(aSectorIndex).BestTime.SetBestTime(aSectorTime, aLapIn, "", aCurrentLapID, aCurrentStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, GetListOfLastSectorTimes(mySectorInfoList, myNonTrackSectorInfoList, Nothing)) Then
            SectorTimeInfo.UpdateBestTheoreticalLap(mySectorInfoList, myTheoreticalBestLap)
            Return myCompetitorLevel2
        End If
        Return Enums.eBestType.None
    End Function

    ''' <summary>
    ''' Builds a snapshot from each sector's last time, not its best time; any list passed as
    ''' Nothing is skipped. Track sectors marked TopSpeedSector also add a speed entry of
    ''' SectorLength / LastSectorTime, e.g. length 500 over 10 gives 50. A zero last time gives
    ''' Infinity, or NaN when the length is also zero. Speed-trap entries get a new, empty
    ''' BestLapExtraInfo.
    ''' </summary>
    Public Shared Function GetListOfLastSectorTimes(sectorList As List(Of SectorTimeInfo), nonTrackSectorList As List(Of SectorTimeInfo), speedTrapList As List(Of SpeedTrapResultsInfo)) As BestLapBestSectorsInformation
        Dim lInfo As New BestLapBestSectorsInformation()

        If Not sectorList Is Nothing Then

            For Each lSectorInfo In sectorList

                lInfo.SectorTimesFromBestLap.Add(New BestSectorTimeInfo(lSectorInfo.SectorName, lSectorInfo.LastSectorTime, lSectorInfo.GetBestLapExtraInfo()))
                If lSectorInfo.TopSpeedSector = True Then
                    lInfo.SpeedSectorsFromBestLap.Add(New BestSectorTimeInfo(lSectorInfo.TopSpeedSectorName, lSectorInfo.SectorLength / lSectorInfo.LastSectorTime, lSectorInfo.GetBestLapExtraInfo()))
                End If
            Next

        End If

        If Not nonTrackSectorList Is Nothing Then
            For Each lSectorInfo In nonTrackSectorList
                lInfo.NonTrackSectorsFromBestLap.Add(New BestSectorTimeInfo(lSectorInfo.SectorName, lSectorInfo.LastSectorTime, lSectorInfo.GetBestLapExtraInfo()))
            Next
        End If
        If Not speedTrapList Is Nothing Then
            For Each lSpeedInfo In speedTrapList
                lInfo.SpeedTrapsFromBestLap.Add(New BestSectorTimeInfo(lSpeedInfo.SpeedTrapName, lSpeedInfo.LastSpeed, New BestLapExtraInfo()))
            Next


        End If
        Return lInfo
    End Function


    ''' <summary>
    ''' Works like HandleBestSector, but non-track sectors pass no sector snapshot and do not change
    ''' the theoretical best lap.
    ''' </summary>
    Public Function HandleBestNonTrackSector(ByVal aSectorTime As Double, ByVal aSectorIndex As Integer, aLapIn As Integer, aCurrentLapID As Guid,
                                             aCurrentStintID As Guid, ByVal anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As Enums.eBestType
        If aSectorIndex >= myNonTrackSectorInfoList.Count OrElse aSectorIndex < 0 Then Return Enums.eBestType.None

        If myNonTrackSectorInfoList(aSectorIndex).BestTime.SetBestTime(aSectorTime, aLapIn, "", aCurrentLapID, aCurrentStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then

            Return myCompetitorLevel2

        End If
        Return Enums.eBestType.None
    End Function


    Public Function HandleBestLap(ByVal aLapTime As Double, aLapIn As Integer, aLapElapsedTime As Double, aCurrentDriverID As String, aCurrentLapID As Guid,
                                  aCurrentStintID As Guid, ByVal anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As Enums.eBestType

        ' A new best is stored in myBestLap, which can also raise UpdateRequired and so queue a
        ' best-lap message through HandleBestLapUpdateRequired.
        If myBestLap.SetBestTime(aLapTime, aLapIn, aLapElapsedTime, aCurrentDriverID, aCurrentLapID, aCurrentStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then
            Return myCompetitorLevel2
        End If
        Return Enums.eBestType.None
    End Function

    Public Sub ResetBestLapTime()
        myBestLap.Reset()
    End Sub

    ''' <summary>
    ''' Only tests whether a projected time would beat the best. No lap ID, stint or elapsed time is
    ''' passed, so nothing about the projected lap can be recorded here.
    ''' </summary>
    Public Function HandleBestProjectedLap(ByVal aProjectedLapTime As Double, aLapIn As Integer, anAllowFirstLapAsBest As Boolean) As Enums.eBestType
        If myBestLap.IsBestTime(aProjectedLapTime, aLapIn, anAllowFirstLapAsBest) Then
            Return myCompetitorLevel2
        End If
        Return Enums.eBestType.None
    End Function

    Public ReadOnly Property BestRollingLap As Double
        Get
            Return myBestRollingLap.CurrentBestRollingLap
        End Get
    End Property

    Public ReadOnly Property BestRollingLapSectors As Dictionary(Of String, Double)
        Get
            Return myBestRollingLap.CurrentBestRollingLapSectors
        End Get
    End Property

    ''' <summary>
    ''' Returns the rolling-lap item's own result for this sector time; sector bookkeeping is left
    ''' to myBestRollingLap.
    ''' </summary>
    Public Function UpdateBestRollingLap(aSectorIndex As Integer, aSectorName As String, ByVal aSectorTime As Double) As Boolean
        Return myBestRollingLap.UpdateBestRollingLap(aSectorIndex, aSectorName, aSectorTime)
    End Function

    Public Sub ResetBestRollingLapSectors()
        myBestRollingLap.ResetSectorTimes()
    End Sub

    ''' <summary>
    ''' Points all three database-backed objects at a new session's subject columns. The caller
    ''' should then refresh, for example through UpdateCalculations, to rebuild the averages.
    ''' </summary>
    Public Sub UpdateCalculationSessionID(ByVal aStatColumns() As String, ByVal aStatColumnVals() As String)
        myXBestLapsAverageManager.UpdateSubjectIDAndColumn(aStatColumnVals, aStatColumns)
        myXPercentBestLapsAverageManager.UpdateSubjectIDAndColumn(aStatColumnVals, aStatColumns)
        myBestLap.UpdateSubjectIDAndColumn(aStatColumns, aStatColumnVals)
    End Sub

    ''' <summary>
    ''' Clears lap-based state and then track state. Afterwards the first lap again counts as lap 1
    ''' for the first-lap rule, and sector bests need fresh track info.
    ''' </summary>
    Public Overridable Sub ResetVariables()

        myBestLap.Reset()
        myNumberOfLapsCompleted = 0
        myTheoreticalBestLap = 0
        myXBestLapsAverageManager.Reset()
        myXPercentBestLapsAverageManager.Reset()

        ResetTrackVariables()
    End Sub

    Public Overridable Sub ResetTrackVariables()

        mySectorInfoList.Clear()
        myNonTrackSectorInfoList.Clear()
        ' Passes True to the rolling-lap reset, unlike the plain Reset calls used on the other
        ' objects.
        myBestRollingLap.Reset(True)
    End Sub

    Public Sub GenerateUIUpdateMessages(ByVal aControlID As Guid)

        GenerateAverageUIUpdateMessages(aControlID)

    End Sub

    ''' <summary>
    ''' The returned list has the same content as GenerateUIUpdateMessages would queue, but it is
    ''' handed to the caller and works without a message manager.
    ''' </summary>
    Public Function GetUIUpdateMessages(ByVal aControlID As Guid) As List(Of BaseUIUpdateMessage)
        Dim lList As New List(Of BaseUIUpdateMessage)
        lList.AddRange(GetAverageUIUpdateMessages(aControlID))
        Return lList
    End Function

    ''' <summary>
    ''' Sends both current averages, the X-best first and then the X-percent-best, each only when it
    ''' lies strictly between zero and MaxValue. So zero, one or two messages are queued.
    ''' </summary>
    Public Sub GenerateAverageUIUpdateMessages(ByVal aControlID As Guid)

        Dim lNewAverage As Double = myXBestLapsAverageManager.Average
        If Not myUIUpdateMessageManager Is Nothing Then
            If lNewAverage < Double.MaxValue And lNewAverage > 0 Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(nb, aControlID, lNewAverage,
                                myXBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update,
                                XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "",
                                Not myXBestLapsAverageManager.WaitingForDatabase And lNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest,
                                myCompetitorLevel, nc, myXBestLapsAverageManager.WorstValue))
            End If
            lNewAverage = myXPercentBestLapsAverageManager.Average
            If Not myUIUpdateMessageManager Is Nothing Then
                If lNewAverage < Double.MaxValue And lNewAverage > 0 Then
                    myUIUpdateMessageManager.EnqueueMessageToBothQueues(New XBestAverageUIUpdateMessage(nb, aControlID, lNewAverage,
                                    myXPercentBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update,
                                    XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "",
                                    Not myXPercentBestLapsAverageManager.WaitingForDatabase And lNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent,
                                    myCompetitorLevel, nc, myXPercentBestLapsAverageManager.WorstValue))
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Can return an empty list when neither average has a usable value yet, for example straight
    ''' after a reset.
    ''' </summary>
    Public Function GetAverageUIUpdateMessages(ByVal aControlID As Guid) As List(Of BaseUIUpdateMessage)

        Dim lList As New List(Of BaseUIUpdateMessage)
        Dim lNewAverage As Double = myXBestLapsAverageManager.Average
        If lNewAverage < Double.MaxValue And lNewAverage > 0 Then
            lList.Add(New XBestAverageUIUpdateMessage(nb, aControlID, lNewAverage,
                            myXBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update,
                            XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "",
                            Not myXBestLapsAverageManager.WaitingForDatabase And lNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest,
                            myCompetitorLevel, nc, myXBestLapsAverageManager.WorstValue))
        End If
        lNewAverage = myXPercentBestLapsAverageManager.Average
        If lNewAverage < Double.MaxValue And lNewAverage > 0 Then
            lList.Add(New XBestAverageUIUpdateMessage(nb, aControlID, lNewAverage,
                            myXPercentBestLapsAverageManager.NumberOfItemsInCalculation, XBestAverageUIUpdateMessage.MessageTypeEnum.Update,
                            XBestAverageUIUpdateMessage.ValueTypeEnum.Lap, -1, "",
                            Not myXPercentBestLapsAverageManager.WaitingForDatabase And lNewAverage <> Double.MaxValue, XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent,
                            myCompetitorLevel, nc, myXPercentBestLapsAverageManager.WorstValue))
        End If
        Return lList
    End Function

    ''' <summary>
    ''' Recalculates both averages from the managers' current data. The percentage manager is given
    ''' the lap count because the number of laps it averages depends on it.
    ''' </summary>
    Public Sub UpdateCalculations()
        myXBestLapsAverageManager.RefreshCalculation()
        myXPercentBestLapsAverageManager.RefreshCalculation(myNumberOfLapsCompleted)
    End Sub
    Public Sub ClearXPercentBestHoldingList()
        myXPercentBestLapsAverageManager.ClearHoldingList()
    End Sub
    ''' <summary>
    ''' Reset first clears the percent manager. The refresh right after rebuilds it from the current
    ''' lap count, so the average does not stay empty until the next lap.
    ''' </summary>
    Public Sub ResetBestXPercentCalculation()

        myXPercentBestLapsAverageManager.Reset()
        myXPercentBestLapsAverageManager.RefreshCalculation(myNumberOfLapsCompleted)


    End Sub
End Class
