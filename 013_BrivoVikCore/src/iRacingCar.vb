''' <summary>
''' Holds one car's identity, fixed by the constructor, plus public settable tracking state: lap,
''' sector, track position, session time, pit and placement flags, and P2P status, all starting at 0
''' or False.
''' </summary>
Public Class IRacingCar
    Public Property CarId As String
    Public Property CarNumber As String
    Public Property DriverName As String
    Public Property TeamName As String
    Public Property CarType As String
    ''' <summary>
    ''' Car Index within the Telemetry block
    ''' </summary>
    Public Property CarIndex As Integer
    
    Public Property CurrentLapNumber As Integer = 0
    Public Property CurrentSectorIndex As Integer = 0
    ''' <summary>
    ''' The Previous properties start at 0 like the current ones, so no earlier lap, position or
    ''' time exists until assigned.
    ''' </summary>
    Public Property PreviousLapNumber As Integer = 0
    Public Property PreviousTrackPosition As Double = 0
    Public Property PreviousSessionTime As Double = 0

    Public Property IsInPits As Boolean = False
    Public Property HasBeenPlacedOnTrack As Boolean = False
    Public Property HasBeenSeenInS1 As Boolean = False

    ' P2P Status
    Public Property P2PStatus As Boolean = False
    Public Property P2PCount As Integer = 0

    ''' <summary>
    ''' Constructor for IRacingCar.
    ''' </summary>
    Public Sub New(carId As String, carNumber As String, driverName As String, teamName As String, carType As String)
        ' The constructor leaves CarIndex at 0 until it is assigned.
        Me.CarId = carId
        Me.CarNumber = carNumber
        Me.DriverName = driverName
        Me.TeamName = teamName
        Me.CarType = carType
    End Sub

End Class
