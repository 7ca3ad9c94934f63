' Handles the deletion of a car's lap and the reversal of that deletion, and defines a few small
' data-holder types used around CarDataItem. HandleDeletedLapMessage works out the lap number and
' queues a database update that flags the lap. It then marks the matching lap row invalid in the
' stint samples, whose columns are LapNumber, Laptime, ElapsedTime and IsValid. When the deleted
' lap was the best lap, it also recomputes best and second-best and forces best-lap refreshes on
' the car, its stints and its drivers. A cancelled deletion goes to RevalidateLap, which reverses
' the database flags, re-enables the row through ReEnableLapInStints and may promote the lap to
' best or second-best. AddInvalidLap and CheckIfLapWasInvalid keep a list of lap numbers waiting
' to be treated as invalid.
#Region "Imports"

Imports System.Drawing
Imports System.Net.Sockets
Imports System.Reflection.Metadata
Imports BeldeVel.Core
Imports BeldeVel.DataManagement.ApiClientWrapper
Imports BeldeVel.DataManagement.Api.Models
Imports BeldeVel.ReportGeneration
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.DAL
Imports Meta.Numerics.Statistics
Imports Microsoft.EntityFrameworkCore
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Series
Imports SDKWrapper

#End Region
''' <summary>
''' Wraps a single CarDataItemRouting value so it can be passed around as a tag object.
''' </summary>
Public Class RoutingTagObject_CarDataItem
    Public Enum CarDataItemRouting
        StintDataInLapGraph
        UpdatePitStopFuelOnly
    End Enum

    Public Property MyRouting As CarDataItemRouting

    Public Sub New(ByVal aRouting As CarDataItemRouting)
        MyRouting = aRouting
    End Sub
End Class

''' <summary>
''' Groups the line width and the marker colour, size and style into one constructor argument.
''' </summary>
Public Class CarDataItemInitializationObject
    Public Sub New(ByVal lineWidth As Integer, ByVal markerColour As Color, ByVal markerSize As Integer, ByVal markerStyle As BeldeVel.ReportGeneration.Globals.eMarkerStyle)
        Me.LineWidth = lineWidth
        Me.MarkerColour = markerColour
        Me.MarkerSize = markerSize
        Me.MarkerStyle = markerStyle
    End Sub

    Public Property LineWidth As Integer
    Public Property MarkerColour As Color
    Public Property MarkerSize As Integer
    Public Property MarkerStyle As BeldeVel.ReportGeneration.Globals.eMarkerStyle
End Class

