' Holds one car's row for a lap-analysis scoreboard: car number, driver, category, best lap time,
' and the sector data behind it. The row is keyed by car, and its category is stored in the base
' class. It exposes the pieces the scoreboard interfaces need: identity, filtering, highlighting,
' best-time degradation fields, a sector list, and a numeric sort category chosen from
' LapAnalysisScoreboardCategory. The name and category setters raise NotifyColumnChangedEvent only
' on change, while the timing and sector objects are replaced silently.
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards


Public Class LapAnalysisScoreboardDataContainer
    Inherits BrivoVik.WinFormsControls.ElementConfiguration.BaseUICar
    Implements WinFormsControls.Scoreboards.ICategorizedSortItem
    Implements WinFormsControls.Scoreboards.INotifyColumnChanged
    Implements WinFormsControls.Scoreboards.IIdentifiableDataContainer
    Implements WinFormsControls.Scoreboards.IDegradeBest
    Implements BrivoVik.WinFormsControls.Scoreboards.IHighlightRow
    Implements WinFormsControls.Filtering.IFilterableItem
    Implements WinFormsControls.Scoreboards.ISectorListDataContainer
    Implements WinFormsControls.Scoreboards.IFilterManualOverride

    ''' <summary>
    ''' Values run from 0 (AllCars) to 5 (CurrentLap). LapContainer and DriverContainer are aliases
    ''' equal to 0 and 2, so they cannot be told apart from AllCars and RefDrivers once stored.
    ''' </summary>
    Enum LapAnalysisScoreboardCategory
        AllCars
        Space1
        RefDrivers
        Space2
        LastLap
        CurrentLap
        LapContainer = AllCars
        DriverContainer = RefDrivers
    End Enum

    Private myDriverName As String = ""
    Public Property CarNumber As String 'This is displayed, so it is the same as the CarNumber in team events.  
        Get
            Return myCarID
        End Get
        Set(value As String)
            ' Uses Is, a reference comparison, so an equal string in a different instance still
            ' raises the event. DriverName and Category behave the same way.
            If Not myCarID Is value Then
                myCarID = value
                RaiseNotifyColumnChangedEvent(("CarNumber"))
            End If
        End Set
    End Property

    Public Property DriverName As String 'This is displayed, so it is the same as the CarNumber in team events.  
        Get
            Return myDriverName
        End Get
        Set(value As String)
            If Not myDriverName Is value Then
                myDriverName = value
                RaiseNotifyColumnChangedEvent(("DriverName"))
            End If
        End Set
    End Property

    Public Property Category() As String

        Get
            ' Category is stored only in the base class. CategoryID and SecondarySortID both read
            ' it through here.
            Return MyBase.CategoryID
        End Get
        Set(value As String)
            If Not MyBase.CategoryID Is value Then
                MyBase.CategoryID = value
                RaiseNotifyColumnChangedEvent(("Category"))
            End If
        End Set
    End Property

    Private _BestLapTime As New WinFormsControls.Scoreboards.TimeDataType("BestLapTime", New WinFormsControls.Scoreboards.TimeDataTypeInitializationContainer With {.IsDeltaAble = True, .IsAllowedSpeed = True})
    Public Property BestLapTime() As WinFormsControls.Scoreboards.TimeDataType
        Get
            Return _BestLapTime
        End Get
        Set(value As WinFormsControls.Scoreboards.TimeDataType)
            _BestLapTime = value
        End Set
    End Property

    Private _ListOfBestSectorMessage As New List(Of BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.BestSectorUIUpdateMessage)
    <System.ComponentModel.Browsable(False)>
    Public Property ListOfBestSectorMessage As List(Of BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.BestSectorUIUpdateMessage)
        Get
            Return _ListOfBestSectorMessage
        End Get
        Set(value As List(Of BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.BestSectorUIUpdateMessage))
            _ListOfBestSectorMessage = value
        End Set
    End Property

    Private _SectorList As New WinFormsControls.Scoreboards.SectorList2("SectorList")
    Public Property SectorList() As WinFormsControls.Scoreboards.SectorList2
        Get
            Return _SectorList
        End Get
        Set(value As WinFormsControls.Scoreboards.SectorList2)
            _SectorList = value
        End Set
    End Property

    Private _SectorListString As New List(Of String)
    <System.ComponentModel.Browsable(False)>
    Public Property SectorListString As List(Of String)
        Get
            Return _SectorListString
        End Get
        Set(value As List(Of String))
            _SectorListString = value
        End Set
    End Property

    Public Sub New(aCarID As String, aCarColour As Color, aCategoryID As String, useBestPosition As Boolean)
        MyBase.New(aCarID, aCarID, aCarColour, aCategoryID, "")

        ' Only when requested, the best-lap cell's reference display switches to position mode;
        ' otherwise it keeps its default mode.
        If useBestPosition = True Then
            BestLapTime.UpdateRefDisplayMode(BrivoVik.WinFormsControls.Scoreboards.RefDisplayMode.Position)
        End If


    End Sub
    Public Function GetSectorList() As BrivoVik.WinFormsControls.Scoreboards.SectorList2 Implements BrivoVik.WinFormsControls.Scoreboards.ISectorListDataContainer.GetSectorList
        Return SectorList
    End Function
