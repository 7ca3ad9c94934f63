' Tracks per-car sector times between a start timing line and an end timing line, and turns them
' into UI update messages. GhostSector keeps one GhostSectorCar per car ID; each car is created on
' its first start or reconstructed-sector event and found by linear search afterward. A car
' records its start crossing and any reconstructed-sector time, and a later finish crossing
' computes the sector time and yields Current and Best messages. Best times are held per driver in
' DriverBestLap and also car-wide, and the GetAll methods replay them as messages for a given
' control.
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions

''' <summary>
''' Holds the sector's display fields and routes timing events to the matching car, so each car ID
''' appears at most once in the list.
''' </summary>
Public Class GhostSector
    <DisplayName("Sector Name")>
    Public Property GhostSectorName As String
    <DisplayName("Start Time Line")>
    Public Property StartTimeLine As String
    <DisplayName("End Time Line")>
    Public Property EndTimeLine As String
    <DisplayName("Reconstructed Sector")>
    Public Property ReconstructedSector As String
    Private myListOfCars As List(Of GhostSectorCar)

    Public Sub New(aName As String, aStartTimeLine As String, anEndTimeLine As String,
                   aReconstructedSector As String)

        GhostSectorName = aName
        StartTimeLine = aStartTimeLine
        EndTimeLine = anEndTimeLine
        ReconstructedSector = aReconstructedSector
        myListOfCars = New List(Of GhostSectorCar)
    End Sub

    ''' <summary>
    ''' A start crossing for an unseen car creates its entry. For a known car it overwrites the
    ''' stored start time and lap, so only the latest start counts.
    ''' </summary>
    Public Sub HandleStartTimeLineCrossing(aCarID As String, aLapNumber As Integer, aTimelineCrossingTime As Double)
        For Each lCar In myListOfCars
            If lCar.CarID = aCarID Then
                lCar.HandleStartTimeLineCrossing(aLapNumber, aTimelineCrossingTime)
                Exit Sub
            End If
        Next
        Dim lNewCar As New GhostSectorCar(aCarID)
        lNewCar.HandleStartTimeLineCrossing(aLapNumber, aTimelineCrossingTime)
        myListOfCars.Add(lNewCar)
    End Sub

    ''' <summary>
    ''' Stores the reconstructed-sector time on the car, creating the car if needed. That time is
    ''' later subtracted from the measured sector.
    ''' </summary>
    Public Sub HandleReconstructedSectorCrossing(aCarID As String, aSectorTime As Double)
        For Each lCar In myListOfCars
            If lCar.CarID = aCarID Then
                lCar.HandleReconstructedSectorTime(aSectorTime)
                Exit Sub
            End If
        Next
        Dim lNewCar As New GhostSectorCar(aCarID)
        lNewCar.HandleReconstructedSectorTime(aSectorTime)
        myListOfCars.Add(lNewCar)
    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty array, when the car has never been seen, so callers must check
    ''' for Nothing. No car is created here.
    ''' </summary>
    Public Function HandleFinishTimeLineCrossing(aCarID As String, aTimeLineCrossingTime As Double, anIndex As Integer, aTargetControlID As Guid, aDriverName As String) As Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage()
        For Each lCar In myListOfCars
            If lCar.CarID = aCarID Then
                Return lCar.HandleEndTimeLineCrossing(aTimeLineCrossingTime, GhostSectorName, anIndex, aTargetControlID, aDriverName)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Concatenates every car's best-time messages. Cars with no recorded time add nothing, so the
    ''' result may be empty but is never Nothing.
    ''' </summary>
    Public Function GetAllBestLaps(aControlID As Guid, anIndex As Integer) _
    As Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage()
        Dim lMessages As New List(Of Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage)
        For Each lCar In myListOfCars
            Dim lNewMessages = lCar.GetAllBestLaps(aControlID, anIndex, GhostSectorName)
            If lNewMessages.Count > 0 Then
                lMessages.AddRange(lNewMessages)
            End If
        Next
        Return lMessages.ToArray()
    End Function

    ''' <summary>
    ''' Gathers messages the same way as GetAllBestLaps, but from each car's most recent sector
    ''' time.
    ''' </summary>
    Public Function GetAllLastLaps(aControlID As Guid, anIndex As Integer) _
    As Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage()
        Dim lMessages As New List(Of Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage)
        For Each lCar In myListOfCars
            Dim lNewMessages = lCar.GetAllLastLaps(aControlID, anIndex, GhostSectorName)
            If lNewMessages.Count > 0 Then
                lMessages.AddRange(lNewMessages)
            End If
        Next
        Return lMessages.ToArray()
    End Function
