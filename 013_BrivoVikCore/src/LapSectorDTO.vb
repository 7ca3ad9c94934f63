' Holds one sector time of one lap, tagged with lap, car, driver and stint ids, in-lap and out-lap
' flags, and two block-best flags. The constructor copies every argument unchanged, and the
' SectorType enum comes from the imported track-definition namespace.
Imports BrivoVik.Core.Definitions.DataContainers.TrackDefinition

Public Class LapSectorDTO

  ''' <summary>
  ''' Kept as a Guid rather than LapDTO's string form, so matching a sector to a LapDTO needs
  ''' ToString on this value.
  ''' </summary>
  Public Property LapID As Guid
  Public Property LapNumber As Integer
  Public Property SectorTime As Double
  Public Property CarID As String
  Public Property DriverID As String
  Public Property SectorIndex As Integer
  Public Property SectorName As String
  Public Property SectorType As SectorType
  Public Property StintID As Guid
  Public Property IsInLap As Boolean
  Public Property IsOutLap As Boolean
  Public Property BlockBestOnInLap As Boolean
  Public Property BlockBestOnOutLap As Boolean

  Sub New(lapID As Guid, lapNumber As Integer, sectorTime As Double, carID As String, driverID As String, sectorIndex As Integer, sectorName As String, sectorType As SectorType, stintID As Guid, isInLap As Boolean, isOutLap As Boolean, blockBestOnInLap As Boolean, blockBestOnOutLap As Boolean)
    ' Every assignment uses Me because each parameter name matches its property apart from case.
    ' Dropping Me would assign the parameter to itself and leave the property at its default.
    Me.LapID = lapID
    Me.LapNumber = lapNumber
    Me.SectorTime = sectorTime
    Me.CarID = carID
    Me.DriverID = driverID
    Me.SectorIndex = sectorIndex
    Me.SectorName = sectorName
    Me.SectorType = sectorType
    Me.StintID = stintID
    Me.IsInLap = isInLap
    Me.IsOutLap = isOutLap
    Me.BlockBestOnInLap = blockBestOnInLap
    Me.BlockBestOnOutLap = blockBestOnOutLap
  End Sub

End Class
