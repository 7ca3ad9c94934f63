' Holds one driver's name, laps completed, corrected time in car and rest time as a scoreboard row
' keyed by the driver's name alone. DriverName and NumberOfLapsCompleted raise
' NotifyColumnChangedEvent with their property name only when the stored value changes. Only the
' longer constructor fills FullDriverName and the time values.
Imports BrivoVik.WinFormsControls.Scoreboards
Imports System.ComponentModel


''' <summary>
''' All time data values should be in seconds.
''' </summary>
Public Class DriverScoreboardDataContainer
  Implements IIdentifiableDataContainer
  Implements INotifyColumnChanged

  Public Event NotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent
  Public Sub RaiseNotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent
    RaiseEvent NotifyColumnChangedEvent(aName)
  End Sub

  Private _driverName As String
  Public Property DriverName As String
    Get
      Return _driverName
    End Get
    Set(value As String)
      ' VB string comparison treats Nothing and "" as equal, so changing between them raises no
      ' event.
      If _driverName <> value Then
        _driverName = value
        RaiseNotifyColumnChangedEvent("DriverName")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Has no setter, so after the one-argument constructor it stays Nothing.
  ''' </summary>
  Private _fullDriverName As String
  <Browsable(False)>
  Public ReadOnly Property FullDriverName As String
    Get
      Return Me._fullDriverName
    End Get
  End Property

  Private _numberOfLapsCompleted As Integer
  Public Property NumberOfLapsCompleted As Integer
    Get
      Return _numberOfLapsCompleted
    End Get
    Set(value As Integer)
      If (_numberOfLapsCompleted <> value) Then
        _numberOfLapsCompleted = value
        RaiseNotifyColumnChangedEvent("NumberOfLapsCompleted")
      End If
    End Set
  End Property

  Public Property TimeInCarCorrected As New TimeDataType
  Public Property DriverRestTime As New TimeDataType

  ''' <summary>
  ''' Constructor for a none Full Driver object.
  ''' </summary>
  ''' <param name="aDriverName"></param>
  Public Sub New(aDriverName As String)
    DriverName = aDriverName
  End Sub

  Public Sub New(aFullDriverName As String, aDriverName As String, aNumberOfLapsCompleted As Integer, aTimeInCar As String, aTimeInCarCorrected As String, aDriverRestTime As Double)
    Me._fullDriverName = aFullDriverName
    Me.DriverName = aDriverName
    Me.NumberOfLapsCompleted = aNumberOfLapsCompleted
    ' CDbl parses the text with the current culture and throws InvalidCastException if it is not
    ' numeric, so a bad value fails the whole construction.
    TimeInCarCorrected.SetValue(CDbl(aTimeInCarCorrected))

    ' Double.MaxValue marks no rest time; in that case DriverRestTime keeps the fresh TimeDataType
    ' it was created with.
    If aDriverRestTime <> Double.MaxValue Then
      DriverRestTime.SetValue(aDriverRestTime)
    End If
  End Sub

  ''' <summary>
  ''' Same key as SecondarySortID, so two containers with equal driver names share one identity.
  ''' </summary>
  Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID
    Get
      Return Me.DriverName
    End Get
  End Property

  Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
    Get
      Return Me.DriverName
    End Get
  End Property
End Class