End Class

''' <summary>
''' Per-car timing state. Double.MaxValue marks a time field as not yet set, and comparisons against
''' it decide whether a message is produced.
''' </summary>
Public Class GhostSectorCar
    Private myCarID As String
    Private myLastStartCrossingTime As Double = Double.MaxValue
    Private myLastStartCrossingLapNumber As Integer
    Private myReconstructedSectorTime As Double = Double.MaxValue
    ''' <summary>
    ''' Fastest sector across all drivers of this car, reported under the name All Drivers.
    ''' </summary>
    Private myBestSectorTime As Double = Double.MaxValue
    Private myLastSectorTime As Double = Double.MaxValue
    Private myLastDriverName As String = ""
    ''' <summary>
    ''' One DriverBestLap per driver name; entries are only added, never removed.
    ''' </summary>
    Private myListOfDriverBestTimes As List(Of DriverBestLap)

    ReadOnly Property CarID As String
        Get
            Return myCarID
        End Get
    End Property
    Public Sub New(aCarID As String)
        myCarID = aCarID
        myListOfDriverBestTimes = New List(Of DriverBestLap)
    End Sub

    ''' <summary>
    ''' Overwrites the previous start, and nothing is reset at the finish, so two finishes after one
    ''' start both measure from the same start time.
    ''' </summary>
    Public Sub HandleStartTimeLineCrossing(aLapNumber As Integer, aTimeLineCrossingTime As Double)
        myLastStartCrossingLapNumber = aLapNumber
        myLastStartCrossingTime = aTimeLineCrossingTime
    End Sub

    ''' <summary>
    ''' The value stays in effect for every later finish until it is replaced.
    ''' </summary>
    Public Sub HandleReconstructedSectorTime(aSectorTime As Double)
        myReconstructedSectorTime = aSectorTime
    End Sub

    Public Function HandleEndTimeLineCrossing(aTimeLineCrossingTime As Double, aGhostSectorName As String, anIndex As Integer, aTargetControlID As Guid, aDriverName As String) As Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage()
        ' Without a recorded start no sector time can be measured, so a car created by a
        ' reconstructed-sector event alone returns Nothing here.
        If myLastStartCrossingTime = Double.MaxValue Then
            Return Nothing
        End If
        ' Example: a start at 100.0, a finish at 130.5 and a reconstructed time of 5.0 give 30.5
        ' minus 5.0, a sector time of 25.5.
        Dim lNewSectorTime As Double = aTimeLineCrossingTime - myLastStartCrossingTime
        If myReconstructedSectorTime <> Double.MaxValue Then
            lNewSectorTime -= myReconstructedSectorTime
        End If
        Dim lMessages As New List(Of Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage)
        'Always add to control the last sector time
        lMessages.Add(New Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage(
                      myCarID, aTargetControlID, myLastStartCrossingLapNumber, lNewSectorTime, anIndex, aGhostSectorName,
                      Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage.GhostSectorType.Current, aDriverName))
        ' Saved together with the driver for GetAllLastLaps, so the last result can be replayed
        ' later.
        myLastSectorTime = lNewSectorTime
        myLastDriverName = aDriverName
        Dim lFoundDriver As Boolean = False
        ' A Best message for the driver is added only if this time beats that driver's stored
        ' best; an equal time adds none.
        For Each lDriver In myListOfDriverBestTimes
            If lDriver.DriverName = aDriverName Then
                lFoundDriver = True
                If lNewSectorTime < lDriver.BestLapTime Then
                    lMessages.Add(New Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage(
                                  myCarID, aTargetControlID, myLastStartCrossingLapNumber, lNewSectorTime, anIndex, aGhostSectorName,
                                  Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage.GhostSectorType.Best, aDriverName))
                    lDriver.BestLapTime = lNewSectorTime
                End If
            End If
        Next
        ' A driver's first finish always counts as their best, so the first completed sector
        ' yields three messages: Current, driver Best and All Drivers Best.
        If Not lFoundDriver Then
            Dim lNewDriverBestLap As New DriverBestLap(aDriverName)
            lNewDriverBestLap.BestLapTime = lNewSectorTime
            lMessages.Add(New Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage(
                      myCarID, aTargetControlID, myLastStartCrossingLapNumber, lNewSectorTime, anIndex, aGhostSectorName,
                      Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage.GhostSectorType.Best, aDriverName))
            myListOfDriverBestTimes.Add(lNewDriverBestLap)
        End If
        ' The comparison is strict less-than, so tying the car's best adds no All Drivers message.
        If lNewSectorTime < myBestSectorTime Then
            myBestSectorTime = lNewSectorTime
            lMessages.Add(New Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage(
                                  myCarID, aTargetControlID, myLastStartCrossingLapNumber, lNewSectorTime, anIndex, aGhostSectorName,
                                  Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage.GhostSectorType.Best, "All Drivers"))
        End If
        Return lMessages.ToArray()
    End Function

    ''' <summary>
    ''' Replays the car-wide best and each driver's best, always with lap number 1 rather than the
    ''' lap the time was set on.
    ''' </summary>
    Public Function GetAllBestLaps(aTargetControlID As Guid, anIndex As Integer, aGhostSectorName As String) As Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage()
        Dim lMessages As New List(Of Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage)
        If myBestSectorTime <> Double.MaxValue Then
            lMessages.Add(New Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage(
                      myCarID, aTargetControlID, 1, myBestSectorTime, anIndex, aGhostSectorName,
                      Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage.GhostSectorType.Best, "All Drivers"))
        End If
        For Each lDriverBestTime As DriverBestLap In myListOfDriverBestTimes
            If lDriverBestTime.BestLapTime <> Double.MaxValue Then
                lMessages.Add(New Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage(
                myCarID, aTargetControlID, 1, lDriverBestTime.BestLapTime, anIndex, aGhostSectorName,
                Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage.GhostSectorType.Best, lDriverBestTime.DriverName))
            End If
        Next
        Return lMessages.ToArray()
    End Function

    ''' <summary>
    ''' Yields at most one Current message for the last finished sector, or an empty array before
    ''' any finish.
    ''' </summary>
    Public Function GetAllLastLaps(aTargetControlID As Guid, anIndex As Integer, aGhostSectorName As String) As Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage()
        Dim lMessages As New List(Of Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage)
        If myLastSectorTime <> Double.MaxValue Then
            lMessages.Add(New Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage(
                      myCarID, aTargetControlID, myLastStartCrossingLapNumber, myLastSectorTime, anIndex, aGhostSectorName,
                      Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorUIUpdateMessage.GhostSectorType.Current, myLastDriverName))
        End If
        Return lMessages.ToArray()
    End Function

End Class

''' <summary>
''' Best sector time for one driver name, left at MaxValue until a time is recorded.
''' </summary>
Public Class DriverBestLap
    Public Property DriverName As String
    Public Property BestLapTime As Double
    Sub New(aDriverName As String)
        BestLapTime = Double.MaxValue
        DriverName = aDriverName
    End Sub
End Class
