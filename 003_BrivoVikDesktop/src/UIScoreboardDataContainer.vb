Imports System.ComponentModel
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.Core.Definitions

''' <summary>
''' Per-car scoreboard row. Plain-typed properties raise NotifyColumnChangedEvent from their
''' setters, and only when the stored value changes. Nothing in this class announces changes to
''' columns held as TimeDataType. Car number and category live in the base fields myCarID and
''' myCategoryID, so several properties here are views of the same value.
''' </summary>
Public Class UIScoreboardDataContainer
    Inherits BaseUICar
    Implements ISectorListDataContainer
    Implements IIdentifiableDataContainer
    Implements IDegradeBest
    Implements IHighlightRow
    Implements IFilterableItem
    Implements INotifyColumnChanged

    ''' <summary>
    ''' The argument is the property name exactly as written in each setter. A renamed property
    ''' needs its string changed too, or the event reports a name that no longer exists.
    ''' </summary>
    Public Event NotifyColumnChangedEvent(ByVal aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent
    ''' <summary>
    ''' Public so code outside the setters can announce a column as well. RaiseEvent with no
    ''' handlers attached does nothing, so no null check is needed.
    ''' </summary>
    Public Sub RaiseNotifyColumnChangedEvent(ByVal aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent
        ' Handlers run synchronously on the caller's thread before this returns, in the order they
        ' were attached. Each setter updates its backing field first and calls this last, so a
        ' handler that reads the property back sees the new value. If a handler throws, the
        ' exception reaches whoever assigned the property, and the field has already changed.
        RaiseEvent NotifyColumnChangedEvent(aName)
    End Sub

    ''' <summary>
    ''' Same backing field as CarNumber, so setting CarNumber changes this value and ItemID with
    ''' it.
    ''' </summary>
    Public ReadOnly Property CarID As String Implements IDegradeBest.CarID, IFilterableItem.CarID
        Get
            ' Reads the base field directly rather than going through CarNumber, so there is no
            ' change check and nothing is raised. A column bound to CarID hears of a change only
            ' through the "CarNumber" notification.
            Return MyBase.myCarID
        End Get
    End Property
    ''' <summary>
    ''' Identity for both interfaces is the car number. Two rows built with the same car ID
    ''' report the same ItemID.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID, IDegradeBest.ItemID
        Get
            ' Delegates to CarID, so all three names resolve to one field. Example: a row built
            ' with "7" reports ItemID "7". After CarNumber = "70" it reports "70", and any
            ' collection keyed by the earlier ItemID will not find the row under its new value.
            Return CarID
        End Get
    End Property
    ''' <summary>
    ''' Text of Position as TimeDataType formats it, not the number itself.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            ' Computed on every read, so it follows Position with no storage or notification of
            ' its own. Because the result is a string, a consumer that orders it as text puts "10"
            ' before "9".
            Return Position.ToString
        End Get
    End Property
    ''' <summary>
    ''' The flags bind to TimeDataType constructor parameters by position, so inserting or
    ''' reordering an argument silently changes which option each literal sets. HHNonTowRank,
    ''' HHNonTowLapNumber, PositionFromFeed and PositionInClassFromFeed pass exactly the same eleven
    ''' arguments, so all five columns are configured alike.
    ''' </summary>
    Public Property Position As New TimeDataType("Position", True, False, False, False, "", RefDisplayMode.None, False, False, False, 1, True)
    ''' <summary>
    ''' Public field. Changing it raises no column notification, and TypeDescriptor-based
    ''' binding does not list fields.
    ''' </summary>
    Public IsLaptimeInSeconds As Boolean = False

    ''' <summary>
    ''' 0 means no class position has been set yet. IsClassLeader stays False until a value of 1
    ''' arrives.
    ''' </summary>
    Private _positionInClass As Integer = 0
    ''' <summary>
    ''' Integer setter with a change check, so assigning 3 twice raises "PositionInClass" only once.
    ''' IsClassLeader reads this value, but only PositionInClass is named in the event. A column
    ''' bound to IsClassLeader therefore gets no notification of its own when this moves to or from
    ''' 1.
    ''' </summary>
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

    ''' <summary>
    ''' Reads and writes the base myCarID, which also backs CarID and ItemID. Changing the car
    ''' number therefore changes the identity this row reports to every interface.
    ''' </summary>
    Public Property CarNumber As String
        Get
            Return MyBase.myCarID
        End Get
        Set(ByVal value As String)
            ' String.Equals here is the shared two-argument form, which compares ordinally, is
            ' case-sensitive, and returns True when both sides are Nothing. So "7" to "7" is
            ' silent and "7a" to "7A" raises. Nothing to "" also raises, because Nothing and the
            ' empty string compare unequal. The string setters below all use the same check.
            If Not String.Equals(MyBase.myCarID, value) Then
                MyBase.myCarID = value
                ' Only "CarNumber" is announced, even though CarID and ItemID change with it.
                ' Listeners watching those two names hear nothing.
                RaiseNotifyColumnChangedEvent("CarNumber")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Starts as "" rather than Nothing, so DriverID returns "" on a new row. Assigning Nothing
    ''' later is accepted and raises the event, since the comparison treats Nothing and "" as
    ''' different values.
    ''' </summary>
    Private _driverName As String = ""
    Public Property DriverName As String
        Get
            Return _driverName
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_driverName, value) Then
                _driverName = value
                ' DriverID is read straight from this field, so this notification is the only
                ' signal that DriverID has changed.
                RaiseNotifyColumnChangedEvent("DriverName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Independent of DriverName. Setting one never touches the other, so the two can hold
    ''' different text for the same car.
    ''' </summary>
    Private _driverReportName As String = ""
    Public Property DriverReportName As String
        Get
            Return _driverReportName
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_driverReportName, value) Then
                _driverReportName = value
                RaiseNotifyColumnChangedEvent("DriverReportName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as given, with no trimming or case folding. Values that differ only in case
    ''' or trailing spaces count as different, and each such change raises the event.
    ''' </summary>
    Private _driverCategorisation As String = ""
    Public Property DriverCategorisation As String
        Get
            Return _driverCategorisation
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_driverCategorisation, value) Then
                _driverCategorisation = value
                RaiseNotifyColumnChangedEvent("DriverCategorisation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as "", so a new row shows an empty team rather than Nothing. The change check keeps
    ''' repeated assignments of the same name silent.
    ''' </summary>
    Private _teamName As String = ""
    Public Property TeamName As String
        Get
            Return _teamName
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_teamName, value) Then
                _teamName = value
                RaiseNotifyColumnChangedEvent("TeamName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Because the comparison is ordinal, a case-only change such as "abc" to "ABC" still counts as
    ''' a change and raises "CarMake" again.
    ''' </summary>
    Private _carMake As String = ""
    Public Property CarMake As String
        Get
            Return _carMake
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_carMake, value) Then
                _carMake = value
                RaiseNotifyColumnChangedEvent("CarMake")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept separately from TyreColor and StintTyres. None of these three setters updates the
    ''' others.
    ''' </summary>
    Private _tyreManufacturer As String = ""
    Public Property TyreManufacturer As String
        Get
            Return _tyreManufacturer
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_tyreManufacturer, value) Then
                _tyreManufacturer = value
                RaiseNotifyColumnChangedEvent("TyreManufacturer")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Field, not property. It raises no notification and does not appear in
    ''' TypeDescriptor-based grid listings.
    ''' </summary>
    Public TyreColor As Color = Color.White


    ''' <summary>
    ''' Shares myCategoryID with the read-only CategoryID used by the filtering and
    ''' best-degrading interfaces.
    ''' </summary>
    Public Property Category As String
        Get
            ' The base constructor receives aCategoryID, so this returns that value until the
            ' setter below changes it.
            Return MyBase.myCategoryID
        End Get
        Set(ByVal value As String)
            If Not String.Equals(MyBase.myCategoryID, value) Then
                MyBase.myCategoryID = value
                ' Only "Category" is announced. CategoryID returns the same field but gets no
                ' notification of its own.
                RaiseNotifyColumnChangedEvent("Category")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Per-lap reset. Time columns go to Double.MaxValue, counters to 0, flags to False and
    ''' text to "". Anything not listed here keeps its value: best and second-best lap, lap
    ''' count, status, pit, stint, driving-time, estimate, points and feed columns. Each
    ''' plain-typed setter raises its own notification, so one call can raise many events.
    ''' </summary>
    Public Sub ClearRelevantVariables()
        ' Each SetValue call goes to the TimeDataType instance, so these resets raise no
        ' NotifyColumnChangedEvent from this class; only the plain-typed assignments further down
        ' do. TrackGapAhead, TrackGapBehind, MaxStopTime, NumberOfLapsBehind,
        ' NumberOfLapsBehindClass and the HH columns are not in this list and keep their values.
        ElapsedTime.SetValue(Double.MaxValue)
        TimeOfDay.SetValue(Double.MaxValue)
        ' LastLapTime is reset here while BestLapTime and SecondBestLapTime are left alone.
        ' Straight after this call, the row can show its bests with no last lap until a new one is
        ' written.
        LastLapTime.SetValue(Double.MaxValue)
        ' The overall and class gaps are reset together, and so are all four interval columns
        ' below. After the call, none of the six carries a value from before it.
        GapToLeader.SetValue(Double.MaxValue)
        GapToClassLeader.SetValue(Double.MaxValue)
        GapSpeed.SetValue(Double.MaxValue)
        Interval.SetValue(Double.MaxValue)
        IntervalToCarBehind.SetValue(Double.MaxValue)
        IntervalClass.SetValue(Double.MaxValue)
        IntervalToCarBehindClass.SetValue(Double.MaxValue)
        TheoreticalBestLap.SetValue(Double.MaxValue)
        BestRollingLap.SetValue(Double.MaxValue)
        CurrentRollingLap.SetValue(Double.MaxValue)
        ProjectedLapTime.SetValue(Double.MaxValue)
        ProjectedLapTimeGap.SetValue(Double.MaxValue)
        ProjectedLapFinishTime.SetValue(Double.MaxValue)
        ' BasicNonTowBestLapTime is reset on every call. HHNonTowBestLapTime and its rank,
        ' lap-number and time columns are not, so the two non-tow families behave differently
        ' across calls.
        BasicNonTowBestLapTime.SetValue(Double.MaxValue)
        SFLineCrossingOrder.SetValue(Double.MaxValue)
        SafetyCarCrossingOrder.SetValue(Double.MaxValue)
        XBestLapsAverage.SetValue(Double.MaxValue)
        XBestLapsAverageWorstValue.SetValue(Double.MaxValue)
        ' The X-percent averages are reset, but the integer LapsInXPercentBestCalculation is left
        ' alone. Right after this call the count can be non-zero while both average columns hold
        ' Double.MaxValue.
        XPercentBestLapsAverage.SetValue(Double.MaxValue)
        XPercentBestLapsAverageWorstValue.SetValue(Double.MaxValue)
        MovingLaptimeAverage.SetValue(Double.MaxValue)
        ' Resets each element in place rather than replacing the list. The number of sectors and
        ' speed traps stays the same, and so does the list object returned by GetSectorList. If
        ' SectorsAndSpeedTraps has been set to Nothing, this loop throws NullReferenceException
        ' before any of the plain-typed resets below run.
        For Each i As TimeDataType In SectorsAndSpeedTraps
            i.SetValue(Double.MaxValue)
        Next
        ' From here on, the resets go through change-checked setters. On a freshly built row every
        ' one of them already holds its reset value, so PowerMode is the only one that raises. On
        ' a used row, each property whose value differs raises once.
        BestLapIn = 0
        ' Nothing to Nothing still raises the PowerMode notification (see the setter), so
        ' every call to this method announces that column even when it was already empty.
        PowerMode = Nothing
        ' RemainingP2P sits among the integer resets but is a TimeDataType. It goes through
        ' SetValue and raises no notification here.
        RemainingP2P.SetValue(Double.MaxValue)
        ProjectedLapTimePositionInClass = 0
        BasicNonTowRank = 0
        BasicNonTowLapNumber = 0
        NumberOfCarsPassedInLap = 0
        NumberOfCarsPassedByInLap = 0
        DidJokerLap = False
        DidTechnicalPitStop = False
        BestLapBy = ""
        ' UpdateStatus also writes CurrentSector, setting "Pit Out" for PITOUT. If this method
        ' runs after UpdateStatus(PITOUT), it wipes that text while Status still reads "Pit Out",
        ' so the order of the two calls decides what the sector column shows.
        CurrentSector = ""
        SafetyCarWaveByAllowed = ""
        CarsToPitForWaveBy = ""
    End Sub
    ''' <summary>
    ''' Like every TimeDataType column here, this is an auto-property with an initializer. Each row
    ''' gets its own instance, created after MyBase.New returns. The setter is public, so assigning
    ''' a new instance swaps the column object outright and raises no notification. Code still
    ''' holding the earlier instance keeps changing an object the row no longer references.
    ''' </summary>
    Public Property ElapsedTime As New TimeDataType("ElapsedTime")
    ''' <summary>
    ''' Uses the initialization-container constructor. Only the two options named in the With block
    ''' are set; every other container property keeps its default. TODwillViolate4in6 and
    ''' TODCanFinishRaceWithNoDriverChange are built with the same two options.
    ''' </summary>
    Public Property TimeOfDay As New TimeDataType("TimeOfDay", _
                                                               New TimeDataTypeInitializationContainer With {.IsTimeOfDay = True, _
                                                                                                    .IsTruncated = False})
    ''' <summary>
    ''' "0.000" rounds to three decimals, so 83.4567 shows "83.457".
    ''' </summary>
    Public Property LastLapTime As New TimeDataType("LastLapTime", _
                                                                 New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = False, _
                                                                                                    .IsBestable = True, _
                                                                                                    .IsAllowedSpeed = True})
    ''' <summary>
    ''' The lap count survives ClearRelevantVariables, so it keeps counting across calls. The event
    ''' fires only when the count actually moves, for example from 41 to 42.
    ''' </summary>
    Private _numberOfLaps As Integer = 0
    Public Property NumberOfLaps As Integer
        Get
            Return _numberOfLaps
        End Get
        Set(ByVal value As Integer)
            If _numberOfLaps <> value Then
                _numberOfLaps = value
                RaiseNotifyColumnChangedEvent("NumberOfLaps")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike LastLapTime, this leaves RefDisplayMode, IsCustomZeroValue and IsBestable out of the
    ''' With block, so those take the container defaults. SecondBestLapTime and BestLapTimeFromFeed
    ''' use exactly the same option set.
    ''' </summary>
    Public Property BestLapTime As New TimeDataType("BestLapTime", _
                                                                 New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .IsAllowedSpeed = True})
    Public Property SecondBestLapTime As New TimeDataType("SecondBestLapTime", _
                                                                       New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .IsAllowedSpeed = True})
    ''' <summary>
    ''' Three-section format: positive, negative, zero. 1.5 shows "+1.500", -0.25 shows "-0.250"
    ''' and 0 shows "0.000" with no sign. The other gap and interval columns use the same
    ''' string.
    ''' </summary>
    Public Property GapToLeader As New TimeDataType("GapToLeader", _
                                                                 New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "+0.000;-0.000;0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = True, _
                                                                                                    .IsAllowedSpeed = False})
    ''' <summary>
    ''' Configured identically to GapToLeader, including the three-section format. Under that format
    ''' string, a value that rounds to zero at three decimals falls through to the third section. So
    ''' 0.0004 and -0.0004 both come out as "0.000" with no sign.
    ''' </summary>
    Public Property GapSpeed As New TimeDataType("GapSpeed", _
                                                                 New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "+0.000;-0.000;0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = True, _
                                                                                                    .IsAllowedSpeed = False})
    ''' <summary>
    ''' The format string "0" alone gives whole numbers: 2.4 becomes "2" and -1 becomes "-1". This
    ''' column uses the eight-argument constructor rather than a container, and
    ''' ClearRelevantVariables never resets it.
    ''' </summary>
    Public Property NumberOfLapsBehind As New TimeDataType("NumberOfLapsBehind", True, False, True, False, "0", RefDisplayMode.DeltaTime, True)

    ''' <summary>
    ''' Interval, IntervalToCarBehind, IntervalClass and IntervalToCarBehindClass share one argument
    ''' list and differ only in the name string. ClearRelevantVariables resets all four.
    ''' </summary>
    Public Property Interval As New TimeDataType("Interval", False, True, True, False, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, True)
    Public Property IntervalToCarBehind As New TimeDataType("IntervalToCarBehind", False, True, True, False, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, True)
    ''' <summary>
    ''' The only gap column here that sets IsCategorySpecific; its other options match GapToLeader.
    ''' </summary>
    Public Property GapToClassLeader As New TimeDataType("GapToClassLeader", _
                                                                 New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "+0.000;-0.000;0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = True, _
                                                                                                    .IsAllowedSpeed = False, _
                                                                                                    .IsCategorySpecific = True})
    ''' <summary>
    ''' TrackGapAhead, MaxStopTime and TrackGapBehind differ from the interval columns only in the
    ''' fourth flag after the name, which is True here and False there. None of the three is reset
    ''' by ClearRelevantVariables.
    ''' </summary>
    Public Property TrackGapAhead As New TimeDataType("TrackGapAhead", False, True, True, True, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, True)
    ''' <summary>
    ''' Shares the signed format, so the format string alone puts a plus on positive values, for
    ''' example 25 as "+25.000".
    ''' </summary>
    Public Property MaxStopTime As New TimeDataType("MaxStopTime", False, True, True, True, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, True)
    Public Property TrackGapBehind As New TimeDataType("TrackGapBehind", False, True, True, True, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, True)
    ''' <summary>
    ''' Same arguments as NumberOfLapsBehind, and like it, not reset by ClearRelevantVariables.
    ''' </summary>
    Public Property NumberOfLapsBehindClass As New TimeDataType("NumberOfLapsBehindClass", True, False, True, False, "0", RefDisplayMode.DeltaTime, True)

    Public Property IntervalClass As New TimeDataType("IntervalClass", False, True, True, False, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, True)
    Public Property IntervalToCarBehindClass As New TimeDataType("IntervalToCarBehindClass", False, True, True, False, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, True)
    ''' <summary>
    ''' 0 is both the starting value and the value ClearRelevantVariables writes, so that call
    ''' raises "BestLapIn" only when the field was non-zero.
    ''' </summary>
    Private _bestLapIn As Integer = 0
    Public Property BestLapIn As Integer
        Get
            Return _bestLapIn
        End Get
        Set(ByVal value As Integer)
            If _bestLapIn <> value Then
                _bestLapIn = value
                RaiseNotifyColumnChangedEvent("BestLapIn")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable. Nothing is the start value and the value ClearRelevantVariables writes back.
    ''' </summary>
    Private _powerMode As Integer? = Nothing
    Public Property PowerMode As Integer?
        Get
            Return _powerMode
        End Get
        Set(ByVal value As Integer?)
            ' The nullable comparison is lifted. When either side is Nothing, (_powerMode =
            ' value) is Nothing, GetValueOrDefault turns that into False, and the setter
            ' stores the value and raises the event. So 3 to 3 stays silent, while 3 to
            ' Nothing, Nothing to 3 and Nothing to Nothing all raise PowerMode.
            If Not (_powerMode = value).GetValueOrDefault() Then
                _powerMode = value
                RaiseNotifyColumnChangedEvent("PowerMode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' String.Empty is the same value as "", so a new row compares equal to "" and assigning ""
    ''' raises nothing.
    ''' </summary>
    Private _stintTyres As String = String.Empty
    Public Property StintTyres As String
        Get
            Return _stintTyres
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_stintTyres, value) Then
                _stintTyres = value
                RaiseNotifyColumnChangedEvent("StintTyres")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Nothing in this class copies StintTyres into LastStintTyres. Setting StintTyres leaves this
    ''' value unchanged.
    ''' </summary>
    Private _lastStintTyres As String = String.Empty
    Public Property LastStintTyres As String
        Get
            Return _lastStintTyres
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_lastStintTyres, value) Then
                _lastStintTyres = value
                RaiseNotifyColumnChangedEvent("LastStintTyres")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not reset by ClearRelevantVariables. The integer check means only a real change, such as 5
    ''' to 6, raises the event.
    ''' </summary>
    Private _stintTyreAge As Integer = 0
    Public Property StintTyreAge As Integer
        Get
            Return _stintTyreAge
        End Get
        Set(ByVal value As Integer)
            If _stintTyreAge <> value Then
                _stintTyreAge = value
                RaiseNotifyColumnChangedEvent("StintTyreAge")
            End If
        End Set
    End Property

    ''' <summary>
    ''' InvertHeatMap is set through the container here, while the energy columns set it on the
    ''' TimeDataType afterwards with a With block.
    ''' </summary>
    Public Property RemainingP2P As New TimeDataType("RemainingP2P", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                                       .IsAllowedMinutes = False, _
                                                                                                                       .IsDeltaAble = True, .InvertHeatMap = True})
    ''' <summary>
    ''' The backing field is named _jokerLap, while the property and the event string both say
    ''' DidJokerLap.
    ''' </summary>
    Private _jokerLap As Boolean = False
    Public Property DidJokerLap As Boolean
        Get
            Return _jokerLap
        End Get
        Set(ByVal value As Boolean)
            If _jokerLap <> value Then
                _jokerLap = value
                RaiseNotifyColumnChangedEvent("DidJokerLap")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean change check: False to False is silent, so ClearRelevantVariables raises this only
    ''' for a row whose flag was True.
    ''' </summary>
    Private _didTechnicalPitStop As Boolean = False
    Public Property DidTechnicalPitStop As Boolean
        Get
            Return _didTechnicalPitStop
        End Get
        Set(ByVal value As Boolean)
            If _didTechnicalPitStop <> value Then
                _didTechnicalPitStop = value
                RaiseNotifyColumnChangedEvent("DidTechnicalPitStop")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ClearRelevantVariables resets this to "" but keeps BestLapTime. After that call, the row can
    ''' show a best lap while this text is empty.
    ''' </summary>
    Private _bestLapBy As String = ""
    Public Property BestLapBy As String
        Get
            Return _bestLapBy
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_bestLapBy, value) Then
                _bestLapBy = value
                RaiseNotifyColumnChangedEvent("BestLapBy")
            End If
        End Set
    End Property

    ''' <summary>
    ''' TheoreticalBestLap, BestRollingLap, CurrentRollingLap, ProjectedLapTime and
    ''' HHNonTowBestLapTime share one option set. It differs from LastLapTime only in IsBestable
    ''' being False.
    ''' </summary>
    Public Property TheoreticalBestLap As New TimeDataType("TheoreticalBestLap", _
                                                                 New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = False, _
                                                                                                    .IsBestable = False, _
                                                                                                    .IsAllowedSpeed = True})
    Public Property BestRollingLap As New TimeDataType("BestRollingLap", _
                                                                 New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = False, _
                                                                                                    .IsBestable = False, _
                                                                                                    .IsAllowedSpeed = True})
    Public Property CurrentRollingLap As New TimeDataType("CurrentRollingLap", _
                                                                       New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = False, _
                                                                                                    .IsBestable = False, _
                                                                                                    .IsAllowedSpeed = True})
    Public Property ProjectedLapTime As New TimeDataType("ProjectedLapTime", _
                                                                       New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = False, _
                                                                                                    .IsBestable = False, _
                                                                                                    .IsAllowedSpeed = True})
    ''' <summary>
    ''' Matches the interval argument list except for the last flag, which is False.
    ''' ClearRelevantVariables resets it along with ProjectedLapTime.
    ''' </summary>
    Public Property ProjectedLapTimeGap As New TimeDataType("ProjectedLapTimeGap", False, True, True, False, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, False)
    ''' <summary>
    ''' Takes the unsigned "0.000" format, so the format string alone shows 95.5 as "95.500" with no
    ''' plus sign.
    ''' </summary>
    Public Property ProjectedLapFinishTime As New TimeDataType("ProjectedLapFinishTime", False, True, True, True, "0.000", RefDisplayMode.None, False, False)
    Public isHoldProjectedLaptimeGap As Boolean = True
    Public isHoldProjectedLaptime As Boolean = True
    Private _projectedLapTimePositionInClass As Integer = 0
    ''' <summary>
    ''' ClearRelevantVariables resets this to 0 but leaves PositionInClass alone. The projected
    ''' class position restarts at 0 on each call while the computed one persists.
    ''' </summary>
    Public Property ProjectedLapTimePositionInClass As Integer
        Get
            Return _projectedLapTimePositionInClass
        End Get
        Set(ByVal value As Integer)
            If _projectedLapTimePositionInClass <> value Then
                _projectedLapTimePositionInClass = value
                RaiseNotifyColumnChangedEvent("ProjectedLapTimePositionInClass")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The default text matches what UpdateStatus writes for eCarStatus.OK, the default of
    ''' carStatus, so a new row shows a consistent status before its first update.
    ''' </summary>
    Private _status As String = "Running"
    ''' <summary>
    ''' UpdateStatus writes the same literal for the same code, so calling UpdateStatus(PITIN) twice
    ''' raises "Status" only the first time. Text assigned here directly leaves carStatus unchanged.
    ''' </summary>
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_status, value) Then
                _status = value
                RaiseNotifyColumnChangedEvent("Status")
            End If
        End Set
    End Property

    Private _currentSector As String = ""
    Public Property CurrentSector As String
        Get
            Return _currentSector
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_currentSector, value) Then
                _currentSector = value
                RaiseNotifyColumnChangedEvent("CurrentSector")
            End If
        End Set
    End Property
    ''' <summary>
    ''' An Integer here, whereas HHNonTowRank is a TimeDataType. The two ranks share no storage, and
    ''' only this one goes back to 0 in ClearRelevantVariables.
    ''' </summary>
    Private _basicNonTowRank As Integer = 0
    Public Property BasicNonTowRank As Integer
        Get
            Return _basicNonTowRank
        End Get
        Set(ByVal value As Integer)
            If _basicNonTowRank <> value Then
                _basicNonTowRank = value
                RaiseNotifyColumnChangedEvent("BasicNonTowRank")
            End If
        End Set
    End Property
    Private _basicNonTowLapNumber As Integer = 0
    ''' <summary>
    ''' ClearRelevantVariables resets this, BasicNonTowRank and BasicNonTowBestLapTime together, so
    ''' the three basic non-tow columns clear as a group.
    ''' </summary>
    Public Property BasicNonTowLapNumber As Integer
        Get
            Return _basicNonTowLapNumber
        End Get
        Set(ByVal value As Integer)
            If _basicNonTowLapNumber <> value Then
                _basicNonTowLapNumber = value
                RaiseNotifyColumnChangedEvent("BasicNonTowLapNumber")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only IsDeltaAble and IsAllowedSpeed are set, so no format string is given and the container
    ''' default applies.
    ''' </summary>
    Public Property BasicNonTowBestLapTime As New TimeDataType("BasicNonTowBestLapTime", New TimeDataTypeInitializationContainer With {.IsDeltaAble = True, _
                                                                                                                                       .IsAllowedSpeed = True}) '' this replace second best lap time as the column
    Public Property HHNonTowBestLapTime As New TimeDataType("HHNonTowBestLapTime", _
                                                                       New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = False, _
                                                                                                    .IsBestable = False, _
                                                                                                    .IsAllowedSpeed = True})
    ''' <summary>
    ''' Single-argument constructor, like ElapsedTime, so every option is left at its default.
    ''' </summary>
    Public Property HHNonTowBestLapTimeAt As New TimeDataType("HHNonTowBestLapTimeAt")
    Public Property HHNonTowRank As New TimeDataType("HHNonTowRank", True, False, False, False, "", RefDisplayMode.None, False, False, False, 1, True)
    Public Property HHNonTowLapNumber As New TimeDataType("HHNonTowLapNumber", True, False, False, False, "", RefDisplayMode.None, False, False, False, 1, True)

    ''' <summary>
    ''' HHNonTowBestMinGap, HHBestMinGap and HHLastLapMinGap share one two-option configuration with
    ''' IsAllowedSpeed False. None of them is reset by ClearRelevantVariables.
    ''' </summary>
    Public Property HHNonTowBestMinGap As New TimeDataType("HHNonTowBestMinGap", New TimeDataTypeInitializationContainer With {.IsDeltaAble = True, _
                                                                                                                               .IsAllowedSpeed = False})
    Public Property HHBestMinGap As New TimeDataType("HHBestMinGap", New TimeDataTypeInitializationContainer With {.IsDeltaAble = True, _
                                                                                                                   .IsAllowedSpeed = False})
    Public Property HHLastLapMinGap As New TimeDataType("HHLastLapMinGap", New TimeDataTypeInitializationContainer With {.IsDeltaAble = True, _
                                                                                                                           .IsAllowedSpeed = False})
    ''' <summary>
    ''' SFLineCrossingOrder and SafetyCarCrossingOrder pass the same arguments except the flag just
    ''' before the trailing 10, which is True here and False for the safety-car column.
    ''' ClearRelevantVariables resets both.
    ''' </summary>
    Public Property SFLineCrossingOrder As New TimeDataType("SFLineCrossingOrder", True, False, False, True, "0", RefDisplayMode.DeltaTime, False, False, True, 10)
    Public Property SafetyCarCrossingOrder As New TimeDataType("SafetyCarCrossingOrder", True, False, False, True, "0", RefDisplayMode.DeltaTime, False, False, False, 10)

    Private _safetyCarWaveByAllowed As String = ""
    ''' <summary>
    ''' ClearRelevantVariables resets this to "" together with CarsToPitForWaveBy, so both wave-by
    ''' texts clear in the same call.
    ''' </summary>
    Public Property SafetyCarWaveByAllowed As String
        Get
            Return _safetyCarWaveByAllowed
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_safetyCarWaveByAllowed, value) Then
                _safetyCarWaveByAllowed = value
                RaiseNotifyColumnChangedEvent("SafetyCarWaveByAllowed")
            End If
        End Set
    End Property

    Private _carsToPitForWaveBy As String = ""
    Public Property CarsToPitForWaveBy As String
        Get
            Return _carsToPitForWaveBy
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_carsToPitForWaveBy, value) Then
                _carsToPitForWaveBy = value
                RaiseNotifyColumnChangedEvent("CarsToPitForWaveBy")
            End If
        End Set
    End Property

    Private _numberOfCarsPassedInLap As Integer = 0
    ''' <summary>
    ''' ClearRelevantVariables sets this and NumberOfCarsPassedByInLap back to 0, discarding
    ''' whatever was accumulated before that call.
    ''' </summary>
    Public Property NumberOfCarsPassedInLap As Integer
        Get
            Return _numberOfCarsPassedInLap
        End Get
        Set(ByVal value As Integer)
            If _numberOfCarsPassedInLap <> value Then
                _numberOfCarsPassedInLap = value
                RaiseNotifyColumnChangedEvent("NumberOfCarsPassedInLap")
            End If
        End Set
    End Property

    Private _numberOfCarsPassedByInLap As Integer = 0
    Public Property NumberOfCarsPassedByInLap As Integer
        Get
            Return _numberOfCarsPassedByInLap
        End Get
        Set(ByVal value As Integer)
            If _numberOfCarsPassedByInLap <> value Then
                _numberOfCarsPassedByInLap = value
                RaiseNotifyColumnChangedEvent("NumberOfCarsPassedByInLap")
            End If
        End Set
    End Property
    ''' <summary>
    ''' XBestLapsAverage, its WorstValue column, both X-percent columns and MovingLaptimeAverage
    ''' share one option set: IsCustomZeroValue and IsCustomBackgroundColour on, IsHighlightChange
    ''' off. ClearRelevantVariables resets all five.
    ''' </summary>
    Public Property XBestLapsAverage As New TimeDataType("XBestLapsAverage", _
                                                                       New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = True, _
                                                                                                    .IsBestable = False, _
                                                                                                    .IsHighlightChange = False, _
                                                                                                    .IsCustomBackgroundColour = True, _
                                                                                                    .IsAllowedSpeed = True})
    Public Property XBestLapsAverageWorstValue As New TimeDataType("XBestLapsAverageWorstValue", _
                                                                       New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = True, _
                                                                                                    .IsBestable = False, _
                                                                                                    .IsHighlightChange = False, _
                                                                                                    .IsCustomBackgroundColour = True, _
                                                                                                    .IsAllowedSpeed = True})

    Public Property XPercentBestLapsAverage As New TimeDataType("XPercentBestLapsAverage", _
                                                                       New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = True, _
                                                                                                    .IsBestable = False, _
                                                                                                    .IsHighlightChange = False, _
                                                                                                    .IsCustomBackgroundColour = True, _
                                                                                                    .IsAllowedSpeed = True})
    Public Property XPercentBestLapsAverageWorstValue As New TimeDataType("XPercentBestLapsAverageWorstValue", _
                                                                       New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = True, _
                                                                                                    .IsBestable = False, _
                                                                                                    .IsHighlightChange = False, _
                                                                                                    .IsCustomBackgroundColour = True, _
                                                                                                    .IsAllowedSpeed = True})
    Private _lapsInXPercentBestCalculation As Integer = 0
    Public Property LapsInXPercentBestCalculation As Integer
        Get
            Return _lapsInXPercentBestCalculation
        End Get
        Set(ByVal value As Integer)
            If _lapsInXPercentBestCalculation <> value Then
                _lapsInXPercentBestCalculation = value
                RaiseNotifyColumnChangedEvent("LapsInXPercentBestCalculation")
            End If
        End Set
    End Property
    Public Property MovingLaptimeAverage As New TimeDataType("MovingLaptimeAverage", _
                                                                       New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                                   .IsAllowedMinutes = True, _
                                                                                                                   .IsTruncated = True, _
                                                                                                                   .IsDeltaAble = True, _
                                                                                                                   .DoubleFormatString = "0.000", _
                                                                                                                   .RefDisplayMode = RefDisplayMode.None, _
                                                                                                                   .IsCustomZeroValue = True, _
                                                                                                                   .IsBestable = False, _
                                                                                                                   .IsHighlightChange = False, _
                                                                                                                   .IsCustomBackgroundColour = True, _
                                                                                                                   .IsAllowedSpeed = True})
    ''' <summary>
    ''' Only four arguments follow the name, so no format string is passed. The column is kept
    ''' across ClearRelevantVariables.
    ''' </summary>
    Public Property NumberOfPitstops As New TimeDataType("NumberOfPitstops", True, False, False, True)
    Private _lastPitLap As Integer = 0
    ''' <summary>
    ''' Kept across ClearRelevantVariables, like every pit column in this class.
    ''' </summary>
    Public Property LastPitLap As Integer
        Get
            Return _lastPitLap
        End Get
        Set(ByVal value As Integer)
            If _lastPitLap <> value Then
                _lastPitLap = value
                RaiseNotifyColumnChangedEvent("LastPitLap")
            End If
        End Set
    End Property

    Public Property LastPitStopTime As New TimeDataType("LastPitStopTime", False, True, True, True, "0.000", RefDisplayMode.None, False, False, False, 1, False) ' clear in process car // does not bind to lap time.lapinisstatus
    ''' <summary>
    ''' Two-section format: the first section serves positives and zero, the second gives
    ''' negatives an explicit minus. 12.3 shows "12.300", 0 shows "0.000" and -0.5 shows
    ''' "-0.500".
    ''' </summary>
    Public Property LastPitStopStationaryTime As New TimeDataType("LastPitStopStationaryTime", False, True, True, True, "0.000;-0.000", RefDisplayMode.None, False, False, False, 1, False) ' clear in process car
    ''' <summary>
    ''' Single-section "0.000" format, matching LastPitStopTime. With no negative section, the
    ''' format string alone still prefixes a minus, for example -1.2 as "-1.200".
    ''' </summary>
    Public Property TotalPitStopTime As New TimeDataType("TotalPitStopTime", False, True, True, True, "0.000", RefDisplayMode.None, False, False, False, 1, False) ' clear in process car

    ' these should not be pending....they are set scoreboard status change
    Public Property TimeOfLastPitIn As New TimeDataType("TimeOfLastPitIn", False, True, False, True, 0.0)
    ''' <summary>
    ''' The argument after the four flags is the Double 0.0, not a format string, so overload
    ''' resolution picks a different TimeDataType constructor from the string-formatted columns.
    ''' TimeOfLastPitIn and StintTimer take the same form.
    ''' </summary>
    Public Property TimeOfLastPitOut As New TimeDataType("TimeOfLastPitOut", False, True, False, True, 0.0)
    ' End of non pending properties

    Public Property StintTimer As New TimeDataType("StintTimer", True, True, False, False, 0.0)
    <Browsable(False)>
    Public Property LastSessionTime As Double?
    ''' <summary>
    ''' DrivingTime and the six driving-time and stint-end columns after it pass the same eleven
    ''' arguments, ending in "0", None, False, False, False, 1, True. They differ only in name and
    ''' header.
    ''' </summary>
    Public Property DrivingTime As New TimeDataType("DrivingTime", False, True, False, True, "0", RefDisplayMode.None, False, False, False, 1, True)
    ''' <summary>
    ''' Has no DisplayName, so its header in TypeDescriptor listings is the property name, unlike
    ''' the four attributed columns that follow.
    ''' </summary>
    Public Property TimeInCarLast6Hours As New TimeDataType("TimeInCarLast6Hours", False, True, False, True, "0", RefDisplayMode.None, False, False, False, 1, True)
    ''' <summary>
    ''' DisplayName supplies the header text in those same listings. The name passed to
    ''' TimeDataType stays "TimeUntilMaxDrivingTime", so the two differ on purpose.
    ''' </summary>
    <DisplayName("TT Max DT")>
    Public Property TimeUntilMaxDrivingTime As New TimeDataType("TimeUntilMaxDrivingTime", False, True, False, True, "0", RefDisplayMode.None, False, False, False, 1, True)
    <DisplayName("TT Min DT")>
    Public Property TimeToReachMinDrivingTime As New TimeDataType("TimeToReachMinDrivingTime", False, True, False, True, "0", RefDisplayMode.None, False, False, False, 1, True)
    <DisplayName("4in6 Get Out")>
    Public Property SessionTimewillViolate4in6 As New TimeDataType("SessionTimewillViolate4in6", False, True, False, True, "0", RefDisplayMode.None, False, False, False, 1, True)
    <DisplayName("4in6 ET to Fin")>
    Public Property ElapsedTimeCanFinishRaceWithNoDriverChange As New TimeDataType("ElapsedTimeCanFinishRaceWithNoDriverChange", False, True, False, True, "0", RefDisplayMode.None, False, False, False, 1, True)
    Public Property TODwillViolate4in6 As New TimeDataType("TODwillViolate4in6", New TimeDataTypeInitializationContainer With {.IsTimeOfDay = True, _
                                                                                                    .IsTruncated = False})
    Public Property TODCanFinishRaceWithNoDriverChange As New TimeDataType("TODCanFinishRaceWithNoDriverChange", New TimeDataTypeInitializationContainer With {.IsTimeOfDay = True, _
                                                                                                    .IsTruncated = False})
    Private _numberOfLapsInCurrentStint As Integer = 0
    ''' <summary>
    ''' NumberOfLapsInCurrentStint and LapNumberOfCurrentStint are separate counters. No setter here
    ''' keeps them in step, so each must be assigned on its own.
    ''' </summary>
    Public Property NumberOfLapsInCurrentStint As Integer
        Get
            Return _numberOfLapsInCurrentStint
        End Get
        Set(ByVal value As Integer)
            If _numberOfLapsInCurrentStint <> value Then
                _numberOfLapsInCurrentStint = value
                RaiseNotifyColumnChangedEvent("NumberOfLapsInCurrentStint")
            End If
        End Set
    End Property
    Private _lapNumberOfCurrentStint As Integer = 0
    Public Property LapNumberOfCurrentStint As Integer
        Get
            Return _lapNumberOfCurrentStint
        End Get
        Set(ByVal value As Integer)
            If _lapNumberOfCurrentStint <> value Then
                _lapNumberOfCurrentStint = value
                RaiseNotifyColumnChangedEvent("LapNumberOfCurrentStint")
            End If
        End Set
    End Property
    <DisplayName("Est Stint Finish Time")>
    Public Property EstimatedStintEndTime As New TimeDataType("EstimatedStintEndTime", False, True, False, True, "0", RefDisplayMode.None, False, False, False, 1, True)

    ''' <summary>
    ''' Uses the signed gap format with 0 as the tenth argument after the name, where the other
    ''' columns with that many arguments pass 1 or 10. PreviousStintDegredation uses the identical
    ''' list.
    ''' </summary>
    Public Property CurrentStintDegradation As New TimeDataType("CurrentStintDegradation", False, True, True, True, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, True, False, False, 0, False) '' best 5 average - best 5 average previous stint
    Private _numberOfLapsInPreviousStint As Integer = 0
    Public Property NumberOfLapsInPreviousStint As Integer
        Get
            Return _numberOfLapsInPreviousStint
        End Get
        Set(ByVal value As Integer)
            If _numberOfLapsInPreviousStint <> value Then
                _numberOfLapsInPreviousStint = value
                RaiseNotifyColumnChangedEvent("NumberOfLapsInPreviousStint")
            End If
        End Set
    End Property


    Public Property PreviousStintDegredation As New TimeDataType("PreviousStintDegredation", False, True, True, True, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, True, False, False, 0, False) '' best 5 average - best 5 average previous previous stint
    ''' <summary>
    ''' AverageLapTimeForEstimatedLapsCalculation, AveragePitStopLength, EstimatedFinishRaceTime and
    ''' EstimatedPaceRequiredToDoOneLessLap all pass just False, True after the name, so they share
    ''' one configuration.
    ''' </summary>
    Public Property AverageLapTimeForEstimatedLapsCalculation As New TimeDataType("AverageLapTimeForEstimatedLapsCalculation", False, True)
    Private _numberOfLapsInLongestGreenStint As Integer = 0
    ''' <summary>
    ''' The green and yellow longest-stint lap counts are stored separately, and
    ''' ClearRelevantVariables resets neither.
    ''' </summary>
    Public Property NumberOfLapsInLongestGreenStint As Integer
        Get
            Return _numberOfLapsInLongestGreenStint
        End Get
        Set(ByVal value As Integer)
            If _numberOfLapsInLongestGreenStint <> value Then
                _numberOfLapsInLongestGreenStint = value
                RaiseNotifyColumnChangedEvent("NumberOfLapsInLongestGreenStint")
            End If
        End Set
    End Property
    Private _numberOfYellowLapsInLongestStint As Integer = 0
    Public Property NumberOfYellowLapsInLongestStint As Integer
        Get
            Return _numberOfYellowLapsInLongestStint
        End Get
        Set(ByVal value As Integer)
            If _numberOfYellowLapsInLongestStint <> value Then
                _numberOfYellowLapsInLongestStint = value
                RaiseNotifyColumnChangedEvent("NumberOfYellowLapsInLongestStint")
            End If
        End Set
    End Property

    Public Property AveragePitStopLength As New TimeDataType("AveragePitStopLength", False, True)
    <DisplayName("Estimated Refuel Time")>
    Public Property EstimatedRefuelTime As New TimeDataType("EstimatedRefuelTime", False, False, True, True, "0.0", RefDisplayMode.None, False, False, False, 1, False)
    ''' <summary>
    ''' Public field. Assigning it raises no notification, and it is Nothing until something
    ''' assigns it.
    ''' </summary>
    Public EstimatedRace As UIUpdate.Implementations.Messages.EstimatedRace

    Private _estimatedNumberOfLapsRemainingInCurrentStint As Integer = 0
    ''' <summary>
    ''' 0 until assigned. Nothing in this class derives it from EstimatedStintLength or the stint
    ''' lap counters, so it changes only when set directly.
    ''' </summary>
    Public Property EstimatedNumberOfLapsRemainingInCurrentStint As Integer ''Est Laps Remaining
        Get
            Return _estimatedNumberOfLapsRemainingInCurrentStint
        End Get
        Set(ByVal value As Integer)
            If _estimatedNumberOfLapsRemainingInCurrentStint <> value Then
                _estimatedNumberOfLapsRemainingInCurrentStint = value
                RaiseNotifyColumnChangedEvent("EstimatedNumberOfLapsRemainingInCurrentStint")
            End If
        End Set
    End Property
    Private _estimatedNumberOfPitStopsRemaining As Integer = 0
    ''' <summary>
    ''' 0 until assigned and never reset here. It shares no storage with
    ''' ELMSGTCNumberOfPitStopsLeft.
    ''' </summary>
    Public Property EstimatedNumberOfPitStopsRemaining As Integer
        Get
            Return _estimatedNumberOfPitStopsRemaining
        End Get
        Set(ByVal value As Integer)
            If _estimatedNumberOfPitStopsRemaining <> value Then
                _estimatedNumberOfPitStopsRemaining = value
                RaiseNotifyColumnChangedEvent("EstimatedNumberOfPitStopsRemaining")
            End If
        End Set
    End Property
    Private _estimatedNumberOfLapsInFinalStint As Integer = 0
    Public Property EstimatedNumberOfLapsInFinalStint As Integer
        Get
            Return _estimatedNumberOfLapsInFinalStint
        End Get
        Set(ByVal value As Integer)
            If _estimatedNumberOfLapsInFinalStint <> value Then
                _estimatedNumberOfLapsInFinalStint = value
                RaiseNotifyColumnChangedEvent("EstimatedNumberOfLapsInFinalStint")
            End If
        End Set
    End Property

    Public Property EstimatedLastSplashTime As New TimeDataType("EstimatedLastSplashTime", False, False, True, True, "0.0", RefDisplayMode.None, False, False, False, 1, False)
    Public Property EstimatedFinishRaceTime As New TimeDataType("EstimatedFinishRaceTime", False, True)
    Private _estimatedFinishingPosition As Integer = 0
    ''' <summary>
    ''' An Integer, unlike Position and PositionFromFeed, which are TimeDataType columns. It stays 0
    ''' until an estimate is assigned.
    ''' </summary>
    Public Property EstimatedFinishingPosition As Integer
        Get
            Return _estimatedFinishingPosition
        End Get
        Set(ByVal value As Integer)
            If _estimatedFinishingPosition <> value Then
                _estimatedFinishingPosition = value
                RaiseNotifyColumnChangedEvent("EstimatedFinishingPosition")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Takes the same seven arguments as TrackGapAhead, including the True fourth flag that sets it
    ''' apart from the interval columns.
    ''' </summary>
    Public Property EstimatedGapToLeaderAtEnd As New TimeDataType("EstimatedGapToLeaderAtEnd", False, True, True, True, "+0.000;-0.000;0.000", RefDisplayMode.DeltaTime, True)

    Private _estimatedNumberOfLapsCompleted As Integer = 0
    ''' <summary>
    ''' Independent of NumberOfLaps and of the TimeDataType EstimatedNumberOfLapsRemaining. Setting
    ''' one updates neither of the others.
    ''' </summary>
    Public Property EstimatedNumberOfLapsCompleted As Integer
        Get
            Return _estimatedNumberOfLapsCompleted
        End Get
        Set(ByVal value As Integer)
            If _estimatedNumberOfLapsCompleted <> value Then
                _estimatedNumberOfLapsCompleted = value
                RaiseNotifyColumnChangedEvent("EstimatedNumberOfLapsCompleted")
            End If
        End Set
    End Property
    Public Property EstimatedPaceRequiredToDoOneLessLap As New TimeDataType("EstimatedPaceRequiredToDoOneLessLap", False, True)
    ''' <summary>
    ''' Integer.MaxValue is the start value. Adding anything to it overflows, and VB integer
    ''' arithmetic throws OverflowException unless overflow checks are switched off.
    ''' </summary>
    <Browsable(False)>
    Public Property EstimatedStintLength As Integer = Integer.MaxValue

    ''' <summary>
    ''' The DisplayName on the following line applies to the property, not to this field, and gives
    ''' the header "Est Finish Type".
    ''' </summary>
    Private _estimatedRaceFinishMode As String = ""
    <DisplayName("Est Finish Type")>
    Public Property EstimatedRaceFinishMode As String
        Get
            Return _estimatedRaceFinishMode
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_estimatedRaceFinishMode, value) Then
                _estimatedRaceFinishMode = value
                RaiseNotifyColumnChangedEvent("EstimatedRaceFinishMode")
            End If
        End Set
    End Property

    <DisplayName("Est # Laps Rem")>
    Public Property EstimatedNumberOfLapsRemaining As New TimeDataType("EstimatedNumberOfLapsRemaining", True, False, False, True)

    Private _numberOfAttackModesUsed As Integer = 0
    <DisplayName("AM # Used")>
    Public Property NumberOfAttackModesUsed As Integer
        Get
            Return _numberOfAttackModesUsed
        End Get
        Set(ByVal value As Integer)
            If _numberOfAttackModesUsed <> value Then
                _numberOfAttackModesUsed = value
                RaiseNotifyColumnChangedEvent("NumberOfAttackModesUsed")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read from UserOptions once, when the row is constructed. Changing the option later does
    ''' not update rows that already exist.
    ''' </summary>
    Private _numberOfAttackModesRemaining As Integer = UserOptions.GetInstance.FomulaENumberOfActivations
    <DisplayName("AM # Remaining")>
    Public Property NumberOfAttackModesRemaining As Integer
        Get
            Return _numberOfAttackModesRemaining
        End Get
        Set(ByVal value As Integer)
            If _numberOfAttackModesRemaining <> value Then
                _numberOfAttackModesRemaining = value
                RaiseNotifyColumnChangedEvent("NumberOfAttackModesRemaining")
            End If
        End Set
    End Property

    <DisplayName("AM Time Rem")>
    Public Property TimeRemainingInCurrentAttackMode As New TimeDataType("TimeRemainingInCurrentAttackMode", New TimeDataTypeInitializationContainer With {.IsTruncated = False, _
                                                                                                                                                         .AlwaysShowHours = False, _
                                                                                                                                                         .IsDeltaAble = False})
    ''' <summary>
    ''' Hidden from grid listings, and Nothing until set.
    ''' </summary>
    <Browsable(False)>
    Public Property StartTimeOfCurrentAttackMode As Double?

    <DisplayName("Best Lap Sectors Power")>
    Public Property BestSectorsPowerModes As String '' s1:pm;s2:pm;s3:pm - ELMS
    ''' <summary>
    ''' The option holds minutes and the start value is in seconds, so 20 minutes gives 1200.
    ''' Like the attack-mode count, it is read once per row at construction.
    ''' </summary>
    Public Property StintTimeRemainingGTC As New TimeDataType("StintTimeRemainingGTC", True, True, False, False, UserOptions.GetInstance.FixedStintLengthMinutes * 60)
    Private _eLMSGTCNumberOfPitStopsLeft As Integer = 0
    ''' <summary>
    ''' The ELMSGTC counters and info text are plain change-checked values with no link to the
    ''' general stint and pit estimates. ClearRelevantVariables resets none of them.
    ''' </summary>
    Public Property ELMSGTCNumberOfPitStopsLeft As Integer ''GTC
        Get
            Return _eLMSGTCNumberOfPitStopsLeft
        End Get
        Set(ByVal value As Integer)
            If _eLMSGTCNumberOfPitStopsLeft <> value Then
                _eLMSGTCNumberOfPitStopsLeft = value
                RaiseNotifyColumnChangedEvent("ELMSGTCNumberOfPitStopsLeft")
            End If
        End Set
    End Property

    Private _eLMSGTCNumberOfLapsInCurrentStint As Integer = 0
    Public Property ELMSGTCNumberOfLapsInCurrentStint As Integer ''GTC
        Get
            Return _eLMSGTCNumberOfLapsInCurrentStint
        End Get
        Set(ByVal value As Integer)
            If _eLMSGTCNumberOfLapsInCurrentStint <> value Then
                _eLMSGTCNumberOfLapsInCurrentStint = value
                RaiseNotifyColumnChangedEvent("ELMSGTCNumberOfLapsInCurrentStint")
            End If
        End Set
    End Property

    Private _eLMSGTCNumberOfLapsInFinalStint As Integer = 0
    Public Property ELMSGTCNumberOfLapsInFinalStint As Integer ''GTC
        Get
            Return _eLMSGTCNumberOfLapsInFinalStint
        End Get
        Set(ByVal value As Integer)
            If _eLMSGTCNumberOfLapsInFinalStint <> value Then
                _eLMSGTCNumberOfLapsInFinalStint = value
                RaiseNotifyColumnChangedEvent("ELMSGTCNumberOfLapsInFinalStint")
            End If
        End Set
    End Property

    Private _eLMSGTCAdditionalInfo As String = "" '' more than you want to know
    Public Property ELMSGTCAdditionalInfo As String ''GTC
        Get
            Return _eLMSGTCAdditionalInfo
        End Get
        Set(ByVal value As String)
            If Not String.Equals(_eLMSGTCAdditionalInfo, value) Then
                _eLMSGTCAdditionalInfo = value
                RaiseNotifyColumnChangedEvent("ELMSGTCAdditionalInfo")
            End If
        End Set
    End Property
    <DisplayName("Team Points Previous")>
    Public Property TeamPointsBefore As New TimeDataType("TeamPointsBefore", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                                               .IsAllowedMinutes = False})
    <DisplayName("Driver Points Previous")>
    Public Property DriverPointsBefore As New TimeDataType("DriverPointsBefore", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                                                .IsAllowedMinutes = False})

    <DisplayName("Team Points This Race")>
    Public Property TeamPointsThisRace As New TimeDataType("TeamPointsThisRace", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                                               .IsAllowedMinutes = False})
    <DisplayName("Driver Points This Race")>
    Public Property DriverPointsThisRace As New TimeDataType("DriverPointsThisRace", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                                                .IsAllowedMinutes = False})

    <DisplayName("Team Points")>
    Public Property TeamPoints As New TimeDataType("TeamPoints", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                               .IsAllowedMinutes = False})
    <DisplayName("Driver Points")>
    Public Property DriverPoints As New TimeDataType("DriverPoints", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                                .IsAllowedMinutes = False})

    <DisplayName("Laps Led")>
    Public Property LapsLed As New TimeDataType("LapsLed", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                         .IsAllowedMinutes = False})
    <DisplayName("# C.Hop")>
    Public Property NumberOfCurbHops As New TimeDataType("NumberOfCurbHops", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                                            .IsAllowedMinutes = False, _
                                                                                                                            .IsHighlightChange = True, _
                                                                                                                            .HighlightDuration = 20})
    <DisplayName("# S.Cut")>
    Public Property NumberOfShortCuts As New TimeDataType("NumberOfShortCuts", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                                            .IsAllowedMinutes = False, _
                                                                                                                            .IsHighlightChange = True, _
                                                                                                                            .HighlightDuration = 20})
    <DisplayName("# TLW")>
    Public Property NumberOfTLWs As New TimeDataType("NumberOfTLWs", New TimeDataTypeInitializationContainer With {.IsInteger = True, _
                                                                                                                    .IsAllowedMinutes = False, _
                                                                                                                    .IsHighlightChange = True, _
                                                                                                                    .HighlightDuration = 20}) '' not mapped only used for reports
    ''' <summary>
    ''' Auto-property, so changes raise no notification, unlike DriverName.
    ''' </summary>
    <DisplayName("Co Driver")>
    Public Property CoDriver As String
    ''' <summary>
    ''' The With block runs after construction, so InvertHeatMap is applied on top of the
    ''' initialization container.
    ''' </summary>
    <DisplayName("Energy Rem")>
    Public Property EnergyRemaining As New TimeDataType("EnergyRemaining", New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                                    .IsAllowedMinutes = False, _
                                                                                                                    .DoubleFormatString = "0.0", _
                                                                                                                    .IsDeltaAble = True, _
                                                                                                                    .RefDisplayMode = RefDisplayMode.None}) With {.InvertHeatMap = True}

    <Browsable(False)>
    Public Property EnergyRemainingEndOfLap As New TimeDataType("EnergyRemainingEndOfLap", New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                                    .IsAllowedMinutes = False, _
                                                                                                                    .DoubleFormatString = "0.0", _
                                                                                                                    .IsDeltaAble = True, _
                                                                                                                    .RefDisplayMode = RefDisplayMode.None}) With {.InvertHeatMap = True}

    <DisplayName("Energy % consumed Last Lap")>
    Public Property EnergyConsumedLastLap As New TimeDataType("EnergyConsumedLastLap", New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                                    .IsAllowedMinutes = False, _
                                                                                                                    .DoubleFormatString = "0.0", _
                                                                                                                    .IsDeltaAble = True, _
                                                                                                                    .RefDisplayMode = RefDisplayMode.None}) With {.InvertHeatMap = True}

    <DisplayName("Energy Refill Time")>
    Public Property EnergyRefillTime As New TimeDataType("EnergyRefillTime", New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                                           .IsAllowedMinutes = False, _
                                                                                                                           .IsDeltaAble = True, _
                                                                                                                           .DoubleFormatString = "0.0", _
                                                                                                                           .RefDisplayMode = RefDisplayMode.None})

    ''' <summary>
    ''' Feed columns sit beside the computed Position, PositionInClass, gaps and best lap, so
    ''' both can be shown. Nothing in this class copies one into the other.
    ''' </summary>
    <DisplayName("P (Feed)")>
    Public Property PositionFromFeed As New TimeDataType("PositionFromFeed", True, False, False, False, "", RefDisplayMode.None, False, False, False, 1, True)
    <DisplayName("PIC (Feed)")>
    Public Property PositionInClassFromFeed As New TimeDataType("PositionInClassFromFeed", True, False, False, False, "", RefDisplayMode.None, False, False, False, 1, True)
    <DisplayName("Gap (Feed)")>
    Public Property GapToLeaderFromFeed As New TimeDataType("GapToLeaderFromFeed", _
                                                                 New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "+0.000;-0.000;0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = True, _
                                                                                                    .IsAllowedSpeed = False})
    <DisplayName("Gap Class (Feed)")>
    Public Property GapToClassLeaderFromFeed As New TimeDataType("GapToClassLeaderFromFeed", _
                                                                 New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "+0.000;-0.000;0.000", _
                                                                                                    .RefDisplayMode = RefDisplayMode.None, _
                                                                                                    .IsCustomZeroValue = True, _
                                                                                                    .IsAllowedSpeed = False})
    <DisplayName("Best (Feed)")>
    Public Property BestLapTimeFromFeed As New TimeDataType("BestLapTimeFromFeed", _
                                                                 New TimeDataTypeInitializationContainer With {.IsInteger = False, _
                                                                                                    .IsAllowedMinutes = True, _
                                                                                                    .IsTruncated = True, _
                                                                                                    .IsDeltaAble = True, _
                                                                                                    .DoubleFormatString = "0.000", _
                                                                                                    .IsAllowedSpeed = True})
    ''' <summary>
    ''' One list per row, created at construction. ClearRelevantVariables and GetSectorList both
    ''' reach it through this property, so assigning a new list here changes what both see.
    ''' </summary>
    Public Property SectorsAndSpeedTraps As New SectorList2("SectorsAndSpeedTraps")

    ''' <summary>
    ''' Field with no notification. Go through UpdateStatus so Status follows it.
    ''' </summary>
    Public carStatus As Enums.eCarStatus = Enums.eCarStatus.OK
    ''' <summary>
    ''' Keeps carStatus and the Status text in step; setting carStatus directly leaves Status
    ''' unchanged. PITOUT also sets CurrentSector. Any code not listed here updates carStatus
    ''' but leaves Status as it was.
    ''' </summary>
    Public Sub UpdateStatus(ByVal aStatus As Enums.eCarStatus)
        ' carStatus is assigned before Status, and handlers run synchronously, so a listener for
        ' the Status notification raised below already sees the new carStatus.
        carStatus = aStatus
        Select Case aStatus
            Case Enums.eCarStatus.OK
                Status = "Running"
            Case Enums.eCarStatus.PITIN
                Status = "Pit In"
            Case Enums.eCarStatus.PITOUT
                Status = "Pit Out"
                ' Status is set first, so the "Status" notification is raised before the
                ' "CurrentSector" one. Either is skipped if the text was already "Pit Out".
                CurrentSector = "Pit Out"
            Case Enums.eCarStatus.RET
                Status = "Retired"
            Case Enums.eCarStatus.EXCLUDED
                Status = "Excluded"
            Case Enums.eCarStatus.FIN
                Status = "Finished"
        End Select
    End Sub

