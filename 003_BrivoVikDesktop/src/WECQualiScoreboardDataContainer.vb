' Holds one car's row for a WEC qualifying scoreboard: car number, category, class position,
' overall position and up to two drivers, each with a name and a first lap time. Driver results
' arrive through HandleDriverUpdate, which keeps a list of drivers in order of first arrival and
' then calls UpdateDriverColumns to copy the first two drivers into the Driver1 and Driver2
' columns. Plain property setters raise NotifyColumnChangedEvent with the property's own name only
' when the value changes, so a listener can refresh a single column. TimeDataType columns are
' updated through their own SetValue instead.
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.ElementConfiguration


Public Class WECQualiScoreboardDataContainer
    Inherits BaseUICar
    Implements ISectorListDataContainer, IIdentifiableDataContainer, IHighlightRow, IFilterableItem, INotifyColumnChanged

    ''' <summary>
    ''' Builds the row from the car ID and category, passing the same car ID as both of the base's
    ''' first two arguments. The short-name dictionary is kept as the same object for later name
    ''' lookups.
    ''' </summary>
    Public Sub New(ByVal aCarID As String, ByVal aCarColour As Color, _
                   ByVal aCategoryID As String, _
                   ByVal aDictionaryOfDriverShortNames As Dictionary(Of String, String))
        MyBase.New(aCarID, aCarID, aCarColour, aCategoryID, "")

        myDictionaryOfDriverShortNames = aDictionaryOfDriverShortNames
    End Sub

    ''' <summary>
    ''' Maps a driver ID to the short name shown in the driver name columns; an ID missing from it
    ''' is shown as the raw ID.
    ''' </summary>
    Private myDictionaryOfDriverShortNames As Dictionary(Of String, String)

    Public ReadOnly Property CarID As String Implements IFilterableItem.CarID
        Get
            Return Me.myCarID
        End Get
    End Property

    ''' <summary>
    ''' The row's identity is the car ID, so setting CarNumber also changes ItemID and CarID.
    ''' </summary>
    Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID
        Get
            Return Me.CarID
        End Get
    End Property

    Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            Return Me.Position.ToString
        End Get
    End Property

    Public ReadOnly Property CategoryID As String Implements IFilterableItem.CategoryID
        Get
            Return Me.myCategoryID
        End Get
    End Property

    Public Property IsRowHightLighted As Boolean = False Implements IHighlightRow.IsRowHightLighted

    ''' <summary>
    ''' Highlight colour and car colour share one value, so setting RowColour also changes CarColor.
    ''' </summary>
    Public Property RowColour As Color Implements IHighlightRow.RowColour
        Get
            Return CarColor
        End Get
        Set(value As Color)
            CarColor = value
        End Set
    End Property

    ''' <summary>
    ''' True only when PositionInClass is exactly 1. A row whose class position was never set holds
    ''' the Integer default of 0 and is not a leader.
    ''' </summary>
    Public ReadOnly Property IsClassLeader As Boolean Implements IFilterableItem.IsClassLeader
        Get
            Return Me.PositionInClass = 1
        End Get
    End Property

    Public Function GetSectorList() As SectorList2 Implements ISectorListDataContainer.GetSectorList
        Return Nothing
    End Function

    Public Property Position As New TimeDataType("Position", True, False, False, False, "", RefDisplayMode.None, False, False, False, 1, True)

    Private _positionInClass As Integer = Nothing

    Public Property PositionInClass As Integer
        Get
            Return _positionInClass
        End Get
        Set(ByVal value As Integer)
            If _positionInClass <> value Then
                _positionInClass = value
                RaiseNotifyColumnChangedEvent("PositionInClass")
            End If
        End Set
    End Property

    Public Property CarNumber As String
        Get
            Return Me.myCarID
        End Get
        Set(ByVal value As String)
            If Me.myCarID IsNot value Then
                Me.myCarID = value
                RaiseNotifyColumnChangedEvent("CarNumber")
            End If
        End Set
    End Property

    Public Property Category As String
        Get
            Return Me.myCategoryID
        End Get
        Set(ByVal value As String)
            If Me.myCategoryID IsNot value Then
                Me.myCategoryID = value
                RaiseNotifyColumnChangedEvent("Category")
            End If
        End Set
    End Property

    Public Property WECQualiResult As New TimeDataType("WECQualiResult")

    Private _driver1Name As String

    Public Property Driver1Name As String
        Get
            Return _driver1Name
        End Get
        Set(ByVal value As String)
            If _driver1Name IsNot value Then
                _driver1Name = value
                RaiseNotifyColumnChangedEvent("Driver1Name")
            End If
        End Set
    End Property

    Public Property Driver1LapTime1 As New TimeDataType("Driver1LapTime1", False, True)

    Public Property Driver1TimeFor1Lap As New TimeDataType("Driver1TimeFor1Lap", False, True, True, False, "0.000", RefDisplayMode.None, False, False)

    Private _driver2Name As String
    Public Property Driver2Name As String
        Get
            Return _driver2Name
        End Get
        Set(ByVal value As String)
            If _driver2Name IsNot value Then
                _driver2Name = value
                RaiseNotifyColumnChangedEvent("Driver2Name")
            End If
        End Set
    End Property

    Public Property Driver2LapTime1 As New TimeDataType("Driver2LapTime1", False, True)

    Public Property Driver2TimeFor1Lap As New TimeDataType("Driver2TimeFor1Lap", False, True, True, False, "0.000", RefDisplayMode.None, False, False)


    ''' <summary>
    ''' Drivers in order of first arrival. Index 0 fills the Driver1 columns and index 1 the Driver2
    ''' columns; any later drivers are stored but not shown.
    ''' </summary>
    Private myListOfDrivers As New List(Of DriverWECQualiResults)

    ''' <summary>
    ''' Matches an existing driver by DriverID and updates its laps in place, so that driver keeps
    ''' its slot; an unknown driver is appended with its own copy of the lap list. Example: updates
    ''' for A, then B, then A again leave A in slot 1 and B in slot 2, with A's laps replaced by the
    ''' latest list.
    ''' </summary>
    Public Sub HandleDriverUpdate(ByVal aDriverInfo As DriverWECQualiResults)
        For Each aExistingDriverInfo In myListOfDrivers
            If aExistingDriverInfo.DriverID = aDriverInfo.DriverID Then
                ' Clear followed by AddRange replaces the stored laps instead of appending, so
                ' repeated updates do not pile up duplicate laps.
                aExistingDriverInfo.Laps.Clear()
                aExistingDriverInfo.Laps.AddRange(aDriverInfo.Laps)
                UpdateDriverColumns()
                Return
            End If
        Next
        myListOfDrivers.Add(New DriverWECQualiResults(aDriverInfo.DriverID, New List(Of Double)(aDriverInfo.Laps)))
        UpdateDriverColumns()
    End Sub

    ''' <summary>
    ''' Rewrites both driver columns from the list on every call and shows only each driver's first
    ''' lap. A driver with no laps leaves its lap column at whatever value it held before.
    ''' </summary>
    Public Sub UpdateDriverColumns()
        If myListOfDrivers.Count >= 1 Then
            Dim aDriver1 = myListOfDrivers(0)

            If myDictionaryOfDriverShortNames.ContainsKey(aDriver1.DriverID) Then
                Driver1Name = myDictionaryOfDriverShortNames(aDriver1.DriverID)
            Else
                Driver1Name = aDriver1.DriverID
            End If

            If aDriver1.Laps.Count >= 1 Then
                Driver1LapTime1.SetValue(aDriver1.Laps(0))
            End If

        End If

        If myListOfDrivers.Count >= 2 Then
            Dim aDriver2 = myListOfDrivers(1)

            If myDictionaryOfDriverShortNames.ContainsKey(aDriver2.DriverID) Then
                Driver2Name = myDictionaryOfDriverShortNames(aDriver2.DriverID)
            Else
                Driver2Name = aDriver2.DriverID
            End If

            If aDriver2.Laps.Count >= 1 Then
                Driver2LapTime1.SetValue(aDriver2.Laps(0))
            End If

        End If
    End Sub

    Public Event NotifyColumnChangedEvent(ByVal aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent

    ''' <summary>
    ''' Public, so callers outside the setters can also signal a column change; the setters pass
    ''' their own property name, which listeners receive as aName.
    ''' </summary>
    Public Sub RaiseNotifyColumnChangedEvent(ByVal aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent
        RaiseEvent NotifyColumnChangedEvent(aName)
    End Sub

End Class
