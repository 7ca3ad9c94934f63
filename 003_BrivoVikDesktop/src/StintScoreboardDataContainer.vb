' Holds one driving stint's figures as a scoreboard row, keyed by stint number. Scalar columns
' (stint number, driver, laps, tyres, energy) raise NotifyColumnChangedEvent with the property
' name when their stored value changes, so a listener can refresh just that column. The
' TimeDataType columns are objects whose values are filled through their own SetValue, and
' swapping one out through its setter raises nothing. The full constructor fills every column from
' stored stint data, while the single-argument constructor leaves all but the stint number at
' their defaults. Energy figures are kept as nullable numbers and exposed both raw and as percent
' text.
Imports System.ComponentModel
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class StintScoreboardDataContainer
    Implements IIdentifiableDataContainer
    Implements INotifyColumnChanged

    Public Event NotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent
    ''' <summary>
    ''' Public so code outside the class can force a column refresh; the change-detecting setters
    ''' and the energy Set methods all route through here, with the exact property name as the
    ''' column key.
    ''' </summary>
    Public Sub RaiseNotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent
        RaiseEvent NotifyColumnChangedEvent(aName)
    End Sub


    ''' <summary>
    ''' Plain public field with no notification; it stays Guid.Empty when the single-argument
    ''' constructor is used.
    ''' </summary>
    Public StintID As Guid

    Private _stintNumber As Integer
    Public Property StintNumber As Integer
        Get
            Return _stintNumber
        End Get
        Set(value As Integer)
            ' Only a real change raises the event, so assigning the same stint number again causes
            ' no redraw.
            If _stintNumber <> value Then
                _stintNumber = value
                RaiseNotifyColumnChangedEvent("StintNumber")
            End If
        End Set
    End Property

    Private _driverName As String

    Public Property DriverName As String
        Get
            Return _driverName
        End Get
        Set(value As String)
            If _driverName IsNot value Then
                _driverName = value
                RaiseNotifyColumnChangedEvent("DriverName")
            End If
        End Set
    End Property

    Private _fullDriverName As String

    ''' <summary>
    ''' Hidden from components that honour BrowsableAttribute; it is set only by the full
    ''' constructor, from the driver ID argument, and has no setter, so it never raises a column
    ''' notification.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property FullDriverName As String
        Get
            Return _fullDriverName
        End Get
    End Property

    ''' <summary>
    ''' Each TimeDataType column is created eagerly with its own constructor settings, so its getter
    ''' returns a usable object unless a caller assigns Nothing through the setter.
    ''' </summary>
    Private _DrivingTime As New TimeDataType("DrivingTime", True, True, True, False, 0)

    ''' <summary>
    ''' The setter replaces the object without raising NotifyColumnChangedEvent; in-place updates go
    ''' through the object's own SetValue, as the full constructor does.
    ''' </summary>
    Public Property DrivingTime() As TimeDataType
        Get
            Return _DrivingTime
        End Get
        Set(aValue As TimeDataType)
            _DrivingTime = aValue
        End Set
    End Property

    Private _XBestLapsAverage As New TimeDataType("XBestLapsAverage", False, True, True, False, "0.000")

    Public Property XBestLapsAverage() As TimeDataType
        Get
            Return _XBestLapsAverage
        End Get
        Set(aValue As TimeDataType)
            _XBestLapsAverage = aValue
        End Set
    End Property

	Private _startingLap As Integer
	Public Property StartingLap As Integer
		Get
			Return _startingLap
		End Get
		Set(value As Integer)
			If _startingLap <> value Then
				_startingLap = value
				RaiseNotifyColumnChangedEvent("StartingLap")
			End If
		End Set
	End Property

    Private _StartTime As New TimeDataType("StartTime", True, True, True, False, 0)

    Public Property StartTime() As TimeDataType
        Get
            Return _StartTime
        End Get
        Set(aValue As TimeDataType)
            _StartTime = aValue
        End Set
    End Property

    ''' <summary>
    ''' Built with a different constructor overload from its siblings; the full constructor calls
    ''' SetValue on it only for an end lap above zero, so otherwise it keeps this initial state.
    ''' </summary>
    Private _EndLap As New TimeDataType("EndLap",
                                                 True, False
                                                )

    Public Property EndLap() As TimeDataType
        Get
            Return _EndLap
        End Get
        Set(aValue As TimeDataType)
            _EndLap = aValue
        End Set
    End Property

    Private _EndTime As New TimeDataType("EndTime", True, True, True, False)

    Public Property EndTime() As TimeDataType
        Get
            Return _EndTime
        End Get
        Set(aValue As TimeDataType)
            _EndTime = aValue
        End Set
    End Property

    Private _totalNumberOfLaps As Integer
    Public Property TotalNumberOfLaps As Integer
        Get
            Return _totalNumberOfLaps
        End Get
        Set(value As Integer)
            If _totalNumberOfLaps <> value Then
                _totalNumberOfLaps = value
                RaiseNotifyColumnChangedEvent("TotalNumberOfLaps")
            End If
        End Set
    End Property

	Private _numberOfGreenLaps As Integer
	Public Property NumberOfGreenLaps As Integer
		Get
			Return _numberOfGreenLaps
		End Get
		Set(value As Integer)
			If _numberOfGreenLaps <> value Then
				_numberOfGreenLaps = value
				RaiseNotifyColumnChangedEvent("NumberOfGreenLaps")
			End If
		End Set
	End Property

    Private _AverageLaptime As New TimeDataType("AverageLaptime")

    Public Property AverageLaptime() As TimeDataType
        Get
            Return _AverageLaptime
        End Get
        Set(aValue As TimeDataType)
            _AverageLaptime = aValue
        End Set
    End Property

    Private _SanitizedAverageLaptime As New TimeDataType("SanitizedAverageLaptime")

    Public Property SanitizedAverageLaptime() As TimeDataType
        Get
            Return _SanitizedAverageLaptime
        End Get
        Set(aValue As TimeDataType)
            _SanitizedAverageLaptime = aValue
        End Set
    End Property

    Private _LaptimeDegradation As New TimeDataType("LaptimeDegradation")

    Public Property LaptimeDegradation() As TimeDataType
        Get
            Return _LaptimeDegradation
        End Get
        Set(aValue As TimeDataType)
            _LaptimeDegradation = aValue
        End Set
    End Property

    Private _TheoreticalBestLap As New TimeDataType("TheoreticalBestLap", False, True, True, False, "0.000")

    Public Property TheoreticalBestLap() As TimeDataType
        Get
            Return _TheoreticalBestLap
        End Get
        Set(aValue As TimeDataType)
            _TheoreticalBestLap = aValue
        End Set
    End Property

    Private _ContinuousTimeInCar As New TimeDataType("ContinuousTimeInCar", True, True, True, False, 0)

    <DisplayName("Time in Car")>
    Public Property ContinuousTimeInCar() As TimeDataType
        Get
            Return _ContinuousTimeInCar
        End Get
        Set(aValue As TimeDataType)
            _ContinuousTimeInCar = aValue
        End Set
    End Property

    Private _StintTyres As String

    <DisplayName("Tyres")>
    Public Property StintTyres As String
        Get
            Return _StintTyres
        End Get
        Set(value As String)
            ' Visual Basic string <> treats Nothing and "" as equal, so switching between them
            ' raises no event.
            If _StintTyres <> value Then
                _StintTyres = value
                RaiseNotifyColumnChangedEvent("StintTyres")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no value; both energy columns then display an empty string rather than a
    ''' percentage.
    ''' </summary>
    Private _energyAtPitOut As Double? = Nothing

    <DisplayName("Energy at Pit Out")>
    Public ReadOnly Property EnergyAtPitOut As String
        Get
            If _energyAtPitOut Is Nothing Then
                Return ""
            Else
                ' The "0.#" format keeps at most one decimal and drops a trailing zero, using the
                ' current culture's separator: 45.27 shows as "45.3%", 50.0 as "50%".
                Return _energyAtPitOut.Value.ToString("0.#") & "%"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike the property setters, this raises the event on every call, even when the value is
    ''' unchanged; passing Nothing clears the column.
    ''' </summary>
    Public Sub SetEnergyAtPitOut(value As Double?)
        _energyAtPitOut = value
        RaiseNotifyColumnChangedEvent("EnergyAtPitOut")
    End Sub

    ''' <summary>
    ''' Raw nullable value for calculations, alongside the formatted text column.
    ''' </summary>
    Public ReadOnly Property EnergyAtPitOutValue As Double?
        Get
            Return _energyAtPitOut
        End Get
    End Property

    Private _energyConsumedInStint As Double? = Nothing

    <DisplayName("Energy Consumed")>
    Public ReadOnly Property EnergyConsumedInStint As String
        Get
            If _energyConsumedInStint Is Nothing Then Return ""
            Return _energyConsumedInStint.Value.ToString("0.#") & "%"
        End Get
    End Property

    Public Sub SetEnergyConsumedInStint(value As Double?)
        _energyConsumedInStint = value
        RaiseNotifyColumnChangedEvent("EnergyConsumedInStint")
    End Sub

    Public ReadOnly Property EnergyConsumedInStintValue As Double?
        Get
            Return _energyConsumedInStint
        End Get
    End Property


    ''' <summary>
    ''' Everything except the stint number keeps its field default; no handler can be attached yet
    ''' while the constructor runs, so the setter's event reaches nobody.
    ''' </summary>
    Public Sub New(aStintNumber As Integer)
        StintNumber = aStintNumber
    End Sub

    Public Sub New(aStintID As Guid,
                   aStintNumber As Integer,
                   aStartingLap As Integer,
                   aTotalNumberOfLaps As Integer,
                   aNumberOfGreenLaps As Integer,
                   anAverageLaptime As Double,
                   aSanitizedAverageLaptime As Double,
                   aLaptimeDegradation As Double,
                   aDriverID As String,
                   aDriverName As String,
                   aStartTime As Double,
                   anEndLap As Integer,
                   anEndTime As Double,
                   aDrivingTime As Double,
                   aBestTheoLap As Double
                  )
        StintID = aStintID
        StintNumber = aStintNumber
        DriverName = aDriverName
        ' The full-name column is filled from the driver ID argument, not from aDriverName.
        _fullDriverName = aDriverID

        StartingLap = aStartingLap
        TotalNumberOfLaps = aTotalNumberOfLaps
        NumberOfGreenLaps = aNumberOfGreenLaps

        ' Time columns are filled in place on the instances made by the field initialisers, so
        ' they keep the settings those initialisers gave them.
        AverageLaptime.SetValue(anAverageLaptime)
        SanitizedAverageLaptime.SetValue(aSanitizedAverageLaptime)
        LaptimeDegradation.SetValue(aLaptimeDegradation)

        StartTime.SetValue(aStartTime)
        EndTime.SetValue(anEndTime)
        ' An end lap of 0 or below leaves EndLap in its initial state, whereas EndTime is set in
        ' every case, even to 0.
        If anEndLap > 0 Then
            EndLap.SetValue(anEndLap)
        End If

        DrivingTime.SetValue(aDrivingTime)
        TheoreticalBestLap.SetValue(aBestTheoLap)
    End Sub

    ''' <summary>
    ''' Row identity is the stint number's text, e.g. stint 3 gives "3".
    ''' </summary>
    Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID
        Get
            Return CStr(StintNumber)
        End Get
    End Property

    ''' <summary>
    ''' Same text as ItemID, so the secondary key never separates rows that the primary key ties.
    ''' </summary>
    Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            Return CStr(StintNumber)
        End Get
    End Property
End Class
