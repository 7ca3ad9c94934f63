' Keeps a full scoreboard's per-car rows up to date from UI update messages. Each handler finds
' the matching car rows in the list's original collection by car ID and writes new values, mostly
' through the base class's update helpers. Manual strategy messages supply refuel rates, which are
' stored and then used by both the splash-time estimate and the per-lap refuel estimate. A session
' reset clears the UTC offset and each row's variables. A middle-button double-click on a grid
' cell raises an event carrying that row's car ID.
Imports System.ComponentModel
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BeldeVel.Core
Public Class FullScoreboardControl
    Inherits BaseScoreboardControl(Of UIScoreboardDataContainer)

    Private myList As BasicScoreboardList
    Private myDGV As BasicScoreboardDGV
    ''' <summary>
    ''' Double.MaxValue means no offset is set, and lap times of day are then shown unshifted.
    ''' </summary>
    Private myUTCOffset As Double = Double.MaxValue

    ''' <summary>
    ''' The list and grid are stored before the base setup calls use them. The double-click handler
    ''' is attached last.
    ''' </summary>
    Public Sub New(ByVal aList As BasicScoreboardList, ByVal aDGV As BasicScoreboardDGV)
        myList = aList
        myDGV = aDGV


        MyBase.SetListAndDGV(myList, myDGV)
        MyBase.SetAppearanceOptions()
        MyBase.InitializeFiltering()
        AddHandler myDGV.CellMouseDoubleClick, AddressOf MyDGV_CellMouseDoubleClick
    End Sub


    Public Property UtcOffset() As Double
        Get
            Return myUTCOffset
        End Get
        Set(ByVal value As Double)
            ' Setting the same value returns early, so PropertyChanged fires only on a real
            ' change.
            If myUTCOffset = value Then
                Exit Property
            End If
            myUTCOffset = value
            OnPropertyChanged("UtcOffset")
        End Set
    End Property

    ''' <summary>
    ''' Updates only the first row whose CarID matches, because the loop exits once that row is
    ''' handled.
    ''' </summary>
    Public Sub HandleLapMessage(ByVal message As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.LapUIUpdateMessage)
        Dim ListCount = myList.Count
        For Each item In myList.OriginalList
            If item.CarID = message.ItemID Then
                item.NumberOfLaps = message.LapNumber
                ' Consumption must be computed before the next line overwrites the end-of-lap
                ' snapshot. For example, a previous end-of-lap value of 50 and 42 remaining now
                ' give 8 consumed, and 42 then becomes the new snapshot.
                UpdateTimeDataTypeValue(item.EnergyConsumedLastLap, item, "EnergyConsumedLastLap", item.EnergyRemainingEndOfLap.Value - item.EnergyRemaining.Value)
                UpdateTimeDataTypeValue(item.EnergyRemainingEndOfLap, item, "EnergyRemainingEndOfLap", item.EnergyRemaining.Value)
                UpdateBestableTimeDataTypeValue(item.LastLapTime, item, "LastLapTime", message.Laptime, message.LapBestType, item.Category, item.CarID, message.DriverName, message.StintID)
                UpdateTimeDataTypeValue(item.ElapsedTime, item, "ElapsedTime", message.ElapsedTime)
                ' The offset is in hours and is scaled by 3600 before being added to the message
                ' time. For example, an offset of 2 turns 36000 into 43200.
                Dim theTimeOfDay = If(UtcOffset <> Double.MaxValue, message.TimeOfDay + 3600 * UtcOffset, message.TimeOfDay)
                UpdateTimeDataTypeValue(item.TimeOfDay, item, "TimeOfDay", theTimeOfDay)
                ' A message carrying this fixed marker string leaves the current driver name
                ' untouched.
                If message.DriverName <> "%^&*&^%" Then
                    item.DriverName = message.DriverName
                End If
                item.isHoldProjectedLaptimeGap = True
                item.isHoldProjectedLaptime = True
                If message.IsJokerLap Then item.DidJokerLap = True
                item.NumberOfCarsPassedInLap = message.NumberOfCarsPassed
                item.NumberOfCarsPassedByInLap = message.NumberOfCarsPassedBy
                UpdateTimeDataTypeValue(item.SFLineCrossingOrder, item, "SFLineCrossingOrder", message.LineCrossingOrder)
                ' Clears highlighting on every sector and speed trap for the new lap. Only entries
                ' of unknown priority are flagged for repaint.
                For Each subItem In item.SectorsAndSpeedTraps
                    subItem.IsHighlighted = False
                    If subItem.SectorPriority = eSectorTypes.DU_Unknown Then
                        subItem.RepaintRequired = True
                    End If
                Next
                ' The refuel estimate is written only when refuel rates have arrived and this
                ' car's rate is positive and set. Otherwise the previous value stays.
                If myRefuelRates IsNot Nothing Then
                    Dim theEntry = myRefuelRates.GetValue(item.CategoryID, item.CarID, "")
                    Dim refuelTime2 = Double.MaxValue
                    If theEntry > 0 AndAlso theEntry <> Double.MaxValue Then
                        If item.EstimatedRace IsNot Nothing AndAlso item.EstimatedStintLength > 0 AndAlso item.EstimatedStintLength <> Integer.MaxValue Then

                            ' Estimated completed laps minus laps done so far, compared below
                            ' against the estimated stint length.
                            Dim lapsWithinStint = item.EstimatedNumberOfLapsCompleted - item.NumberOfLaps
                            ' If the stint is longer than the remaining-lap figure, only the laps
                            ' beyond what the current stint still covers are charged. Example: 60
                            ' estimated minus 40 done gives 20. A stint length of 30 is greater
                            ' than 20. Stint lap 15 leaves 15 more laps in the stint, so 5 laps
                            ' are needed, and a rate of 2.5 gives 12.5.
                            If item.EstimatedStintLength > lapsWithinStint Then
                                Dim lapsMoreInStint = Math.Max(item.EstimatedStintLength - message.StintLapNumber, 0)
                                Dim lapsNeededForTheRace = lapsWithinStint - lapsMoreInStint
                                If lapsNeededForTheRace <= 0 Then
                                    refuelTime2 = 0
                                Else
                                    refuelTime2 = lapsNeededForTheRace * theEntry
                                End If
                            Else
                                ' Otherwise the estimate is the laps already run in this stint
                                ' times the rate.
                                refuelTime2 = message.StintLapNumber * theEntry
                            End If
                        Else
                            refuelTime2 = (message.StintLapNumber * theEntry)
                        End If
                        UpdateTimeDataTypeValue(item.EstimatedRefuelTime, item, "EstimatedRefuelTime", refuelTime2)
                    End If
                End If
                ' Stops after the first matching row.
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike the lap handler, this loop keeps going and updates every row with the car ID.
    ''' </summary>
    Public Sub HandleKilowattMessage(ByVal message As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.KilowattUIUpdateMessage)
        For Each item In myList.OriginalList
            If item.CarID = message.ItemID Then
                item.PowerMode = message.PowerMode
            End If
        Next
    End Sub

    Public Sub HandleStintTyresMessage(message As StintTyresUIUpdateMessage)
        For Each item In myList.OriginalList
            If item.CarID = message.ItemID Then
                ' The tyre type shown is taken from the front-left tyre only.
                item.StintTyres = message.StintTyreSet.FLTyre.TyreType
                item.StintTyreAge = GetMaxTyreAge(message.StintTyreSet)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the largest lifetime age among tyres that exist and have a type. If no tyre
    ''' qualifies, it returns 0.
    ''' </summary>
    Private Shared Function GetMaxTyreAge(ByVal aTyreSet As StintTyreSet) As Integer
        Dim retVal = 0
        For Each tyre In aTyreSet.AllTyres
            If tyre IsNot Nothing AndAlso Not String.IsNullOrEmpty(tyre.TyreType) AndAlso tyre.AgeLifetime > retVal Then
                retVal = tyre.AgeLifetime
            End If
        Next
        Return retVal
    End Function

    Public Sub HandlePushToPassMessage(message As Core.Definitions.UIUpdate.Implementations.Messages.PushToPassUIUpdateMessage)
        ' Messages without a remaining push-to-pass value are ignored entirely.
        If message.RemainingP2P.HasValue Then
            For Each item In myList.OriginalList
                If item.CarID = message.ItemID Then
                    UpdateTimeDataTypeValue(item.RemainingP2P, item, "RemainingP2P", message.RemainingP2P)
                End If
            Next
        End If
    End Sub


    Public Sub HandleSessionResetMessage()
        ' Assigning through the property raises PropertyChanged if an offset had been set.
        UtcOffset = Double.MaxValue
        For Each item In myList.OriginalList
            item.ClearRelevantVariables()
        Next
    End Sub

    ''' <summary>
    ''' Per-category, per-car refuel rates from the last manual strategy message. While Nothing, no
    ''' refuel or splash estimates are written.
    ''' </summary>
    Private myRefuelRates As StrategyParameterContainer(Of Double)

    ''' <summary>
    ''' Estimates the final splash as the rate times the laps in the final stint. When the rate is
    ''' zero, negative or unset, Double.MaxValue is written instead.
    ''' </summary>
    Public Sub UpdateLastSplashTime(item As UIScoreboardDataContainer)
        If myRefuelRates IsNot Nothing Then
            Dim theEntry = myRefuelRates.GetValue(item.CategoryID, item.CarID, "")
            If theEntry > 0 AndAlso theEntry <> Double.MaxValue Then
                UpdateTimeDataTypeValue(item.EstimatedLastSplashTime, item, "EstimatedLastSplashTime", (theEntry * item.EstimatedNumberOfLapsInFinalStint))
            Else
                UpdateTimeDataTypeValue(item.EstimatedLastSplashTime, item, "EstimatedLastSplashTime", Double.MaxValue)
            End If
        End If
    End Sub

    Public Sub HandleGhostSectorUIUpdateMessage(ByVal aMessage As GhostSectorUIUpdateMessage)
        ' A setup message adds both a from-car and a to-car ghost sector to every row, then calls
        ' ResetBS.
        If aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.eTriggerSectorSetup Then
            For Each item In myList.OriginalList
                item.SectorsAndSpeedTraps.AddNewSector(aMessage.SectorName, aMessage.SectorIndex, eSectorTypes.OT_GhostSector_FromCarScoreboard, False)
                item.SectorsAndSpeedTraps.AddNewSector(aMessage.SectorName, aMessage.SectorIndex, eSectorTypes.OT_GhostSector_ToCarScoreboard, False)
            Next
            ResetBS()
        ElseIf aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.eFastestSectors Or aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.eSectorTimesOfOtherCars And aMessage.DriverName = "All Drivers" Then
            ' Fastest sectors map to the from-car ghost type and other cars' times map to the
            ' to-car type. The Else branch exits without touching any row.
            Dim theSectorType As eSectorTypes
            If aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.eFastestSectors Then
                theSectorType = eSectorTypes.OT_GhostSector_FromCarScoreboard
            ElseIf aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.eSectorTimesOfOtherCars Then
                theSectorType = eSectorTypes.OT_GhostSector_ToCarScoreboard
            Else
                Exit Sub
            End If
            For Each item In myList.OriginalList
                If item.CarID = aMessage.ItemID Then
                    UpdateSectorListElement(item, "SectorsAndSpeedTraps", item.SectorsAndSpeedTraps, aMessage.SectorName, aMessage.SectorIndex, theSectorType, aMessage.SectorTime)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes both ghost sector types from every row, then calls ResetBS.
    ''' </summary>
    Public Sub HandleResetGhostSectors()
        For Each item In myList.OriginalList
            item.SectorsAndSpeedTraps.ClearList(eSectorTypes.OT_GhostSector_FromCarScoreboard)
            item.SectorsAndSpeedTraps.ClearList(eSectorTypes.OT_GhostSector_ToCarScoreboard)
        Next
        ResetBS()
    End Sub

    Protected Overrides Function GetNewDataContainer() As UIScoreboardDataContainer
        Return Nothing

    End Function

    Public Sub HandleManualStrategyParameterUIUpdateMessage(aMessage As ManualStrategyParameterUIUpdateMessage)
        ' Stores the new rates first, so that the splash recalculation below and later lap
        ' messages use them.
        myRefuelRates = aMessage.RefuelRates
        For Each item In myList.OriginalList
            UpdateLastSplashTime(item)
        Next
    End Sub

    Public Sub HandleBasicTowInformationUIUpdateMessage(anUpdateMessage As BasicTowInformationUIUpdateMessage)
        For Each item In myList.OriginalList
            If item.CarID = anUpdateMessage.ItemID Then
                If anUpdateMessage.NonTowPosition.HasValue Then
                    ' Each tow field is copied only when present, so a partial message keeps the
                    ' other stored values.
                    item.BasicNonTowRank = anUpdateMessage.NonTowPosition
                End If
                If anUpdateMessage.NonTowBestLapNumber.HasValue Then
                    item.BasicNonTowLapNumber = anUpdateMessage.NonTowBestLapNumber
                End If
                If anUpdateMessage.NonTowBestLapTime.HasValue Then
                    UpdateTimeDataTypeValue(item.BasicNonTowBestLapTime, item, "BasicNonTowBestLapTime", anUpdateMessage.NonTowBestLapTime)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Raised with the car ID of a middle-button double-clicked row.
    ''' </summary>
    Public Event AddNewCarScoreboard(aCarID As String)

#Region "Datagrid Events"

    Private Sub MyDGV_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs)

        ' Only middle-button double-clicks on real cells count. Header clicks have a negative row
        ' or column index.
        If e.Button = Windows.Forms.MouseButtons.Middle AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            HandleMiddleMouseDoubleClick(e.RowIndex, e.ColumnIndex)
        End If
    End Sub

    Private Sub HandleMiddleMouseDoubleClick(rowIndex As Integer, columnIndex As Integer)
        ' The row index is applied to the list itself, not to its original collection, matching
        ' the rows the grid shows.
        Dim item = myList(rowIndex)
        Dim columnName = myDGV.Columns(columnIndex).Name
        RaiseEvent AddNewCarScoreboard(item.CarID)
    End Sub

#End Region

End Class