#Region "ISectorListDataContainer"
    ''' <summary>
    ''' Returns the row's own list instance, the one held by SectorsAndSpeedTraps.
    ''' </summary>
    Public Function GetSectorList() As SectorList2 Implements ISectorListDataContainer.GetSectorList
        Return SectorsAndSpeedTraps
    End Function

    Public ReadOnly Property CategoryID As String Implements IDegradeBest.CategoryID, IFilterableItem.CategoryID
        Get
            ' Reads the same base field as Category; within this class it changes only through
            ' Category or the constructor.
            Return MyBase.myCategoryID
        End Get
    End Property

    ''' <summary>
    ''' Uses the driver name as the ID, so it changes whenever DriverName changes, and two
    ''' drivers with the same name share it.
    ''' </summary>
    Public ReadOnly Property DriverID As String Implements IDegradeBest.DriverID
        Get
            ' Read live rather than captured at construction, so a DriverName assignment changes
            ' DriverID at once. A row with no driver name yet reports "".
            Return DriverName
        End Get
    End Property
    ''' <summary>
    ''' Auto-property defaulting to False. Toggling it raises no NotifyColumnChangedEvent.
    ''' </summary>
    Public Property IsRowHightLighted As Boolean = False Implements IHighlightRow.IsRowHightLighted

    ''' <summary>
    ''' Writes through to the base CarColor, which starts as the colour passed to the
    ''' constructor.
    ''' </summary>
    <Browsable(False)>
    Public Property RowColour As Color Implements IHighlightRow.RowColour
        Get
            ' No backing field of its own, so the highlight colour and the car colour are one
            ' value. The setter has no change check and raises no notification.
            Return MyBase.CarColor
        End Get
        Set(value As Color)
            MyBase.CarColor = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the computed PositionInClass, not PositionInClassFromFeed. A new row starts at 0,
    ''' so it is not class leader until a 1 is set.
    ''' </summary>
    Public ReadOnly Property IsClassLeader As Boolean Implements IFilterableItem.IsClassLeader
        Get
            Return PositionInClass = 1
        End Get
    End Property
    ''' <summary>
    ''' Always Guid.Empty, because this row carries no stint identity.
    ''' </summary>
    Public ReadOnly Property StintID As Guid Implements IDegradeBest.StintID
        Get
            Return Guid.Empty
        End Get
    End Property
#End Region


    ''' <summary>
    ''' The car ID fills both of the first two base constructor arguments, and the last base
    ''' argument is an empty string.
    ''' </summary>
    Public Sub New(ByVal aCarID As String, _
                   ByVal aCarColour As Color, _
                   ByVal aCategoryID As String)
        ' Field and auto-property initializers in this class, including both UserOptions reads,
        ' run only after this base call returns. The base constructor therefore cannot see any of
        ' this class's columns.
        MyBase.New(aCarID, aCarID, aCarColour, aCategoryID, "")
    End Sub

End Class
