''' <summary>
''' Holds imported timing data as plain containers: a car owns an ordered list of laps, and each lap
''' owns its sectors, speed-trap readings, non-track sectors and a pit stop that may be Nothing.
''' ImportCar builds laps through AddLap and AddFirstLap, which copy the car's CarID into each lap
''' and get LapTime by summing the sector times passed in. AddLap appends and AddFirstLap inserts at
''' the front, so lap order depends on call order. Fields never set keep defaults such as -1, and
''' the lists start empty rather than Nothing.
''' </summary>
Public Class ImportCar
    Public Property StartTime As Double
    Public Property CarID As String
    Public Property DriverName As String = "Unknown"
    Public Property DriverNames As New List(Of String)
    Public Property DriverNameIndexes As New List(Of String)
    Public Property CarCategory As String = "Unknown"
    Public Property CarMake As String = "%^&*&^%"
    Public Property TeamName As String = "%^&*&^%"
    Public Property ListOfLaps As New List(Of ImportLap)

    Public Sub New()
    End Sub

    Public Sub New(aCarID As String)
        CarID = aCarID
    End Sub

    Public Sub AddFirstLap(sectorTimes As List(Of Double), speeds As List(Of Double))
        AddFirstLap(sectorTimes, speeds, False)
    End Sub

    ''' <summary>
    ''' Works like AddLap but inserts at index 0, so this lap comes before any laps added earlier;
    ''' if it is called twice, the later call ends up first.
    ''' </summary>
    Public Sub AddFirstLap(sectorTimes As List(Of Double), speeds As List(Of Double), isInLap As Boolean)
        Dim aLap As New ImportLap(CarID)

        Dim aLapTime As Double = 0
        aLap.IsInLap = isInLap
        ' Both in-lap flags take the same value from isInLap; nothing here sets them apart.
        aLap.PitOutRequiredAfterSF = isInLap

        ' sectorTimes must not be Nothing. An empty list gives LapTime 0, not the -1 default. For
        ' example, {30.1, 40.2, 35.0} sums to 105.3.
        For n = 0 To sectorTimes.Count - 1
            Dim aSector As New ImportSector
            aSector.SectorTime = sectorTimes(n)
            aLap.ListOfSectors.Add(aSector)
            aLapTime += sectorTimes(n)
        Next

        If speeds IsNot Nothing Then
            For n = 0 To speeds.Count - 1
                ' & binds looser than +, so n + 1 is worked out first and readings are named
                ' Speed1, Speed2 and so on, in list order.
                Dim aSpeed As New ImportSpeedTrap("Speed" & n + 1, speeds(n))
                aLap.ListOfSpeedTraps.Add(aSpeed)
            Next
        End If

        aLap.LapTime = aLapTime
        ListOfLaps.Insert(0, aLap)
    End Sub

    Public Sub AddLap(sectorTimes As List(Of Double), speeds As List(Of Double))
        AddLap(sectorTimes, speeds, False)
    End Sub

    ''' <summary>
    ''' Appends after existing laps; speeds may be Nothing, in which case the lap gets no speed-trap
    ''' readings.
    ''' </summary>
    Public Sub AddLap(sectorTimes As List(Of Double), speeds As List(Of Double), isInLap As Boolean)
        Dim aLap As New ImportLap(CarID)

        Dim aLapTime As Double = 0
        aLap.IsInLap = isInLap
        aLap.PitOutRequiredAfterSF = isInLap

        For n = 0 To sectorTimes.Count - 1
            Dim aSector As New ImportSector
            aSector.SectorTime = sectorTimes(n)
            aLap.ListOfSectors.Add(aSector)
            aLapTime += sectorTimes(n)
        Next

        If speeds IsNot Nothing Then
            For n = 0 To speeds.Count - 1
                Dim aSpeed As New ImportSpeedTrap("Speed" & n + 1, speeds(n))
                aLap.ListOfSpeedTraps.Add(aSpeed)
            Next
        End If

        aLap.LapTime = aLapTime
        ListOfLaps.Add(aLap)
    End Sub

    ''' <summary>
    ''' Adds a lap with a total time only, with no sectors or speed traps and both in-lap flags
    ''' cleared.
    ''' </summary>
    Public Sub AddLap(aLapTime As Double)
        Dim aLap As New ImportLap(CarID)
        aLap.IsInLap = False
        aLap.PitOutRequiredAfterSF = False
        aLap.LapTime = aLapTime

        ListOfLaps.Add(aLap)
    End Sub

    ''' <summary>
    ''' Returns Nothing if the car came from the parameterless constructor and CarID was never set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return CarID
    End Function
