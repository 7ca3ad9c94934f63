' Shows a lap analysis scoreboard with one row per car, driver rows for the reference car, two
' spacer rows, and last-lap and current-lap rows that follow the reference car's live laps. The
' public Handle methods take car, driver, lap, sector, best-lap, best-sector, X-best, track,
' position and reset messages. They store times in BestTimesDictionary through UpdateSector and
' write only the values for the selected TimeMode into grid cells. When TimeMode changes,
' RefreshBestSectorTime reads the dictionary back through GetBestTime, so the dictionary must
' already hold values for the other modes before a switch can refill the grid. After cells change,
' the ranking helpers recompute the reference car's positions and myDGV is invalidated. Settings
' are saved as a LapAnalysisScoreboard XML element and restored through the property setters, so
' loading runs the same side effects as a user change.
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.Core.Definitions
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Logging
Imports NLog

Public Class LapAnalysisScoreboardControl
    Inherits BaseScoreboardControl(Of LapAnalysisScoreboardDataContainer)


#Region "Private Members"
    Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' Bound list behind the grid. OriginalList holds every row, including spacer, last, current
    ''' and driver rows. Enumerating myList itself is used where only the list's current view
    ''' matters, such as the Fastest reference and the non-overall ranking.
    ''' </summary>
    Dim myList As AdvBindingList(Of LapAnalysisScoreboardDataContainer)
    ''' <summary>
    ''' Grid that renders myList. It is built with the same car manager used for colours, and every
    ''' handler calls Invalidate on it after changing cells.
    ''' </summary>
    Dim myDGV As ScoreboardDGVInternal(Of LapAnalysisScoreboardDataContainer)

    ''' <summary>
    ''' Cars already announced by Add messages. It is used to reject duplicate Add messages and to
    ''' look up colour and category when a driver row is created. It is emptied on reset.
    ''' </summary>
    Dim myListOfCars As New List(Of BaseUICar)
    ''' <summary>
    ''' Holds colour state for cars and categories. It is started with Color.Empty and reset
    ''' together with myListOfCars.
    ''' </summary>
    Dim myUICarManager As New BasicUICarManager(Color.Empty)

    ''' <summary>
    ''' Fixed Last row created in AddDefaultRows. It is kept in a field so that ShowLastLap and
    ''' GetLast can reach it without searching the list. ShowLastLap dereferences it, so
    ''' AddDefaultRows must have run first.
    ''' </summary>
    Dim myLastLapRow As LapAnalysisScoreboardDataContainer

    ''' <summary>
    ''' Starts from the user option value, so a new control begins with that car as reference until
    ''' ReferenceCarID is set or loaded from XML.
    ''' </summary>
    Dim myReferenceCarID As String = UserOptions.GetInstance.GapMapReferenceCar
    Dim myScoreboardReferenceMode As eLapAnalysisScoreboardReferenceMode = eLapAnalysisScoreboardReferenceMode.ReferenceCar
    ''' <summary>
    ''' Initial value also decides the Last row's first filter override in AddDefaultRows.
    ''' </summary>
    Dim myShowLastLap As Boolean = True

    ''' <summary>
    ''' Sector names in track order, replaced by each track message. RefreshBestSectorTime uses a
    ''' sector's position in this list as its sector index, so the order must match the rows' sector
    ''' lists.
    ''' </summary>
    Dim mySectorsList As New List(Of String)


    ''' <summary>
    ''' Backing field for TimeMode. It is stored as a different enum type and cast through its
    ''' numeric value in both directions, so the numeric values of the two enums are what carry the
    ''' selected mode.
    ''' </summary>
    Dim myTimeMode As eBestSectorScoreboardTimeMode
    Public Property TimeMode As eLapAnalysisScoreboardTimeMode
        Get
            Return CType(myTimeMode, eLapAnalysisScoreboardTimeMode)
        End Get
        Set(value As eLapAnalysisScoreboardTimeMode)
            ' Setting the current mode again does nothing, which avoids a full walk of all rows by
            ' RefreshBestSectorTime.
            If TimeMode = value Then
                Exit Property
            End If

            myTimeMode = CType(value, eBestSectorScoreboardTimeMode)
            ' Refills every car and driver row from BestTimesDictionary for the new mode. Cells
            ' with no stored value for that mode keep whatever they showed before.
            RefreshBestSectorTime(CType(myTimeMode, eLapAnalysisScoreboardTimeMode))

            OnPropertyChanged(NameOf(TimeMode))
        End Set
    End Property

    Private myDisplayMode As eLapAnalysisScoreboardDisplayMode = eLapAnalysisScoreboardDisplayMode.OverallPosition
    ''' <summary>
    ''' Chooses whether cells show plain times or positions. In any mode other than Time, the rows
    ''' show a rank that the Refresh...PositionsForReference helpers compute.
    ''' </summary>
    Public Property DisplayMode As eLapAnalysisScoreboardDisplayMode
        Get
            Return myDisplayMode
        End Get
        Set(value As eLapAnalysisScoreboardDisplayMode)
            If myDisplayMode = value Then
                Exit Property
            End If

            myDisplayMode = value
            OnPropertyChanged(NameOf(DisplayMode))

            ' Pushes the NoReference or GlobalIdentifier display mode to every row's best-lap and
            ' sector items before positions are recalculated.
            SetCarsDisplayMode()

            ' Positions are only recomputed when they will be shown. In Time mode the ranks are
            ' left as they were.
            If myDisplayMode <> eLapAnalysisScoreboardDisplayMode.Time Then
                FullRefreshOfPositionsForReference()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Best-time store keyed by car, sector name, driver and time mode. Car-level entries pass
    ''' Nothing as driver. Lap times use the sector name "Best Lap". Double.MaxValue marks a seeded
    ''' slot with no time yet, and GetBestTime treats it the same as a missing key.
    ''' </summary>
    Private myBestTimesDictionary As New Dictionary(Of CarNumberSectorNameDriverNameAndTimeMode, Double)
    <System.ComponentModel.Browsable(False)>
    Public Property BestTimesDictionary As Dictionary(Of CarNumberSectorNameDriverNameAndTimeMode, Double)
        Get
            Return myBestTimesDictionary
        End Get
        Set(value As Dictionary(Of CarNumberSectorNameDriverNameAndTimeMode, Double))
            ' The change notification below is raised even when the same dictionary instance is
            ' assigned again.
            If myBestTimesDictionary IsNot value Then
                myBestTimesDictionary = value
            End If
            OnPropertyChanged(NameOf(BestTimesDictionary))
        End Set
    End Property

#End Region


