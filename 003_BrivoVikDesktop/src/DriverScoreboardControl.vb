' Maintains a scoreboard grid with one row per driver-and-car pair, fed by UI update messages.
' Every handler scans myList.OriginalList linearly, matching on DriverID and CarID. It writes
' values through UpdateTimeDataTypeValue or UpdateSectorListElement and then invalidates the whole
' grid or single columns. Car and driver-option messages fill local caches that
' HandleDriverUIUpdateMessage reads when it creates a row, so a row starts with the right colour,
' category and name only if those messages come before the driver's first driver message; later
' changes are pushed into rows that already exist. Only driver messages create rows, and lap,
' sector, best and warning messages for an unknown pair are dropped.
Imports System.ComponentModel
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Session
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class DriverScoreboardControl
    Inherits BaseScoreboardControl(Of FullDriverScoreboardDataContainer)

    ''' <summary>
    ''' Handlers walk OriginalList, which holds every row, so rows hidden by the current filter
    ''' still receive updates.
    ''' </summary>
    Private myList As AdvBindingList(Of FullDriverScoreboardDataContainer)
    Private myDGV As ScoreboardDGVInternal(Of FullDriverScoreboardDataContainer)

    ''' <summary>
    ''' Cars known from Add messages. Each is also registered with myUICarManager, which the grid is
    ''' built on, and new driver rows take their colour and category from here.
    ''' </summary>
    Private myListOfCars As List(Of BaseUICar) = New List(Of BaseUICar)
    Private myUICarManager As BasicUICarManager = New BasicUICarManager(Color.Empty)

    ''' <summary>
    ''' Both dictionaries are keyed by driver ID and are filled by driver-option messages even
    ''' before any row for that driver exists, so rows created later can take their values.
    ''' </summary>
    Private myDriverReportNameDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private myDriverCategorisationDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' A message carrying this value in ReportName or CategoryString means that field is to be left
    ''' unchanged.
    ''' </summary>
    Private Const myMagicBroadcastValueString As String = Global.BrivoVik.Core.Globals.IGNORE_FIELD_STRING

    Public ReadOnly Property DGV As ScoreboardDGVInternal(Of FullDriverScoreboardDataContainer)
        Get
            Return myDGV
        End Get
    End Property

    Public Sub New()

        ' The grid is built on myList and myUICarManager, so both must exist before it is created
        ' and before the pair is handed to the base class.
        myList = New AdvBindingList(Of FullDriverScoreboardDataContainer)("BestLapTime", New FullDriverScoreboardDataContainer("", Color.White, ""))
        myDGV = New ScoreboardDGVInternal(Of FullDriverScoreboardDataContainer)(myList, "\g", myUICarManager, True, False, True)
        SetListAndDGV(myList, myDGV)
        SetAppearanceOptions()
        InitializeFiltering()
        FilterObject.ShowDriverRatingSelections = True
        ResetBS()
    End Sub

    ''' <summary>
    ''' Rows are created only in HandleDriverUIUpdateMessage, with car-specific colour and category,
    ''' so no container is supplied here.
    ''' </summary>
    Protected Overrides Function GetNewDataContainer() As FullDriverScoreboardDataContainer
        Return Nothing
    End Function

    ''' <summary>
    ''' The flags are combined with Or, so the sector list offers best speed trap, best sector and
    ''' best theoretical columns together.
    ''' </summary>
    Protected Overrides Function GetSectorListColumns() As Enums.eSectorTypes
        Return Enums.eSectorTypes.BestSpeedTrap Or Enums.eSectorTypes.BestSector Or Enums.eSectorTypes.BestTheoretical
    End Function

    Public Sub HandleDriverOptionsUIUpdateMessage(aMessage As DriverOptionsUIUpdateMessage)

        ' A sentinel report name makes the whole message a no-op, so its categorisation is ignored
        ' as well.
        If aMessage.ReportName <> myMagicBroadcastValueString Then
            Dim Changed As Boolean = False
            If myDriverReportNameDictionary.ContainsKey(aMessage.DriverID) Then
                Dim StoredName As String = myDriverReportNameDictionary(aMessage.DriverID)
                If StoredName <> aMessage.ReportName Then
                    myDriverReportNameDictionary(aMessage.DriverID) = aMessage.ReportName
                    Changed = True
                End If
            Else
                ' The first message for a driver records the name and sets Changed, so existing
                ' rows showing the fallback driver ID are rewritten with it.
                myDriverReportNameDictionary.Add(aMessage.DriverID, aMessage.ReportName)
                Changed = True
            End If

            ' A driver's first categorisation does not set Changed by itself, but the report name
            ' branch above always sets it on the first message, so the rows are still rewritten.
            If myDriverCategorisationDictionary.ContainsKey(aMessage.DriverID) Then
                Dim StoredCategorisation As String = myDriverCategorisationDictionary(aMessage.DriverID)
                If StoredCategorisation <> aMessage.DriverCategorisation Then
                    myDriverCategorisationDictionary(aMessage.DriverID) = aMessage.DriverCategorisation
                    Changed = True
                End If
            Else
                myDriverCategorisationDictionary.Add(aMessage.DriverID, aMessage.DriverCategorisation)
            End If

            'we must change a report name or have a previous one that is different
            If Changed Then
                ' A driver may have one row per car driven, and each matching row gets the new
                ' name and categorisation. UpdateFilter runs once per matching row.
                For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
                    If Driver.DriverID = aMessage.DriverID Then
                        Driver.DriverName = aMessage.ReportName
                        Driver.DriverCategorisation = aMessage.DriverCategorisation
                        UpdateFilter()
                    End If
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Finds the row of the driver and car pair, adding it first if it is new, and writes the
    ''' driving times of the message. A limit the message leaves empty is shown as no value.
    ''' Without refresh (bulk import) the filter and the grid are left for the caller.
    ''' </summary>
    Public Sub HandleDriverUIUpdateMessage(aMessage As DriverUIUpdateMessage, anAllowRefresh As Boolean)
        ' The message's DriverName field carries the driver ID, and it is stored as DriverID on
        ' new rows.
        Dim lDriver As FullDriverScoreboardDataContainer = Nothing
        For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
            If Driver.DriverID = aMessage.DriverName AndAlso Driver.CarID = aMessage.ItemID Then
                lDriver = Driver
                Exit For
            End If
        Next

        ' If the car's Add message has not arrived yet, the row falls back to white and an empty
        ' category. A later OnlyUpdate message corrects the colour, and the category too unless it
        ' is the sentinel.
        If lDriver Is Nothing Then
            Dim lCarColour As Color = Color.White
            Dim lCategoryID As String = ""
            For Each Car As BaseUICar In myListOfCars
                If Car.CarID = aMessage.ItemID Then
                    lCarColour = Car.CarColor
                    lCategoryID = Car.CategoryID
                    Exit For
                End If
            Next
            lDriver = New FullDriverScoreboardDataContainer(aMessage.ItemID, lCarColour, lCategoryID)
            lDriver.DriverID = aMessage.DriverName
            ' Until a driver-options message arrives, the row shows the raw driver ID as its name.
            lDriver.DriverName = GetDriverReportNameFromID(aMessage.DriverName)
            lDriver.DriverCategorisation = GetDriverCategorisationFromID(aMessage.DriverName)
            AddNewItem(lDriver, anAllowRefresh)
        End If

        ' An empty categorisation in the message keeps the one already on the row.
        If aMessage.DriverCategorisation <> "" Then lDriver.DriverCategorisation = aMessage.DriverCategorisation
        UpdateTimeDataTypeValue(lDriver.NumberOfLaps, lDriver, NameOf(lDriver.NumberOfLaps), aMessage.NumberOfLaps)
        UpdateTimeDataTypeValue(lDriver.TimeInCarCorrected, lDriver, NameOf(lDriver.TimeInCarCorrected), aMessage.CorrectedDrivingTime)
        UpdateTimeDataTypeValue(lDriver.TimeInCarLast6Hours, lDriver, NameOf(lDriver.TimeInCarLast6Hours), aMessage.DrivingTimeInLast6Hours)
        UpdateTimeDataTypeValue(lDriver.DriverRestTime, lDriver, NameOf(lDriver.DriverRestTime), aMessage.RestTime)
        ' These message values are nullable, and Nothing becomes Double.MaxValue, the no-value
        ' marker. For example, when TimeUntilMaxDrivingTimeReached is Nothing, MaxValue is stored,
        ' and IncrementRestTimeForOutOfCarDrivers treats the same marker as not started.
        UpdateTimeDataTypeValue(lDriver.TimeUntilMaxDrivingTime, lDriver, NameOf(lDriver.TimeUntilMaxDrivingTime), If(aMessage.TimeUntilMaxDrivingTimeReached, Double.MaxValue))
        UpdateTimeDataTypeValue(lDriver.TimeToReachMinDrivingTime, lDriver, NameOf(lDriver.TimeToReachMinDrivingTime), If(aMessage.TimeUntilMinDrivingTimeReached, Double.MaxValue))
        UpdateTimeDataTypeValue(lDriver.SessionTimewillViolate4in6, lDriver, NameOf(lDriver.SessionTimewillViolate4in6), If(aMessage.TimeUntilViolate4in6, Double.MaxValue))
        UpdateTimeDataTypeValue(lDriver.TimeToGetBackInCarForFourHourStint, lDriver, NameOf(lDriver.TimeToGetBackInCarForFourHourStint), If(aMessage.TimeToGetBackInCarForFourHourStint, Double.MaxValue))
        UpdateTimeDataTypeValue(lDriver.ElapsedTimeCanFinishRaceWithNoDriverChange, lDriver, NameOf(lDriver.ElapsedTimeCanFinishRaceWithNoDriverChange), If(aMessage.ElapsedTimeCanFinishRaceWithNoDriverChange, Double.MaxValue))

        ' During bulk import the caller passes False and repaints once at the end, instead of once
        ' per message.
        If anAllowRefresh Then myDGV.Invalidate()
    End Sub

    ''' <summary>
    ''' Adds the elapsed seconds to the rest time of rows whose IsDriverInCar reads "no" in any
    ''' letter case. Rows never touched by a lap or sector message have Nothing there and are
    ''' skipped. For example, a rest time of 120 with a delta of 5 becomes 125, while a rest time of
    ''' Double.MaxValue stays unchanged.
    ''' </summary>
    Public Sub IncrementRestTimeForOutOfCarDrivers(deltaSeconds As Double)
        For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
            If Driver.IsDriverInCar IsNot Nothing AndAlso Driver.IsDriverInCar.ToLower = "no" Then
                Dim TimeValue As Double = Driver.DriverRestTime.Value
                'only increment the rest time if the driver has actually stopped in the car (we have a value for rest time). Using max value as that signifies that we can ignore it (i.,e no rest time started so timerClass isn;t set)
                If TimeValue <> Double.MaxValue Then
                    UpdateTimeDataTypeValue(Driver.DriverRestTime, Driver, NameOf(Driver.DriverRestTime), TimeValue + deltaSeconds)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Falls back to the ID itself, so a name is never empty just because no options message was
    ''' seen.
    ''' </summary>
    Private Function GetDriverReportNameFromID(aDriverID As String) As String
        If myDriverReportNameDictionary.ContainsKey(aDriverID) Then
            Return myDriverReportNameDictionary(aDriverID)
        Else
            Return aDriverID
        End If
    End Function

    Private Function GetDriverCategorisationFromID(aDriverID As String) As String
        If myDriverCategorisationDictionary.ContainsKey(aDriverID) Then
            Return myDriverCategorisationDictionary(aDriverID)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Add messages only register the car and do not touch existing driver rows. OnlyUpdate
    ''' messages for a car that was never added do nothing.
    ''' </summary>
    Public Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage)
        Select Case aMessage.CarMessageType
            Case CarUIUpdateMessage.MessageType.Add
                'discard stuff we already know about
                For Each Car As BaseUICar In myListOfCars
                    ' A repeated Add for a known car leaves the stored colour and category
                    ' unchanged.
                    If Car.CarID = aMessage.ItemID Then
                        Exit Sub
                    End If
                Next

                Dim NewCar As BaseUICar = New BaseUICar(aMessage.ItemID, aMessage.ReportName, aMessage.CarColor, aMessage.CategoryString, "")
                myListOfCars.Add(NewCar)
                myUICarManager.AddCar(NewCar)

            Case CarUIUpdateMessage.MessageType.OnlyUpdate
                For Each Car As BaseUICar In myListOfCars
                    If Car.CarID = aMessage.ItemID Then
                        Car.CarColor = aMessage.CarColor

                        ' The colour is always taken from the message, while the category is taken
                        ' only when it is not the sentinel. The same rule is applied to every
                        ' driver row of the car below.
                        If aMessage.CategoryString <> myMagicBroadcastValueString Then
                            Car.CategoryID = aMessage.CategoryString
                        End If

                        For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
                            If Driver.CarID = Car.CarID Then
                                Driver.CarColor = Car.CarColor
                                If aMessage.CategoryString <> myMagicBroadcastValueString Then
                                    Driver.Category = aMessage.CategoryString
                                End If
                            End If
                        Next

                        Exit For
                    End If
                Next

        End Select
    End Sub

    Public Sub HandleCategoryUIUpdateMessage(message As CategoryUIUpdateMessage)
        ' Category colours go only to the car manager used by the grid; no row fields change.
        myUICarManager.SetCategoryColour(message.ItemID, message.CategoryColour)
    End Sub

    ''' <summary>
    ''' The driver on the lap is marked in the car, and every other driver row of the same car is
    ''' marked out. Rows of other cars are not touched.
    ''' </summary>
    Public Sub HandleLapUIUpdateMessage(aMessage As LapUIUpdateMessage)
        For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
            If Driver.DriverID = aMessage.DriverName AndAlso Driver.CarID = aMessage.ItemID Then
                Driver.IsDriverInCar = Session.myYes
            Else
                If Driver.CarID = aMessage.ItemID Then
                    Driver.IsDriverInCar = Session.myNo
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the same in-car marking as lap messages, so the flag changes mid-lap at each sector.
    ''' </summary>
    Public Sub HandleSectorUIUpdateMessage(aMessage As SectorUIUpdateMessage)
        'also need to update on sector times
        For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
            If Driver.DriverID = aMessage.DriverName AndAlso Driver.CarID = aMessage.ItemID Then
                Driver.IsDriverInCar = Session.myYes
            Else
                If Driver.CarID = aMessage.ItemID Then
                    Driver.IsDriverInCar = Session.myNo
                End If
            End If
        Next
    End Sub

    Public Sub HandleBestLapUIUpdateMessage(aMessage As BestLapUIUpdateMessage)

        ' Relies on the enum order: personal bests and every type ordered above them are applied,
        ' and lower types are ignored.
        If aMessage.BestType >= Enums.eBestType.PersonalBestLap Then
            For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
                If Driver.DriverID = aMessage.BestDriver AndAlso Driver.CarID = aMessage.CarID Then

                    UpdateTimeDataTypeValue(Driver.BestLapTime, Driver, NameOf(Driver.BestLapTime), aMessage.LapTime)

                    ' BestLapIn is assigned directly rather than through UpdateTimeDataTypeValue.
                    Driver.BestLapIn = aMessage.BestLapIn

                    myDGV.Invalidate()
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rolling laps have no best-type filter; every message for a known pair is applied.
    ''' </summary>
    Public Sub HandleBestRollingLapUIUpdateMessage(aMessage As BestRollingLapUIUpdateMessage)
        For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
            If Driver.DriverID = aMessage.DriverID AndAlso Driver.CarID = aMessage.ItemID Then
                UpdateTimeDataTypeValue(Driver.BestRollingLap, Driver, NameOf(Driver.BestRollingLap), aMessage.BestRollingLapTime)

                myDGV.Invalidate()
                Exit For
            End If
        Next
    End Sub

    Public Sub HandleBestSectorUIUpdateMessage(aMessage As BestSectorUIUpdateMessage)

        ' As for best laps: the driver's own best and every higher level are applied.
        If aMessage.BestType >= Enums.eBestType.PersonalBestLap Then
            For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
                If Driver.DriverID = aMessage.BestDriver AndAlso Driver.CarID = aMessage.CarID Then
                    If aMessage.SectorType = Enums.eSectorTypes.BestTheoretical Then
                        ' Only element 3 of NewTheoreticalBestLap is used, and Double.MaxValue
                        ' there means no value, so the column is left alone.
                        If aMessage.NewTheoreticalBestLap(3) <> Double.MaxValue Then
                            UpdateTimeDataTypeValue(Driver.TheoreticalBestLap, Driver, NameOf(Driver.TheoreticalBestLap), aMessage.NewTheoreticalBestLap(3))
                            ' Columns are looked up by property name, so the grid must contain a
                            ' column named like the property, or the lookup fails.
                            myDGV.InvalidateColumn(myDGV.Columns(NameOf(Driver.TheoreticalBestLap)).Index)
                        End If
                    End If

                    ' Runs for every sector type, including BestTheoretical, after the
                    ' theoretical-lap column has been handled.
                    UpdateSectorListElement(Driver, NameOf(Driver.SectorList), Driver.GetSectorList, aMessage.SectorName, aMessage.SectorIndex, aMessage.SectorType, aMessage.SectorTime)

                    myDGV.Invalidate()
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Sub HandleDriverTrackLimitsWarningUIUpdateMessage(aMessage As DriverTrackLimitsWarningUIUpdateMessage)
        For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
            If Driver.DriverID = aMessage.DriverID AndAlso Driver.CarID = aMessage.ItemID Then
                ' Warning types are matched as exact, case-sensitive strings. Any other type
                ' changes nothing but still repaints the grid. The last argument passes whether
                ' the message has a session time.
                If aMessage.WarningType = "Curb hop" Then
                    UpdateTimeDataTypeValue(Driver.NumberOfCurbHops, Driver, NameOf(Driver.NumberOfCurbHops), aMessage.CountForWarningType, aMessage.SessionTime IsNot Nothing)
                ElseIf aMessage.WarningType = "Shortcut" Then
                    UpdateTimeDataTypeValue(Driver.NumberOfShortCuts, Driver, NameOf(Driver.NumberOfShortCuts), aMessage.CountForWarningType, aMessage.SessionTime IsNot Nothing)
                ElseIf aMessage.WarningType = "TLW" Then
                    UpdateTimeDataTypeValue(Driver.NumberOfTLWs, Driver, NameOf(Driver.NumberOfTLWs), aMessage.CountForWarningType, aMessage.SessionTime IsNot Nothing)

                End If

                myDGV.Invalidate()
                Exit For
            End If
        Next
    End Sub

    Public Sub HandleXBestAverageUIUpdateMessage(aMessage As XBestAverageUIUpdateMessage)

        ' Only driver-level averages are shown here; messages for other competitor levels are
        ' dropped.
        If aMessage.CompetitorLevel = eCompetitorLevel.Driver Then
            For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
                If Driver.DriverID = aMessage.DriverID AndAlso Driver.CarID = aMessage.ItemID Then
                    ' Each branch updates a value and then repaints only its column, not the whole
                    ' grid.
                    If aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest Then
                        UpdateTimeDataTypeValue(Driver.XBestLapsAverage, Driver, NameOf(Driver.XBestLapsAverage), aMessage.AverageValue)
                        myDGV.InvalidateColumn(myDGV.Columns(NameOf(Driver.XBestLapsAverage)).Index)
                    ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent Then
                        UpdateTimeDataTypeValue(Driver.XPercentBestLapsAverage, Driver, NameOf(Driver.XPercentBestLapsAverage), aMessage.AverageValue)
                        myDGV.InvalidateColumn(myDGV.Columns(NameOf(Driver.XPercentBestLapsAverage)).Index)

                        'we should also update the number of laps used
                        Driver.LapsInXPercentBestCalculation = aMessage.NumberOfItemsInCalculation
                        myDGV.InvalidateColumn(myDGV.Columns(NameOf(Driver.LapsInXPercentBestCalculation)).Index)

                        UpdateTimeDataTypeValue(Driver.XPercentBestLapsAverageWorstValue, Driver, NameOf(Driver.XPercentBestLapsAverageWorstValue), aMessage.WorstValue)
                        myDGV.InvalidateColumn(myDGV.Columns(NameOf(Driver.XPercentBestLapsAverageWorstValue)).Index)
                    End If
                    Exit For
                End If
            Next
        End If

    End Sub

    Public Sub HandleBestSpeedTrapUIUpdateMessage(aMessage As BestSpeedTrapUIUpdateMessage)

        For Each Driver As FullDriverScoreboardDataContainer In myList.OriginalList
            ' The speed trap is stored in the same sector list as the best sectors, under the
            ' BestSpeedTrap type, with the trap speed as its value.
            If Driver.DriverID = aMessage.DriverName AndAlso Driver.CarID = aMessage.CarID Then

                UpdateSectorListElement(Driver, NameOf(Driver.SectorList), Driver.GetSectorList, aMessage.TrapName, aMessage.TrapIndex, Enums.eSectorTypes.BestSpeedTrap, aMessage.TrapSpeed)
                myDGV.Invalidate()
                Exit For
            End If

        Next
    End Sub

    Public Sub HandleOptionsUIMessage(anOptionsUIMessage As UserOptionsUIUpdateMessage)
        ' The grid handles the options first, then the base class applies them to the scoreboard.
        myDGV.HandleOptionsUIMessage(anOptionsUIMessage)
        HandleUserOptionsUIUpdateMessage(anOptionsUIMessage)
    End Sub

End Class
