' Builds a per-car, per-stint table of pit-lane timings from a stream of UI update messages. Each
' row is one stint of one car, found by car ID and one-based stint number. Pit-stop, in/out-lap,
' stint and pit-commit handlers create the row when it is missing, but only for a car announced
' earlier by a car Add message. Lap messages only update rows that already exist. Times of day are
' kept twice: as the raw value from the feed, and as a displayed value shifted by the user offset
' plus the feed offset. ReapplyAllOffsets rebuilds the displayed values whenever either offset
' changes, and only the user offset is written to XML.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Colour
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports System.Xml
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Helpers

Partial Public Class InOutLapScoreboardControl
    Inherits BaseScoreboardControl(Of InOutLapScoreboardDataContainer)

    ''' <summary>
    ''' Rows of the scoreboard. Every lookup and update in this class goes through OriginalList, and
    ''' every row added here goes through AddNewItem.
    ''' </summary>
    Protected myList As AdvBindingList(Of InOutLapScoreboardDataContainer)
    Protected myDGV As InOutLapScoreboardDGV

    ''' <summary>
    ''' Cars announced by car Add messages. Every place that creates a row first finds its car here,
    ''' so messages for unknown cars never create rows.
    ''' </summary>
    Protected myListOfCars As List(Of BaseUICar) = New List(Of BaseUICar)
    ''' <summary>
    ''' The same instance is handed to the grid in the constructor, so category colours and cars set
    ''' here are held by the object the grid was given.
    ''' </summary>
    Private myUICarManager As New BasicUICarManager(Color.Empty)

    ''' <summary>
    ''' Maps a car ID to the elapsed time of its last pit-in commit. A value of -1, seeded on car
    ''' Add, means none yet; UpdatePitInCommitPitIn reads it.
    ''' </summary>
    Private myLastPitInCommit As Dictionary(Of String, Double)
    ''' <summary>
    ''' Maps a driver name to the latest categorisation seen, used to fill DriverCategorisation on
    ''' rows created later.
    ''' </summary>
    Private myDriversCategorisations As Dictionary(Of String, String)

    ''' <summary>
    ''' User offset in hours; ApplyOffset scales it by 3600 into seconds. It is the only offset
    ''' persisted by SaveToXML.
    ''' </summary>
    Private myTimeZoneOffset As Double = 0

    ''' <summary>
    ''' Offset in hours taken from session status messages. It is added to the user offset and is
    ''' not saved.
    ''' </summary>
    Private myTimeZoneOffsetFromFeed As Double = 0

    Public ReadOnly Property DGV As InOutLapScoreboardDGV
        Get
            Return myDGV
        End Get
    End Property

    ''' <summary>
    ''' Read-only view of OriginalList, the same collection every handler here searches and
    ''' modifies.
    ''' </summary>
    Public ReadOnly Property Items As IReadOnlyList(Of InOutLapScoreboardDataContainer)
        Get
            Return myList.OriginalList.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Combined shift for every displayed time of day; for example, a user offset of 1 and a feed
    ''' offset of -3 give -2 hours.
    ''' </summary>
    Private ReadOnly Property TotalOffset As Double
        Get
            Return myTimeZoneOffset + myTimeZoneOffsetFromFeed
        End Get
    End Property

    Public Property TimeZoneOffset As Double
        Get
            Return myTimeZoneOffset
        End Get
        Set(value As Double)
            ' Equal values return early, so no change notifications are raised and the rows are
            ' not recomputed.
            If myTimeZoneOffset = value Then
                Return
            End If
            myTimeZoneOffset = value
            ' TotalOffset is derived, so its change is reported alongside the offset itself before
            ' the rows are refreshed.
            OnPropertyChanged(NameOf(TotalOffset))
            OnPropertyChanged(NameOf(TimeZoneOffset))
            ReapplyAllOffsets()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as TimeZoneOffset; assigned from HandleSessionStatusUIUpdateMessage.
    ''' </summary>
    Public Property TimeZoneOffsetFromFeed As Double
        Get
            Return myTimeZoneOffsetFromFeed
        End Get
        Set(value As Double)
            If myTimeZoneOffsetFromFeed = value Then
                Return
            End If
            myTimeZoneOffsetFromFeed = value
            OnPropertyChanged(NameOf(TotalOffset))
            OnPropertyChanged(NameOf(TimeZoneOffsetFromFeed))
            ReapplyAllOffsets()
        End Set
    End Property

    ''' <summary>
    ''' Recomputes each displayed time of day from the stored raw value rather than the shown one. A
    ''' raw 36000 shown as 39600 under a 1-hour offset becomes 43200 under 2 hours, not 46800.
    ''' </summary>
    Private Sub ReapplyAllOffsets()
        For Each item As InOutLapScoreboardDataContainer In myList.OriginalList
            ' Double.MinValue marks a raw time of day that was never received; such cells are left
            ' as they are.
            If item.InLapOriginalTimeOfDay <> Double.MinValue Then
                MyBase.UpdateTimeDataTypeValue(item.InLapTimeOfDay, item, NameOf(InOutLapScoreboardDataContainer.InLapTimeOfDay), ApplyOffset(item.InLapOriginalTimeOfDay, TotalOffset))
            End If
            If item.OutLapOriginalTimeOfDay <> Double.MinValue Then
                MyBase.UpdateTimeDataTypeValue(item.OutLapTimeOfDay, item, NameOf(InOutLapScoreboardDataContainer.OutLapTimeOfDay), ApplyOffset(item.OutLapOriginalTimeOfDay, TotalOffset))
            End If
        Next
    End Sub

    Public Sub HandleSessionStatusUIUpdateMessage(aMessage As SessionStatusUIUpdateMessage)
        ' Double.MaxValue in UTCOffset means the message carries no offset, so the current feed
        ' offset is kept.
        If aMessage.UTCOffset <> Double.MaxValue Then
            TimeZoneOffsetFromFeed = aMessage.UTCOffset
        End If
    End Sub

    ''' <summary>
    ''' Shifts a time of day in seconds by a number of hours and wraps the result into the range 0
    ''' to just under 86400.
    ''' </summary>
    Private Shared Function ApplyOffset(originalTod As Double, deltaHours As Double) As Double
        Dim deltaTODs As Double = 3600 * deltaHours
        ' VB's Mod keeps the sign of the dividend, so a negative sum stays negative here, and the
        ' next line adds a day and wraps again. Example: 3600 with -2 hours gives -3600, then
        ' 82800; 82800 with +2 hours gives 90000 Mod 86400 = 3600.
        Dim newTOD = (originalTod + deltaTODs) Mod 86400
        newTOD = (newTOD + 86400) Mod 86400
        Return newTOD
    End Function

    Public Sub New()
        myList = New AdvBindingList(Of InOutLapScoreboardDataContainer)("StintNumber", Nothing)
        ' The list must exist before the grid built on it, and both before SetListAndDGV hands
        ' them to the base class.
        myDGV = New InOutLapScoreboardDGV(myList, myUICarManager)
        myLastPitInCommit = New Dictionary(Of String, Double)
        myDriversCategorisations = New Dictionary(Of String, String)

        SetListAndDGV(myList, myDGV)
        SetAppearanceOptions()
        InitializeFiltering()
    End Sub

    Private Function GetCarByID(carID As String) As BaseUICar
        Return myListOfCars.FirstOrDefault(Function(c) c.CarID = carID)
    End Function

    Private Function GetItemByStintAndCar(stintNumber As Integer, carID As String) As InOutLapScoreboardDataContainer
        Return myList.OriginalList.FirstOrDefault(Function(x) x.StintNumber = stintNumber AndAlso x.CarID = carID)
    End Function

    Private Function GetItemsByDriver(driverName As String) As List(Of InOutLapScoreboardDataContainer)
        Return myList.OriginalList.FindAll(Function(x) x.DriverName = driverName)
    End Function

    ''' <summary>
    ''' Unknown drivers get an empty categorisation; HandleDriverUIUpdateMessage fills this cache.
    ''' </summary>
    Private Function GetDriverCategorisation(driverName As String) As String
        If myDriversCategorisations.ContainsKey(driverName) Then
            Return myDriversCategorisations(driverName)
        Else
            Return ""
        End If
    End Function

