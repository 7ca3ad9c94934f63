' Holds one stint's row for an in/out-lap scoreboard: the car, category, driver, stint number, in-
' and out-lap numbers, and a set of timing cells. The constructor fixes the row's identity and
' stint window, and the stint length is computed there from the end and start times. Simple string
' and number properties raise NotifyColumnChangedEvent with their own property name only when the
' value changes. The TimeDataType properties swap whole objects without raising anything. ItemID
' and SecondarySortID identify and order rows by car and stint, and IsClassLeader and RowColour
' expose filter and highlight state backed by PositionInClass and the base car colour.
Imports BrivoVik.WinFormsControls

Public Class InOutLapScoreboardDataContainer
    Inherits BrivoVik.WinFormsControls.ElementConfiguration.BaseUICar
    Implements BrivoVik.WinFormsControls.Scoreboards.IIdentifiableDataContainer
    Implements BrivoVik.WinFormsControls.Scoreboards.INotifyColumnChanged
    Implements BrivoVik.WinFormsControls.Filtering.IFilterableItem
    Implements BrivoVik.WinFormsControls.Scoreboards.IHighlightRow

    Public Event NotifyColumnChangedEvent(ByVal aName As String) Implements BrivoVik.WinFormsControls.Scoreboards.INotifyColumnChanged.NotifyColumnChangedEvent
    ''' <summary>
    ''' Lets outside code or the setters below push a column-name notification. Every setter in this
    ''' class passes the exact property name, so a listener can match it to the column.
    ''' </summary>
    Public Sub RaiseNotifyColumnChangedEvent(ByVal aName As String) Implements BrivoVik.WinFormsControls.Scoreboards.INotifyColumnChanged.RaiseNotifyColumnChangedEvent
        RaiseEvent NotifyColumnChangedEvent(aName)
    End Sub

    Public StintID As Guid
    Public Property CarNumber() As String
        Get
            Return myCarID
        End Get
        Set(value As String)
            ' Compares string contents with =, so assigning an equal string raises nothing.
            If Not myCarID = value Then
                myCarID = value
                RaiseNotifyColumnChangedEvent(("CarNumber"))
            End If
        End Set
    End Property
    Private _driverName As String
    Public Property DriverName() As String 'This is displayed, so it is the same as the CarNumber in team events.
        Get
            Return _driverName
        End Get
        Set(value As String)
            ' Is compares string references, so an equal string held in a different instance still
            ' counts as a change and raises the event. Category and DriverCategorisation behave
            ' the same way.
            If Not _driverName Is value Then
                _driverName = value
                RaiseNotifyColumnChangedEvent(("DriverName"))
            End If
        End Set
    End Property
    Private _driverCategorisation As String
    <System.ComponentModel.Description("hidden")>
    Public Property DriverCategorisation() As String
        Get
            Return _driverCategorisation
        End Get
        Set(value As String)
            If Not _driverCategorisation Is value Then
                _driverCategorisation = value
                RaiseNotifyColumnChangedEvent(("DriverCategorisation"))
            End If
        End Set
    End Property
    Public Property Category() As String
        Get
            Return myCategoryID
        End Get
        Set(value As String)
            If Not myCategoryID Is value Then
                myCategoryID = value
                RaiseNotifyColumnChangedEvent(("Category"))
            End If
        End Set
    End Property
    Private _stintNumber As Integer
    Public Property StintNumber() As Integer
        Get
            Return _stintNumber
        End Get
        Set(value As Integer)
            ' Starts at 0, so a constructor argument of 0 leaves the value unchanged and raises no
            ' event.
            If _stintNumber <> value Then
                _stintNumber = value
                RaiseNotifyColumnChangedEvent(("StintNumber"))
            End If
        End Set
    End Property
    Private _inLapNumber As Integer? = Nothing
    <System.ComponentModel.Description("hidden")>
    Public Property InLapNumber As Integer?
        Get
            Return _inLapNumber
        End Get
        Set(value As Integer?)
            ' Nullable equality yields Nothing when either side is Nothing, and GetValueOrDefault
            ' turns that into False. So 5 to 5 skips the update, 5 to 6 raises the event, and
            ' Nothing to Nothing or Nothing to 5 always assigns and raises.
            If Not (_inLapNumber = value).GetValueOrDefault() Then
                _inLapNumber = value
                RaiseNotifyColumnChangedEvent(("InLapNumber"))
            End If
        End Set
    End Property
    Private _outLapNumber As Integer? = Nothing
    <System.ComponentModel.Description("hidden")>
    Public Property OutLapNumber As Integer?
        Get
            Return _outLapNumber
        End Get
        Set(value As Integer?)
            ' Same nullable rule as InLapNumber: any assignment involving Nothing counts as a
            ' change.
            If Not (_outLapNumber = value).GetValueOrDefault() Then
                _outLapNumber = value
                RaiseNotifyColumnChangedEvent(("OutLapNumber"))
            End If
        End Set
    End Property
    Private _StartTime As New WinFormsControls.Scoreboards.TimeDataType("StartTime", True, True, True, False, 0)
    ''' <summary>
    ''' This setter and the other TimeDataType setters below replace the cell object without raising
    ''' NotifyColumnChangedEvent. Changing the value inside the existing object (as the constructor
    ''' does with SetValue) keeps the same instance.
    ''' </summary>
    Public Property StartTime() As WinFormsControls.Scoreboards.TimeDataType
        Get
            Return _StartTime
        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _StartTime = value
        End Set
    End Property

    Private _EndTime As New WinFormsControls.Scoreboards.TimeDataType("EndTime", True, True, True, False)
    Public Property EndTime() As WinFormsControls.Scoreboards.TimeDataType
        Get
            Return _EndTime
        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _EndTime = value
        End Set
    End Property

    Private _PitInCommitPitIn As New WinFormsControls.Scoreboards.TimeDataType("PitInCommitPitIn", New WinFormsControls.Scoreboards.TimeDataTypeInitializationContainer With {.IsDeltaAble = True, .IsAllowedSpeed = False})
    <System.ComponentModel.Description("hidden")>
    Public Property PitInCommitPitIn() As WinFormsControls.Scoreboards.TimeDataType
        Get
            Return _PitInCommitPitIn
        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _PitInCommitPitIn = value
        End Set
    End Property


    Private _PitInToStartFinishPit As New WinFormsControls.Scoreboards.TimeDataType("PitInToStartFinishPit", New WinFormsControls.Scoreboards.TimeDataTypeInitializationContainer With {.IsDeltaAble = True, .IsAllowedSpeed = False})
    <System.ComponentModel.Description("hidden")>
    Public Property PitInToStartFinishPit() As WinFormsControls.Scoreboards.TimeDataType
        Get
            Return _PitInToStartFinishPit
        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _PitInToStartFinishPit = value
        End Set
    End Property

    Private _StartFinishPitToPitOut As New WinFormsControls.Scoreboards.TimeDataType("StartFinishPitToPitOut", New WinFormsControls.Scoreboards.TimeDataTypeInitializationContainer With {.IsDeltaAble = True, .IsAllowedSpeed = False})
    <System.ComponentModel.Description("hidden")>
    Public Property StartFinishPitToPitOut() As WinFormsControls.Scoreboards.TimeDataType
        Get
            Return _StartFinishPitToPitOut
        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _StartFinishPitToPitOut = value
        End Set
    End Property

    Private _OutLapTime As New WinFormsControls.Scoreboards.TimeDataType("OutLapTime", New WinFormsControls.Scoreboards.TimeDataTypeInitializationContainer With {.IsDeltaAble = True, .IsAllowedSpeed = True})
    Public Property OutLapTime() As WinFormsControls.Scoreboards.TimeDataType

        Get
            Return _OutLapTime
        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _OutLapTime = value
        End Set
    End Property

    Private _InLapTime As New WinFormsControls.Scoreboards.TimeDataType("InLapTime", New WinFormsControls.Scoreboards.TimeDataTypeInitializationContainer With {.IsDeltaAble = True, .IsAllowedSpeed = True})
    Public Property InLapTime() As WinFormsControls.Scoreboards.TimeDataType
        Get
            Return _InLapTime
        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _InLapTime = value
        End Set
    End Property

    Private _StintLength As New WinFormsControls.Scoreboards.TimeDataType("StintLength", True, True, True, False)
    <System.ComponentModel.Description("hidden")>
    Public Property StintLength() As WinFormsControls.Scoreboards.TimeDataType
        Get
            Return _StintLength

        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _StintLength = value

        End Set
    End Property
    Private _InLapTimeOfDay As New WinFormsControls.Scoreboards.TimeDataType("InLapTimeOfDay", New WinFormsControls.Scoreboards.TimeDataTypeInitializationContainer With {.IsTimeOfDay = True, .IsTruncated = False})
    <System.ComponentModel.Description("hidden")>
    Public Property InLapTimeOfDay() As WinFormsControls.Scoreboards.TimeDataType
        Get
            Return _InLapTimeOfDay
        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _InLapTimeOfDay = value
        End Set
    End Property

    Private _OutLapTimeOfDay As New WinFormsControls.Scoreboards.TimeDataType("TimeOfDay", New WinFormsControls.Scoreboards.TimeDataTypeInitializationContainer With {.IsTimeOfDay = True, .IsTruncated = False})
    <System.ComponentModel.Description("hidden")>
    Public Property OutLapTimeOfDay() As WinFormsControls.Scoreboards.TimeDataType
        Get
            Return _OutLapTimeOfDay
        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _OutLapTimeOfDay = value
        End Set
    End Property

    ''' <summary>
    ''' Public fields left at Double.MinValue until outside code assigns them. Nothing in this class
    ''' reads or writes them.
    ''' </summary>
    Public InLapOriginalTimeOfDay As Double = Double.MinValue
    Public OutLapOriginalTimeOfDay As Double = Double.MinValue

    ''' <summary>
    ''' Public backing field for CarNumber and CarID. Writing it directly skips the change event
    ''' that the CarNumber setter raises.
    ''' </summary>
    Public myCarID As String = String.Empty
    Public myCategoryID As String = String.Empty

    ''' <summary>
    ''' Only drives IsClassLeader. The default of 0 means no row is a class leader until a position
    ''' is assigned.
    ''' </summary>
    Public PositionInClass As Integer = 0

    ''' <summary>
    ''' The car ID is passed to the base constructor twice, and the category and tyre maker go to
    ''' the base as well. The car and category fields here are set directly, while StintNumber and
    ''' DriverName go through their setters.
    ''' </summary>
    Public Sub New(ByVal aCarID As String, aCategoryID As String, ByVal aColour As Color, tireManufacturer As String, aStintID As Guid, aStintNumber As Integer, ByVal aDriverID As String, aStartTime As Double, ByVal anEndTime As Double)
        MyBase.New(aCarID, aCarID, aColour, aCategoryID, tireManufacturer)
        myCarID = aCarID
        myCategoryID = aCategoryID
        StintID = aStintID
        StintNumber = aStintNumber
        DriverName = aDriverID

        StartTime.SetValue(aStartTime)
        EndTime.SetValue(anEndTime)
        ' Stint length is the plain difference of the two times, e.g. start 100 and end 160 give
        ' 60. No check is made that the end follows the start.
        StintLength.SetValue(anEndTime - aStartTime)
    End Sub

    Public ReadOnly Property ItemID As String Implements BrivoVik.WinFormsControls.Scoreboards.IIdentifiableDataContainer.ItemID
        Get
            ' Builds the row key from the base class CarID and the stint number, e.g. car "7"
            ' stint 3 gives "7&&3". The key reads the base CarID rather than myCarID, so a later
            ' CarNumber change does not alter it.
            Return MyBase.CarID & "&&" & StintNumber.ToString()
        End Get
    End Property

    Public ReadOnly Property SecondarySortID As String Implements BrivoVik.WinFormsControls.Scoreboards.IIdentifiableDataContainer.SecondarySortID
        Get
            ' The Integer is converted implicitly to its string form, e.g. 3 becomes "3", so any
            ' comparison on this value sees text rather than numbers.
            Return StintNumber
        End Get
    End Property

    Public ReadOnly Property CarID As String Implements BrivoVik.WinFormsControls.Filtering.IFilterableItem.CarID
        Get
            Return myCarID
        End Get
    End Property

    Public ReadOnly Property CategoryID As String Implements BrivoVik.WinFormsControls.Filtering.IFilterableItem.CategoryID
        Get
            Return myCategoryID
        End Get
    End Property

    Public ReadOnly Property IsClassLeader As Boolean Implements BrivoVik.WinFormsControls.Filtering.IFilterableItem.IsClassLeader
        Get
            ' True only when PositionInClass is exactly 1.
            Return PositionInClass = 1
        End Get
    End Property
    Public Property IsRowHightLighted As Boolean = False Implements Scoreboards.IHighlightRow.IsRowHightLighted
    Public Property RowColour As Color Implements Scoreboards.IHighlightRow.RowColour
        Get
            ' Reads and writes the base car colour, so setting a row colour also changes CarColor
            ' for anything else that uses it.
            Return MyBase.CarColor
        End Get
        Set(value As Color)
            MyBase.CarColor = value
        End Set
    End Property
End Class