#Region "Public Properties"

    ''' <summary>
    ''' Raised only when ReferenceCarID actually changes, so subscribers can rebuild. This class
    ''' does not itself recompute deltas or rows on a reference change.
    ''' </summary>
    Public Event SetReinitializationFlag()

    Public Property ReferenceCarID As String
        Get
            Return myReferenceCarID
        End Get
        Set(value As String)
            ' An ordinal match exits early. The second comparison below uses the language's string
            ' inequality, and the event fires only if that also reports a difference.
            If String.Equals(myReferenceCarID, value, StringComparison.Ordinal) Then
                Exit Property
            End If

            If value <> myReferenceCarID Then
                myReferenceCarID = value
                OnPropertyChanged("ReferenceCarID")
                RaiseEvent SetReinitializationFlag()
            End If
        End Set
    End Property

    Public Property ScoreboardReferenceMode As eLapAnalysisScoreboardReferenceMode
        Get
            Return myScoreboardReferenceMode
        End Get
        Set(value As eLapAnalysisScoreboardReferenceMode)
            ' Assigning the mode that is already set skips the delta recomputation.
            If myScoreboardReferenceMode <> value Then
                myScoreboardReferenceMode = value
                OnPropertyChanged("ScoreboardReferenceMode")
                ' Reapplies the delta columns immediately so the grid reflects the new reference
                ' mode.
                UpdateDeltaToReferenceMode()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets which row the grid's delta columns are measured from. In ReferenceCar mode it is every
    ''' lap container whose CarID matches the reference car. In Fastest mode it is the first row of
    ''' myList, but only when that row is a lap container. None clears all deltas.
    ''' </summary>
    Private Sub UpdateDeltaToReferenceMode()

        Select Case myScoreboardReferenceMode
            Case eLapAnalysisScoreboardReferenceMode.ReferenceCar
                For Each lItem As LapAnalysisScoreboardDataContainer In myList.OriginalList
                    ' Only lap containers qualify. Driver rows, spacer rows, and the Last and
                    ' Current rows of the reference car are never chosen as the delta base.
                    If lItem.CarID = myReferenceCarID AndAlso lItem.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer Then
                        myDGV.SetAllColumnsToDelta(lItem.ItemID, TimeDataType.eDeltaValueDisplayMode.Absolute)
                    End If
                Next
            Case eLapAnalysisScoreboardReferenceMode.Fastest
                ' An empty list leaves the existing deltas in place. If the top row is a spacer or
                ' fixed row, nothing is set either.
                If myList.Count > 0 Then
                    Dim lItem As LapAnalysisScoreboardDataContainer = myList.First
                    If lItem.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer Then
                        myDGV.SetAllColumnsToDelta(lItem.ItemID, TimeDataType.eDeltaValueDisplayMode.Absolute)
                    End If
                End If
            Case eLapAnalysisScoreboardReferenceMode.None
                myDGV.ClearAllColumnsDelta()
            ' Any other mode value leaves the delta state unchanged.
            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' Shows or hides the Last row through its manual filter override rather than by removing it,
    ''' so the row keeps its data while hidden.
    ''' </summary>
    Public Property ShowLastLap As Boolean
        Get
            Return myShowLastLap
        End Get
        Set(value As Boolean)
            If myShowLastLap <> value Then
                myShowLastLap = value
                OnPropertyChanged("ShowLastLap")

                If myShowLastLap Then
                    myLastLapRow.FilterManualOverride = eFilterManualOverride.ForceVisible
                Else
                    myLastLapRow.FilterManualOverride = eFilterManualOverride.ForcedInvisible
                End If

                ' Reapplies filtering so that the override change takes effect in the visible
                ' list.
                myList.RefreshDoubleFilter()

            End If
        End Set
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Builds the list and grid, registers them with the base class, applies appearance and
    ''' filtering, and adds the fixed rows. The ListChanged handler is attached before the default
    ''' rows are added, so those additions already pass through HandleListChanged.
    ''' </summary>
    Public Sub New()

        ' The template container's last argument is true unless the display mode is Time. Car and
        ' driver rows created later are given the same flag.
        myList = New AdvBindingList(Of LapAnalysisScoreboardDataContainer)("BestLapTime", New LapAnalysisScoreboardDataContainer("", Color.White, "", myDisplayMode <> eLapAnalysisScoreboardDisplayMode.Time))

        myDGV = New ScoreboardDGVInternal(Of LapAnalysisScoreboardDataContainer)(myList, "\g", myUICarManager, True, False, True)

        myBestTimesDictionary = New Dictionary(Of CarNumberSectorNameDriverNameAndTimeMode, Double)

        ' Must run before SetAppearanceOptions and InitializeFiltering, which act on the list and
        ' grid registered here.
        SetListAndDGV(myList, myDGV)

        SetAppearanceOptions()
        InitializeFiltering()

        AddHandler myList.ListChanged, AddressOf HandleListChanged

        ' Adds the spacer, Last and Current rows that the lap and sector handlers depend on.
        AddDefaultRows()


    End Sub

    ''' <summary>
    ''' In Fastest mode, a list reset can change which row is first. The delta base is therefore
    ''' recomputed after every Reset notification.
    ''' </summary>
    Private Sub HandleListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        If e.ListChangedType = System.ComponentModel.ListChangedType.Reset AndAlso myScoreboardReferenceMode = eLapAnalysisScoreboardReferenceMode.Fastest Then
            UpdateDeltaToReferenceMode()
        End If
    End Sub

    ''' <summary>
    ''' Adds the four fixed rows: two spacers, Last and Current. Their sort categories are what the
    ''' handlers test when they look for lap containers, driver containers or the current lap. This
    ''' is also called after a reset to put the rows back.
    ''' </summary>
    Private Sub AddDefaultRows()

        Dim lNewRow As LapAnalysisScoreboardDataContainer
        lNewRow = New LapAnalysisScoreboardDataContainer("", Color.White, "", False)
        lNewRow.SetSortCategory(LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.Space1)
        AddNewItem(lNewRow)

        lNewRow = New LapAnalysisScoreboardDataContainer("", Color.White, "", False)
        lNewRow.SetSortCategory(LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.Space2)
        AddNewItem(lNewRow)


        ' The Last row receives the reference car's completed lap time and its sector values in
        ' HandleLapUIUpdateMessage.
        myLastLapRow = New LapAnalysisScoreboardDataContainer("Last", Color.White, "", False)
        myLastLapRow.SetSortCategory(LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LastLap)
        myLastLapRow.CarNumber = "LAST"
        ' The override mirrors ShowLastLap at creation, including after a reset.
        If myShowLastLap Then
            myLastLapRow.FilterManualOverride = eFilterManualOverride.ForceVisible
        Else
            myLastLapRow.FilterManualOverride = eFilterManualOverride.ForcedInvisible
        End If
        AddNewItem(myLastLapRow)


        ' The Current row collects the reference car's live sector times. HandleLapUIUpdateMessage
        ' moves them to the Last row and then blanks them.
        lNewRow = New LapAnalysisScoreboardDataContainer("Current", Color.White, "", False)
        lNewRow.SetSortCategory(LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.CurrentLap)
        lNewRow.CarNumber = "CURR"
        AddNewItem(lNewRow)

    End Sub
#End Region

#Region "Update Methods"


    ''' <summary>
    ''' Returns Nothing. Rows are created explicitly in the Add and driver handlers instead.
    ''' </summary>
    Protected Overrides Function GetNewDataContainer() As LapAnalysisScoreboardDataContainer
        Return Nothing
    End Function

    ''' <summary>
    ''' Columns use the standard sector set. Every UpdateSectorListElement call in this class also
    ''' writes into the standard sector type, whichever time mode the value came from.
    ''' </summary>
    Protected Overrides Function GetSectorListColumns() As Enums.eSectorTypes
        Return Enums.eSectorTypes.standard
    End Function


    ''' <summary>
    ''' Handles CarUIUpdateMessage.
    ''' </summary>
    Public Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage)
        ' On Add, a car whose ID is already known is ignored. Otherwise a lap container is
        ' created, using the message ItemID as both car ID and car number, and is registered with
        ' the car list, the car manager and the scoreboard.
        Select Case aMessage.CarMessageType
            Case CarUIUpdateMessage.MessageType.Add
                For Each lCar As BaseUICar In myListOfCars
                    If lCar.CarID = aMessage.ItemID Then
                        Exit Sub
                    End If
                Next

                Dim lNewCar As New LapAnalysisScoreboardDataContainer(aMessage.ItemID, aMessage.CarColor, aMessage.CategoryString, myDisplayMode <> eLapAnalysisScoreboardDisplayMode.Time)
                lNewCar.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer
                lNewCar.DriverName = ""
                lNewCar.CarNumber = aMessage.ItemID


                ' For each sector, adds a car-level BestLap slot holding Double.MaxValue when that
                ' key is missing. Passes of the outer loop after the first find the keys already
                ' present and add nothing.
                For Each lTimeMode As eLapAnalysisScoreboardTimeMode In [Enum].GetValues(GetType(eLapAnalysisScoreboardTimeMode)).Cast(Of eLapAnalysisScoreboardTimeMode)

                    For Each lSector As String In mySectorsList

                        If Not BestTimesDictionary.ContainsKey(New CarNumberSectorNameDriverNameAndTimeMode(aMessage.ItemID, lSector, Nothing, eLapAnalysisScoreboardTimeMode.BestLap)) Then
                            BestTimesDictionary.Add(New CarNumberSectorNameDriverNameAndTimeMode(aMessage.ItemID, lSector, Nothing, eLapAnalysisScoreboardTimeMode.BestLap), Double.MaxValue)
                        End If

                    Next
                Next

                myListOfCars.Add(lNewCar)
                myUICarManager.AddCar(lNewCar)

                AddNewItem(lNewCar)

                ' Recomputed so that a newly added reference car, or a new fastest row, gets its
                ' delta columns.
                UpdateDeltaToReferenceMode()

            ' Quit and Removed do not delete rows. They update the colour, and possibly the
            ' category, on the stored car and on every row carrying that car ID, lap and driver
            ' rows alike.
            Case CarUIUpdateMessage.MessageType.Quit, CarUIUpdateMessage.MessageType.Removed
                For Each lCar As BaseUICar In myListOfCars
                    If lCar.CarID = aMessage.ItemID Then

                        lCar.CarColor = aMessage.CarColor
                        ' The category is overwritten only when the message's category string
                        ' differs from the literal tested here. Otherwise the existing category is
                        ' kept and only the colour changes.
                        If aMessage.CategoryString <> "%^&*&^%" Then
                            lCar.CategoryID = aMessage.CategoryString
                        End If
                        For Each lItem As LapAnalysisScoreboardDataContainer In myList
                            If lItem.CarID = lCar.CarID Then
                                lItem.CarColor = lCar.CarColor
                                If aMessage.CategoryString <> "%^&*&^%" Then
                                    lItem.Category = aMessage.CategoryString
                                End If
                            End If
                        Next

                        Exit Sub

                    End If

                Next
        End Select

    End Sub

    ''' <summary>
    ''' Handles DriverUIUpdateMessage.
    ''' </summary>
    Public Sub HandleDriverUIUpdateMessage(aMessage As DriverUIUpdateMessage)
        ' Driver rows are created only for the reference car. A driver whose ID already has a
        ' driver row in myList is skipped. A car missing from myListOfCars gets no row.
        If aMessage.ItemID = ReferenceCarID Then
            For Each lDriver As LapAnalysisScoreboardDataContainer In myList
                If lDriver.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.DriverContainer AndAlso lDriver.DriverID = aMessage.DriverName Then
                    Exit Sub
                End If
            Next
            For Each lCar As BaseUICar In myListOfCars
                If (lCar.CarID = aMessage.ItemID) Then
                    ' The driver row copies the colour and category of the stored car, not values
                    ' from the message, and shares the car's ID so the ID-based lookups in the
                    ' other handlers match it.
                    Dim lNewDriver As New LapAnalysisScoreboardDataContainer(lCar.CarID, lCar.CarColor, lCar.CategoryID, myDisplayMode <> eLapAnalysisScoreboardDisplayMode.Time)

                    lNewDriver.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.DriverContainer
                    lNewDriver.DriverName = aMessage.DriverName
                    lNewDriver.CarNumber = aMessage.ItemID

                    AddNewItem(lNewDriver)

                    Exit Sub
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Handles CategoryUIUpdateMessage.
    ''' </summary>
    Public Sub HandleCategoryUIUpdateMessage(message As CategoryUIUpdateMessage)
        ' Category colours are held by the car manager, which the grid uses when it paints rows.
        myUICarManager.SetCategoryColour(message.ItemID, message.CategoryColour)
    End Sub

    ''' <summary>
    ''' Handles BestLapUIUpdateMessage.
    ''' </summary>
    Public Sub HandleBestLapUIUpdateMessage(aMessage As BestLapUIUpdateMessage)

        ' Relies on enum order: every best type at or above CarBestLap takes the car branch. Only
        ' an exact DriverBestLap takes the driver branch, and any lower value is ignored.
        If aMessage.BestType >= Core.Definitions.Enums.eBestType.CarBestLap Then

            If aMessage.BestLapBestSectorsInformation IsNot Nothing Then
                ' Each sector time from the best lap is stored at car level under the BestLap
                ' mode. The cell is updated when the grid is showing BestLap. When a best driver
                ' is named, the same time is also stored under that driver.
                For Each lSector In aMessage.BestLapBestSectorsInformation.SectorTimesFromBestLap
                    HandleNewBestSector(aMessage.CarID, lSector.SectorName, Nothing, lSector.SectorTime, eLapAnalysisScoreboardTimeMode.BestLap, Me.TimeMode)

                    If aMessage.BestDriver IsNot Nothing AndAlso aMessage.BestDriver <> "" Then
                        'Best sector for driver based on when the car set their best sector.
                        HandleNewBestSector(aMessage.CarID, lSector.SectorName, aMessage.BestDriver, lSector.SectorTime, eLapAnalysisScoreboardTimeMode.BestLap, Me.TimeMode)
                    End If
                Next
            End If

            ' Only the first lap container for the car is updated. Its driver name becomes the
            ' best driver, and the lap time is stored under "Best Lap" at car level and for that
            ' driver.
            For Each lItem As LapAnalysisScoreboardDataContainer In myList.OriginalList
                If lItem.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer AndAlso lItem.CarID = aMessage.CarID Then

                    lItem.DriverName = aMessage.BestDriver

                    UpdateSector(aMessage.CarID, aMessage.LapTime, "Best Lap", Nothing, eLapAnalysisScoreboardTimeMode.BestLap)

                    UpdateSector(aMessage.CarID, aMessage.LapTime, "Best Lap", lItem.DriverName, eLapAnalysisScoreboardTimeMode.BestLap)


                    ' Non-positive lap times are stored in the dictionary but never written into
                    ' the visible cell.
                    If Me.TimeMode = eLapAnalysisScoreboardTimeMode.BestLap AndAlso aMessage.LapTime > 0 Then
                        UpdateTimeDataTypeValue(lItem.BestLapTime, lItem, NameOf(lItem.BestLapTime), aMessage.LapTime)
                        myDGV.Invalidate()
                    End If


                    Exit For
                End If
            Next


            ' Runs once per message, even when no lap container for the car was found, because the
            ' car's new best lap can change the reference car's rank.
            FullRefreshOfPositionsForReference()

        ElseIf aMessage.BestType = Core.Definitions.Enums.eBestType.DriverBestLap Then

            ' A driver best stores each sector time under the driver key, through the car's lap
            ' container. Only the matching driver row's lap cell is then updated.
            If aMessage.BestLapBestSectorsInformation IsNot Nothing Then
                For Each lSector In aMessage.BestLapBestSectorsInformation.SectorTimesFromBestLap
                    HandleNewBestSector(aMessage.CarID, lSector.SectorName, aMessage.BestDriver, lSector.SectorTime, eLapAnalysisScoreboardTimeMode.BestLap, Me.TimeMode)
                Next
            End If

            For Each lItem As LapAnalysisScoreboardDataContainer In myList.OriginalList
                ' A driver row must match on car ID and on DriverID equal to the message's best
                ' driver. Rows of other drivers of the same car are untouched.
                If lItem.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.DriverContainer AndAlso lItem.CarID = aMessage.CarID AndAlso lItem.DriverID = aMessage.BestDriver Then

                    If aMessage.BestLapBestSectorsInformation IsNot Nothing Then
                        For Each lSector In aMessage.BestLapBestSectorsInformation.SectorTimesFromBestLap
                            ' Stores each sector under the driver's key for BestLap mode, so
                            ' RefreshBestSectorTime can later restore the driver row's sectors
                            ' from them.
                            UpdateSector(aMessage.CarID, lSector.SectorTime, lSector.SectorName, aMessage.BestDriver, eLapAnalysisScoreboardTimeMode.BestLap)
                        Next
                    End If


                    lItem.DriverName = aMessage.BestDriver

                    UpdateSector(aMessage.CarID, aMessage.LapTime, "Best Lap", lItem.DriverName, eLapAnalysisScoreboardTimeMode.BestLap)


                    If Me.TimeMode = eLapAnalysisScoreboardTimeMode.BestLap AndAlso aMessage.LapTime > 0 Then
                        UpdateTimeDataTypeValue(lItem.BestLapTime, lItem, NameOf(lItem.BestLapTime), aMessage.LapTime)
                        myDGV.Invalidate()
                    End If

                    Exit For

                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Finds the first lap container whose CarNumber equals aCarID and stores the time under the
    ''' given key. When timeMode is the mode on display, it also writes the cell. If no such row
    ''' exists, nothing is stored at all.
    ''' </summary>
    Public Sub HandleNewBestSector(aCarID As String, aSectorName As String, aDriverName As String, aTime As Double, timeMode As eLapAnalysisScoreboardTimeMode, currentScoreboardTimeMode As eLapAnalysisScoreboardTimeMode)
        For Each lItem In myList.OriginalList
            If lItem.CarNumber = aCarID AndAlso lItem.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer Then
                UpdateSector(aCarID, aTime, aSectorName, aDriverName, timeMode)


                If timeMode = currentScoreboardTimeMode Then
                    ' A "Best Lap" entry with a positive time goes to the lap cell. Any other
                    ' name, including "Best Lap" with a non-positive time, goes through the sector
                    ' lookup below.
                    If aSectorName = "Best Lap" AndAlso aTime > 0 Then
                        UpdateTimeDataTypeValue(lItem.BestLapTime, lItem, NameOf(lItem.BestLapTime), aTime)
                    Else
                        ' Locates the sector by name to get its index. If no sector has that name,
                        ' the item is Nothing and the index is whatever IndexOf returns for it.
                        Dim lSectorCorrelationItem As SectorCorrelationItem = lItem.SectorList.Where(Function(x) x.SectorName = aSectorName).FirstOrDefault
                        Dim lSectorIndex As Integer = lItem.SectorList.IndexOf(lSectorCorrelationItem)
                        UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList, aSectorName, lSectorIndex, Enums.eSectorTypes.standard, aTime)
                    End If
                    myDGV.Invalidate()
                End If


                Exit For
            End If
        Next

    End Sub

    Public Sub HandleBestSectorUIUpdateMessage(aMessage As BestSectorUIUpdateMessage)

        ' These start at the enum's default value. A TimeMode or message SectorType not listed
        ' below leaves them at that default, which then takes part in the comparisons that follow.
        Dim lCurrentSectorType As Enums.eSectorTypes = Nothing
        Dim lLapTimeMode As eLapAnalysisScoreboardTimeMode = Nothing


        ' Maps the displayed time mode to the sector type it shows. For example, TimeMode XBest
        ' maps to eSectorTypes.XBest, so only XBest sector messages reach the visible cells.
        Select Case Me.TimeMode
            Case eLapAnalysisScoreboardTimeMode.BestTheo
                lCurrentSectorType = Enums.eSectorTypes.best
            Case eLapAnalysisScoreboardTimeMode.XBest
                lCurrentSectorType = Enums.eSectorTypes.XBest
            Case eLapAnalysisScoreboardTimeMode.XPercentBest
                lCurrentSectorType = Enums.eSectorTypes.XPercentBest
            Case eLapAnalysisScoreboardTimeMode.XInX
                lCurrentSectorType = Enums.eSectorTypes.XInX
        End Select

        ' Maps the message's sector type back to the time mode under which its values are stored
        ' in the dictionary.
        Select Case aMessage.SectorType
            Case Enums.eSectorTypes.best
                lLapTimeMode = eLapAnalysisScoreboardTimeMode.BestTheo
            Case Enums.eSectorTypes.XBest
                lLapTimeMode = eLapAnalysisScoreboardTimeMode.XBest
            Case Enums.eSectorTypes.XPercentBest
                lLapTimeMode = eLapAnalysisScoreboardTimeMode.XPercentBest
            Case Enums.eSectorTypes.XInX
                lLapTimeMode = eLapAnalysisScoreboardTimeMode.XInX
        End Select

        ' Car-level bests. The element at index 3 is written as the car's "Best Lap" on every pass
        ' of the loop until the car's row is found; repeated writes store the same value.
        If aMessage.BestType >= Core.Definitions.Enums.eBestType.CarBestLap Then

            For Each lDriver As LapAnalysisScoreboardDataContainer In myList.OriginalList

                ' The element is used only when the array has more than three entries and the
                ' value is positive and not Double.MaxValue.
                If aMessage.NewTheoreticalBestLap.Count > 3 AndAlso aMessage.NewTheoreticalBestLap(3) <> Double.MaxValue AndAlso aMessage.NewTheoreticalBestLap(3) > 0 Then

                    HandleNewBestSector(aMessage.CarID, "Best Lap", Nothing, aMessage.NewTheoreticalBestLap(3), lLapTimeMode, Me.TimeMode)

                End If

                If lDriver.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer AndAlso lDriver.CarID = aMessage.CarID Then

                    UpdateSector(aMessage.CarID, aMessage.SectorTime, aMessage.SectorName, Nothing, lLapTimeMode)

                    ' A sector type that is not on display makes the method return entirely, so
                    ' the driver-level section below is also skipped for this message.
                    If aMessage.SectorType = lCurrentSectorType Then
                        ' For the reference car, the message is queued rather than shown.
                        ' HandleLapUIUpdateMessage applies the queue when the lap completes, so
                        ' the reference row's best sectors change only at lap end.
                        If lDriver.CarID = myReferenceCarID Then
                            lDriver.ListOfBestSectorMessage.Add(aMessage)
                        Else
                            UpdateSectorListElement(lDriver, NameOf(lDriver.SectorList), lDriver.GetSectorList, aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.SectorTime)

                            ' Another car's new best can shift the reference car's sector ranks,
                            ' so ranks are recomputed before repainting.
                            RefreshSectorsPositionsForReference()

                            myDGV.Invalidate()
                        End If
                    Else
                        Exit Sub
                    End If
                    Exit For
                End If
            Next

        End If

        ' Driver-level pass, for the reference car only. The element at index 2, under the same
        ' length and range checks, is written as "Best Lap" for the driver and also at car level.
        If aMessage.CarID = myReferenceCarID AndAlso aMessage.BestType >= Core.Definitions.Enums.eBestType.DriverBestLap Then

            For Each lDriver In myList.OriginalList
                If aMessage.NewTheoreticalBestLap.Count > 3 AndAlso aMessage.NewTheoreticalBestLap(2) <> Double.MaxValue AndAlso aMessage.NewTheoreticalBestLap(2) > 0 Then
                    HandleNewBestSector(aMessage.CarID, "Best Lap", aMessage.BestDriver, aMessage.NewTheoreticalBestLap(2), lLapTimeMode, Me.TimeMode)

                    UpdateSector(aMessage.CarID, aMessage.NewTheoreticalBestLap(2), "Best Lap", Nothing, lLapTimeMode)
                End If

                ' The driver row's sector cell is written regardless of the displayed TimeMode.
                ' The dictionary entry is stored under the mode taken from the message's sector
                ' type.
                If lDriver.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.DriverContainer AndAlso lDriver.CarID = aMessage.CarID AndAlso lDriver.DriverID = aMessage.BestDriver Then
                    UpdateSector(aMessage.CarID, aMessage.SectorTime, aMessage.SectorName, lDriver.DriverID, lLapTimeMode)
                    UpdateSectorListElement(lDriver, NameOf(lDriver.SectorList), lDriver.GetSectorList, aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.SectorTime)
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Handles message reporting best X time.
    ''' </summary>
    Public Sub HandleBestXUIUpdateMessage(aMessage As XBestAverageUIUpdateMessage)

        ' Handles X-best averages. Each calculation type maps to one time mode: XBest to XBest,
        ' XBestPercent to XPercentBest, InX to XInX. The value is always stored in the dictionary,
        ' and the cell is written only when that mode is on display.
        If aMessage.CompetitorLevel = Enums.eCompetitorLevel.Car Then
            If aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.Lap OrElse aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.Sector Then
                For Each lItem As LapAnalysisScoreboardDataContainer In myList.OriginalList

                    ' Car-level values go to the car's lap container with car-level keys. A driver
                    ' row matching the car and driver ID receives the value under the driver's
                    ' key.
                    If lItem.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer AndAlso lItem.CarID = aMessage.ItemID Then

                        Dim lSectorName As String = aMessage.SectorName

                        ' Lap averages are first stored under "Best Lap". The block that follows
                        ' then stores the value again under the message's own SectorName, for lap
                        ' and sector values alike.
                        If aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.Lap Then
                            lSectorName = "Best Lap"
                            If aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest Then
                                UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, Nothing, eLapAnalysisScoreboardTimeMode.XBest)

                                If TimeMode = eLapAnalysisScoreboardTimeMode.XBest Then
                                    UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                    myDGV.Invalidate()
                                End If
                            ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent Then
                                UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, Nothing, eLapAnalysisScoreboardTimeMode.XPercentBest)
                                If TimeMode = eLapAnalysisScoreboardTimeMode.XPercentBest Then
                                    UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                    myDGV.Invalidate()
                                End If
                            ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.InX Then
                                UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, Nothing, eLapAnalysisScoreboardTimeMode.XInX)
                                If TimeMode = eLapAnalysisScoreboardTimeMode.XInX Then
                                    UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                    myDGV.Invalidate()
                                End If
                            End If
                        End If

                        If aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest Then
                            UpdateSector(aMessage.ItemID, aMessage.AverageValue, aMessage.SectorName, Nothing, eLapAnalysisScoreboardTimeMode.XBest)
                            If TimeMode = eLapAnalysisScoreboardTimeMode.XBest Then
                                UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                myDGV.Invalidate()
                            End If

                        ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent Then
                            UpdateSector(aMessage.ItemID, aMessage.AverageValue, aMessage.SectorName, Nothing, eLapAnalysisScoreboardTimeMode.XPercentBest)
                            If TimeMode = eLapAnalysisScoreboardTimeMode.XPercentBest Then
                                UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                myDGV.Invalidate()
                            End If
                        ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.InX Then
                            UpdateSector(aMessage.ItemID, aMessage.AverageValue, aMessage.SectorName, Nothing, eLapAnalysisScoreboardTimeMode.XInX)
                            If TimeMode = eLapAnalysisScoreboardTimeMode.XInX Then
                                UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                myDGV.Invalidate()
                            End If
                        End If

                    ElseIf lItem.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.DriverContainer AndAlso lItem.CarID = aMessage.ItemID AndAlso lItem.DriverID = aMessage.DriverID Then

                        Dim lSectorName As String = aMessage.SectorName

                        If aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.Lap Then
                            lSectorName = "Best Lap"
                            If aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest Then
                                UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XBest)
                                If TimeMode = eLapAnalysisScoreboardTimeMode.XBest Then
                                    UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                    myDGV.Invalidate()
                                End If
                            ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent Then
                                UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XPercentBest)
                                If TimeMode = eLapAnalysisScoreboardTimeMode.XPercentBest Then
                                    UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                    myDGV.Invalidate()
                                End If
                            ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.InX Then
                                UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XInX)
                                If TimeMode = eLapAnalysisScoreboardTimeMode.XInX Then
                                    UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                    myDGV.Invalidate()
                                End If
                            End If
                        End If

                        If aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest Then
                            UpdateSector(aMessage.ItemID, aMessage.AverageValue, aMessage.SectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XBest)

                            If TimeMode = eLapAnalysisScoreboardTimeMode.XBest Then
                                UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                myDGV.Invalidate()
                            End If

                        ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent Then
                            UpdateSector(aMessage.ItemID, aMessage.AverageValue, aMessage.SectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XPercentBest)
                            If TimeMode = eLapAnalysisScoreboardTimeMode.XPercentBest Then
                                UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                myDGV.Invalidate()
                            End If
                        ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.InX Then
                            UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XInX)
                            If TimeMode = eLapAnalysisScoreboardTimeMode.XInX Then
                                UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                myDGV.Invalidate()
                            End If
                        End If

                    End If

                Next

            End If

        ElseIf aMessage.CompetitorLevel = Enums.eCompetitorLevel.Driver Then
            ' Driver-level averages match rows by car and driver ID without checking the row
            ' category, and every matching row is updated.
            If aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.Lap OrElse aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.Sector Then
                For Each lItem In myList.OriginalList
                    If lItem.CarID = aMessage.ItemID AndAlso lItem.DriverID = aMessage.DriverID Then

                        Dim lSectorName As String = aMessage.SectorName

                        If aMessage.ValueType = XBestAverageUIUpdateMessage.ValueTypeEnum.Lap Then
                            lSectorName = "Best Lap"
                            If aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest Then

                                UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XBest)

                                If TimeMode = eLapAnalysisScoreboardTimeMode.XBest Then
                                    UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                    myDGV.Invalidate()
                                End If
                            ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent Then
                                UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XPercentBest)
                                If TimeMode = eLapAnalysisScoreboardTimeMode.XPercentBest Then
                                    UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                    myDGV.Invalidate()
                                End If
                            ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.InX Then

                                UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XInX)

                                If TimeMode = eLapAnalysisScoreboardTimeMode.XInX Then
                                    UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                    myDGV.Invalidate()
                                End If
                            End If
                        End If

                        If aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBest Then
                            UpdateSector(aMessage.ItemID, aMessage.AverageValue, aMessage.SectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XBest)
                            If TimeMode = eLapAnalysisScoreboardTimeMode.XBest Then
                                UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                myDGV.Invalidate()
                            End If

                        ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.XBestPercent Then
                            UpdateSector(aMessage.ItemID, aMessage.AverageValue, aMessage.SectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XPercentBest)
                            If TimeMode = eLapAnalysisScoreboardTimeMode.XPercentBest Then
                                UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                myDGV.Invalidate()
                            End If
                        ElseIf aMessage.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.InX Then
                            UpdateSector(aMessage.ItemID, aMessage.AverageValue, lSectorName, lItem.DriverID, eLapAnalysisScoreboardTimeMode.XInX)
                            If TimeMode = eLapAnalysisScoreboardTimeMode.XInX Then
                                UpdateSectorListElement(lItem, NameOf(lItem.SectorList), lItem.GetSectorList(), lSectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.AverageValue)
                                myDGV.Invalidate()
                            End If
                        End If

                    End If
                Next

            End If

        End If


    End Sub

    ''' <summary>
    ''' Handles LapUIUpdateMessage.
    ''' </summary>
    Public Sub HandleLapUIUpdateMessage(aMessage As LapUIUpdateMessage)
        ' Lap completion for the reference car. The lap time goes to the Last row, the Current
        ' row's sectors are copied to Last and blanked, and best-sector messages queued for the
        ' reference car are applied.
        If aMessage.ItemID = myReferenceCarID Then
            Dim lLast As LapAnalysisScoreboardDataContainer = GetLast()
            Dim lCurrent As LapAnalysisScoreboardDataContainer = GetCurrent()

            lLast.DriverName = aMessage.DriverName
            ' Non-positive lap times leave the Last row's time and ranks unchanged, but the sector
            ' copy below still happens.
            If aMessage.Laptime > 0 Then
                UpdateTimeDataTypeValue(lLast.BestLapTime, lLast, NameOf(lLast.BestLapTime), aMessage.Laptime)

                RefreshBestLapPositionsForReference()
            End If


            ' Each current sector value is copied into the Last row at the same index. It is then
            ' reset to Double.MaxValue and marked current, ready for the next lap's sector
            ' messages.
            For Each lSectorItem As SectorCorrelationItem In lCurrent.SectorList
                lLast.SectorList.AddSectorTime(lSectorItem.SectorName, lSectorItem.SectorIndex, Enums.eSectorTypes.standard, lSectorItem.Value)

                lSectorItem.SetValue(Double.MaxValue)
                lSectorItem.SetCurrent(True)
            Next

            ' Applies every queued message to each row carrying the reference car's ID, and clears
            ' that row's queue afterwards so no message is applied twice.
            For Each lCar In myList.OriginalList

                If lCar.CarID = aMessage.ItemID Then
                    For Each lBestSectorMessage In lCar.ListOfBestSectorMessage

                        UpdateSectorListElement(lCar, NameOf(lCar.SectorList), lCar.GetSectorList, lBestSectorMessage.SectorName, lBestSectorMessage.SectorIndex, Enums.eSectorTypes.standard, lBestSectorMessage.SectorTime)
                    Next

                    RefreshSectorsPositionsForReference()

                    lCar.ListOfBestSectorMessage.Clear()
                End If
            Next


            myDGV.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes both the lap rank and the sector ranks of the reference car.
    ''' </summary>
    Private Sub FullRefreshOfPositionsForReference()
        RefreshBestLapPositionsForReference()
        RefreshSectorsPositionsForReference()
    End Sub

    ''' <summary>
    ''' Ranks the reference car's best lap among car rows. OverallPosition ranks across
    ''' OriginalList; any other mode ranks over what enumerating myList yields. Example: times 81.2,
    ''' 82.0 and 83.5 with the reference at 82.0 sort to index 1, giving position 2. A value absent
    ''' from the list would give position 0.
    ''' </summary>
    Private Sub RefreshBestLapPositionsForReference()
        Dim lQuery As IEnumerable(Of LapAnalysisScoreboardDataContainer)
        If myDisplayMode = eLapAnalysisScoreboardDisplayMode.OverallPosition Then
            lQuery = myList.OriginalList.Where(Function(x) x.SortCategory = Enums.eRowSortCategory.car)
        Else
            lQuery = myList.Where(Function(x) x.SortCategory = Enums.eRowSortCategory.car)
        End If

        ' Rows are matched by CarNumber. Without a row for the reference car, no rank is changed.
        Dim lRefCar As LapAnalysisScoreboardDataContainer = lQuery.FirstOrDefault(Function(x) x.CarNumber = myReferenceCarID)

        If Not lRefCar Is Nothing Then

            Dim lValues As List(Of Double) = lQuery.Select(Function(x) x.BestLapTime.Value).OrderBy(Function(y) y).ToList

            lRefCar.BestLapTime.UpdatePosition(lValues.IndexOf(lRefCar.BestLapTime.Value) + 1)
        End If
    End Sub

    ''' <summary>
    ''' Time mode shows plain values (NoReference). Every other display mode uses GlobalIdentifier,
    ''' for the lap item and each sector item of every row.
    ''' </summary>
    Private Sub SetCarsDisplayMode()
        Dim lRefDisplayMode As RefDisplayMode = RefDisplayMode.NoReference
        If myDisplayMode <> eLapAnalysisScoreboardDisplayMode.Time Then
            lRefDisplayMode = RefDisplayMode.GlobalIdentifier
        End If


        For Each lCar In myList.OriginalList
            lCar.BestLapTime.UpdateRefDisplayMode(lRefDisplayMode)

            For Each lSectorItem In lCar.GetSectorList
                lSectorItem.UpdateRefDisplayMode(lRefDisplayMode)
            Next
        Next

        myDGV.Invalidate()
    End Sub

    ''' <summary>
    ''' For each sector of the reference car, reads that sector index from every car row, sorts the
    ''' values ascending and sets the reference rank to the 1-based index of its own value. Example:
    ''' values 30.1, 29.8 and 31.0 with the reference at 30.1 give position 2. Every car row must
    ''' have an item at that index.
    ''' </summary>
    Private Sub RefreshSectorsPositionsForReference()
        'Update all other sectors for current reference lap
        Dim lQuery As IEnumerable(Of LapAnalysisScoreboardDataContainer)

        If myDisplayMode = eLapAnalysisScoreboardDisplayMode.OverallPosition Then
            lQuery = myList.OriginalList.Where(Function(x) x.SortCategory = Enums.eRowSortCategory.car)
        Else
            lQuery = myList.Where(Function(x) x.SortCategory = Enums.eRowSortCategory.car)
        End If


        Dim lRefCar As LapAnalysisScoreboardDataContainer = lQuery.FirstOrDefault(Function(x) x.CarNumber = myReferenceCarID)
        If Not lRefCar Is Nothing Then

            For Each Item As SectorCorrelationItem In lRefCar.GetSectorList()

                Dim lValues As List(Of Double) = lQuery.Select(Function(x) x.GetSectorList()(Item.SectorIndex).Value).OrderBy(Function(y) y).ToList

                Item.UpdatePosition(lValues.IndexOf(Item.Value) + 1)

            Next

            myDGV.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Rewrites every lap and driver row from the dictionary for the given mode. Lap containers use
    ''' car-level keys; driver rows use their DriverName as the driver key. A sector's index is its
    ''' position in mySectorsList.
    ''' </summary>
    Public Sub RefreshBestSectorTime(timeMode As eLapAnalysisScoreboardTimeMode)


        For Each lDriver As LapAnalysisScoreboardDataContainer In myList.OriginalList
            If lDriver.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer Then
                Dim lSectorCount As Integer = 0
                For Each lSector As String In mySectorsList

                    Dim lNewBest As Double = GetBestTime(timeMode, lDriver.CarID, lSector, Nothing)

                    ' GetBestTime returns -1 for a missing or unset entry, so only positive times
                    ' overwrite a cell.
                    If lNewBest > 0 Then
                        UpdateSectorListElement(lDriver, NameOf(lDriver.SectorList), lDriver.GetSectorList, lSector, lSectorCount, Enums.eSectorTypes.standard, lNewBest)
                    End If

                    lSectorCount = lSectorCount + 1
                Next

                Dim lNewBestLap = GetBestTime(timeMode, lDriver.CarID, "Best Lap", Nothing)
                If lNewBestLap > 0 Then
                    UpdateTimeDataTypeValue(lDriver.BestLapTime, lDriver, NameOf(lDriver.BestLapTime), lNewBestLap)
                End If
            ElseIf lDriver.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.DriverContainer Then
                Dim lSectorCount As Integer = 0
                For Each lSector As String In mySectorsList

                    Dim lNewBest As Double = GetBestTime(timeMode, lDriver.CarID, lSector, lDriver.DriverName)

                    If lNewBest > 0 Then
                        UpdateSectorListElement(lDriver, NameOf(lDriver.SectorList), lDriver.GetSectorList, lSector, lSectorCount, Enums.eSectorTypes.standard, lNewBest)
                    End If

                    lSectorCount = lSectorCount + 1
                Next

                Dim lNewBestLap = GetBestTime(timeMode, lDriver.CarID, "Best Lap", lDriver.DriverName)
                If lNewBestLap > 0 Then
                    UpdateTimeDataTypeValue(lDriver.BestLapTime, lDriver, NameOf(lDriver.BestLapTime), lNewBestLap)
                End If
            End If
        Next

        myDGV.Invalidate()
    End Sub


    ''' <summary>
    ''' Inserts or overwrites without comparing times. Whatever arrives last for a key is kept, so
    ''' the callers decide what counts as best.
    ''' </summary>
    Public Sub UpdateSector(carID As String, time As Double, sectorName As String, driverName As String, mode As eLapAnalysisScoreboardTimeMode)
        Dim lKey As New CarNumberSectorNameDriverNameAndTimeMode(carID, sectorName, driverName, mode)
        If myBestTimesDictionary.ContainsKey(lKey) Then
            myBestTimesDictionary(lKey) = time
        Else
            myBestTimesDictionary.Add(lKey, time)
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 both when the key is missing and when it still holds the Double.MaxValue seed.
    ''' Callers test for a value above 0.
    ''' </summary>
    Public Function GetBestTime(currentMode As eLapAnalysisScoreboardTimeMode, carID As String, sectorName As String, driverName As String) As Double
        Dim lKey As New CarNumberSectorNameDriverNameAndTimeMode(carID, sectorName, driverName, currentMode)
        If myBestTimesDictionary.ContainsKey(lKey) AndAlso myBestTimesDictionary(lKey) <> Double.MaxValue Then
            Return myBestTimesDictionary(lKey)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' A filter change alters which rows are enumerated by myList, so ranks are recomputed whenever
    ''' positions are on display.
    ''' </summary>
    Public Overrides Sub UpdateFilter(sender As Object, e As EventArgs)
        MyBase.UpdateFilter(sender, e)

        If myDisplayMode <> eLapAnalysisScoreboardDisplayMode.Time Then
            FullRefreshOfPositionsForReference()
        End If

    End Sub

    ''' <summary>
    ''' Returns the field directly; it is set by AddDefaultRows.
    ''' </summary>
    Private Function GetLast() As LapAnalysisScoreboardDataContainer
        Return myLastLapRow
    End Function

    ''' <summary>
    ''' Searches the rows that enumerating myList yields for the Current row. Returns Nothing if no
    ''' such row is found there.
    ''' </summary>
    Private Function GetCurrent() As LapAnalysisScoreboardDataContainer
        For Each lItem In myList
            If lItem.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.CurrentLap Then
                Return lItem
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Handles SectorUIUpdateMessage.
    ''' </summary>
    Public Sub HandleSectorUIUpdateMessage(aMessage As SectorUIUpdateMessage)
        ' Only standard sector times of the reference car reach the Current row. The driver name
        ' on the message is copied with each one.
        If aMessage.ItemID = myReferenceCarID AndAlso aMessage.SectorMode = Enums.eSectorTypes.standard Then
            Dim lCurrent As LapAnalysisScoreboardDataContainer = GetCurrent()
            lCurrent.DriverName = aMessage.DriverName

            UpdateSectorListElement(lCurrent, NameOf(lCurrent.SectorList), lCurrent.SectorList, aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.standard, aMessage.SectorTime)

        End If
    End Sub

    ''' <summary>
    ''' Passes the options to the grid first, then to the inherited options handler.
    ''' </summary>
    Public Sub HandleOptionsUIMessage(anOptionsUIMessage As UserOptionsUIUpdateMessage)
        myDGV.HandleOptionsUIMessage(anOptionsUIMessage)

        HandleUserOptionsUIUpdateMessage(anOptionsUIMessage)

    End Sub

    ''' <summary>
    ''' After the base reset, clears the known cars and colour state and re-adds the fixed rows.
    ''' BestTimesDictionary is not cleared here.
    ''' </summary>
    Public Overrides Sub HandleResetUIUpdateMessage()
        MyBase.HandleResetUIUpdateMessage()

        myListOfCars.Clear()
        myUICarManager.Reset()

        AddDefaultRows()


    End Sub

    ''' <summary>
    ''' Only category positions are used. Every row of the car, lap or driver, is marked as class
    ''' leader exactly when its position is 1.
    ''' </summary>
    Public Sub PositionUIUpdateMessage(message As PositionUIUpdateMessage)
        If message.PosType = Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage.PositionType.Category Then
            For Each lItem As LapAnalysisScoreboardDataContainer In myList.OriginalList
                If lItem.CarID = message.ItemID Then
                    lItem.IsClassLeader = (message.Position = 1)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds mySectorsList from the track's on-track sectors in track order. Each row then
    ''' receives its own copy of the names, and the dictionary is reseeded with Double.MaxValue for
    ''' every time mode and sector.
    ''' </summary>
    Public Overrides Sub HandleTrackUIUpdateMessage(aMessage As TrackUIUpdateMessage)

        mySectorsList = New List(Of String)

        For Each lSector As DataContainers.SectorInfo In aMessage.TrackDefinition.ListOfOnTrackSectors
            mySectorsList.Add(lSector.SectorName)
        Next


        For Each lItem As LapAnalysisScoreboardDataContainer In myList.OriginalList
            ' mySectorsList was just replaced by a new list, so this reference check passes for
            ' any row still holding a different list instance.
            If Not lItem.SectorListString Is mySectorsList Then

                lItem.SectorListString = New List(Of String)
                lItem.SectorListString.AddRange(mySectorsList)


                ' The dictionary is replaced inside the loop, once per row that takes this branch.
                ' Every stored time is discarded, including seeds just added for earlier rows.
                BestTimesDictionary = New Dictionary(Of CarNumberSectorNameDriverNameAndTimeMode, Double)
                For Each lTimeMode As eLapAnalysisScoreboardTimeMode In [Enum].GetValues(GetType(eLapAnalysisScoreboardTimeMode)).Cast(Of eLapAnalysisScoreboardTimeMode)

                    For Each lSector As String In mySectorsList

                        Dim lKey As New CarNumberSectorNameDriverNameAndTimeMode(lItem.CarID, lSector, Nothing, lTimeMode)
                        BestTimesDictionary.Add(lKey, Double.MaxValue)
                    Next
                Next

            End If

        Next

        ' The base handling runs after the sector names and dictionary are in place. The delta
        ' base is recomputed last, on the updated rows.
        MyBase.HandleTrackUIUpdateMessage(aMessage)

        UpdateDeltaToReferenceMode()
    End Sub


    ''' <summary>
    ''' New sector items get the GlobalIdentifier display mode when positions are shown, matching
    ''' what SetCarsDisplayMode applies to existing items.
    ''' </summary>
    Protected Overrides Sub ApplyTrackMessageToSingleElement(aTrackMessage As TrackUIUpdateMessage, aSectorList As SectorList2)
        MyBase.ApplyTrackMessageToSingleElement(aTrackMessage, aSectorList)

        If myDisplayMode <> eLapAnalysisScoreboardDisplayMode.Time Then
            For Each lSectorItem In aSectorList
                lSectorItem.UpdateRefDisplayMode(RefDisplayMode.GlobalIdentifier)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes the reference car, reference mode, time mode, last-lap flag and display mode under
    ''' one child element, named so LoadFromXML can find it.
    ''' </summary>
    Public Overrides Sub SaveToXML(parentXMLElement As System.Xml.XmlElement)
        MyBase.SaveToXML(parentXMLElement)

        Dim doc As System.Xml.XmlDocument = parentXMLElement.OwnerDocument

        Dim lNewElement As System.Xml.XmlElement = doc.CreateElement("LapAnalysisScoreboard")

        Helpers.XMLHelperFunctions.WriteToXML(doc, "ReferenceCar", myReferenceCarID, lNewElement)

        Helpers.XMLHelperFunctions.WriteToXML(doc, "ScoreboardReferenceMode", Me.ScoreboardReferenceMode, lNewElement)

        Helpers.XMLHelperFunctions.WriteToXML(doc, "TimeMode", Me.TimeMode, lNewElement)

        Helpers.XMLHelperFunctions.WriteToXML(doc, "ShowLastLap", myShowLastLap, lNewElement)

        Helpers.XMLHelperFunctions.WriteToXML(doc, "DisplayMode", Me.DisplayMode, lNewElement)


        parentXMLElement.AppendChild(lNewElement)

    End Sub

    ''' <summary>
    ''' Each known child is applied through its property setter, so loading triggers refreshes,
    ''' events and delta updates in the order the children appear in the file.
    ''' </summary>
    Public Overrides Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement)
        MyBase.LoadFromXML(parentXMLElement)

        For Each lChildNode As System.Xml.XmlNode In parentXMLElement.ChildNodes

            If lChildNode.Name = "LapAnalysisScoreboard" Then
                For Each lChild As System.Xml.XmlNode In lChildNode.ChildNodes
                    Select Case lChild.Name
                        Case "ReferenceCar"
                            Me.ReferenceCarID = lChild.InnerText
                        ' An older boolean setting, mapped to either ReferenceCar or None.
                        Case "DeltaToRefernceEnabled"
                            'No longer applicable since making reference car mode apply to all scoreboards.
                            If CBool(lChild.InnerText) Then
                                Me.ScoreboardReferenceMode = eLapAnalysisScoreboardReferenceMode.ReferenceCar
                            Else
                                Me.ScoreboardReferenceMode = eLapAnalysisScoreboardReferenceMode.None
                            End If
                        Case "ScoreboardReferenceMode"
                            ' Enum settings are parsed with CInt, so their stored text must be
                            ' numeric or the conversion throws.
                            Me.ScoreboardReferenceMode = CType(CInt(lChild.InnerText), eLapAnalysisScoreboardReferenceMode)
                        Case "TimeMode"
                            Me.TimeMode = CType(CInt(lChild.InnerText), eLapAnalysisScoreboardTimeMode)
                        Case "ShowLastLap"
                            Me.ShowLastLap = CBool(lChild.InnerText)
                        Case "DisplayMode"
                            Me.DisplayMode = CType(CInt(lChild.InnerText), eLapAnalysisScoreboardDisplayMode)
                    End Select
                Next

            End If

        Next

    End Sub

#End Region

End Class
