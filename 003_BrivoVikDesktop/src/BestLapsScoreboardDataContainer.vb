' Holds one driver's row on a best-lap scoreboard: a display name, a full name fixed at
' construction, best and theoretical lap times, the lap the best came in, and a sector list. The
' full name is the row's identity and is returned as the item, secondary-sort and driver ID.
' DriverName and BestLapIn raise NotifyColumnChangedEvent with their own property name, and only
' when the value actually changes. The time properties and the sector list raise nothing here.
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls
Imports BrivoVik.Core.Definitions


Public Class BestLapsScoreboardDataContainer
    Implements ISectorListDataContainer, IIdentifiableDataContainer, IDegradeBest, INotifyColumnChanged

    Public Event NotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent
    Private myBestLapTimeIn As Integer
    ''' <summary>
    ''' Both fields start as "0", so the constructor's DriverName assignment raises the change event
    ''' unless the given name is also "0". No handlers can be attached yet at that point, so that
    ''' raise does nothing.
    ''' </summary>
    Private _driverName As String = "0"
    Private _fullDriverName As String = "0"

    Public Sub RaiseNotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent
        RaiseEvent NotifyColumnChangedEvent(aName)
    End Sub
    Public Property BestLapTime As New TimeDataType
    Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID, IDegradeBest.ItemID
        Get
            Return FullDriverName
        End Get
    End Property

    Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            Return FullDriverName
        End Get
    End Property

    Public Property DriverName As String
        Get
            Return _driverName
        End Get
        Set(value As String)
            ' Assigning the same name again fires no column notification.
            If Not _driverName = value Then
                _driverName = value
                RaiseNotifyColumnChangedEvent("DriverName")
            End If
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property FullDriverName() As String
        Get
            Return _fullDriverName
        End Get
    End Property
    Public Property BestLapIn As Integer
        Set(Value As Integer)
            If Value <> myBestLapTimeIn Then
                myBestLapTimeIn = Value
                RaiseNotifyColumnChangedEvent("BestLapIn")
            End If
        End Set
        Get
            Return myBestLapTimeIn
        End Get
    End Property
    Public Property TheoreticalBestLap As New TimeDataType
    Public Sub New(aDriverName As String, aFullDriverName As String)
        DriverName = aDriverName
        ' This is assigned to the field directly because FullDriverName has no setter. It stays
        ' fixed for the object's lifetime, which keeps its IDs stable.
        _fullDriverName = aFullDriverName
    End Sub

    'Sector Feedback
#Region "Sector Feedback"
    Public Property SectorList As New SectorList2("SectorList")
    Public Function GetSectorList() As SectorList2 Implements ISectorListDataContainer.GetSectorList
        Return SectorList
    End Function
#End Region

    Public ReadOnly Property CarID As String Implements IDegradeBest.CarID
        Get
            ' CarID and CategoryID return the same fixed string for every instance, and StintID
            ' returns Guid.Empty. Only the driver ID varies between rows.
            Return "%^&*&^%"
        End Get
    End Property
    Public ReadOnly Property CategoryID As String Implements IDegradeBest.CategoryID
        Get
            Return "%^&*&^%"
        End Get
    End Property

    Public ReadOnly Property DriverID As String Implements IDegradeBest.DriverID
        Get
            Return FullDriverName
        End Get
    End Property
    Public ReadOnly Property StintID As Guid Implements IDegradeBest.StintID
        Get
            Return Guid.Empty
        End Get
    End Property

End Class