#Region "IColorDataContainerImplementation"
    Public Property IsClassLeader As Boolean Implements WinFormsControls.Filtering.IFilterableItem.IsClassLeader
        Get
            Return MyBase.IsClassLeader
        End Get
        Set(value As Boolean)
            MyBase.IsClassLeader = value
        End Set
    End Property

    Public Property RowColour As Color Implements Scoreboards.IHighlightRow.RowColour
        Get
            Return MyBase.CarColor
        End Get
        Set(value As Color)
            MyBase.CarColor = value
        End Set
    End Property
#End Region
    Public Property IsRowHightLighted As Boolean Implements Scoreboards.IHighlightRow.IsRowHightLighted

    ''' <summary>
    ''' Returns the display name, so the driver identity passed to IDegradeBest is whatever
    ''' DriverName holds.
    ''' </summary>
    Public ReadOnly Property DriverID As String Implements Scoreboards.IDegradeBest.DriverID
        Get
            Return myDriverName
        End Get
    End Property
    Public ReadOnly Property CarID As String Implements Filtering.IFilterableItem.CarID, Scoreboards.IDegradeBest.CarID
        Get
            Return myCarID
        End Get
    End Property
    Public ReadOnly Property CategoryID As String Implements Filtering.IFilterableItem.CategoryID, Scoreboards.IDegradeBest.CategoryID
        Get
            Return Category
        End Get
    End Property
    ''' <summary>
    ''' Rows are per car, not per stint, so this always reports Guid.Empty.
    ''' </summary>
    Public ReadOnly Property StintID As Guid Implements Scoreboards.IDegradeBest.StintID
        Get
            Return Guid.Empty
        End Get
    End Property
    ''' <summary>
    ''' Keyed by car alone, so two rows for the same car would share an ID.
    ''' </summary>
    Public ReadOnly Property ItemID As String Implements Scoreboards.IIdentifiableDataContainer.ItemID, Scoreboards.IDegradeBest.ItemID
        Get
            Return myCarID
        End Get
    End Property
    Public ReadOnly Property SecondarySortID As String Implements Scoreboards.IIdentifiableDataContainer.SecondarySortID
        Get
            Return Category
        End Get
    End Property
#Region "Implementation of ICategorizedSortItem"
    Public Property SortCategory As Integer = 0 Implements Scoreboards.ICategorizedSortItem.SortCategory
    ''' <summary>
    ''' Stores the enum as its integer value, e.g. LastLap is stored as 4 and DriverContainer as 2.
    ''' </summary>
    Public Sub SetSortCategory(aCategory As LapAnalysisScoreboardCategory)
        SortCategory = aCategory
    End Sub
#End Region
    Public Event NotifyColumnChangedEvent(ByVal aName As String) Implements BrivoVik.WinFormsControls.Scoreboards.INotifyColumnChanged.NotifyColumnChangedEvent
    Public Sub RaiseNotifyColumnChangedEvent(ByVal aName As String) Implements BrivoVik.WinFormsControls.Scoreboards.INotifyColumnChanged.RaiseNotifyColumnChangedEvent
        RaiseEvent NotifyColumnChangedEvent(aName)
    End Sub

    ''' <summary>
    ''' Nothing gives the enum's default (zero) value until a caller sets an override.
    ''' </summary>
    Public Property FilterManualOverride As Scoreboards.eFilterManualOverride = Nothing Implements Scoreboards.IFilterManualOverride.FilterManualOverride

End Class