#Region "BaseClassMethodsOverrides"
    Protected Overrides Function GetNewDataContainer() As InOutLapScoreboardDataContainer
        Return Nothing
    End Function

    ''' <summary>
    ''' Requests all three sector columns, combined as flags.
    ''' </summary>
    Protected Overrides Function GetSectorListColumns() As eSectorTypes
        Return eSectorTypes.S1 Or eSectorTypes.S2 Or eSectorTypes.S3
    End Function

#End Region


    ''' <summary>
    ''' Colours are stored per category ID in the shared car manager; rows are not changed here.
    ''' </summary>
    Public Sub HandleCategoryUIUpdateMessage(aMessage As CategoryUIUpdateMessage)
        myUICarManager.SetCategoryColour(aMessage.ItemID, aMessage.CategoryColour)
    End Sub

    Public Sub HandlePositionUIUpdateMessage(aMessage As PositionUIUpdateMessage)
        ' Only category positions are used; other position types are ignored. Every stint row of
        ' the car gets the new class position.
        If aMessage.PosType = PositionUIUpdateMessage.PositionType.Category Then
            For Each item In myList.OriginalList
                If item.CarID = aMessage.ItemID Then item.PositionInClass = aMessage.Position
            Next
        End If
    End Sub

    Public Overridable Sub HandleInOutLapUIUpdateMessage(aMessage As InOutLapUIUpdateMessage, anAllowRefresh As Boolean)
        'should be treated as a pitstop UI Update Message. Reason for pitstop is "this was an out lap and PitStopIndex+1  = StintNumber" OR "this was an in lap and PitStopIndex = StintNumber"
        Dim stintNumber As Integer = 0

        If aMessage.InOutLapType = eInOutLapType.InLap Then
            stintNumber = aMessage.PitStopIndex
        ElseIf aMessage.InOutLapType = eInOutLapType.OutLap Then
            stintNumber = aMessage.PitStopIndex + 1
        Else
            ' Lap types other than in lap and out lap are ignored.
            Return
        End If

        Dim theItem = myList.OriginalList.FirstOrDefault(Function(x) x.StintNumber = stintNumber AndAlso x.CarID = aMessage.ItemID)
        'Add the item or update data
        If theItem Is Nothing Then
            Dim theCar = myListOfCars.FirstOrDefault(Function(c) c.CarID = aMessage.ItemID)
            If theCar Is Nothing Then Return
            ' A row created here has no stint ID, driver or stint times yet.
            ' HandleStintUIUpdateMessage can fill the driver and times later, as it finds the row
            ' by car and stint number.
            theItem = New InOutLapScoreboardDataContainer(aMessage.ItemID, theCar.CategoryID, theCar.CarColor, theCar.TyreManufacturerID, Guid.Empty, stintNumber, "", Double.MaxValue, Double.MaxValue)
            If aMessage.InOutLapType = eInOutLapType.InLap Then
                theItem.InLapTime.SetValue(aMessage.LapTime)
                theItem.InLapNumber = aMessage.LapNumber
                ' In the first stint the out lap is fixed as lap 1, whatever lap number the
                ' message carries.
                If stintNumber = 1 Then
                    theItem.OutLapNumber = 1
                    ' If the first in lap is lap 1, that single lap is both out and in lap, so its
                    ' time also fills the out-lap time.
                    If aMessage.LapNumber = 1 Then
                        theItem.OutLapTime.SetValue(aMessage.LapTime)
                    End If
                End If
            ElseIf aMessage.InOutLapType = eInOutLapType.OutLap Then
                theItem.OutLapTime.SetValue(aMessage.LapTime)
                If stintNumber = 1 Then
                    theItem.OutLapNumber = 1
                End If
            End If
            ' New rows are filled with SetValue before being added; rows already in the list go
            ' through UpdateTimeDataTypeValue in the branch below.
            AddNewItem(theItem, anAllowRefresh)
        Else

            ' Same rules as the new-row branch, applied to the existing row.
            If aMessage.InOutLapType = eInOutLapType.InLap Then
                UpdateTimeDataTypeValue(theItem.InLapTime, theItem, NameOf(theItem.InLapTime), aMessage.LapTime)
                theItem.InLapNumber = aMessage.LapNumber
                If stintNumber = 1 Then
                    theItem.OutLapNumber = 1
                    If aMessage.LapNumber = 1 Then
                        UpdateTimeDataTypeValue(theItem.OutLapTime, theItem, NameOf(theItem.OutLapTime), aMessage.LapTime)
                    End If
                End If
            ElseIf aMessage.InOutLapType = eInOutLapType.OutLap Then
                UpdateTimeDataTypeValue(theItem.OutLapTime, theItem, NameOf(theItem.OutLapTime), aMessage.LapTime)
                If stintNumber = 1 Then
                    theItem.OutLapNumber = 1
                End If
            End If
        End If
    End Sub

    Public Sub HandlePitCommitBlendUIUpdateMessage(anUpdateMessage As PitCommitBlendUIUpdateMessage)
        ' Only PitIn commits are recorded. The latest one per car overwrites the previous, and a
        ' car with no entry gets one here.
        If myLastPitInCommit.ContainsKey(anUpdateMessage.ItemID) AndAlso anUpdateMessage.PitCommitAction = Communication.Implementation.Messages.ePitCommitAction.PitIn Then
            myLastPitInCommit(anUpdateMessage.ItemID) = anUpdateMessage.ElapsedTime
        ElseIf anUpdateMessage.PitCommitAction = Communication.Implementation.Messages.ePitCommitAction.PitIn Then
            myLastPitInCommit.Add(anUpdateMessage.ItemID, anUpdateMessage.ElapsedTime)
        End If
    End Sub

    Public Sub HandlePitstopUIUpdateMessage(anUpdateMessage As PitstopUIUpdateMessage, anAllowRefresh As Boolean)
        ' Index 0 and negative indexes are ignored, so no pit stop writes to stint 0 or below.
        If anUpdateMessage.PitStopIndex <= 0 Then Return
        ' A new stop fills both sides: the out-lap number and pit-out time of day go to stint
        ' PitStopIndex + 1, and the pit-in time of day to stint PitStopIndex. For stop 2 these are
        ' stints 3 and 2.
        If anUpdateMessage.MessageType = PitstopUIUpdateMessage.PitStopMessageType.NewStop Then
            'if all ok, handle together. Otherwise a bit of a mess
            UpdateOutLapNumber(anUpdateMessage, anAllowRefresh)
            UpdateOutLapTimeOfDay(anUpdateMessage, anAllowRefresh)
            If anUpdateMessage.PitStopIndex > 0 Then
                UpdateInLapTimeOfDay(anUpdateMessage, anAllowRefresh)
            End If
        ElseIf anUpdateMessage.MessageType = PitstopUIUpdateMessage.PitStopMessageType.PitIn Then
            ' A pit-in message carries only the entry side, so only stint PitStopIndex is written.
            UpdateInLapTimeOfDay(anUpdateMessage, anAllowRefresh)
        End If
        ' Runs for every message that passed the index check, whatever its type.
        UpdatePitInCommitPitIn(anUpdateMessage, anAllowRefresh)
    End Sub

    ''' <summary>
    ''' Writes the pit-in time of day to the row of the stint that ends at this stop, creating that
    ''' row with the in driver's name and categorisation when it is missing.
    ''' </summary>
    Private Sub UpdateInLapTimeOfDay(anUpdateMessage As PitstopUIUpdateMessage, anAllowRefresh As Boolean)
        Dim stintNumber = anUpdateMessage.PitStopIndex
        Dim theItem = GetItemByStintAndCar(stintNumber, anUpdateMessage.ItemID)
        If theItem Is Nothing Then
            Dim theCar = GetCarByID(anUpdateMessage.ItemID)
            If theCar Is Nothing Then Return
            Dim driverName = anUpdateMessage.InDriverName
            theItem = New InOutLapScoreboardDataContainer(anUpdateMessage.ItemID, theCar.CategoryID, theCar.CarColor, theCar.TyreManufacturerID, Guid.Empty, stintNumber, driverName, Double.MaxValue, Double.MaxValue) With {
                .DriverCategorisation = GetDriverCategorisation(driverName)
            }
            ' The raw value is stored first so that ReapplyAllOffsets can rebuild the displayed
            ' one later.
            theItem.InLapOriginalTimeOfDay = anUpdateMessage.PitInTimeOfDay
            theItem.InLapTimeOfDay.SetValue(ApplyOffset(anUpdateMessage.PitInTimeOfDay, TotalOffset))
            ' Once the first stint's in time is known, its out time may be derivable from the
            ' stint's start and end times.
            TryWorkaroundSetOutLapTODUsingInLapTOD(stintNumber = 1, theItem)
            AddNewItem(theItem, anAllowRefresh)
        Else
            theItem.InLapOriginalTimeOfDay = anUpdateMessage.PitInTimeOfDay
            UpdateTimeDataTypeValue(theItem.InLapTimeOfDay, theItem, NameOf(theItem.InLapTimeOfDay), ApplyOffset(anUpdateMessage.PitInTimeOfDay, TotalOffset))
            TryWorkaroundSetOutLapTODUsingInLapTOD(stintNumber = 1, theItem)
        End If
    End Sub

    ''' <summary>
    ''' No pit exit is reported for the first stint, so while its out time of day is still unset it
    ''' is worked back from the in-lap time of day and the stint's start and end times, once both
    ''' are known. Later stints are left alone.
    ''' </summary>
    Private Sub TryWorkaroundSetOutLapTODUsingInLapTOD(isFirstStint As Boolean, item As InOutLapScoreboardDataContainer)
        ' Returns unless this is stint 1 and its out time of day is still unset, so a value set by
        ' a lap or pit message is not overwritten here.
        If Not isFirstStint OrElse Not item.OutLapTimeOfDay.IsValueInvalid Then Return
        ' Double.MinValue means the raw in-lap time of day is unknown.
        If item.InLapOriginalTimeOfDay = Double.MinValue OrElse item.StartTime.IsValueInvalid OrElse item.EndTime.IsValueInvalid Then Return
        ' Example: pit-in at 50400 with a stint running from 0 to 3600 gives a pit-out time of day
        ' of 46800. The raw value is stored, and the offset is applied only for display.
        Dim pitOutTOD = item.InLapOriginalTimeOfDay - (item.EndTime.Value - item.StartTime.Value)
        item.OutLapOriginalTimeOfDay = pitOutTOD
        UpdateTimeDataTypeValue(item.OutLapTimeOfDay, item, NameOf(item.OutLapTimeOfDay), ApplyOffset(pitOutTOD, TotalOffset))
    End Sub

    Private Sub UpdateOutLapTimeOfDay(anUpdateMessage As PitstopUIUpdateMessage, anAllowRefresh As Boolean)
        ' Pit-out belongs to the stint that starts at this stop. A new row is named after the out
        ' driver.
        Dim stintNumber = anUpdateMessage.PitStopIndex + 1
        Dim theItem = GetItemByStintAndCar(stintNumber, anUpdateMessage.ItemID)
        If theItem Is Nothing Then
            Dim theCar = GetCarByID(anUpdateMessage.ItemID)
            If theCar Is Nothing Then Return
            Dim driverName = anUpdateMessage.OutDriverName
            theItem = New InOutLapScoreboardDataContainer(anUpdateMessage.ItemID, theCar.CategoryID, theCar.CarColor, theCar.TyreManufacturerID, Guid.Empty, stintNumber, driverName, Double.MaxValue, Double.MaxValue) With {
                .DriverCategorisation = GetDriverCategorisation(driverName)
            }
            theItem.OutLapOriginalTimeOfDay = anUpdateMessage.PitOutTimeOfDay
            theItem.OutLapTimeOfDay.SetValue(ApplyOffset(anUpdateMessage.PitOutTimeOfDay, TotalOffset))
            AddNewItem(theItem, anAllowRefresh)
        Else
            theItem.OutLapOriginalTimeOfDay = anUpdateMessage.PitOutTimeOfDay
            UpdateTimeDataTypeValue(theItem.OutLapTimeOfDay, theItem, NameOf(theItem.OutLapTimeOfDay), ApplyOffset(anUpdateMessage.PitOutTimeOfDay, TotalOffset))
        End If
    End Sub

    ''' <summary>
    ''' Targets the same row as UpdateOutLapTimeOfDay, but writes only the out-lap number.
    ''' </summary>
    Private Sub UpdateOutLapNumber(anUpdateMessage As PitstopUIUpdateMessage, anAllowRefresh As Boolean)
        Dim theItem = myList.OriginalList.FirstOrDefault(Function(x) x.StintNumber = anUpdateMessage.PitStopIndex + 1 AndAlso x.CarID = anUpdateMessage.ItemID)
        If theItem Is Nothing Then
            Dim theCar = GetCarByID(anUpdateMessage.ItemID)
            If theCar Is Nothing Then Return
            Dim driverName = anUpdateMessage.OutDriverName
            theItem = New InOutLapScoreboardDataContainer(anUpdateMessage.ItemID, theCar.CategoryID, theCar.CarColor, theCar.TyreManufacturerID, Guid.Empty, anUpdateMessage.PitStopIndex + 1, driverName, Double.MaxValue, Double.MaxValue) With {
                .DriverCategorisation = GetDriverCategorisation(driverName)
            }
            theItem.OutLapNumber = anUpdateMessage.PitOutLapNumber
            AddNewItem(theItem, anAllowRefresh)
        Else
            theItem.OutLapNumber = anUpdateMessage.PitOutLapNumber
        End If
    End Sub

    Private Sub UpdatePitInCommitPitIn(anUpdateMessage As PitstopUIUpdateMessage, anAllowRefresh As Boolean)
        ' The entry is seeded with -1 when the car is added, so -1 means no pit-in commit has been
        ' seen yet. Pit stops for cars with no entry are dropped.
        If myLastPitInCommit.ContainsKey(anUpdateMessage.ItemID) AndAlso myLastPitInCommit(anUpdateMessage.ItemID) <> -1 Then
            ' Example: last commit at 3600.0 and pit-in at session time 3612.5 give 12.5.
            Dim pitInCommit = anUpdateMessage.PitInSessionTime - myLastPitInCommit(anUpdateMessage.ItemID)
            ' A negative difference means the stored commit is later than this pit entry, so
            ' nothing is written.
            If pitInCommit < 0 Then Return
            ' The value goes on the row of the stint that starts at this stop.
            Dim stintNumber = anUpdateMessage.PitStopIndex + 1
            Dim theItem = GetItemByStintAndCar(stintNumber, anUpdateMessage.ItemID)
            If theItem Is Nothing Then
                Dim theCar = GetCarByID(anUpdateMessage.ItemID)
                If theCar Is Nothing Then Return
                Dim driverName = anUpdateMessage.InDriverName
                theItem = New InOutLapScoreboardDataContainer(anUpdateMessage.ItemID, theCar.CategoryID, theCar.CarColor, theCar.TyreManufacturerID, Guid.Empty, stintNumber, driverName, Double.MaxValue, Double.MaxValue) With {
                    .DriverCategorisation = GetDriverCategorisation(driverName)
                }
                theItem.PitInCommitPitIn.SetValue(pitInCommit)
                AddNewItem(theItem, anAllowRefresh)
            Else
                UpdateTimeDataTypeValue(theItem.PitInCommitPitIn, theItem, NameOf(theItem.PitInCommitPitIn), pitInCommit)
            End If
        End If
    End Sub

    Public Sub HandleLapUIUpdateMessage(anUpdateMessage As LapUIUpdateMessage, anAllowRefresh As Boolean)

        ' Lap messages use a zero-based stint number, so adding 1 gives the row's stint. Rows are
        ' never created here, so laps for unknown stints are dropped.
        Dim pitstopIndex = anUpdateMessage.StintNumber + 1
        Dim theItem As InOutLapScoreboardDataContainer = GetItemByStintAndCar(pitstopIndex, anUpdateMessage.ItemID)

        If theItem IsNot Nothing Then
            SetOutLapTODIfNotInitializedYet(anUpdateMessage, theItem)

            If anUpdateMessage.IsInLap Then
                ' Full lap time minus the in-lap time held on the row; for example, 95.0 - 80.0
                ' gives 15.0.
                UpdateTimeDataTypeValue(theItem.PitInToStartFinishPit, theItem, NameOf(theItem.PitInToStartFinishPit), anUpdateMessage.Laptime - theItem.InLapTime.Value)
            ElseIf anUpdateMessage.IsOutLap Then
                ' Likewise, full lap time minus the out-lap time held on the row.
                UpdateTimeDataTypeValue(theItem.StartFinishPitToPitOut, theItem, NameOf(theItem.StartFinishPitToPitOut), anUpdateMessage.Laptime - theItem.OutLapTime.Value)
                If pitstopIndex = 1 AndAlso theItem.OutLapTimeOfDay.IsValueInvalid Then
                    ' For stint 1 with no out time of day yet, pit-out is taken as the lap's time
                    ' of day minus its lap time; for example, 50400 - 100 gives 50300.
                    Dim pitOutTOD = anUpdateMessage.TimeOfDay - anUpdateMessage.Laptime
                    theItem.OutLapOriginalTimeOfDay = pitOutTOD
                    UpdateTimeDataTypeValue(theItem.OutLapTimeOfDay, theItem, NameOf(theItem.OutLapTimeOfDay), ApplyOffset(pitOutTOD, TotalOffset))
                End If
            End If
        End If
    End Sub

    Private Sub SetOutLapTODIfNotInitializedYet(anUpdateMessage As LapUIUpdateMessage, item As InOutLapScoreboardDataContainer)
        ' Acts only on the first lap of zero-based stint 0 when that lap is neither an in lap nor
        ' an out lap, using the same subtraction as for out laps.
        If item.OutLapTimeOfDay.IsValueInvalid AndAlso (Not anUpdateMessage.IsOutLap And Not anUpdateMessage.IsInLap) AndAlso (anUpdateMessage.StintLapNumber = 1 And anUpdateMessage.StintNumber + 1 = 1) Then
            Dim pitOutTOD = anUpdateMessage.TimeOfDay - anUpdateMessage.Laptime
            item.OutLapOriginalTimeOfDay = pitOutTOD
            UpdateTimeDataTypeValue(item.OutLapTimeOfDay, item, NameOf(item.OutLapTimeOfDay), ApplyOffset(pitOutTOD, TotalOffset))
        End If
    End Sub

    Public Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage)
        Select Case aMessage.CarMessageType
            Case CarUIUpdateMessage.MessageType.Add
                ' A repeated Add for a known car is ignored, so the entries below are not added
                ' twice.
                For Each c In myListOfCars
                    If c.CarID = aMessage.ItemID Then Return
                Next
                Dim newCar As New BaseUICar(aMessage.ItemID, aMessage.ReportName, aMessage.CarColor, aMessage.CategoryString, "")
                myListOfCars.Add(newCar)
                ' Seeds the pit-in commit entry with -1, which UpdatePitInCommitPitIn reads as no
                ' commit yet.
                myLastPitInCommit.Add(newCar.CarID, -1)
                myUICarManager.AddCar(newCar)
            ' OnlyUpdate and Delete are handled alike. The known car's colour, and its category
            ' unless the message holds the marker string below, are updated on the car object.
            Case CarUIUpdateMessage.MessageType.OnlyUpdate, CarUIUpdateMessage.MessageType.Delete
                For Each c In myListOfCars
                    If c.CarID = aMessage.ItemID Then
                        c.CarColor = aMessage.CarColor
                        If aMessage.CategoryString <> "%^&*&^%" Then c.CategoryID = aMessage.CategoryString
                        Return
                    End If
                Next
        End Select
    End Sub

    Public Sub HandleStintUIUpdateMessage(aMessage As StintUIUpdateMessage, anAllowRefresh As Boolean)
        ' Rows are matched by car and by the zero-based StintNumber + 1.
        Dim driverName = aMessage.DriverID
        For Each item In myList.OriginalList
            If item.CarID = aMessage.ItemID AndAlso item.StintNumber = aMessage.StintNumber + 1 Then
                ' Double.MaxValue in start or end means that time is absent from the message, so
                ' the held value is kept.
                If aMessage.StartTime <> Double.MaxValue Then myDGV.UpdateTimeDataTypeValue(item.StartTime, item, NameOf(item.StartTime), aMessage.StartTime)
                If aMessage.EndTime <> Double.MaxValue Then myDGV.UpdateTimeDataTypeValue(item.EndTime, item, NameOf(item.EndTime), aMessage.EndTime)
                ' The length is recomputed from whatever start and end the row now holds; for
                ' example, 1200 and 4800 give 3600.
                myDGV.UpdateTimeDataTypeValue(item.StintLength, item, NameOf(item.StintLength), item.EndTime.Value - item.StartTime.Value)
                item.DriverName = driverName
                Return
            End If
        Next

        ' With no row yet for this stint, one is created for a known car, carrying the stint ID
        ' and the message's start and end as given.
        For Each car In myListOfCars
            If car.CarID = aMessage.ItemID Then
                Dim newItem As InOutLapScoreboardDataContainer = New InOutLapScoreboardDataContainer(aMessage.ItemID, car.CategoryID, car.CarColor, car.TyreManufacturerID, aMessage.StintID, aMessage.StintNumber + 1, driverName, aMessage.StartTime, aMessage.EndTime) With {
                    .DriverCategorisation = GetDriverCategorisation(driverName)
                }
                AddNewItem(newItem, anAllowRefresh)
                Return
            End If
        Next

    End Sub

    Public Sub HandleOptionsUIMessage(anOptionsUIMessage As UserOptionsUIUpdateMessage)
        ' The grid applies the options first, then the base class handling runs.
        myDGV.HandleOptionsUIMessage(anOptionsUIMessage)
        HandleUserOptionsUIUpdateMessage(anOptionsUIMessage)
    End Sub

    Public Sub HandleDriverOptionsUIUpdateMessage(aMessage As DriverOptionsUIUpdateMessage)
        For Each item In myList.OriginalList
            If (item.CarID = aMessage.ItemID) Then
                item.RowColour = aMessage.DriverColour
                Return
            End If
        Next
    End Sub

    Public Sub HandleDriverUIUpdateMessage(anUpdateMessage As DriverUIUpdateMessage, anAllowRefresh As Boolean)
        Dim driverName = anUpdateMessage.DriverName
        ' The latest categorisation seen for a driver is kept here for new rows. Existing rows
        ' get it only through the loop below.
        myDriversCategorisations(driverName) = anUpdateMessage.DriverCategorisation
        ' Without refresh allowed, only the cache changes, and existing rows keep their old
        ' categorisation.
        If Not anAllowRefresh Then
            Return
        End If
        ' Rows are matched by driver name alone, across every car.
        Dim itemsToUpdate = GetItemsByDriver(driverName)
        For Each item In itemsToUpdate
            item.DriverCategorisation = anUpdateMessage.DriverCategorisation
        Next
    End Sub