Partial Public Class CarDataItem
    Implements ISelectStatementReceiver

    ''' <summary>
    ''' Ties the routing of a select-statement result to its destination object and the transaction
    ''' it belongs to.
    ''' </summary>
    Public Structure DbDataRoutingInfo
        Public RoutingInformation As Globals.SelectStatementResultRouting
        Public Destination As Object
        Public TransactionID As Guid
    End Structure

    Public Delegate Sub GapGraphDatabaseRecoveryCompletedEventHandler()

    Private Structure LapStructure
        Public LapNumber As Integer
        Public Laptime As Double
    End Structure

    ''' <summary>
    ''' Returns the new best lap row only when the deleted lap was the best and a valid replacement
    ''' was found; every other path returns Nothing, including a cancelled deletion.
    ''' </summary>
    Public Function HandleDeletedLapMessage(aMessage As DeletedLapMessage, aSessionID As String) As Double()
        ' A SessionTime of -1 means no time was supplied, so the last start/finish time is used to
        ' derive the lap; with no recorded crossings it stays -1.
        If aMessage.SessionTime = -1 AndAlso myListOfStartFinishElapsedTimes.Any() Then
            aMessage.SessionTime = myListOfStartFinishElapsedTimes.Last()
        End If

        ' A positive LapNumber is used as is; zero or negative falls back to looking the lap up by
        ' session time.
        Dim lapNumber As Integer = If(aMessage.LapNumber > 0, aMessage.LapNumber, GetLapNumber(aMessage.SessionTime))
        Dim newBestLap As Double() = Nothing

        If aMessage.IsCancelled Then
            Return RevalidateLap(lapNumber, aMessage.CarID, aSessionID)
        End If

        Dim updateMessage As New DB_GeneralUpdateMessage("LapTable", "EnabledForCalculations=False, TrackLimits=True", "CarID=@CarID AND SessionID=@SessionID AND LapNumber=@LapNumber", {New GenericParameter("@FuelOnly", False), New GenericParameter("@CarID", myCarID), New GenericParameter("@SessionID", aSessionID), New GenericParameter("@LapNumber", lapNumber)})
        myDatabaseSharedMem.AddUpdateMessageToQueue(updateMessage)

        ' With no crossings, or a lap beyond the crossings recorded, only the database flag is
        ' queued; the stints are untouched and no validation message goes to the UI.
        If Not myListOfStartFinishElapsedTimes.Any() OrElse lapNumber > myListOfStartFinishElapsedTimes.Count Then
            Return newBestLap
        End If

        ' Best and second-best are only recomputed when the deleted lap is the current best.
        ' Otherwise the lap is only marked invalid in its stint rows, so a later recompute
        ' cannot pick it.
        If lapNumber = BestLapIn Then
            ' Double.MaxValue acts as "none found", so if no valid lap remains, MaxValue is what
            ' gets stored and sent as the second-best time.
            Dim bestTime As Double = Double.MaxValue
            Dim secondBestTime As Double = Double.MaxValue

            ' The current stint is scanned separately only when it is not already in the completed
            ' list, so its laps are not ranked twice.
            If myCurrentStint IsNot Nothing AndAlso Not myListOfCompletedStints.Contains(myCurrentStint) Then
                Dim currentStintSample As New MultivariateSample({"LapNumber", "Laptime", "ElapsedTime", "IsValid"})
                For Each lap As Double() In myCurrentStint.AllLaps
                    ' Rows with the deleted lap number are invalidated and skipped for ranking, as
                    ' are rows whose IsValid is not 1. Example with valid times 92.1, 91.5
                    ' (deleted) and 93.0: best becomes 92.1 and second-best becomes 93.0.
                    If lap(0) = lapNumber Then
                        lap(3) = 0
                    ElseIf lap(1) < bestTime AndAlso lap(3) = 1 Then
                        newBestLap = lap
                        secondBestTime = bestTime
                        bestTime = lap(1)
                    ElseIf lap(1) < secondBestTime AndAlso lap(3) = 1 Then
                        secondBestTime = lap(1)
                    End If
                    currentStintSample.Add(lap)
                Next
                myCurrentStint.AllLaps = currentStintSample
            End If

            For Each completedStint As Stint In myListOfCompletedStints
                Dim completedStintSample As New MultivariateSample({"LapNumber", "Laptime", "ElapsedTime", "IsValid"})
                For Each lap As Double() In completedStint.AllLaps
                    If lap(0) = lapNumber Then
                        lap(3) = 0
                    ElseIf lap(1) < bestTime AndAlso lap(3) = 1 Then
                        newBestLap = lap
                        ' Demotes the old best to second-best when a faster lap appears, matching
                        ' the current-stint branch while keeping second-best never below best.
                        If secondBestTime > bestTime Then
                            secondBestTime = bestTime
                        End If
                        bestTime = lap(1)
                    ElseIf lap(1) < secondBestTime AndAlso lap(3) = 1 Then
                        secondBestTime = lap(1)
                    End If
                    completedStintSample.Add(lap)
                Next
                completedStint.AllLaps = completedStintSample
            Next

            ' Only the second-best time is stored here; the best lap itself is re-derived by these
            ' forced refreshes from the updated validity flags.
            myBestLap.ForceDatabaseUpdate()
            If myCurrentStint IsNot Nothing Then
                myCurrentStint.ForceUpdateBestLap()
            End If
            For Each completedStint As Stint In myListOfCompletedStints
                completedStint.ForceUpdateBestLap()
            Next
            For Each driver As DriverDataItem In myListOfDrivers
                driver.ForceUpdateBestLap()
            Next

            SecondBestLap = secondBestTime
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New SecondBestLapUIUpdateMessage(Guid.Empty, aMessage.CarID, CategoryName, secondBestTime))
        Else
            ' A non-best lap only needs its row flagged. Appending the current stint includes it
            ' even if it is also in the completed list, and setting the flag twice has the same
            ' effect.
            For Each aStint As Stint In myListOfCompletedStints.Append(myCurrentStint)
                Dim stintSample As New MultivariateSample({"LapNumber", "Laptime", "ElapsedTime", "IsValid"})
                For Each lap As Double() In aStint.AllLaps
                    If lap(0) = lapNumber Then lap(3) = 0
                    stintSample.Add(lap)
                Next
                aStint.AllLaps = stintSample
            Next
        End If

        ' Reached by every non-cancelled path that gets past the early return.
        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New LapValidationUIUpdateMessage(aMessage.CarID, Guid.Empty, lapNumber, LapValidationStatus.Invalid))
        Return newBestLap
    End Function

    ''' <summary>
    ''' Clears the invalid flag in the database, drops any pending invalid entry for the lap and
    ''' restores the row's validity before re-ranking it.
    ''' </summary>
    Private Function RevalidateLap(lapNumber As Integer, aCarID As String, aSessionID As String) As Double()
        Dim updateMessage As New DB_GeneralUpdateMessage("LapTable", "EnabledForCalculations=True, TrackLimits=False", "CarID=@CarID AND SessionID=@SessionID AND LapNumber=@LapNumber", {New GenericParameter("@CarID", myCarID), New GenericParameter("@SessionID", aSessionID), New GenericParameter("@LapNumber", lapNumber)})
        myDatabaseSharedMem.AddUpdateMessageToQueue(updateMessage)
        myListOfInvalidLaps.Remove(lapNumber)

        ' If no row matches, lapTime stays MaxValue, which fails both comparisons below, so best
        ' and second-best stay unchanged.
        Dim lapTime As Double = Double.MaxValue
        Dim lapElapsedTime As Double = Double.MaxValue
        ReEnableLapInStints(lapNumber, lapTime, lapElapsedTime)

        ' Example with best 90.0 and second-best 91.0: a reinstated 89.8 becomes the new best,
        ' while 90.5 becomes the second-best. A time equal to the best changes neither.
        If lapTime > 0 AndAlso lapTime < myBestLap.BestTime Then
            UpdateBestLap(lapNumber, lapTime, lapElapsedTime, True, aSessionID, False)
        ElseIf lapTime > 0 AndAlso lapTime > myBestLap.BestTime AndAlso lapTime < SecondBestLap Then
            SecondBestLap = lapTime
            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New SecondBestLapUIUpdateMessage(Guid.Empty, aCarID, CategoryName, SecondBestLap))
        End If

        myUIUpdateMessageManager.EnqueueMessageToBothQueues(New LapValidationUIUpdateMessage(aCarID, Guid.Empty, lapNumber, LapValidationStatus.Valid))
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports the lap's time and elapsed time through ByRef. Completed stints are scanned after
    ''' the current one, so a match there overwrites an earlier one.
    ''' </summary>
    Private Sub ReEnableLapInStints(lapNumber As Integer, ByRef lapTime As Double, ByRef lapElapsedTime As Double)
        Dim currentStintSample As New MultivariateSample({"LapNumber", "Laptime", "ElapsedTime", "IsValid"})
        For Each lap As Double() In myCurrentStint.AllLaps
            If lap(0) = lapNumber Then
                lap(3) = 1
                lapTime = lap(1)
                lapElapsedTime = lap(2)
            End If
            currentStintSample.Add(lap)
        Next
        myCurrentStint.AllLaps = currentStintSample

        For Each completedStint As Stint In myListOfCompletedStints
            Dim completedStintSample As New MultivariateSample({"LapNumber", "Laptime", "ElapsedTime", "IsValid"})
            For Each lap As Double() In completedStint.AllLaps
                If lap(0) = lapNumber Then
                    lap(3) = 1
                    lapTime = lap(1)
                    lapElapsedTime = lap(2)
                End If
                completedStintSample.Add(lap)
            Next
            completedStint.AllLaps = completedStintSample
        Next
    End Sub

    ''' <summary>
    ''' Adds the inclusive range from currentLap to lapNumber, skipping numbers already listed.
    ''' Example: 5 and 7 add laps 5, 6 and 7. Nothing is added when currentLap is not less than
    ''' lapNumber.
    ''' </summary>
    Friend Sub AddInvalidLap(currentLap As Integer, lapNumber As Integer)
        If currentLap < lapNumber Then
            For i As Integer = currentLap To lapNumber
                If Not myListOfInvalidLaps.Contains(i) Then
                    myListOfInvalidLaps.Add(i)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Consumes the entry, so a lap reports True once and False on any later check.
    ''' </summary>
    Friend Function CheckIfLapWasInvalid(lapNumber As Integer) As Boolean
        If myListOfInvalidLaps.Contains(lapNumber) Then
            myListOfInvalidLaps.Remove(lapNumber)
            Return True
        Else
            Return False
        End If
    End Function

