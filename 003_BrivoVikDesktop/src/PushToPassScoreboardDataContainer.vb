' Holds one car's push-to-pass row for a scoreboard grid, built on BaseUICar so that the car
' number, category and colour live in the base fields myCarID, myCategoryID and CarColor. Several
' properties are views over those shared fields, so a change made through one is seen by the
' others: CarNumber, CarID and ItemID all read myCarID, Category and CategoryID read myCategoryID,
' and RowColour reads and writes CarColor. PositionInClass, CarNumber, DriverName and Category
' raise NotifyColumnChangedEvent when changed, while the TimeDataType and SectorList2 members do
' not.
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class PushToPassScoreboardDataContainer
    Inherits WinFormsControls.ElementConfiguration.BaseUICar
    Implements ISectorListDataContainer
    Implements IIdentifiableDataContainer, IHighlightRow, BrivoVik.WinFormsControls.Filtering.IFilterableItem, INotifyColumnChanged

    ''' <summary>
    ''' The car ID is passed as both of the base constructor's first two arguments, and an empty
    ''' string as the last.
    ''' </summary>
    Public Sub New(aCarID As String, aCarColour As Color, aCategoryID As String)
        MyBase.New(aCarID, aCarID, aCarColour, aCategoryID, "")
    End Sub

    Private _LastSectorFast As Boolean = False
    <System.ComponentModel.Browsable(False)>
    Public Property LastSectorFast As Boolean
        Get
            Return Me._LastSectorFast
        End Get
        Set(value As Boolean)
            Me._LastSectorFast = value
        End Set
    End Property

    ''' <summary>
    ''' Position is a TimeDataType rather than an integer; its ToString also feeds SecondarySortID.
    ''' </summary>
    Private _Position As New WinFormsControls.Scoreboards.TimeDataType("Position", True, False, False, False, "", RefDisplayMode.None, False, False, False, 1, True)
    Public Property Position As TimeDataType
        Get
            Return Me._Position
        End Get
        Set(value As TimeDataType)
            Me._Position = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0, so IsClassLeader stays False until a position of 1 is assigned.
    ''' </summary>
    Private _positionInClass As Integer = 0
    Public Property PositionInClass As Integer
        Get
            Return _positionInClass
        End Get
        Set(value As Integer)
            If Not _positionInClass = value Then
                _positionInClass = value
                RaiseNotifyColumnChangedEvent("PositionInClass")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the base car ID field, so changing the number also changes CarID and ItemID.
    ''' </summary>
    Public Property CarNumber As String
        Get
            Return myCarID
        End Get
        Set(value As String)
            If Not myCarID Is value Then
                myCarID = value
                RaiseNotifyColumnChangedEvent("CarNumber")
            End If
        End Set
    End Property


    Private _driverName As String
    Public Property DriverName As String
        Get
            Return _driverName
        End Get
        Set(value As String)
            If Not _driverName Is value Then
                _driverName = value
                RaiseNotifyColumnChangedEvent("DriverName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shares the base category field with CategoryID, which filtering reads.
    ''' </summary>
    Public Property Category As String
        Get
            Return myCategoryID
        End Get
        Set(value As String)
            If Not myCategoryID Is value Then
                myCategoryID = value
                RaiseNotifyColumnChangedEvent("Category")
            End If
        End Set
    End Property

    Private _TotalP2PUsed As New WinFormsControls.Scoreboards.TimeDataType("TotalP2PUsed", True, False, False, False, "", RefDisplayMode.None, False, False, False, 1, True)
    Public Property TotalP2PUsed As TimeDataType
        Get
            Return Me._TotalP2PUsed
        End Get
        Set(value As TimeDataType)
            Me._TotalP2PUsed = value
        End Set
    End Property


    ''' <summary>
    ''' Replacing the list through the setter raises no column event; GetSectorList returns
    ''' whichever list is current.
    ''' </summary>
    Private _SectorList As New WinFormsControls.Scoreboards.SectorList2("SectorList")
    Public Property SectorList As SectorList2
        Get
            Return Me._SectorList
        End Get
        Set(value As SectorList2)
            Me._SectorList = value
        End Set
    End Property

    Public Function GetSectorList() As SectorList2 Implements ISectorListDataContainer.GetSectorList
        Return SectorList
    End Function

    Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID
        Get
            Return CarID
        End Get
    End Property

    Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            ' The sort key is the string form of the Position value, whatever TimeDataType's
            ' ToString produces.
            Return Position.ToString
        End Get
    End Property


    ''' <summary>
    ''' A plain auto-property, so toggling the highlight raises no column event.
    ''' </summary>
    Public Property IsRowHightLighted As Boolean = False Implements IHighlightRow.IsRowHightLighted

    ''' <summary>
    ''' Shares storage with the base CarColor, so setting a row colour also recolours the car.
    ''' </summary>
    Public Property RowColour As Color Implements IHighlightRow.RowColour
        Get
            Return MyBase.CarColor
        End Get
        Set(value As Color)
            MyBase.CarColor = value
        End Set
    End Property

    Public Event NotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent
    Public Sub RaiseNotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent
        RaiseEvent NotifyColumnChangedEvent(aName)
    End Sub

    ''' <summary>
    ''' True only when PositionInClass is exactly 1; 0 or any other value means the car is not the
    ''' class leader.
    ''' </summary>
    Public ReadOnly Property IsClassLeader As Boolean Implements Filtering.IFilterableItem.IsClassLeader
        Get
            Return Me.PositionInClass = 1
        End Get
    End Property

    Public ReadOnly Property CarID As String Implements Filtering.IFilterableItem.CarID
        Get
            Return myCarID
        End Get
    End Property

    Public ReadOnly Property CategoryID As String Implements Filtering.IFilterableItem.CategoryID
        Get
            Return myCategoryID
        End Get
    End Property
End Class
