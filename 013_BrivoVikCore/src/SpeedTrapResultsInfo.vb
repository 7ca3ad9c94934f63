' Tracks per-speed-trap statistics for one car and forwards them to the UI.
' InitializeBestXAverageManagers must run first: it builds three average managers (best X, best X
' percent and moving average). All three query speeds from the lap and speed-trap join, filtered
' by car, trap name and session, with Descending direction so higher speeds rank better and the
' lowest counts as worst. New speeds enter through HandleEndOfSpeedTrap, setting changes through
' the Update methods, and manager notifications arrive as AverageUpdateRequired events. Every path
' ends in an XBestAverageUIUpdateMessage queued to both queues, whose validity flag is true only
' when the manager is not waiting for the database and the average differs from Double.MaxValue.
Imports BeldeVel.Core.NETStandard.Extensions

Public Class SpeedTrapResultsInfo

#Region "member variables"

    Private mySpeedTrapName As String
    Private mySpeedTrapIndex As Integer

    Public Property BestSpeed As BestLapItem = New BestLapItem(True)
    Private myAverageSpeed As Double
    Private myAverageCounter As Integer
    Private myCarID As String
    ''' <summary>
    ''' All three managers stay Nothing until InitializeBestXAverageManagers runs, so any method
    ''' that touches them before that call throws a NullReferenceException.
    ''' </summary>
    Private myBestXItemsManager As XBestAverage
    Private myBestXPercentItemsManager As XPercentBestAverage
    Private myMovingLaptimeAverageManager As MovingAverage

    ''' <summary>
    ''' Passed only to the best X and best X percent managers; the moving average manager receives
    ''' neither flag.
    ''' </summary>
    Private myBlockBestOnInLap As Boolean
    Private myBlockBestOnOutLap As Boolean

    ''' <summary>
    ''' Used by the event handlers and by the percent and moving-average update methods;
    ''' HandleEndOfSpeedTrap and UpdateNumberOfLapsInBestX use the manager passed to them instead.
    ''' </summary>
    Private myUIUpdateManager As UIUpdateMessageManager

    ''' <summary>
    ''' Stays Double.MaxValue until the first speed is recorded through UpdateLastSpeed.
    ''' </summary>
    Private myLastSpeed As Double = Double.MaxValue

#End Region

#Region "properties"
    Public ReadOnly Property SpeedTrapName As String
        Get
            Return mySpeedTrapName
        End Get
    End Property

#End Region

    Public Sub New(aSpeedTrapName As String, aSpeedTrapIndex As Integer)

        mySpeedTrapName = aSpeedTrapName
        mySpeedTrapIndex = aSpeedTrapIndex

    End Sub

    ''' <summary>
    ''' Copies only the name and index; the managers, BestSpeed, car id, block flags and last speed
    ''' are not carried over, so the clone needs its own InitializeBestXAverageManagers call before
    ''' use.
    ''' </summary>
    Public Function Clone() As SpeedTrapResultsInfo

        Return New SpeedTrapResultsInfo(mySpeedTrapName, mySpeedTrapIndex)

    End Function

    ''' <summary>
    ''' The three managers receive the same table expression and filter arrays, with values and
    ''' column names paired by position: car id with CarID, trap name with SpeedTrapName and session
    ''' id with SessionID. The empty first argument leaves each manager's component name blank,
    ''' which the handlers below ignore. Handlers are attached right after each manager is built, so
    ''' events raised later reach this instance.
    ''' </summary>
    Public Sub InitializeBestXAverageManagers(aStatsSettingsContainer As StatisticsSettingsContainer, ByVal aCarID As String, ByVal aCurrentSessionId As Guid, aDBInbox As SelectResultInbox, ByVal aUIUpdateManager As UIUpdateMessageManager, aBlockBestOnInLap As Boolean, aBlockBestOnOutLap As Boolean)

        myCarID = aCarID
        myUIUpdateManager = aUIUpdateManager
        myBlockBestOnInLap = aBlockBestOnInLap
        myBlockBestOnOutLap = aBlockBestOnOutLap

        myBestXItemsManager = New XBestAverage("", aStatsSettingsContainer.XBestLapsQuantity, "LapNumber", "Speed", "LapTable INNER JOIN SpeedTrapTable ON LapTable.LapID = SpeedTrapTable.LapID", New String() {aCarID, mySpeedTrapName, aCurrentSessionId.ToString}, New String() {"CarID", "SpeedTrapName", "SessionID"}, aDBInbox, System.ComponentModel.ListSortDirection.Descending, myBlockBestOnInLap, myBlockBestOnOutLap)
        AddHandler myBestXItemsManager.AverageUpdateRequired, AddressOf HandleBestXAverageUpdateRequired

        myBestXPercentItemsManager = New XPercentBestAverage("", aStatsSettingsContainer.XPercentBestLapsPercentage, "LapNumber", "Speed", "LapTable INNER JOIN SpeedTrapTable ON LapTable.LapID = SpeedTrapTable.LapID", New String() {aCarID, mySpeedTrapName, aCurrentSessionId.ToString}, New String() {"CarID", "SpeedTrapName", "SessionID"}, aDBInbox, System.ComponentModel.ListSortDirection.Descending, myBlockBestOnInLap, myBlockBestOnOutLap)
        AddHandler myBestXPercentItemsManager.AverageUpdateRequired, AddressOf HandleBestXPercentAverageUpdateRequired

        ' Takes both the window size and the best-laps count from the settings.
        myMovingLaptimeAverageManager = New MovingAverage("", aStatsSettingsContainer.MovingLaptimeAverageWindowSize, aStatsSettingsContainer.MovingLaptimeAverageXBestLaps, "LapNumber", "Speed", "LapTable INNER JOIN SpeedTrapTable ON LapTable.LapID = SpeedTrapTable.LapID", New String() {aCarID, mySpeedTrapName, aCurrentSessionId.ToString}, New String() {"CarID", "SpeedTrapName", "SessionID"}, aDBInbox, System.ComponentModel.ListSortDirection.Descending)
        AddHandler myMovingLaptimeAverageManager.AverageUpdateRequired, AddressOf HandleMovingAverageUpdateRequired

    End Sub


    ''' <summary>
    ''' The worst value comes from the event argument, while the item count and the waiting state
    ''' are read from the manager at the moment the event is handled.
    ''' </summary>
    Private Sub HandleBestXAverageUpdateRequired(ByVal componentName As String, ByVal newAverage As Double, ByVal worstValue As Double)

        myUIUpdateManager.EnqueueMessageToBothQueues(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(myCarID, Guid.Empty, newAverage, myBestXItemsManager.NumberOfItemsInCalculation, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, myBestXItemsManager.WaitingForDatabase = False And newAverage <> Double.MaxValue, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", worstValue))

    End Sub
    ''' <summary>
    ''' The event's count argument is not used; the count and the worst value are both read from the
    ''' manager when the event is handled.
    ''' </summary>
    Private Sub HandleBestXPercentAverageUpdateRequired(ByVal componentName As String, ByVal newAverage As Double, ByVal numberOfItemsInAverage As Integer)

        myUIUpdateManager.EnqueueMessageToBothQueues(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(myCarID, Guid.Empty, newAverage, myBestXPercentItemsManager.NumberOfItemsInCalculation, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, myBestXPercentItemsManager.WaitingForDatabase = False And newAverage <> Double.MaxValue, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myBestXPercentItemsManager.WorstValue))

    End Sub

    ''' <summary>
    ''' The moving average is always reported with an item count of 1, and its worst value is taken
    ''' from the manager.
    ''' </summary>
    Private Sub HandleMovingAverageUpdateRequired(ByVal componentName As String, ByVal newAverage As Double)

        myUIUpdateManager.EnqueueMessageToBothQueues(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(myCarID, Guid.Empty, newAverage, 1, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, myMovingLaptimeAverageManager.WaitingForDatabase = False And newAverage <> Double.MaxValue, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myMovingLaptimeAverageManager.WorstValue))

    End Sub

    ''' <summary>
    ''' Stores the speed first, so LastSpeed reflects it even when no average passes IsValid, then
    ''' feeds it to the three managers in a fixed order. The first two messages carry aCarID, while
    ''' the moving-average message carries the stored car id.
    ''' </summary>
    Public Sub HandleEndOfSpeedTrap(ByVal aLapNumber As Integer, ByVal aSpeed As Double, ByVal aCarID As String, ByVal aUIUpdateMessageManager As UIUpdateMessageManager)

        UpdateLastSpeed(aSpeed)

        Dim result As Double = Me.myBestXItemsManager.UpdateXBestAverage(aLapNumber, aSpeed)
        Dim resultQuantity As Integer = Me.myBestXItemsManager.NumberOfItemsInCalculation
        ' Example: a result of 312.4 from an idle manager is sent marked valid; the same result
        ' while WaitingForDatabase is True is still sent, but marked not valid.
        If result.IsValid Then
            aUIUpdateMessageManager.EnqueueMessageToBothQueues(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(aCarID, Guid.Empty, result, resultQuantity, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, myBestXItemsManager.WaitingForDatabase = False And result <> Double.MaxValue, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myBestXItemsManager.WorstValue))
        End If

        ' The lap number is passed both as the lap and as the third argument.
        result = Me.myBestXPercentItemsManager.UpdateXPercentBestLapsAverage(aLapNumber, aSpeed, aLapNumber)
        If result.IsValid Then
            aUIUpdateMessageManager.EnqueueMessageToBothQueues(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(aCarID, Guid.Empty, result, Me.myBestXPercentItemsManager.NumberOfItemsInCalculation, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, myBestXPercentItemsManager.WaitingForDatabase = False And result <> Double.MaxValue, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myBestXPercentItemsManager.WorstValue))
        End If

        result = Me.myMovingLaptimeAverageManager.UpdateMovingLaptimeAverage(aLapNumber, aSpeed)
        If result.IsValid Then
            aUIUpdateMessageManager.EnqueueMessageToBothQueues(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(myCarID, Guid.Empty, result, 1, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, myMovingLaptimeAverageManager.WaitingForDatabase = False And result <> Double.MaxValue, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myMovingLaptimeAverageManager.WorstValue))
        End If

    End Sub

    ''' <summary>
    ''' After changing how many best laps count, a message is queued only while the manager waits
    ''' for the database. Its validity is forced to False, so the current average is shown as not
    ''' valid while data is pending.
    ''' </summary>
    Public Sub UpdateNumberOfLapsInBestX(ByVal aNewNumber As Integer, ByVal aCarID As String, ByVal aUIUpdateMessageManager As UIUpdateMessageManager)

        myBestXItemsManager.UpdateNumberOfBestLapsToKeep(aNewNumber)
        If myBestXItemsManager.WaitingForDatabase = True Then
            aUIUpdateMessageManager.EnqueueMessageToBothQueues(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(myCarID, Guid.Empty, myBestXItemsManager.Average, myBestXItemsManager.NumberOfItemsInCalculation, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, False, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myBestXItemsManager.WorstValue))
        End If

    End Sub

    ''' <summary>
    ''' Follows the same pattern as UpdateNumberOfLapsInBestX, but also passes the total completed
    ''' laps to the manager and uses the stored UI manager.
    ''' </summary>
    Public Sub UpdatePercentageForXPercentBestLaps(ByVal aNewPercentage As Integer, ByVal aTotalNumberOfLapsCompleted As Integer)

        myBestXPercentItemsManager.UpdatePercentageForXPercentBestLaps(aNewPercentage, aTotalNumberOfLapsCompleted)
        If myBestXPercentItemsManager.WaitingForDatabase = True Then
            myUIUpdateManager.EnqueueMessageToBothQueues(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(myCarID, Guid.Empty, myBestXPercentItemsManager.Average, myBestXPercentItemsManager.NumberOfItemsInCalculation, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, False, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myBestXPercentItemsManager.WorstValue))
        End If

    End Sub

    ''' <summary>
    ''' Takes the same window-size and best-laps pair the constructor used; a not-valid message is
    ''' queued only while the manager is waiting for the database.
    ''' </summary>
    Public Sub UpdateMovingLaptimeAverageQuantities(ByVal newTotalWindowSize As Integer, ByVal newBestWindowSize As Integer)

        myMovingLaptimeAverageManager.UpdateMovingLaptimeAverageQuantities(newTotalWindowSize, newBestWindowSize)
        If myMovingLaptimeAverageManager.WaitingForDatabase = True Then
            myUIUpdateManager.EnqueueMessageToBothQueues(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(myCarID, Guid.Empty, myMovingLaptimeAverageManager.Average, 1, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, False, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myMovingLaptimeAverageManager.WorstValue))
        End If

    End Sub

    ''' <summary>
    ''' Builds a snapshot of the three current averages without queuing anything; a manager whose
    ''' Average fails IsValid is left out, so the list can hold zero to three messages.
    ''' </summary>
    Public Function GetAllUIUpdateMessages() As List(Of Definitions.UIUpdate.Implementations.Messages.BaseUIUpdateMessage)

        Dim result As New List(Of Definitions.UIUpdate.Implementations.Messages.BaseUIUpdateMessage)

        Dim currentAverage As Double = Me.myBestXItemsManager.Average
        Dim numberInCalculation As Integer = Me.myBestXItemsManager.NumberOfItemsInCalculation
        If currentAverage.IsValid Then
            result.Add(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(myCarID, Guid.Empty, currentAverage, numberInCalculation, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, myBestXItemsManager.WaitingForDatabase = False And currentAverage <> Double.MaxValue, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myBestXItemsManager.WorstValue))
        End If

        currentAverage = Me.myBestXPercentItemsManager.Average
        If currentAverage.IsValid Then
            result.Add(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(myCarID, Guid.Empty, currentAverage, Me.myBestXPercentItemsManager.NumberOfItemsInCalculation, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, myBestXPercentItemsManager.WaitingForDatabase = False And currentAverage <> Double.MaxValue, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myBestXPercentItemsManager.WorstValue))
        End If

        currentAverage = Me.myMovingLaptimeAverageManager.Average
        If currentAverage.IsValid Then
            result.Add(New BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage(myCarID, Guid.Empty, currentAverage, 1, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.MessageTypeEnum.Update, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.ValueTypeEnum.SpeedTrap, -1, mySpeedTrapName, myMovingLaptimeAverageManager.WaitingForDatabase = False And currentAverage <> Double.MaxValue, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage, BrivoVik.Core.Definitions.Enums.eCompetitorLevel.Car, "", myMovingLaptimeAverageManager.WorstValue))
        End If

        Return result

    End Function

    ''' <summary>
    ''' Rebuilds the filter values with the new session id while keeping the car and trap name,
    ''' giving each manager its own new arrays; no recalculation is triggered here.
    ''' </summary>
    Public Sub UpdateSessionIDForBestX(ByVal aSessionID As String)

        myBestXItemsManager.UpdateSubjectIDAndColumn(New String() {myCarID.ToString, mySpeedTrapName, aSessionID}, New String() {"CarID", "SpeedTrapName", "SessionID"})
        myBestXPercentItemsManager.UpdateSubjectIDAndColumn(New String() {myCarID.ToString, mySpeedTrapName, aSessionID}, New String() {"CarID", "SpeedTrapName", "SessionID"})
        myMovingLaptimeAverageManager.UpdateSubjectIDAndColumn(New String() {myCarID.ToString, mySpeedTrapName, aSessionID}, New String() {"CarID", "SpeedTrapName", "SessionID"})

    End Sub

    ''' <summary>
    ''' Only the percent manager needs the completed-lap count; the other two refresh without
    ''' arguments.
    ''' </summary>
    Public Sub RefreshBestXCalculations(ByVal aNumberOfLapsCompleted As Integer)

        myBestXItemsManager.RefreshCalculation()
        myBestXPercentItemsManager.RefreshCalculation(aNumberOfLapsCompleted)
        myMovingLaptimeAverageManager.RefreshCalculation()

    End Sub

    ''' <summary>
    ''' Only the percent calculation is refreshed after its reset; the moving average is reset but
    ''' not refreshed here.
    ''' </summary>
    Public Sub ResetBestXPercentCalculation(ByVal aNumberOfLapsCompleted As Integer)

        myBestXPercentItemsManager.Reset()
        myBestXPercentItemsManager.RefreshCalculation(aNumberOfLapsCompleted)
        myMovingLaptimeAverageManager.Reset()

    End Sub
    ''' <summary>
    ''' Affects only the best X percent manager; the other two managers keep their holding lists.
    ''' </summary>
    Public Sub ClearXPercentBestHoldingList()

        myBestXPercentItemsManager.ClearHoldingList()

    End Sub

    Public ReadOnly Property LastSpeed As Double
        Get
            Return myLastSpeed
        End Get
    End Property

    ''' <summary>
    ''' Called by HandleEndOfSpeedTrap, and public so that callers can record a speed without
    ''' feeding the averages.
    ''' </summary>
    Public Sub UpdateLastSpeed(aSpeed As Double)
        myLastSpeed = aSpeed
    End Sub

End Class