#Region "Save - Load - No Properties - Like Necessary Civil Wars"
    Public Overrides Sub SaveToXML(parentXMLElement As Xml.XmlElement)
        MyBase.SaveToXML(parentXMLElement)
        'Save TOD Offset
        Dim doc As XmlDocument = parentXMLElement.OwnerDocument
        ' The offset is written in its own child element, after the base class content.
        Dim rootNode As XmlElement = doc.CreateElement("InOutLapScoreboard")
        ' Invariant culture keeps the number format the same on every machine, matching the parse
        ' in LoadFromXML.
        XMLHelperFunctions.WriteToXML(doc, NameOf(TimeZoneOffset), TimeZoneOffset.ToStringInvariant(), rootNode)
        parentXMLElement.AppendChild(rootNode)
    End Sub

    Public Overrides Sub LoadFromXML(parentXMLElement As Xml.XmlElement)
        MyBase.LoadFromXML(parentXMLElement)

        'Load TOD Offset
        For Each node As XmlNode In parentXMLElement.ChildNodes
            ' Only children named InOutLapScoreboard are read here; other children are skipped.
            If node.Name <> "InOutLapScoreboard" Then Continue For
            For Each node2 As XmlNode In node.ChildNodes
                Select Case node2.Name
                    Case NameOf(TimeZoneOffset)
                        ' Assigning through the property reapplies the offset to every row unless
                        ' the value is unchanged. Double.Parse throws on text that is not a
                        ' number.
                        TimeZoneOffset = Double.Parse(node2.InnerText, Globalization.CultureInfo.InvariantCulture)
                End Select
            Next
        Next
    End Sub
#End Region

End Class