End Class

''' <summary>
''' Holds a speed and the projected lap time, gap and finish time together.
''' </summary>
Public Class SectorLineCrossingResults
    Public Sub New(aSpeed As Double, aProjectedLapTime As Double, aProjectedLapTimeGap As Double, aProjectedLapTimeFinishTime As Double)
        Speed = aSpeed
        ProjectedLapTime = aProjectedLapTime
        ProjectedLapTimeGap = aProjectedLapTimeGap
        ProjectedLapTimeFinishTime = aProjectedLapTimeFinishTime
    End Sub

    Property Speed As Double
    Property ProjectedLapTime As Double
    Property ProjectedLapTimeGap As Double
    Property ProjectedLapTimeFinishTime As Double
End Class

Public Class CarDriverActivateItem
    Public Sub New(aCarID As String, aClassID As String, aCarMake As String)
        Me.CarID = aCarID
        Me.ClassID = aClassID
        Me.CarMake = aCarMake
    End Sub

    ''' <summary>
    ''' Appends the driver to the first entry with a matching car ID, without checking for duplicate
    ''' drivers, and leaves that entry's class and make as they were. An empty driver ID only
    ''' ensures that the car entry exists.
    ''' </summary>
    Public Shared Sub AddDriverToCar(aCarID As String, aClassID As String, aDriverID As String, aCarMake As String, aList As List(Of CarDriverActivateItem))
        For Each x In aList
            If aCarID = x.CarID Then
                If aDriverID = "" Then Return
                x.ListOfDriverIDs.Add(aDriverID)
                Return
            End If
        Next

        Dim newObject As New CarDriverActivateItem(aCarID, aClassID, aCarMake)
        If aDriverID <> "" Then newObject.ListOfDriverIDs.Add(aDriverID)
        aList.Add(newObject)
    End Sub

    Public Property CarID As String
    Public Property ClassID As String
    Public Property CarMake As String
    Public Property TeamName As String
    ''' <summary>
    ''' Created with each instance, so drivers can be added without a null check.
    ''' </summary>
    Public Property ListOfDriverIDs As List(Of String) = New List(Of String)
End Class
