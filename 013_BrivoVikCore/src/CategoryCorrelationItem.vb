' Tracks one race class: its competitors, its display colour, the class record for lap, rolling
' lap, track sector, non-track sector and speed trap, and the leader's crossing times used to work
' out gaps. Most HandleBest* methods first let the car judge its own time, then try the class
' record only when the car's result ranks above PersonalBestLap, returning ClassBestLap when the
' record changes. The sector and speed-trap slots exist only after InitialiseBestClassSectorList
' has run; until then the index checks return NotSet. Colour changes and class-best-lap updates
' are pushed through the UI update manager, and GetBestsUIMessages rebuilds the full set of record
' messages from the current state.
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions

Public Class CategoryCorrelationItem
    Implements IComparable
    ''' <summary>
    ''' GetClassLeader returns the first entry's CarID, so the order of this list decides who counts
    ''' as the leader.
    ''' </summary>
    Private myListOfCompetitors As New List(Of CarDataItem)
    Private myClassColor As Color
    ''' <summary>
    ''' Holds one leader elapsed time per lap, with lap N at index N-1. GetGapToClassLeader fills it
    ''' as laps are first reached, and SetLeaderCrossingList replaces it. Padded laps hold 0.
    ''' </summary>
    Private myClassLeaderTimeCrossingList As New List(Of Double)
    ''' <summary>
    ''' Outer index is the sector index and the inner list is one leader time per lap. In this class
    ''' it is only read, padded and cleared, so a sector index with no inner list yields a gap of 0.
    ''' </summary>
    Private myLeaderSectorCrossingList As New List(Of List(Of Double))
    ''' <summary>
    ''' Double.MaxValue means no theoretical best yet. It is passed to
    ''' SectorTimeInfo.UpdateBestTheoreticalLap after each new class track-sector best.
    ''' </summary>
    Private myTheoreticalBest As Double = Double.MaxValue
    ''' <summary>
    ''' One slot per on-track sector, by sector index, built by InitialiseBestClassSectorList and
    ''' emptied by ResetTrackVariables.
    ''' </summary>
    Private myListOfBestClassSectors As New List(Of SectorTimeInfo)
    Private myListOfBestClassNonTrackSectors As New List(Of SectorTimeInfo)
    Private myListOfBestSpeedTraps As New List(Of SpeedTrapResultsInfo)
    Private myListOfBestClassPitSectors As New List(Of SectorTimeInfo)
    ''' <summary>
    ''' GetBestsUIMessages treats a BestTime of Double.MaxValue here as no rolling-lap record yet.
    ''' </summary>
    Private myBestRollingLap As New BestLapItem
    Private _CategoryID As String
    Private _CategoryDescription As String
    Private myIsCustomCategory As Boolean = False
    Private _IsActive As Boolean
    Private _ClassBestLap As BestLapItem
    ReadOnly Property BestRollingLapTime As Double
        Get
            Return myBestRollingLap.BestTime
        End Get
    End Property

    <Browsable(False)> Public Property CategoryID() As String
        Get
            Return _CategoryID
        End Get
        Set(Value As String)
            _CategoryID = Value
        End Set
    End Property

    <Browsable(False)> Public Property CategoryDescription() As String
        Get
            Return _CategoryDescription
        End Get
        Set(Value As String)
            _CategoryDescription = Value
        End Set
    End Property

    <Browsable(False)> Public Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
        Set(Value As Boolean)
            _IsActive = Value
        End Set
    End Property

    <Browsable(False)> Public Property ClassBestLap() As BestLapItem
        Get
            Return _ClassBestLap
        End Get
        Set(Value As BestLapItem)
            _ClassBestLap = Value
        End Set
    End Property

    <Browsable(False)> Public ReadOnly Property TheoreticalBestLap As Double
        Get
            Return myTheoreticalBest
        End Get
    End Property

    ''' <summary>
    ''' The setter enqueues a CategoryUIUpdateMessage only when the colour actually changes, so
    ''' assigning the current colour sends nothing.
    ''' </summary>
    <DisplayName("Colour")> Public Property ClassColor As Color
        Get
            Return myClassColor
        End Get
        Set(value As Color)
            If Not value = myClassColor Then
                myClassColor = value
                myUIUpdateManager.EnqueueMessageToBothQueues(New CategoryUIUpdateMessage(CategoryID, value))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the colour without sending any UI message, unlike ClassColor.
    ''' </summary>
    WriteOnly Property ClassColourNoMessageDispatch As Color
        Set(value As Color)
            myClassColor = value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the list instance itself, so a reference taken earlier from the getter
    ''' no longer reflects this category.
    ''' </summary>
    <Browsable(False)> Public Property ListOfCompetitors() As List(Of CarDataItem)
        Get
            Return myListOfCompetitors
        End Get
        Set(Value As List(Of CarDataItem))
            myListOfCompetitors = Value
        End Set
    End Property

    <Browsable(False)> Public Property ListOfBestClassSectors() As List(Of SectorTimeInfo)
        Get
            Return myListOfBestClassSectors
        End Get
        Set(Value As List(Of SectorTimeInfo))
            myListOfBestClassSectors = Value
        End Set
    End Property

    <Browsable(False)> Public Property ListOfBestClassNonTrackSectors() As List(Of SectorTimeInfo)
        Get
            Return myListOfBestClassNonTrackSectors
        End Get
        Set(Value As List(Of SectorTimeInfo))
            myListOfBestClassNonTrackSectors = Value
        End Set
    End Property

    <Browsable(False)> Public ReadOnly Property ListOfBestClassPitSectors() As List(Of SectorTimeInfo)
        Get
            Return myListOfBestClassPitSectors
        End Get
    End Property

    ''' <summary>
    ''' Counts entries, including zero-filled placeholder laps added by GetGapToClassLeader.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property NumberOfLapsCompletedByClassLeader As Integer
        Get
            Return myClassLeaderTimeCrossingList.Count
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property ClassLeaderTimeCrossingList As List(Of Double)
        Get
            Return myClassLeaderTimeCrossingList
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property LeaderSectorCrossingList As List(Of List(Of Double))
        Get
            Return myLeaderSectorCrossingList
        End Get
    End Property


    ''' <summary>
    ''' Shared by all instances. Each category with an unrecognised description takes the next entry
    ''' of ClassColorArray, so such categories get colours in turn and wrap back to the first.
    ''' </summary>
    Private Shared counter As Integer
    Private myUIUpdateManager As UIUpdateMessageManager

    ''' <summary>
    ''' myUIUpdateManager is assigned before ClassColor is set below, because that setter enqueues a
    ''' message through it. The class best lap gets column names paired with values (session ID,
    ''' category ID), and its UpdateRequired event is forwarded as a UI message.
    ''' </summary>
    Public Sub New(aCategoryID As String, aCategoryDesc As String, aUIUpdateManager As UIUpdateMessageManager, aDBInbox As SelectResultInbox, aSessionID As Guid)
        myIsCustomCategory = False
        Me.IsActive = False
        myUIUpdateManager = aUIUpdateManager
        Me.CategoryID = aCategoryID
        CategoryDescription = aCategoryDesc
        IsActive = True
        ClassBestLap = New BestLapItem(New String() {"LapTable.SessionID", "CompetitorTable.CategoryID"}, New String() {aSessionID.ToString(), CategoryID}, "CarID", aDBInbox, aCategoryID)
        AddHandler ClassBestLap.UpdateRequired, AddressOf HandleBestLapUpdateRequired

        '0.90.16 changes for color
        Select Case aCategoryDesc
            'LMP1
            Case "P1", "P", "PRO", "LMP1", "LMP1 - H", "LMP1 - L", "LM P1", "Pro-Pro", "GT - Pro/Pro", "HYPERCAR", "GTD Pro", "GTDPro", "GTD PRO", "GTDPRO"
                Me.ClassColor = Color.Red
            'LMP2
            Case "P2", "PAM", "LMP2", "Pro-AM Cup", "Pro/Am", "BGT Asia - GT3", "BGT Asia - Pro-Am", "GT - Pro-Am", "GT Cup - Pro-Am", "GTS - Pro-Am"
                Me.ClassColor = Color.Blue
            Case "LMP2 PA", "LMP2 Pro-Am"
                Me.ClassColor = Color.Cyan
            Case "GTP"
                Me.ClassColor = Color.Gray
            Case "LMP3"
                Me.ClassColor = Color.Purple
            Case "PC", "LMPC"
                Me.ClassColor = Color.Yellow
            Case "GT", "LMGTE Pro", "GTLM", "GS", "AM", "GTD", "LMGT3"
                Me.ClassColor = Color.Green
            Case "GTC", "LMGTE Am", "LMGTE"
                Me.ClassColor = Color.DarkOrange
            Case "GTE-AM", "ST"
                Me.ClassColor = Color.Orange
            Case "FormulaE"
                Me.ClassColor = Color.LightGray
            Case Else
                ' The wrap is checked before indexing. For example, with five colours and counter
                ' at 5, it resets to 0, takes ClassColorArray(0), and then becomes 1.
                If counter >= ClassColorArray.Count Then
                    counter = 0
                End If
                Me.ClassColor = ClassColorArray(counter)
                counter += 1
        End Select
    End Sub

    ''' <summary>
    ''' The colour goes straight into the field here, so unlike the other constructor no colour
    ''' message is enqueued and the shared counter is not advanced.
    ''' </summary>
    Public Sub New(aCategoryID As String, aCategoryDesc As String, aColor As Color, aUIUpdateManager As UIUpdateMessageManager, aDBInbox As SelectResultInbox, aSessionID As Guid)
        myIsCustomCategory = False
        Me.IsActive = False
        myUIUpdateManager = aUIUpdateManager
        Me.CategoryID = aCategoryID
        CategoryDescription = aCategoryDesc
        IsActive = True
        ClassBestLap = New BestLapItem(New String() {"LapTable.SessionID", "CompetitorTable.CategoryID"}, New String() {aSessionID.ToString(), CategoryID}, "CarID", aDBInbox, aCategoryID)
        AddHandler ClassBestLap.UpdateRequired, AddressOf HandleBestLapUpdateRequired

        myClassColor = aColor
    End Sub

    ''' <summary>
    ''' Passes Guid.Empty in the position where GetBestsUIMessages passes a control's ID, and takes
    ''' car, category, driver and sectors from the best lap's database fields.
    ''' </summary>
    Private Sub HandleBestLapUpdateRequired(aBestLap As BestLapItem)
        myUIUpdateManager.EnqueueMessageToBothQueues(New BestLapUIUpdateMessage(Guid.Empty, aBestLap.CarFromDatabase, aBestLap.CategoryFromDatabase, aBestLap.BestTime, Enums.eBestType.ClassBestLap, aBestLap.DriverFromDatabase, aBestLap.BestLapIn, aBestLap.BestLapElapsedTime, aBestLap.BestLapID, aBestLap.BestLapStintID, aBestLap.GetBestLapBestSectorsInformation))
    End Sub


    Public Sub SetCustomFlag()
        myIsCustomCategory = True
    End Sub

    ''' <summary>
    ''' The first call that reaches lap N is taken as the leader's crossing. The list is padded with
    ''' zeros up to N, that time is stored at index N-1, and 0 is returned. Later calls for lap N
    ''' return elapsed time minus the stored time. For example, with [100, 200], a call for lap 3 at
    ''' 300 stores [100, 200, 300] and returns 0. A later call for lap 3 at 312.5 returns 12.5. A
    ''' padded lap that was never recorded stays 0, so its gap equals the elapsed time.
    ''' </summary>
    Public Function GetGapToClassLeader(elapsedTime As Double, numberOfLaps As Integer) As Double
        If numberOfLaps <= 0 Then
            Return 0
        End If

        If myClassLeaderTimeCrossingList.Count < numberOfLaps Then
            While myClassLeaderTimeCrossingList.Count < numberOfLaps
                myClassLeaderTimeCrossingList.Add(0)
            End While
            myClassLeaderTimeCrossingList(numberOfLaps - 1) = elapsedTime
            Return 0
        Else
            Return elapsedTime - myClassLeaderTimeCrossingList(numberOfLaps - 1)
        End If

    End Function

    ''' <summary>
    ''' Refills the existing list instead of swapping it, so a reference obtained from
    ''' ClassLeaderTimeCrossingList stays current.
    ''' </summary>
    Public Sub SetLeaderCrossingList(aList As List(Of Double))
        myClassLeaderTimeCrossingList.Clear()
        myClassLeaderTimeCrossingList.AddRange(aList)
    End Sub

    ''' <summary>
    ''' Same first-arrival rule as GetGapToClassLeader, applied per sector. It returns 0 for a lap
    ''' number of zero or less, and for a sector index that has no inner list.
    ''' </summary>
    Public Function GetGapToClassLeader_Sector(elapsedTime As Double, lapNumber As Integer, sectorIndex As Integer) As Double
        If lapNumber <= 0 Then
            Return 0
        End If
        If myLeaderSectorCrossingList.Count < sectorIndex + 1 Then
            Return 0
        End If
        If myLeaderSectorCrossingList(sectorIndex).Count < lapNumber Then
            While myLeaderSectorCrossingList(sectorIndex).Count < lapNumber
                myLeaderSectorCrossingList(sectorIndex).Add(0)
            End While
            myLeaderSectorCrossingList(sectorIndex)(lapNumber - 1) = elapsedTime
            Return 0
        Else
            Return elapsedTime - myLeaderSectorCrossingList(sectorIndex)(lapNumber - 1)
        End If
    End Function

    ''' <summary>
    ''' SetBestTime returning True means this lap became the new class best. Otherwise the car's own
    ''' classification is returned unchanged.
    ''' </summary>
    Public Function HandleBestLap(aLapTime As Double, aCar As CarDataItem, aLapIn As Integer, aLapElapsedTime As Double, aLapID As Guid, aStintID As Guid, anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As Enums.eBestType
        Dim lBestCarLap As Enums.eBestType = aCar.HandleBestLap(aLapTime, aCar, aLapIn, aLapElapsedTime, aLapID, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo)

        'do i need to update multiple destinations for EACH best? - perhaps by refactoring out... anyway for now multiple sets will be done
        If lBestCarLap > Enums.eBestType.PersonalBestLap Then
            If ClassBestLap.SetBestTime(aLapTime, aLapIn, aLapElapsedTime, aCar.CarID, aLapID, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then
                Return Enums.eBestType.ClassBestLap
            Else
                Return lBestCarLap
            End If
        Else
            Return lBestCarLap
        End If
    End Function

    ''' <summary>
    ''' Only asks IsBestTime, so a projected lap is reported as a class best without being recorded
    ''' in ClassBestLap.
    ''' </summary>
    Public Function HandleBestProjectedLap(aProjectedLapTime As Double, aCar As CarDataItem, aLapIn As Integer, aStintID As Guid, anAllowFirstLapAsBest As Boolean) As Enums.eBestType
        Dim lBestCarLap As Enums.eBestType = aCar.HandleBestProjectedLap(aProjectedLapTime, aLapIn, aStintID, anAllowFirstLapAsBest)

        'do i need to update multiple destinations for EACH best? - perhaps by refactoring out... anyway for now multiple sets will be done
        'GUI needs any best
        'DB needs only CATCATLap & PB if a stint is completed
        If lBestCarLap > Enums.eBestType.PersonalBestLap Then
            If ClassBestLap.IsBestTime(aProjectedLapTime, aLapIn, anAllowFirstLapAsBest) Then
                Return Enums.eBestType.ClassBestLap
            Else
                Return lBestCarLap
            End If
        Else
            Return lBestCarLap
        End If
    End Function


    ''' <summary>
    ''' Before InitialiseBestClassSectorList the slot list is empty, so any index returns NotSet
    ''' without consulting the car.
    ''' </summary>
    Public Function HandleBestSector(aSectorTime As Double, aSectorIndex As Integer, aCar As CarDataItem, aLapIn As Integer, aStintID As Guid, anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As Enums.eBestType

        If aSectorIndex >= myListOfBestClassSectors.Count OrElse aSectorIndex < 0 Then
            Return Enums.eBestType.NotSet
        End If


        Dim lBestCarSector As Enums.eBestType = aCar.HandleBestSector(aSectorTime, aSectorIndex, aCar, aLapIn, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo)

        'GUI needs any best
        'DB needs only CATCATSector
        If lBestCarSector > Enums.eBestType.PersonalBestLap Then
            ' A new class sector best also triggers a recalculation of the class theoretical best
            ' lap from all sector slots.
            If myListOfBestClassSectors(aSectorIndex).BestTime.SetBestTime(aSectorTime, aLapIn, aCar.CarID, aCar.CurrentLapID, aCar.GetCurrentStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then
                SectorTimeInfo.UpdateBestTheoreticalLap(myListOfBestClassSectors, myTheoreticalBest)
                Return Enums.eBestType.ClassBestLap
            Else
                Return lBestCarSector
            End If
        Else
            Return lBestCarSector
        End If
    End Function

    ''' <summary>
    ''' Mirrors HandleBestSector for non-track sectors. It does not pass aBestLapExtraInfo to the
    ''' car and does not touch the theoretical best.
    ''' </summary>
    Public Function HandleBestNonTrackSector(aSectorTime As Double, aSectorIndex As Integer, aCar As CarDataItem, aLapIn As Integer, aStintID As Guid, anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As Enums.eBestType

        If aSectorIndex >= myListOfBestClassNonTrackSectors.Count OrElse aSectorIndex < 0 Then
            Return Enums.eBestType.NotSet
        End If


        Dim lBestCarNonTrackSector As Enums.eBestType = aCar.HandleBestNonTrackSector(aSectorTime, aSectorIndex, aCar, aLapIn, aStintID, anAllowFirstLapAsBest)

        If lBestCarNonTrackSector > Enums.eBestType.PersonalBestLap Then
            If myListOfBestClassNonTrackSectors(aSectorIndex).BestTime.SetBestTime(aSectorTime, aLapIn, aCar.CarID, aCar.CurrentLapID, aCar.GetCurrentStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then
                Return Enums.eBestType.ClassBestLap
            Else
                Return lBestCarNonTrackSector
            End If
        Else
            Return lBestCarNonTrackSector
        End If
    End Function

    ''' <summary>
    ''' The bounds check uses the track-sector slot list. The class rolling-lap record is offered
    ''' the car's BestRollingLap, not aSectorTime, with Guid.Empty as the lap ID. Only a car result
    ''' exactly equal to BestRollingLap leads to the class check.
    ''' </summary>
    Public Function HandleBestRollingLap(aSectorTime As Double, aSectorIndex As Integer, aSectorName As String, aCar As CarDataItem, aLapIn As Integer, aStintID As Guid, anAllowFirstLapAsBest As Boolean, aBestLapExtraInfo As BestLapExtraInfo) As Enums.eBestType

        If aSectorIndex >= myListOfBestClassSectors.Count OrElse aSectorIndex < 0 Then
            Return Enums.eBestType.NotSet
        End If


        Dim lBestCarRollingLap As Enums.eBestType = aCar.UpdateBestRollingLap(aSectorTime, aSectorIndex, aSectorName, aLapIn, aStintID)

        'GUI needs any best
        'DB needs only CATCATSector
        If lBestCarRollingLap = Enums.eBestType.BestRollingLap Then
            If myBestRollingLap.SetBestTime(aCar.BestRollingLap, aLapIn, aCar.CarID, Guid.Empty, aStintID, anAllowFirstLapAsBest, aBestLapExtraInfo, Nothing) Then
                Return Enums.eBestType.ClassBestLap
            End If
        End If
        Return lBestCarRollingLap
    End Function


    ''' <summary>
    ''' Each call creates a fresh BestLapExtraInfo for both the car and the class record, so no
    ''' extra info is carried into speed-trap bests.
    ''' </summary>
    Public Function HandleBestSpeedTrap(aSpeed As Double, aSpeedTrapIndex As Integer, aCar As CarDataItem, aLapIn As Integer, anAllowFirstLapAsBest As Boolean) As Enums.eBestType
        If aSpeedTrapIndex >= myListOfBestSpeedTraps.Count OrElse aSpeedTrapIndex < 0 Then
            Return Enums.eBestType.NotSet
        End If

        Dim lBestCarSpeed As Enums.eBestType = aCar.HandleBestSpeedTrap(aSpeed, aSpeedTrapIndex, aCar, aLapIn, anAllowFirstLapAsBest, New BestLapExtraInfo)

        'GUI needs any best
        'DB needs only CATCAT SpeedTrap Best
        If lBestCarSpeed > Enums.eBestType.PersonalBestLap Then
            If myListOfBestSpeedTraps(aSpeedTrapIndex).BestSpeed.SetBestTime(aSpeed, aLapIn, aCar.CarID, aCar.CurrentLapID, aCar.GetCurrentStintID, anAllowFirstLapAsBest, New BestLapExtraInfo, Nothing) Then
                Return Enums.eBestType.ClassBestLap
            Else
                Return lBestCarSpeed
            End If
        Else
            Return lBestCarSpeed
        End If
    End Function

    Public Sub CreateBestsUIMessages(aUIUpdateManager As UIUpdateMessageManager, aControl As IUIUpdateControl)
        For Each lMsg As BaseUIUpdateMessage In GetBestsUIMessages(aControl.ControlID)
            aUIUpdateManager.EnqueueMessageToBothQueues(lMsg)
        Next
    End Sub

    ''' <summary>
    ''' A record produces a message only if its holder's CarID matches a car currently in the
    ''' competitor list, and only if its time is not Double.MaxValue. A record held by a removed car
    ''' is therefore skipped. Messages come in this order: lap and rolling lap per car, then track
    ''' sectors, non-track sectors and speed traps.
    ''' </summary>
    Public Function GetBestsUIMessages(aControlID As Guid) As List(Of BaseUIUpdateMessage)
        Dim lBaseUIMessagesList As New List(Of BaseUIUpdateMessage)
        For Each lCar As CarDataItem In myListOfCompetitors
            If lCar.CarID = ClassBestLap.BestLapBy AndAlso Not ClassBestLap.BestTime = Double.MaxValue Then
                lBaseUIMessagesList.Add(New BestLapUIUpdateMessage(aControlID, ClassBestLap.BestLapBy, CategoryID, ClassBestLap.BestTime, Enums.eBestType.ClassBestLap, lCar.GetFastestDriver, ClassBestLap.BestLapIn, ClassBestLap.BestLapElapsedTime, ClassBestLap.BestLapID, ClassBestLap.BestLapStintID, lCar.SectorsFromBestLap))
            End If
            If lCar.CarID = myBestRollingLap.BestLapBy AndAlso Not BestRollingLapTime = Double.MaxValue Then
                lBaseUIMessagesList.Add(New BestRollingLapUIUpdateMessage(myBestRollingLap.BestLapBy, aControlID, BestRollingLapTime, Enums.eBestType.ClassBestLap, lCar.GetDriverForBestRollingLap, lCar.GetSectorsForBestRollingLap))
            End If
        Next

        For lCount As Integer = 0 To myListOfBestClassSectors.Count - 1
            Dim lCat As SectorTimeInfo = myListOfBestClassSectors(lCount)
            For Each lCar As CarDataItem In myListOfCompetitors
                If lCar.CarID = lCat.BestTime.BestLapBy AndAlso Not lCat.BestTime.BestTime = Double.MaxValue Then
                    ' The car's theoretical best and the class theoretical best fill the fourth
                    ' and fifth slots of the array, and the other slots are fixed at 0 or
                    ' Double.MaxValue.
                    lBaseUIMessagesList.Add(New BestSectorUIUpdateMessage(aControlID, lCat.BestTime.BestLapBy, CategoryID, lCat.SectorName, lCount, lCat.BestTime.BestTime, Enums.eBestType.ClassBestLap, lCar.GetFastestDriver_Sector(lCount), lCat.BestTime.BestLapIn, Enums.eSectorTypes.TrackSector, New Double() {0, Double.MaxValue, Double.MaxValue, lCar.TheoreticalBestLap, TheoreticalBestLap, Double.MaxValue}, lCat.BestTime.BestLapStintID))
                    ' A track sector flagged as a top-speed sector also yields a speed-trap
                    ' message from its BestSpeed, indexed by looking up the sector name among the
                    ' class sectors.
                    If myListOfBestClassSectors(lCount).TopSpeedSector Then
                        lBaseUIMessagesList.Add(New BestSpeedTrapUIUpdateMessage(aControlID, lCat.BestTime.BestLapBy, CategoryID, lCat.BestTime.BestLapIn, lCat.BestSpeed, SectorTimeInfo.GetTopSpeedIndex(myListOfBestClassSectors, myListOfBestClassSectors(lCount).SectorName), myListOfBestClassSectors(lCount).TopSpeedSectorName, lCar.GetFastestDriver_Sector(lCount), Enums.eBestType.ClassBestLap, lCat.BestTime.BestLapStintID))
                    End If
                End If
            Next
        Next

        For lCount As Integer = 0 To myListOfBestClassNonTrackSectors.Count - 1
            Dim lCat As SectorTimeInfo = myListOfBestClassNonTrackSectors(lCount)
            For Each lCar As CarDataItem In myListOfCompetitors
                If lCar.CarID = lCat.BestTime.BestLapBy AndAlso Not lCat.BestTime.BestTime = Double.MaxValue Then
                    lBaseUIMessagesList.Add(New BestSectorUIUpdateMessage(aControlID, lCat.BestTime.BestLapBy, CategoryID, lCat.SectorName, lCount, lCat.BestTime.BestTime, Enums.eBestType.ClassBestLap, lCar.GetFastestDriver_NonTrackSector(lCount), lCat.BestTime.BestLapIn, Enums.eSectorTypes.NonTrackSector, New Double() {0, Double.MaxValue, Double.MaxValue, lCar.TheoreticalBestLap, TheoreticalBestLap, Double.MaxValue}, lCat.BestTime.BestLapStintID))
                End If
            Next
        Next

        For lCount As Integer = 0 To myListOfBestSpeedTraps.Count - 1
            Dim lSpTrap As SpeedTrapResultsInfo = myListOfBestSpeedTraps(lCount)
            For Each lCar As CarDataItem In myListOfCompetitors
                If lCar.CarID = lSpTrap.BestSpeed.BestLapBy AndAlso Not lSpTrap.BestSpeed.BestTime = Double.MaxValue Then
                    lBaseUIMessagesList.Add(New BestSpeedTrapUIUpdateMessage(aControlID, lCar.CarID, CategoryID, lSpTrap.BestSpeed.BestLapIn, lSpTrap.BestSpeed.BestTime, lCount, lSpTrap.SpeedTrapName, lCar.GetFastestDriver_SpeedTrap(lCount), Enums.eBestType.ClassBestLap, lSpTrap.BestSpeed.BestLapStintID))
                End If
            Next
        Next
        Return lBaseUIMessagesList
    End Function

    ''' <summary>
    ''' Clears and rebuilds all three slot lists from the track definition, so every index used by
    ''' the HandleBest* methods follows the order of the track's sector and speed-trap lists.
    ''' </summary>
    Public Sub InitialiseBestClassSectorList(aTrackInfo As DataContainers.TrackDefinition, anUseDefaultAverageForMapExtrapolation As Boolean)
        Dim lTrackGapFound As Boolean = False
        Dim gapSectorName As String = ""
        Dim gapSectorIndex As Integer = -1

        myListOfBestClassSectors.Clear()
        myListOfBestClassNonTrackSectors.Clear()
        myListOfBestSpeedTraps.Clear()

        For Each lSectorInfo As DataContainers.SectorInfo In aTrackInfo.ListOfOnTrackSectors

            ' Reset for each sector so a speed-sector match from the previous sector is not
            ' carried over.
            lTrackGapFound = False
            gapSectorName = ""
            gapSectorIndex = -1
            For Each lSpeedInfo As DataContainers.SectorInfo In aTrackInfo.ListOfSpeedSectors
                ' A speed sector matches when both its start and end timing lines match. The loop
                ' does not stop at a match, so the last matching speed sector wins.
                If lSectorInfo.StartTimeLine = lSpeedInfo.StartTimeLine And lSectorInfo.EndTimeLine = lSpeedInfo.EndTimeLine Then
                    lTrackGapFound = True
                    gapSectorName = lSpeedInfo.SectorName
                    gapSectorIndex = lSpeedInfo.SectorIndex
                End If
            Next
            myListOfBestClassSectors.Add(New SectorTimeInfo(lSectorInfo.SectorName, lTrackGapFound, lSectorInfo.SectorLength, gapSectorName, gapSectorIndex, False, lSectorInfo.BlockBestOnInLap, lSectorInfo.BlockBestOnOutLap, anUseDefaultAverageForMapExtrapolation))
        Next


        For Each lNonTrackSectorInfo As DataContainers.SectorInfo In aTrackInfo.ListOfNonTrackSectors
            ' Non-track sectors get no matched speed sector (False, "" and 1 in those positions),
            ' and True where track sectors pass False.
            myListOfBestClassNonTrackSectors.Add(New SectorTimeInfo(lNonTrackSectorInfo.SectorName, False, lNonTrackSectorInfo.SectorLength, "", 1, True, lNonTrackSectorInfo.BlockBestOnInLap, lNonTrackSectorInfo.BlockBestOnOutLap, anUseDefaultAverageForMapExtrapolation))
        Next

        For Each lSpeedTrap As DataContainers.SpeedTrapInfo In aTrackInfo.ListOfSpeedTraps
            myListOfBestSpeedTraps.Add(New SpeedTrapResultsInfo(lSpeedTrap.SpeedTrapName, lSpeedTrap.SpeedTrapIndex))
        Next
    End Sub

    ''' <summary>
    ''' Returns an empty string when the class has no competitors.
    ''' </summary>
    Public Function GetClassLeader() As String
        If myListOfCompetitors.Count > 0 Then
            Return myListOfCompetitors(0).CarID
        Else
            Return ""
        End If
    End Function

    Public Overrides Function ToString() As String
        Return CategoryDescription
    End Function

    ''' <summary>
    ''' If the car is not in the list, the list is left unchanged.
    ''' </summary>
    Public Sub RemoveCarFromCategory(aCarToRemove As CarDataItem)
        myListOfCompetitors.Remove(aCarToRemove)

    End Sub

    ''' <summary>
    ''' Rejects Nothing and a car already present by list equality. The return value tells the
    ''' caller whether the car was added.
    ''' </summary>
    Public Function AddCarToCategory(aCarToAdd As CarDataItem) As Boolean
        If Not aCarToAdd Is Nothing AndAlso Not myListOfCompetitors.Contains(aCarToAdd) Then
            myListOfCompetitors.Add(aCarToAdd)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Leaves the colour and the shared colour counter alone. Afterwards the HandleBest* methods
    ''' return NotSet until InitialiseBestClassSectorList runs again.
    ''' </summary>
    Public Sub ResetVariables()
        IsActive = False
        myListOfCompetitors.Clear()
        myClassLeaderTimeCrossingList.Clear()
        ResetTrackVariables()
        ClassBestLap.Reset()
        myBestRollingLap.Reset()

    End Sub

    ''' <summary>
    ''' Clears only the sector-level state; the per-lap leader crossings and the class best lap
    ''' survive.
    ''' </summary>
    Public Sub ResetTrackVariables()
        myLeaderSectorCrossingList.Clear()
        myListOfBestClassSectors.Clear()
        myListOfBestClassNonTrackSectors.Clear()
        myListOfBestSpeedTraps.Clear()
    End Sub

    ''' <summary>
    ''' Writes one line, for example "CategoryID=GT;CategoryColor=-65536" for Color.Red.
    ''' </summary>
    Public Sub SaveCategoryConfig(aStreamWriter As System.IO.StreamWriter)
        aStreamWriter.WriteLine("CategoryID" & "=" & CategoryID & ";" & "CategoryColor" & "=" & ClassColor.ToArgb.ToString)
    End Sub

    ''' <summary>
    ''' Only the CategoryColor key is applied, and the CategoryID key is ignored. The colour goes
    ''' through ClassColor, so a changed colour enqueues a UI message. A non-numeric colour value
    ''' makes Integer.Parse throw.
    ''' </summary>
    Public Sub LoadCategoryConfig(aLine As String)
        Dim t As String() = aLine.Split(";")
        Dim lLineArgs As String()
        For count As Integer = 0 To t.Count - 1
            lLineArgs = t(count).Split("=")
            Select Case lLineArgs(0)
                Case "CategoryColor"
                    ClassColor = Color.FromArgb(Integer.Parse(lLineArgs(1)))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' A sector is added to the class best lap only when it belongs to that lap's ID. The flag is
    ''' True for track sectors and False otherwise.
    ''' </summary>
    Public Sub CheckSectorDuringActivate(dbm As LapSectorDTO)
        If ClassBestLap.BestLapID = dbm.LapID Then
            ClassBestLap.AddSectorForBestLap(dbm.SectorTime, dbm.SectorName, (dbm.SectorType = DataContainers.TrackDefinition.SectorType.TrackSector), New BestLapExtraInfo())
        End If

    End Sub

    ''' <summary>
    ''' Orders categories by CategoryID using String.Compare. An argument of another type makes
    ''' CType throw InvalidCastException.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim other As CategoryCorrelationItem = CType(obj, CategoryCorrelationItem)
        Return String.Compare(CategoryID, other.CategoryID)
    End Function

    Public Function NumberOfCompetitors() As Integer
        Return myListOfCompetitors.Count
    End Function

End Class