End Class

Public Class ImportLap
    Public Property CarID As String

    Public Property LapTime As Double = -1
    Public Property ElapsedTime As Double = 0
    ''' <summary>
    ''' Assigning Nothing to a DateTime in VB gives DateTime.MinValue, so an unset time of day
    ''' compares as the earliest value.
    ''' </summary>
    Public Property LapTimeOfDay As DateTime = Nothing
    Public Property LapNumber As Integer = 0
    Public Property TrackStatus As Definitions.Enums.eTrackStatus = Definitions.Enums.eTrackStatus.NONE
    Public Property IsInLap As Boolean = False
    Public Property PitInTime As Double = -1
    Public Property IsInLap_NotInPitsAtStartOfLap As Boolean = False
    Public Property PitOutRequiredAfterSF As Boolean = False
    Public Property IsPitOut As Boolean = False
    Public Property PitStopTimeIfPitOut As Double = -1
    Public Property PitStop As ImportPitStop = Nothing
    Public Property Driver As String = ""
    Public Property ListOfSectors As List(Of ImportSector) = New List(Of ImportSector)
    Public Property ListOfSpeedTraps As List(Of ImportSpeedTrap) = New List(Of ImportSpeedTrap)
    Public Property ListOfNonTrackSectors As List(Of ImportNonTrackSector) = New List(Of ImportNonTrackSector)
    Public Property StintTyreSet As Definitions.DataContainers.StintTyreSet

    Public Sub New(aCarID As String)
        CarID = aCarID
    End Sub

    Public Sub New(aCarID As String, aLapTime As Double)
        CarID = aCarID
        LapTime = aLapTime
    End Sub

    Public Sub New(aCarID As String, aLapTime As Double, aLapNumber As Integer)
        CarID = aCarID
        LapTime = aLapTime
        LapNumber = aLapNumber
    End Sub

    ''' <summary>
    ''' Shows -1 when no lap time was given.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return LapTime.ToString
    End Function
End Class

Public Class ImportPitStop
    Public Property CarID As String = ""
    Public Property PitInTime As Double = -1
    Public Property PitOutTime As Double = -1
    Public Property InDriver As String = ""
    Public Property OutDriver As String = ""

    ''' <summary>
    ''' Records only the pit entry; PitOutTime stays -1 and OutDriver stays empty unless they are
    ''' set afterwards.
    ''' </summary>
    Public Sub New(aCarID As String, anInTime As Double, anInDriver As String)
        CarID = aCarID
        PitInTime = anInTime
        InDriver = anInDriver
    End Sub

    Public Sub New(aCarID As String, anInTime As Double, anInDriver As String, anOutTime As Double, anOutDriver As String)
        CarID = aCarID
        PitInTime = anInTime
        InDriver = anInDriver

        PitOutTime = anOutTime
        OutDriver = anOutDriver
    End Sub

    Public Overrides Function ToString() As String
        Return CarID & "; IN: " & InDriver & " @ " & PitInTime & "; OUT: " & OutDriver & " @ " & PitOutTime
    End Function
End Class

Public Class ImportSector
    Public Property SectorTime As Double

    Public Sub New()
    End Sub

    Public Sub New(aTime As Double)
        SectorTime = aTime
    End Sub

    Public Overrides Function ToString() As String
        Return "{" & SectorTime & "}"
    End Function
End Class

Public Class ImportNonTrackSector
    Inherits ImportSector
    Public Property SectorName As String

    ''' <summary>
    ''' The base constructor stores the time, and this class only adds the name beside it.
    ''' </summary>
    Public Sub New(aTime As Double, aName As String)
        MyBase.New(aTime)
        SectorName = aName
    End Sub
End Class

Public Class ImportSpeedTrap
    Public Property Speed As Double
    Public Property SpeedTrapName As String

    ''' <summary>
    ''' Takes the name first and then the value; ImportCar passes the generated names Speed1, Speed2
    ''' and so on.
    ''' </summary>
    Public Sub New(aTrapName As String, aSpeed As Double)
        SpeedTrapName = aTrapName
        Speed = aSpeed
    End Sub
End Class
