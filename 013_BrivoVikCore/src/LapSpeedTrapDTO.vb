''' <summary>
''' Holds one speed-trap reading for a lap, car and driver, with the trap's index and name. The
''' constructor copies its arguments unchanged, using Me because each parameter differs from its
''' property only in case.
''' </summary>
Public Class LapSpeedTrapDTO

  Public Property LapID As Guid
  Public Property LapNumber As Integer
  Public Property TrapSpeed As Double
  Public Property CarID As String
  Public Property DriverID As String
  Public Property TrapIndex As Integer
  Public Property TrapName As String

  Sub New(lapID As Guid, lapNumber As Integer, trapSpeed As Double, carID As String, driverID As String, trapIndex As Integer, trapName As String)
    Me.LapID = lapID
    Me.LapNumber = lapNumber
    Me.TrapSpeed = trapSpeed
    Me.CarID = carID
    Me.DriverID = driverID
    Me.TrapIndex = trapIndex
    Me.TrapName = trapName
  End Sub

End Class
