' Represents one driver in one car as a scoreboard row, combining car data kept in BaseUICar with
' driver name, categorisation, lap-time figures, a sector list and driving-time values. Its
' identity, category and colour properties read and write the base fields myCarID, myCategoryID
' and CarColor rather than their own storage, so the shadowing members here and the base stay in
' step. Scalar setters raise NotifyColumnChangedEvent with the property name only on a real
' change; the TimeDataType and SectorList2 properties are plain auto-properties and raise nothing
' here.
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.Filtering
Imports System.ComponentModel

Public Class FullDriverScoreboardDataContainer
  Inherits BaseUICar
  Implements ISectorListDataContainer
  Implements IIdentifiableDataContainer
  Implements IDegradeBest
  Implements IHighlightRow
  Implements IFilterableItemDriverCategorisation
  Implements INotifyColumnChanged

  ''' <summary>
  ''' Listeners receive the property name as a string, so renaming a property means updating the
  ''' literal passed in its setter.
  ''' </summary>
  Public Event NotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent
  Public Sub RaiseNotifyColumnChangedEvent(aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent
    RaiseEvent NotifyColumnChangedEvent(aName)
  End Sub

  ''' <summary>
  ''' Returns the same base field as CarID.
  ''' </summary>
  Public Shadows ReadOnly Property CarNumber As String
    Get
      Return MyBase.myCarID
    End Get
  End Property

  Private _driverName As String
  Public Property DriverName As String
    Get
      Return _driverName
    End Get
    Set(value As String)
      ' Under VB string comparison Nothing and "" count as equal, so switching between them raises
      ' no event.
      If _driverName <> value Then
        _driverName = value
        RaiseNotifyColumnChangedEvent("DriverName")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Starts as "" and the setter rejects Nothing, so the Is...Driver properties can call ToLower
  ''' without a null check.
  ''' </summary>
  Private _driverCategorisation As String = ""
  Public Property DriverCategorisation As String
    Get
      Return _driverCategorisation
    End Get
    Set(value As String)
      ' A Nothing assignment is ignored outright, leaving the previous categorisation in place.
      If _driverCategorisation <> value AndAlso Not value Is Nothing Then
        _driverCategorisation = value
        RaiseNotifyColumnChangedEvent("DriverCategorisation")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Plain auto-property with no change event; IsInCar interprets its text.
  ''' </summary>
  <DisplayName("In Car")>
  <Description("hidden")>
  Public Property IsDriverInCar As String

  Public Shadows Property Category As String
    Get
      Return MyBase.myCategoryID
    End Get
    Set(value As String)
      ' Writes the base category field directly, so CategoryID, which reads the same field,
      ' reflects the change at once.
      If MyBase.myCategoryID <> value Then
        MyBase.myCategoryID = value
        RaiseNotifyColumnChangedEvent("Category")
      End If
    End Set
  End Property

  Public Property BestLapTime As New TimeDataType("BestLapTime", False, True, True, True, "0.000", RefDisplayMode.Value, False, False, False, 0, False)
  Private _bestLapIn As Integer
  Public Property BestLapIn As Integer
    Get
      Return _bestLapIn
    End Get
    Set(value As Integer)
      If _bestLapIn <> value Then
        _bestLapIn = value
        RaiseNotifyColumnChangedEvent("BestLapIn")
      End If
    End Set
  End Property

  Public Property NumberOfLaps As New TimeDataType("NumberOfLaps", True, False, False, True, "0", RefDisplayMode.Value, False, False, False, 1, False)

  Public Property TheoreticalBestLap As New TimeDataType("TheoreticalBestLap", False, True, True, True, "0.000", RefDisplayMode.Value, False, False, False, 0, False)

  Public Property BestRollingLap As New TimeDataType("BestRollingLap", False, True, True, True, "0.000", RefDisplayMode.Value, False, False, False, 0, False)

  Public Property XBestLapsAverage As New TimeDataType("XBestLapsAverage", False, True, True, True, "0.000", RefDisplayMode.Value, False, False, False, 0, False)

  Public Property XPercentBestLapsAverage As New TimeDataType("XPercentBestLapsAverage", False, True, True, True, "0.000", RefDisplayMode.Value, False, False, False, 0, False)
  <Description("hidden")>
  Public Property XPercentBestLapsAverageWorstValue As New TimeDataType("XPercentBestLapsAverageWorstValue", False, True, True, True, "0.000", RefDisplayMode.Value, False, False, False, 0, False)
  Private _lapsInXPercentBestCalculation As Integer = 0
  <Description("hidden")>
  Public Property LapsInXPercentBestCalculation As Integer
    Get
      Return _lapsInXPercentBestCalculation
    End Get
    Set(value As Integer)
      If _lapsInXPercentBestCalculation <> value Then
        _lapsInXPercentBestCalculation = value
        RaiseNotifyColumnChangedEvent("LapsInXPercentBestCalculation")
      End If
    End Set
  End Property

  ''' <summary>
  ''' GetSectorList returns this same instance, so replacing SectorList also changes what the
  ''' interface hands out.
  ''' </summary>
  Public Property SectorList As New SectorList2("SectorList")
  Public Function GetSectorList() As SectorList2 Implements ISectorListDataContainer.GetSectorList
    Return Me.SectorList
  End Function

  Public Shadows ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID, IDegradeBest.ItemID
    Get
      ' Joins car and driver with no separator, e.g. car "12" and driver "Smith" give "12Smith"; a
      ' Nothing driver name contributes nothing under VB's & operator.
      Return CarID & DriverName
    End Get
  End Property

  Public Shadows ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
    Get
      Return DriverName
    End Get
  End Property

  Public Shadows ReadOnly Property CategoryID As String Implements IDegradeBest.CategoryID, IFilterableItem.CategoryID
    Get
      Return MyBase.myCategoryID
    End Get
  End Property

  ''' <summary>
  ''' CarID and CategoryID each satisfy both IDegradeBest and IFilterableItem from one base field.
  ''' </summary>
  Public Shadows ReadOnly Property CarID As String Implements IDegradeBest.CarID, IFilterableItem.CarID
    Get
      Return MyBase.myCarID
    End Get
  End Property

  ''' <summary>
  ''' Matches "yes" case-insensitively, so "Yes" or "YES" count as in car; Nothing or any other text
  ''' gives False.
  ''' </summary>
  Public Shadows ReadOnly Property IsInCar As Boolean Implements IFilterableItemDriverCategorisation.IsInCar
    Get
      Return (Not Me.IsDriverInCar Is Nothing) AndAlso (Me.IsDriverInCar.ToLower = "yes")
    End Get
  End Property

  ''' <summary>
  ''' Each of these four compares the lowered categorisation to one level name, so at most one is
  ''' True and an empty categorisation makes all four False.
  ''' </summary>
  Public ReadOnly Property IsPlatinumDriver As Boolean Implements IFilterableItemDriverCategorisation.IsPlatinumDriver
    Get
      Return Me.DriverCategorisation.ToLower = "platinum"
    End Get
  End Property

  Public ReadOnly Property IsGoldDriver As Boolean Implements IFilterableItemDriverCategorisation.IsGoldDriver
    Get
      Return Me.DriverCategorisation.ToLower = "gold"
    End Get
  End Property

  Public ReadOnly Property IsSilverDriver As Boolean Implements IFilterableItemDriverCategorisation.IsSilverDriver
    Get
      Return Me.DriverCategorisation.ToLower = "silver"
    End Get
  End Property

  Public ReadOnly Property IsBronzeDriver As Boolean Implements IFilterableItemDriverCategorisation.IsBronzeDriver
    Get
      Return Me.DriverCategorisation.ToLower = "bronze"
    End Get
  End Property

  Public Property TimeInCarCorrected As New TimeDataType("TimeInCarCorrected", False, True, False, True, "0", RefDisplayMode.Value, False, False, False, 1, False)

  <DisplayName("Rest Time")>
  Public Property DriverRestTime As New TimeDataType("DriverRestTime", False, True, True, True, "0", RefDisplayMode.Value, False, False, False, 1, True, 0)

  Public Property TimeInCarLast6Hours As New TimeDataType("TimeInCarLast6Hours", False, True, False, True, "0", RefDisplayMode.Value, False, False, False, 1, True)

  <DisplayName("TT Max DT")>
  Public Property TimeUntilMaxDrivingTime As New TimeDataType("TimeUntilMaxDrivingTime", False, True, False, True, "0", RefDisplayMode.Value, False, False, False, 1, True)

  <DisplayName("TT Min DT")>
  Public Property TimeToReachMinDrivingTime As New TimeDataType("TimeToReachMinDrivingTime", False, True, False, True, "0", RefDisplayMode.Value, False, False, False, 1, True)

  <DisplayName("4in6 Get Out")>
  Public Property SessionTimewillViolate4in6 As New TimeDataType("SessionTimewillViolate4in6", False, True, False, True, "0", RefDisplayMode.Value, False, False, False, 1, True)

  <DisplayName("4in6 Nxt 4H at")>
  Public Property TimeToGetBackInCarForFourHourStint As New TimeDataType("TimeToGetBackInCarForFourHourStint", False, True, False, True, "0", RefDisplayMode.Value, False, False, False, 1, False)

  <DisplayName("4in6 ET to Fin")>
  Public Property ElapsedTimeCanFinishRaceWithNoDriverChange As New TimeDataType("ElapsedTimeCanFinishRaceWithNoDriverChange", False, True, False, True, "0", RefDisplayMode.Value, False, False, False, 1, True)

  <DisplayName("# C.Hop")>
  <Description("hidden")>
  Public Property NumberOfCurbHops As New TimeDataType("NumberOfCurbHops", New TimeDataTypeInitializationContainer() With {.IsInteger = True, .IsAllowedMinutes = False, .IsHighlightChange = True, .HighlightDuration = 20})

  <DisplayName("# S.Cut")>
  <Description("hidden")>
  Public Property NumberOfShortCuts As New TimeDataType("NumberOfShortCuts", New TimeDataTypeInitializationContainer() With {.IsInteger = True, .IsAllowedMinutes = False, .IsHighlightChange = True, .HighlightDuration = 20})

  <DisplayName("# TLW")>
  <Description("hidden")>
  Public Property NumberOfTLWs As New TimeDataType("NumberOfTLWs", New TimeDataTypeInitializationContainer() With {.IsInteger = True, .IsAllowedMinutes = False, .IsHighlightChange = True, .HighlightDuration = 20})


  Public Sub New(aCarID As String, aCarColour As Color, aCategoryID As String)
    ' Passes aCarID for both of the base's first two parameters and "" as the last; driver fields
    ' stay unset until assigned.
    MyBase.New(aCarID, aCarID, aCarColour, aCategoryID, "")

  End Sub

  Private _driverID As String
  Public Property DriverID As String Implements IDegradeBest.DriverID
    Get
      Return Me._driverID
    End Get
    Set(Value As String)
      ' Same Nothing-equals-"" comparison rule as DriverName applies, so that change raises no
      ' event.
      If Me._driverID <> Value Then
        Me._driverID = Value
        RaiseNotifyColumnChangedEvent("DriverID")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Auto-property with no change event; starts False.
  ''' </summary>
  Public Property IsRowHightLighted As Boolean = False Implements IHighlightRow.IsRowHightLighted

  ''' <summary>
  ''' Reads and writes the base car colour, so setting a row colour also changes CarColor for
  ''' anything else reading it.
  ''' </summary>
  Public Property RowColour As Color Implements IHighlightRow.RowColour
    Get
      Return MyBase.CarColor
    End Get
    Set(value As Color)
      MyBase.CarColor = value
    End Set
  End Property

  Public Shadows ReadOnly Property IsClassLeader As Boolean Implements IFilterableItem.IsClassLeader
    Get
      ' MyBase targets BaseUICar's member directly; without it the name would resolve to this
      ' shadowing property and recurse without end.
      Return MyBase.IsClassLeader
    End Get
  End Property

  ''' <summary>
  ''' Always Guid.Empty, so every instance reports the same stint value to IDegradeBest users.
  ''' </summary>
  Public ReadOnly Property StintID As Guid Implements IDegradeBest.StintID
    Get
      Return Guid.Empty
    End Get
  End Property
End Class
