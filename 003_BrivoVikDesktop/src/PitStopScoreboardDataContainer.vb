' Holds one pit stop's row for a scoreboard grid: stop index, lap, in and out driver names, stop
' and session times, energy levels and whether only fuel was taken. The integer and string
' setters, and the Set methods for energy and fuel mode, raise NotifyColumnChangedEvent with the
' changed column's name so a listener can refresh just that cell. The TimeDataType properties
' raise nothing when replaced, so callers update them through the instance's own methods, as the
' full constructor does with SetValue. The pit stop index serves as both the row identity and the
' secondary sort key.
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class PitStopScoreboardDataContainer
    Implements IIdentifiableDataContainer
    Implements INotifyColumnChanged
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Raises the standard PropertyChanged event for the given name; the column-change path below
    ''' is separate and does not call it.
    ''' </summary>
    Public Sub RaisePropertyChangedEvent(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub
    Public Sub RaiseNotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent
        RaiseEvent NotifyColumnChangedEvent(aName)
    End Sub

    Private _pitStopIndex As Integer
    Public Property PitStopIndex As Integer
        Get
            Return _pitStopIndex
        End Get
        Set(value As Integer)
            ' Raises the column event only when the value actually differs, so writing the same
            ' index again is silent.
            If Not _pitStopIndex = value Then
                _pitStopIndex = value
                RaiseNotifyColumnChangedEvent("PitStopIndex")
            End If
        End Set
    End Property

    Private _lapNumber As Integer
    Public Property LapNumber As Integer
        Get
            Return _lapNumber
        End Get
        Set(value As Integer)
            If Not _lapNumber = value Then
                _lapNumber = value
                RaiseNotifyColumnChangedEvent("LapNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as a default TimeDataType so SetValue can be called on it at once; replacing it
    ''' through the setter raises no column event.
    ''' </summary>
    Private _StopTime As New TimeDataType()
    Public Property StopTime As TimeDataType
        Get
            Return _StopTime
        End Get
        Set(value As TimeDataType)
            _StopTime = value
        End Set
    End Property

    Private _StopSessionElapsedTime As New TimeDataType()
    Public Property StopSessionElapsedTime As TimeDataType
        Get
            Return _StopSessionElapsedTime
        End Get
        Set(value As TimeDataType)
            _StopSessionElapsedTime = value
        End Set
    End Property

    Private _PitOutSessionElapsedTime As New TimeDataType()
    Public Property PitOutSessionElapsedTime As TimeDataType
        Get
            Return _PitOutSessionElapsedTime
        End Get
        Set(value As TimeDataType)
            _PitOutSessionElapsedTime = value
        End Set
    End Property

    Private _inDriverName As String
    Public Property InDriverName As String
        Get
            Return _inDriverName
        End Get
        Set(value As String)
            If Not _inDriverName Is value Then
                _inDriverName = value
                RaiseNotifyColumnChangedEvent("InDriverName")
            End If
        End Set
    End Property

    Private _fullInDriverName As String
    ''' <summary>
    ''' Non-browsable, so descriptor-based views such as a property grid hide it; it is stored next
    ''' to InDriverName and raises no column event when set.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property FullInDriverName As String
        Get
            Return _fullInDriverName
        End Get
        Set(value As String)
            _fullInDriverName = value
        End Set
    End Property


    Private _outDriverName As String
    Public Property OutDriverName As String
        Get
            Return _outDriverName
        End Get
        Set(value As String)
            If Not _outDriverName Is value Then
                _outDriverName = value
                RaiseNotifyColumnChangedEvent("OutDriverName")
            End If
        End Set
    End Property

    Private _fullOutDriverName As String
    <System.ComponentModel.Browsable(False)>
    Public Property FullOutDriverName As String
        Get
            Return _fullOutDriverName
        End Get
        Set(value As String)
            _fullOutDriverName = value
        End Set
    End Property

    ''' <summary>
    ''' Built with explicit display settings and the "0.000" format pattern, unlike the
    ''' default-built stop times above.
    ''' </summary>
    Private _InLapTime As New TimeDataType("InLapTime", False, True, True, True, "0.000", RefDisplayMode.None, False, False, False, 1, False)
    Public Property InLapTime As TimeDataType
        Get
            Return _InLapTime
        End Get
        Set(value As TimeDataType)
            _InLapTime = value
        End Set
    End Property
    Private _OutLapTime As New TimeDataType("OutLapTime", False, True, True, True, "0.000", RefDisplayMode.None, False, False, False, 1, False)
    Public Property OutLapTime As TimeDataType
        Get
            Return _OutLapTime
        End Get
        Set(value As TimeDataType)
            _OutLapTime = value
        End Set
    End Property

    ''' <summary>
    ''' Protected backing flag, read as display text through FuelOnly and changed through
    ''' SetFuelOnly so the column refreshes.
    ''' </summary>
    Protected myFuelOnly As Boolean
    Public ReadOnly Property FuelOnly As String
        Get
            Dim resp As String
            If myFuelOnly Then
                resp = "FUEL ONLY"
            Else
                ' The ampersand is doubled; WinForms controls that treat & as a mnemonic prefix
                ' show it as a single one, giving FUEL & TYRES.
                resp = "FUEL && TYRES"
            End If
            Return resp
        End Get

    End Property
    ''' <summary>
    ''' Sets only the index, leaving lap 0, names Nothing, and all times and energies at their
    ''' defaults.
    ''' </summary>
    Public Sub New(aPitStopIndex As Integer)
        PitStopIndex = aPitStopIndex
    End Sub


    Public Sub New(aPitStopIndex As Integer, aLapNumber As Integer, aStopTime As Double, aStopSessionElapsedTime As Double,
                   aFullInDriverName As String, anInDriverName As String, aFullOutDriverName As String, anOutDriverName As String, aTrackStatus As BrivoVik.Core.Definitions.Enums.eTrackStatus, aFuelOnly As Boolean, aPitOutSessionElapsedTime As Double)
        ' These property setters raise column events, but no handler can be attached while the
        ' constructor is still running, so they act as plain assignments.
        PitStopIndex = aPitStopIndex
        LapNumber = aLapNumber
        ' Times are pushed into the existing TimeDataType instances rather than replacing them.
        StopTime.SetValue(aStopTime)
        PitOutSessionElapsedTime.SetValue(aPitOutSessionElapsedTime)
        StopSessionElapsedTime.SetValue(aStopSessionElapsedTime)
        InDriverName = anInDriverName
        FullInDriverName = aFullInDriverName
        OutDriverName = anOutDriverName
        FullOutDriverName = aFullOutDriverName
        ' Written directly to the field, so no FuelOnly column event is raised here.
        myFuelOnly = aFuelOnly
    End Sub

    ''' <summary>
    ''' Nothing until SetEnergyAtPitIn is called, so the column reads as an empty string.
    ''' </summary>
    Private _energyAtPitIn As Double? = Nothing
    <System.ComponentModel.DisplayName("Energy at Pit In")>
    Public ReadOnly Property EnergyAtPitIn() As String
        Get
            If Not _energyAtPitIn.HasValue Then
                Return ""
            End If
            ' Formats with at most one decimal place: 42.06 gives "42.1%" and 50 gives "50%".
            Return _energyAtPitIn.Value.ToString("0.#") & "%"
        End Get
    End Property
    ''' <summary>
    ''' Raises the column event on every call, even when the value is unchanged; passing Nothing
    ''' blanks the cell.
    ''' </summary>
    Public Sub SetEnergyAtPitIn(value As Double?)
        _energyAtPitIn = value
        RaiseNotifyColumnChangedEvent("EnergyAtPitIn")
    End Sub

    Private _energyAtPitOut As Double? = Nothing
    <System.ComponentModel.DisplayName("Energy at Pit Out")>
    Public ReadOnly Property EnergyAtPitOut() As String
        Get
            If Not _energyAtPitOut.HasValue Then
                Return ""
            End If
            Return _energyAtPitOut.Value.ToString("0.#") & "%"
        End Get
    End Property
    ''' <summary>
    ''' Same pattern as SetEnergyAtPitIn: always raises, and Nothing yields an empty cell.
    ''' </summary>
    Public Sub SetEnergyAtPitOut(value As Double?)
        _energyAtPitOut = value
        RaiseNotifyColumnChangedEvent("EnergyAtPitOut")
    End Sub


    Public Sub SetFuelOnly(aFuelOnly As Boolean)
        myFuelOnly = aFuelOnly
        RaiseNotifyColumnChangedEvent("FuelOnly")
    End Sub

    ''' <summary>
    ''' The integer index is converted to its string form, so index 3 gives "3"; SecondarySortID
    ''' returns the same value.
    ''' </summary>
    Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID
        Get
            Return PitStopIndex
        End Get
    End Property

    Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            Return PitStopIndex
        End Get
    End Property

    ''' <summary>
    ''' Carries only the column name; listeners decide what to refresh from it.
    ''' </summary>
    Public Event NotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
