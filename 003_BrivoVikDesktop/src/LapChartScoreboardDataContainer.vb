' Holds one lap's row for a lap chart scoreboard: the lap number, the lap's track status and a
' bindable list of per-car entries, each a LapChartItem. Both types expose ItemID and
' SecondarySortID through IIdentifiableDataContainer. A lap uses its number for both, while a car
' entry uses its car ID and its position text. The lap container raises its column-change event
' only when a caller invokes RaiseNotifyColumnChangedEvent.
Imports System.ComponentModel
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.Core.Definitions

Public Class LapChartScoreboardDataContainer
    Implements IIdentifiableDataContainer, INotifyColumnChanged

    ''' <summary>
    ''' The number is kept as text so ItemID and SecondarySortID can return it directly, and
    ''' LapNumber converts it back; for example, 12 is stored as "12" and read back as 12.
    ''' </summary>
    Private myLapNumber As String

    Public ReadOnly Property LapNumber() As Integer
        Get
            Return CInt(myLapNumber)
        End Get
    End Property

    ''' <summary>
    ''' Holds one LapChartItem per car shown in this lap's column.
    ''' </summary>
    Public Property ListOfLapChartItems As New AdvBindingList(Of LapChartItem)

    <Browsable(False)>
    Public Property LapTrackStatus As Enums.eTrackStatus = Enums.eTrackStatus.Green

    Public Sub New(ByVal aLapNumber As Integer)
        myLapNumber = CStr(aLapNumber)
    End Sub

    Public ReadOnly Property ItemID() As String Implements IIdentifiableDataContainer.ItemID
        Get
            Return myLapNumber
        End Get
    End Property

    Public ReadOnly Property SecondarySortID() As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            Return myLapNumber
        End Get
    End Property

    ''' <summary>
    ''' Implement the notify events for column changes.
    ''' </summary>
    Public Event NotifyColumnChangedEvent(ByVal aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent

    Public Sub RaiseNotifyColumnChangedEvent(ByVal aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent

        RaiseEvent NotifyColumnChangedEvent(aName)

    End Sub


End Class

Public Class LapChartItem
    Implements IIdentifiableDataContainer

    Public Property CarID As String = ""

    Public Property Position As String = ""

    Public Property PIC As Integer = -1

    Public Property Pit As PitEventType = PitEventType.None

    Public Property TyreText As String = ""

    Public Property LapsDown As Integer = 0

    Public Property LapTrackStatus As Enums.eTrackStatus = Enums.eTrackStatus.Green

    Public ReadOnly Property ItemID() As String Implements WinFormsControls.Scoreboards.IIdentifiableDataContainer.ItemID
        Get
            ' Car entries are identified by car ID and ordered secondarily by their position text.
            Return CarID
        End Get
    End Property

    Public ReadOnly Property SecondarySortID() As String Implements WinFormsControls.Scoreboards.IIdentifiableDataContainer.SecondarySortID
        Get
            Return Position
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Returning the car ID means that any list or control displaying the object shows the car
        ' number.
        Return CarID
    End Function
End Class
