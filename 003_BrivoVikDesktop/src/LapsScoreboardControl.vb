' Shows one car's laps in a scoreboard grid, one row per lap number, and fills the rows from UI
' update messages passed to its public Handle methods. Most handlers go through GetRow, which
' finds the row for a lap number or adds rows up to it, then write times, sectors, pit data,
' driver and status into it. Best-lap, best-sector and speed-trap messages for this car or for
' other cars run DegradeAllBests on a single column and then repaint only that column. Editing a
' row's comments raises LapCommentsUpdated, and the handler appends an SQL update and a UI message
' to the two broadcast lists the constructor receives. When ShowFutureLaps is on, estimated-race
' messages fill rows after the last completed lap and flag them IsRealLap = False; GetRow turns
' such a row back into a real one when live data reaches it.
Imports System.Runtime.CompilerServices
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports NLog

''' <summary>
''' Gives CarScoreboardList and CarScoreboardDGV to the generic base scoreboard, which holds the
''' shared update, best-marking and sector-column logic these handlers call through MyBase.
''' </summary>
Public Class LapsScoreboardControl
    Inherits WinFormsControls.Scoreboards.BaseScoreboardControl(Of CarScoreboardDataContainer)
    ''' <summary>
    ''' Shared by every instance, and used here only by ResetBS to record failures when the scroll
    ''' position is restored.
    ''' </summary>
    Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

#Region "Private member variables"
    ''' <summary>
    ''' The rows of this grid. Lookups search OriginalList, while the scroll arithmetic uses the
    ''' list's own indexes.
    ''' </summary>
    Private myList As CarScoreboardList
    Private myScoreboardDGV As CarScoreboardDGV
    ''' <summary>
    ''' Supplied by the caller, which keeps ownership. This control only appends to it, adding a
    ''' LapCommentsUIUpdateMessage for each comment edit.
    ''' </summary>
    Private myListOfUIUpdateMessagesForBroadcast As List(Of IUIUpdateMessage)
    ''' <summary>
    ''' Supplied by the caller. Each comment edit appends one DbUpdateMessage that carries the SQL
    ''' text and its named parameters.
    ''' </summary>
    Private myListOfDbMessagesForBroadcast As List(Of IUIDbMessage)
    ''' <summary>
    ''' Maps a driver ID to the name shown in the grid. GetDriverReportNameFromID uses the ID itself
    ''' when there is no entry.
    ''' </summary>
    Private myDriverReportNameDictionary As Dictionary(Of String, String)
    ''' <summary>
    ''' Filled by HandleStintTyresUIUpdateMessage. Lap and sector messages read it to build the
    ''' row's four-tyre text for their stint.
    ''' </summary>
    Private myDictOfStintTyreSet As Dictionary(Of Guid, StintTyreSet)
    Private _CarID As String
    ''' <summary>
    ''' Stamped as the source on every comment UI message this control sends.
    ''' </summary>
    Private mySourceControlID As Guid
    Private myShowFutureLaps As Boolean = False

    ''' <summary>
    ''' Double.MaxValue means no offset has been set, and TimeOfDay is then shown exactly as it
    ''' arrives.
    ''' </summary>
    Private myUTCOffset As Double = Double.MaxValue

    ''' <summary>
    ''' Maps a pit-stop index to the lap number of its in-lap. The out-lap row is taken as that lap
    ''' number plus one.
    ''' </summary>
    Private myPitStopsLookup As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Maps a pit-stop index to its in-lap time, so a time that arrives before the pit message can
    ''' still be applied when the pit message comes.
    ''' </summary>
    Private myInlapsLookUp As New Dictionary(Of Integer, Double)
#End Region

    Public Property CarID As String
        Get
            Return _CarID
        End Get
        Set
            ' Uses an ordinal comparison, so setting the same ID again raises no change
            ' notification.
            If String.Equals(_CarID, Value, StringComparison.Ordinal) Then Return
            _CarID = Value
            OnPropertyChanged("CarID")
        End Set
    End Property

    Public Property ShowFutureLaps As Boolean
        Get
            Return myShowFutureLaps
        End Get
        Set(value As Boolean)
            If myShowFutureLaps <> value Then
                myShowFutureLaps = value
                OnPropertyChanged("ShowFutureLaps")
                ' Turning the option off removes the estimated rows at once. Turning it on shows
                ' nothing until the next estimate message arrives.
                If value = False Then
                    ClearFutureLaps()
                End If
            End If
        End Set
    End Property

    Public Property UtcOffset As Double
        Get
            Return myUTCOffset
        End Get
        Set(value As Double)
            ' Only laps that arrive later use the new offset. TimeOfDay values already in the grid
            ' are not recalculated.
            If myUTCOffset <> value Then
                myUTCOffset = value
                OnPropertyChanged("UtcOffset")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The list has to exist before the grid is built over it. Both must be handed to the base
    ''' class before its appearance options are applied and ResetBS binds the grid.
    ''' </summary>
    Public Sub New(ByVal aSourceControlID As Guid, ByVal aListOfUIUpdateMessagesForBroadcast As List(Of IUIUpdateMessage), ByVal aListOfDbMessagesForBroadcast As List(Of IUIDbMessage), ByVal aDriverReportNameDictionary As Dictionary(Of String, String))
        MyBase.New()

        mySourceControlID = aSourceControlID

        myListOfUIUpdateMessagesForBroadcast = aListOfUIUpdateMessagesForBroadcast
        myListOfDbMessagesForBroadcast = aListOfDbMessagesForBroadcast
        myDriverReportNameDictionary = aDriverReportNameDictionary

        myDictOfStintTyreSet = New Dictionary(Of Guid, StintTyreSet)

        myList = New CarScoreboardList()
        myScoreboardDGV = New CarScoreboardDGV(myList)

        MyBase.SetListAndDGV(myList, myScoreboardDGV)
        MyBase.SetAppearanceOptions()

        ResetBS()
    End Sub

    Protected Overrides Function GetNewDataContainer() As CarScoreboardDataContainer
        ' Numbers the new row from the current count, so a list holding 3 rows produces lap 4. The
        ' handler is attached so comment edits get broadcast, and the reset handler detaches it.
        Dim aContainer As New CarScoreboardDataContainer(Guid.Empty, Me.myList.Count + 1)
        AddHandler aContainer.LapCommentsUpdated, AddressOf HandleLapCommentsUpdated
        Return aContainer
    End Function

    Private Sub HandleLapCommentsUpdated(ByVal sender As Object, ByVal e As LapCommentsUpdatedEventArgs)
        'broadcast lap comments to other UI controls and update the database
        Dim lapCommentSQL As String
        ' The statement is parameterised, so the comment text goes in as a bound value and is
        ' never spliced into the SQL.
        lapCommentSQL = "UPDATE LapTable SET Comments = @Comments WHERE LapTable.LapID = @LapID"

        Dim aList As New List(Of KeyValuePair(Of String, Object))
        ' A Nothing comment is stored as an empty string. The UI message further down still
        ' carries e.Comments exactly as it was.
        aList.Add(New KeyValuePair(Of String, Object)("@Comments", If(e.Comments = Nothing, "", e.Comments)))
        aList.Add(New KeyValuePair(Of String, Object)("@LapID", e.LapID.ToString))
        myListOfDbMessagesForBroadcast.Add(New DbUpdateMessage(lapCommentSQL, aList))

        Dim aLapCommentsUIUpdateMessage As New LapCommentsUIUpdateMessage(Me.CarID, Guid.Empty, mySourceControlID, e.LapID, e.Comments)
        myListOfUIUpdateMessagesForBroadcast.Add(aLapCommentsUIUpdateMessage)
    End Sub
    ''' <summary>
    ''' Renames every row that has this driver ID, including rows added earlier in the session.
    ''' </summary>
    Public Sub UpdateAllDriverNames(aDriverID As String, aNewDriverName As String)
        For Each element In myList.OriginalList
            If element.DriverID = aDriverID Then element.DriverName = aNewDriverName
        Next
    End Sub

    ''' <summary>
    ''' Handlers are detached before the base reset drops the rows, so old rows no longer call into
    ''' this control. The pit lookups are cleared so old stop indexes cannot point at rows of the
    ''' new session.
    ''' </summary>
    Public Overrides Sub HandleResetUIUpdateMessage()
        For Each element In myList.OriginalList
            RemoveHandler element.LapCommentsUpdated, AddressOf HandleLapCommentsUpdated
        Next

        myPitStopsLookup.Clear()
        myInlapsLookUp.Clear()

        MyBase.HandleResetUIUpdateMessage()
    End Sub

    Public Sub HandleNewBestLapForThisCar(ByVal aMessage As BestLapUIUpdateMessage, ByVal allowDegrade As Boolean)
        ' Rows are numbered from 1, so lap 0 or a negative lap has no row to mark.
        If aMessage.BestLapIn <= 0 Then Return

        If allowDegrade Then
            ' Runs before SetBestType, so the new mark on this lap is applied last over the
            ' Laptime column.
            DegradeAllBests(aMessage.BestType, True, True, aMessage.BestDriver, aMessage.StintID, aMessage.BestLapIn.ToString, "Laptime")
        End If
        'check if the lap number is already in the list, if not, exit the method without adding that sub sector's time
        If aMessage.BestLapIn <= myList.Count Then
            GetRow(aMessage.BestLapIn, True).Laptime.SetBestType(aMessage.BestType)
        End If
        Dim aColumInfo = myScoreboardDGV.Columns("Laptime")
        ' Invalidating the whole column repaints the best-colours that DegradeAllBests changed on
        ' other rows.
        Me.myScoreboardDGV.InvalidateColumn(aColumInfo.Index)
    End Sub

    Public Sub HandleNewBestSectorForThisCar(ByVal aMessage As BestSectorUIUpdateMessage, ByVal anAllowRefresh As Boolean)
        If aMessage.BestLapIn <= 0 Then Return
        ' check if the lap number is already in the list
        If aMessage.BestLapIn > myList.Count Then
            'its not, so add new lap record/s and update the display
            Dim aScrollState As New WinFormsControls.Scoreboards.ScrollStatus(myScoreboardDGV)
            ' Rows are added up to the best lap, and then the saved scroll state is put back so
            ' the view does not jump.
            AddRequiredAdditionalRowsToDGV(myList, aMessage.BestLapIn, anAllowRefresh)
            aScrollState.ResetScrollLocations(Me.myScoreboardDGV)
        End If

        Dim anEfectiveSectorType As eSectorTypes
        ' Only provisional sector types get through; each is mapped to the matching actual type so
        ' the existing sector slot is found. Any other type returns, even if rows were just added
        ' above.
        Select Case aMessage.SectorType
            Case eSectorTypes.ProvisionalSector
                anEfectiveSectorType = eSectorTypes.ActualSector
            Case eSectorTypes.ProvisionalTeamSector
                anEfectiveSectorType = eSectorTypes.ActualTeamSector
            Case Else
                Return
        End Select

        'check if the lap number is already in the list, if not, exit the method without adding that sub sector's time
        If aMessage.BestLapIn <= myList.Count Then
            Dim aLapDataContainer As CarScoreboardDataContainer = GetRow(aMessage.BestLapIn, True)

            ' Looks up where the sector sits in this row's SectorList by name, index and type. A
            ' negative result means there is no slot, so nothing is marked.
            Dim aSectorIndex As Integer = aLapDataContainer.SectorList.GetListIndexToAddSectorTime(aMessage.SectorName, aMessage.SectorIndex, anEfectiveSectorType)
            If aSectorIndex < 0 Then Return
            ' Grid columns are named after the list position, so index 2 gives "SectorList[2]".
            Dim aColumnQualifiedName As String = "SectorList[" & aSectorIndex & "]"
            'check if column exists
            If Not Me.myScoreboardDGV.Columns.Contains(aColumnQualifiedName) Then Return
            DegradeAllBests(aMessage.BestType, True, True, aMessage.BestDriver, aMessage.StintID, aMessage.BestLapIn.ToString, aColumnQualifiedName)
            'found the column so set the best type 
            aLapDataContainer.SectorList(aSectorIndex).SetBestType(aMessage.BestType)
            'the call to DegradeAllBests could deal with it but this is faster and does the job fine         
            Dim aColumnInfo = Me.myScoreboardDGV.Columns(aColumnQualifiedName)
            Me.myScoreboardDGV.InvalidateColumn(aColumnInfo.Index)
        End If
    End Sub

    ''' <summary>
    ''' Falls back to the raw ID, so a driver with no report name still shows something.
    ''' </summary>
    Private Function GetDriverReportNameFromID(aDriverID As String) As String
        If myDriverReportNameDictionary.ContainsKey(aDriverID) Then
            Return myDriverReportNameDictionary(aDriverID)
        Else
            Return aDriverID
        End If
    End Function


    Public Sub HandleNewBestSpeedTrapForThisCar(aMessage As BestSpeedTrapUIUpdateMessage)
        ' Speed-trap bests add no rows. The lap must already be in the list, and lap 0 is
        ' rejected.
        If aMessage.LapNumber <= 0 OrElse aMessage.LapNumber > myList.Count Then Return

        Dim aLapDataContainer As CarScoreboardDataContainer = GetRow(aMessage.LapNumber, True)

        Dim aSectorIndex As Integer = aLapDataContainer.SectorList.GetListIndexToAddSectorTime(aMessage.TrapName, aMessage.TrapIndex, eSectorTypes.SpeedTrap)
        If aSectorIndex < 0 Then Return
        Dim aColumnQualifiedName As String = "SectorList[" & aSectorIndex & "]"
        'check if column exists
        If Not Me.myScoreboardDGV.Columns.Contains(aColumnQualifiedName) Then Return
        DegradeAllBests(aMessage.BestSectorType, True, True, aMessage.DriverName, aMessage.StintID, aMessage.LapNumber.ToString, aColumnQualifiedName)

        'found the column so set the best type 
        aLapDataContainer.SectorList(aSectorIndex).SetBestType(aMessage.BestSectorType)
        'the call to DegradeAllBests could deal with it but this is faster and does the job fine         
        Dim aColumnInfo = Me.myScoreboardDGV.Columns(aColumnQualifiedName)
        Me.myScoreboardDGV.InvalidateColumn(aColumnInfo.Index)
    End Sub
    Public Sub HandleNewBestLapForOtherCar(aMessage As BestLapUIUpdateMessage, isSameClass As Boolean)
        ' For another car no lap number is passed, and the own-car flag is False. isSameClass is
        ' passed through to the base degrade logic.
        DegradeAllBests(aMessage.BestType, isSameClass, False, aMessage.BestDriver, aMessage.StintID, "", "Laptime")
        Dim aColumInfo = myScoreboardDGV.Columns("Laptime")
        Me.myScoreboardDGV.InvalidateColumn(aColumInfo.Index)
    End Sub
    Public Sub HandleNewBestSectorForOtherCar(aMessage As BestSectorUIUpdateMessage, isSameClass As Boolean)
        Dim anEfectiveSectorType As eSectorTypes
        Select Case aMessage.SectorType
            Case eSectorTypes.ProvisionalSector
                anEfectiveSectorType = eSectorTypes.ActualSector
            Case eSectorTypes.ProvisionalTeamSector
                anEfectiveSectorType = eSectorTypes.ActualTeamSector
            Case Else
                Return
        End Select
        ' The column index comes from the first row's SectorList. With no rows there is nothing on
        ' screen to degrade.
        If myList.Count > 0 Then
            Dim aSectorIndex As Integer = myList.Item(0).SectorList.GetListIndexToAddSectorTime(aMessage.SectorName, aMessage.SectorIndex, anEfectiveSectorType)
            If aSectorIndex < 0 Then Return
            If Not Me.myScoreboardDGV.Columns.Contains("SectorList[" & aSectorIndex & "]") Then Return
            DegradeAllBests(aMessage.BestType, isSameClass, False, aMessage.BestDriver, aMessage.StintID, "", "SectorList[" & aSectorIndex & "]")
            Dim aColumInfo = myScoreboardDGV.Columns("SectorList[" & aSectorIndex & "]")
            Me.myScoreboardDGV.InvalidateColumn(aColumInfo.Index)
        End If
    End Sub
    Public Sub HandleNewBestSpeedTrapForOtherCar(aMessage As BestSpeedTrapUIUpdateMessage, isSameClass As Boolean)
        If myList.Count > 0 Then
            Dim aSectorIndex As Integer = myList.Item(0).SectorList.GetListIndexToAddSectorTime(aMessage.TrapName, aMessage.TrapIndex, eSectorTypes.SpeedTrap)
            If aSectorIndex < 0 Then Return
            If Not Me.myScoreboardDGV.Columns.Contains("SectorList[" & aSectorIndex & "]") Then Return
            DegradeAllBests(aMessage.BestSectorType, isSameClass, False, aMessage.DriverName, aMessage.StintID, "", "SectorList[" & aSectorIndex & "]")
            Dim aColumInfo = myScoreboardDGV.Columns("SectorList[" & aSectorIndex & "]")
            Me.myScoreboardDGV.InvalidateColumn(aColumInfo.Index)
        End If
    End Sub

    Public Sub HandleInOutLapUIUpdateMessage(aMessage As InOutLapUIUpdateMessage)
        ' An index of 0 is ignored, so the lookups never hold a key of 0.
        If aMessage.PitStopIndex = 0 Then Return

        If aMessage.InOutLapType = eInOutLapType.InLapTime Then
            ' The in-lap time is stored even when no pit row exists yet. If it arrives first, for
            ' example 95.3 for stop 2, a later pit message for lap 14 and stop 2 writes 95.3 into
            ' row 14 from this lookup.
            myInlapsLookUp.Item(aMessage.PitStopIndex) = aMessage.LapTime
            If myPitStopsLookup.ContainsKey(aMessage.PitStopIndex) Then
                'there is an in lap row for this stop, so just update the inlaptime value
                Dim inlapRow As CarScoreboardDataContainer = GetRow(myPitStopsLookup.Item(aMessage.PitStopIndex), True)


                MyBase.UpdateTimeDataTypeValue(inlapRow.InLaptime, inlapRow, "InLaptime", aMessage.LapTime)

            End If
        Else
            If myPitStopsLookup.ContainsKey(aMessage.PitStopIndex) Then
                'there is an out lap row for this stop, so just update the outlaptime value
                Dim outlapRow As CarScoreboardDataContainer = GetRow(myPitStopsLookup.Item(aMessage.PitStopIndex) + 1, True)

                MyBase.UpdateTimeDataTypeValue(outlapRow.OutLaptime, outlapRow, "OutLaptime", aMessage.LapTime)

            End If
        End If
    End Sub

    Public Sub HandleLapUIUpdateMessage(aMessage As LapUIUpdateMessage, ByVal anAllowRefresh As Boolean)
        ' Checked before GetRow adds anything. If the list started empty, ResetBS rebinds the grid
        ' at the end so the first row shows.
        Dim listIsEmpty As Boolean = False
        If myList.Count = 0 Then listIsEmpty = True
        ' Like the best lap, best sector and pit handlers, only lap numbers above 0 are
        ' accepted, since rows are numbered from 1.
        If aMessage.LapNumber > 0 Then

            Dim aLapDataContainer As CarScoreboardDataContainer = GetRow(aMessage.LapNumber, True)

            ' Set for every lap message. The estimate handler uses the last completed row to
            ' decide where estimated laps start.
            aLapDataContainer.IsLapCompleted = True

            ' A laptime of 0 or Double.MaxValue skips the timing fields and the lap IDs. Track
            ' status, driver, tyres, position and flag are still updated below.
            If aMessage.Laptime > 0 And aMessage.Laptime < Double.MaxValue Then
                MyBase.UpdateTimeDataTypeValue(aLapDataContainer.ElapsedTime, aLapDataContainer, "ElapsedTime", aMessage.ElapsedTime)

                Dim theTimeOfDay As Double
                If Me.UtcOffset <> Double.MaxValue Then
                    ' The offset is in hours and TimeOfDay is in seconds, so an offset of 2 adds
                    ' 7200.
                    theTimeOfDay = aMessage.TimeOfDay + (3600 * Me.UtcOffset)
                Else
                    theTimeOfDay = aMessage.TimeOfDay
                End If

                MyBase.UpdateTimeDataTypeValue(aLapDataContainer.TimeOfDay, aLapDataContainer, "TimeOfDay", theTimeOfDay)
                ' The LeaveBest variant keeps any best mark that a best-lap message has already
                ' put on this cell.
                MyBase.UpdateTimeDataTypeValue_LeaveBest(aLapDataContainer.Laptime, aLapDataContainer, "Laptime", aMessage.Laptime)

                aLapDataContainer.PublicStintID = aMessage.StintID
                aLapDataContainer.LapID = aMessage.LapID
                aLapDataContainer.PowerMode = aMessage.PowerMode
                aLapDataContainer.JokerLap = aMessage.IsJokerLap
                aLapDataContainer.TrackLimits = aMessage.IsTrackLimits


            End If

            ' Only the first known status for a lap is kept. Later lap messages change it only
            ' while it is still Unknown.
            If aLapDataContainer.TrackStatus = eTrackStatus.Unknown Then
                aLapDataContainer.TrackStatus = aMessage.TrackStatus

                If TrackStatusHelpers.IsTrackStatusYellow(aMessage.TrackStatus) Then

                End If
            End If

            aLapDataContainer.StintLapNumber = aMessage.StintLapNumber
            ' When DriverName is the fixed marker string, both the ID and the name are left blank.
            ' Otherwise the value is kept as the ID and looked up for the name.
            aLapDataContainer.DriverID = If(aMessage.DriverName <> "%^&*&^%", aMessage.DriverName, "")
            aLapDataContainer.DriverName = If(aMessage.DriverName <> "%^&*&^%", GetDriverReportNameFromID(aMessage.DriverName), "")
            If myDictOfStintTyreSet.ContainsKey(aMessage.StintID) Then
                ' Joins the stint's four tyre types with "/" in the order front-left, front-right,
                ' rear-left, rear-right.
                aLapDataContainer.StintTyreSet = myDictOfStintTyreSet.Item(aMessage.StintID).FLTyre.TyreType _
                                                & "/" & myDictOfStintTyreSet.Item(aMessage.StintID).FRTyre.TyreType _
                                                & "/" & myDictOfStintTyreSet.Item(aMessage.StintID).RLTyre.TyreType _
                                                & "/" & myDictOfStintTyreSet.Item(aMessage.StintID).RRTyre.TyreType
            End If

            aLapDataContainer.Position = aMessage.Position
            aLapDataContainer.PositionInClass = aMessage.PositionInClass
            If Not aMessage.TrackStatus = eTrackStatus.Checkered Then 'only want the red flag there when the race ends due to a red flag
                aLapDataContainer.FlagType = TrackStatusHelpers.GetTrackStatusAsString(aMessage.TrackStatus)
            End If
            If listIsEmpty Then ResetBS()
        End If

    End Sub

    ''' <summary>
    ''' Looks up the row by LapNumber. If there is none, rows are added up to that lap and it is
    ''' looked up again; the result can still be Nothing. Rows are always added with refresh on, and
    ''' scrollToLap only decides whether the saved scroll position is put back.
    ''' </summary>
    Private Function GetRow(aLapNumber As Integer, scrollToLap As Boolean) As CarScoreboardDataContainer


        Dim theRow As CarScoreboardDataContainer = (From aRecord In myList.OriginalList Where aRecord.LapNumber = aLapNumber).FirstOrDefault
        If theRow Is Nothing Then
            Dim aScrollState = New WinFormsControls.Scoreboards.ScrollStatus(Me.myScoreboardDGV)

            Me.AddRequiredAdditionalRowsToDGV(Me.myList, aLapNumber, True)
            If scrollToLap Then aScrollState.ResetScrollLocations(Me.myScoreboardDGV)
            Return (From aRecord In myList.OriginalList Where aRecord.LapNumber = aLapNumber).FirstOrDefault

        Else
            ' When an estimated row becomes real and the last real row is on screen, the view
            ' moves down by one row. For example, with the first displayed row at 10 and 20 rows
            ' shown, rows 10 to 29 are visible; if the last real row is at 25, the first displayed
            ' row becomes 11.
            If ShowFutureLaps AndAlso Not theRow.IsRealLap Then
                If scrollToLap Then
                    Dim lastRow As CarScoreboardDataContainer = Me.myList.LastOrDefault(Function(x) x.IsRealLap)
                    If lastRow IsNot Nothing Then
                        Dim rowIndexNumber As Integer = Me.myList.IndexOf(lastRow)
                        Dim firstScrollingIndex As Integer = Me.myScoreboardDGV.FirstDisplayedScrollingRowIndex
                        Dim displayedCount As Integer = Me.myScoreboardDGV.DisplayedRowCount(False)
                        Dim lastScrollingIndex = firstScrollingIndex + displayedCount - 1
                        If rowIndexNumber >= firstScrollingIndex AndAlso rowIndexNumber <= lastScrollingIndex Then
                            Try
                                Me.myScoreboardDGV.FirstDisplayedScrollingRowIndex = firstScrollingIndex + 1
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            End If

            ' Clears the estimated pit, in-lap and out-lap values before live data is written, so
            ' they do not stay on a real lap.
            If theRow.IsRealLap = False Then
                ClearRowValues(theRow)
            End If
            theRow.IsRealLap = True
            ' Notifies the LapNumber column every time an existing row is returned, so its display
            ' matches the updated IsRealLap.
            Me.myScoreboardDGV.NotifyColumnChanged("LapNumber")
            Return theRow
        End If
    End Function

    Private Function GetRows(aStintID As Guid) As List(Of CarScoreboardDataContainer)
        ' Matches on StintID, which is the field the tyre handler uses to find the rows of a
        ' stint.
        Return (From aRecord In Me.myList.OriginalList Where aRecord.StintID = aStintID).ToList
    End Function

    Public Sub HandleResetGhostSectors()
        ' Removes only ghost-sector entries from each row. ResetBS then rebinds the grid so the
        ' change shows.
        For Each row As CarScoreboardDataContainer In Me.myList
            row.ClearSectorList(eSectorTypes.GhostSector)
        Next

        ResetBS()
    End Sub

    Public Sub HandleGhostSectorMessage(ByVal aMessage As GhostSectorUIUpdateMessage)
        ' Time messages write into a lap row and create it if needed. Visitation messages only
        ' register the sector by name and index, with no lap.
        If aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.GhostSectorTime Then
            Dim aRow As CarScoreboardDataContainer = GetRow(aMessage.LapNumber, True)
            MyBase.AddSectorToLapsList(aMessage.SectorName, aMessage.SectorIndex, aMessage.LapNumber, aMessage.SectorTime, eSectorTypes.GhostSector, "SectorList", aRow)
        ElseIf aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.GhostSectorVisitation Then
            MyBase.AddSectorToLapsList(aMessage.SectorName, aMessage.SectorIndex, eSectorTypes.GhostSector)

        End If
    End Sub
    Public Sub HandleSpeedTrapMessage(aMessage As SpeedTrapUIUpdateMessage)
        Dim aRow As CarScoreboardDataContainer = GetRow(aMessage.LapNumber, True)
        ' The LeaveBest variant keeps any best mark already on this speed-trap cell.
        MyBase.AddSectorToLapsList_LeaveBest(aMessage.TrapName, aMessage.TrapIndex, aMessage.LapNumber, aMessage.TrapSpeed, eSectorTypes.SpeedTrap, "SectorList", aRow)

    End Sub

    Public Sub HandleCarStatusUpdateMessage(aMessage As CarStatusUIUpdateMessage)
    End Sub
    ''' <summary>
    ''' Marks the in-lap row first, then applies an in-lap time stored earlier, and then records the
    ''' stop so later in-lap or out-lap times can find their rows.
    ''' </summary>
    Public Sub HandlePitMessage(ByVal aMessage As PitstopUIUpdateMessage)
        'only using this now to get the pit time
        If aMessage.LapNumber > 0 Then
            'update the lap colour
            Dim aRecord As CarScoreboardDataContainer = GetRow(aMessage.LapNumber, True)
            aRecord.CarStatus = eCarStatus.InPits
            aRecord.LapType = "In Lap"
            If myInlapsLookUp.ContainsKey(aMessage.PitStopIndex) Then
                MyBase.UpdateTimeDataTypeValue(aRecord.InLaptime, aRecord, "InLaptime", myInlapsLookUp(aMessage.PitStopIndex))
            End If

            ' Overwrites any earlier lap stored for the same stop index, so the latest pit message
            ' wins.
            myPitStopsLookup.Item(aMessage.PitStopIndex) = aMessage.LapNumber

            If aMessage.PitOutLapNumber > 0 Then
                ' Math.Max keeps the out lap from being earlier than the in lap. If both numbers
                ' are equal, the same row is marked again as an out lap, replacing its In Lap
                ' status and type.
                aRecord = GetRow(Math.Max(aMessage.PitOutLapNumber, aMessage.LapNumber), True)
                aRecord.CarStatus = eCarStatus.OutLap
                aRecord.LapType = "Out Lap"

                ' The stop time is written only when the message says it is valid, so an invalid
                ' time never clears a time already shown.
                If aMessage.StopTime.IsValid Then
                    MyBase.UpdateTimeDataTypeValue(aRecord.PistStopTime, aRecord, "PistStopTime", aMessage.StopTime)
                End If
            End If

        End If
    End Sub

    Public Sub HandleSectorUIUpdateMessage(ByVal aMessage As SectorUIUpdateMessage)
        Dim listIsEmpty As Boolean = False
        ' Checked before GetRow so that ResetBS runs only for the first row added to an empty
        ' list.
        If myList.Count = 0 Then listIsEmpty = True
        Dim aLapDataContainer As CarScoreboardDataContainer = GetRow(aMessage.LapNumber, True)

        Dim aScoreboardDD As CarScoreboardDataContainer = GetRow(aMessage.LapNumber, True)

        ' The sector mode and time go to the base class, which finds or adds the slot by name and
        ' index and keeps any existing best mark.
        MyBase.UpdateSectorListElement_LeaveBest(aLapDataContainer, "SectorList", aLapDataContainer.SectorList, aMessage.SectorName, aMessage.SectorIndex, aMessage.SectorMode, aMessage.SectorTime)
        aLapDataContainer.DriverID = If(aMessage.DriverName <> "%^&*&^%", aMessage.DriverName, "")
        aLapDataContainer.DriverName = If(aMessage.DriverName <> "%^&*&^%", GetDriverReportNameFromID(aMessage.DriverName), "")
        aLapDataContainer.LapID = aMessage.LapID
        aLapDataContainer.StintLapNumber = aMessage.StintLapNumber
        If myDictOfStintTyreSet.ContainsKey(aMessage.StintID) Then
            aLapDataContainer.StintTyreSet =
                myDictOfStintTyreSet.Item(aMessage.StintID).FLTyre.TyreType &
                "/" & myDictOfStintTyreSet.Item(aMessage.StintID).FRTyre.TyreType &
                "/" & myDictOfStintTyreSet.Item(aMessage.StintID).RLTyre.TyreType &
                "/" & myDictOfStintTyreSet.Item(aMessage.StintID).RRTyre.TyreType
        End If

        ' Sector messages change the track status only for yellow statuses and always overwrite
        ' it. Lap messages set it only while it is Unknown.
        If TrackStatusHelpers.IsTrackStatusYellow(aMessage.TrackStatus) Then
            aLapDataContainer.TrackStatus = aMessage.TrackStatus
        End If
        If listIsEmpty Then ResetBS()
    End Sub

    Public Sub HandleLapCommentsUIUpdateMessage(aMessage As LapCommentsUIUpdateMessage)
        'use the lap ID to populate the lap comments on a row
        If aMessage.LapComments <> "%^&*&^%" AndAlso aMessage.LapID <> Guid.Empty Then
            Dim aLapDataContainer As CarScoreboardDataContainer = (From aRecord In Me.myList.OriginalList Where aRecord.LapID = aMessage.LapID).FirstOrDefault
            If aLapDataContainer Is Nothing Then Return
            aLapDataContainer.SetComments(aMessage.LapComments)
        End If
    End Sub

    Public Sub HandleStintTyresUIUpdateMessage(anUpdateMessage As StintTyresUIUpdateMessage)
        ' Stored first so laps that arrive later for this stint pick it up, and then applied to
        ' the rows already in the list.
        myDictOfStintTyreSet.Item(anUpdateMessage.StintID) = anUpdateMessage.StintTyreSet
        Dim aListOfMatchingRows = GetRows(anUpdateMessage.StintID)
        For Each aRow In aListOfMatchingRows
            aRow.SetStintTyreSet(anUpdateMessage.StintTyreSet)
        Next
    End Sub

    Private Sub ClearFutureLaps()
        ' Takes a copy of the list before removing anything, so the source collection is not
        ' changed while it is being read.
        Dim aListOfFuturerRows As List(Of CarScoreboardDataContainer) = (From aRecord In Me.myList.OriginalList Where aRecord.IsRealLap = False).ToList
        For Each aRow In aListOfFuturerRows
            Me.myList.Remove(aRow)
        Next
        ResetBS()
    End Sub

    Public Sub HandleEstimatedTimeRemainingUIUpdateMessage(anUpdateMessage As EstimatedTimeRemainingUIUpdateMessage)

        ' Estimates are applied only while future laps are shown. When the option is off they are
        ' dropped, not buffered.
        If ShowFutureLaps = False Then Return
        'only display the estimation if the future laps are shown

        Dim aCurrentEstimatedRace As EstimatedRace = Nothing
        If anUpdateMessage.CurrentEstimatedRace IsNot Nothing Then aCurrentEstimatedRace = anUpdateMessage.CurrentEstimatedRace


        If aCurrentEstimatedRace Is Nothing Then Return
        Dim aHighestRealLapNumber As Integer = 0
        ' Estimated laps start after the last completed row in list order; with no completed row
        ' they start from lap 1.
        Dim aTopRealRow As CarScoreboardDataContainer = Me.myList.LastOrDefault(Function(x) x.IsLapCompleted)
        If aTopRealRow IsNot Nothing Then aHighestRealLapNumber = aTopRealRow.LapNumber

        Dim isFirstLapAtSpeed As Boolean = True

        Dim anEstimatedStint As EstimatedStint
        Dim aPreviousStint As EstimatedStint
        Dim aHighestFutureLapNumberUpdated As Integer = 0
        ' For each stint, the first written lap overall is OnTrack. The first lap of every later
        ' stint becomes an out lap, with a pit time of this stint's start minus the previous
        ' stint's end. The last lap of every stint except the final one becomes an in lap.
        ' Example: stints covering laps 11–20 and 21–30 with real laps up to 12 give lap 13
        ' OnTrack, lap 20 in lap, lap 21 out lap and lap 30 OnTrack.
        For i = 0 To aCurrentEstimatedRace.EstimatedStints.Count - 1
            Dim isFirstEstimatedLapOfStint As Boolean = True
            anEstimatedStint = aCurrentEstimatedRace.EstimatedStints(i)
            For Each anEstimatedLap In anEstimatedStint.EstimatedLaps
                If anEstimatedLap.LapNumber <= aHighestRealLapNumber Then Continue For

                ' Passing False means rows added for estimates do not restore the saved scroll
                ' position.
                Dim aRow As CarScoreboardDataContainer = GetRow(anEstimatedLap.LapNumber, False)
                Dim laptime = anEstimatedLap.LapTime
                If isFirstEstimatedLapOfStint Then
                    If isFirstLapAtSpeed Then
                        isFirstLapAtSpeed = False
                        aRow.CarStatus = eCarStatus.OnTrack
                    Else
                        aRow.CarStatus = eCarStatus.OutLap
                        MyBase.UpdateTimeDataTypeValue(aRow.PistStopTime, aRow, "PistStopTime", anEstimatedStint.StartTime - aPreviousStint.EndTime)
                        MyBase.UpdateTimeDataTypeValue(aRow.OutLaptime, aRow, "OutLaptime", anEstimatedLap.LapTime)
                        ' Double.MaxValue blanks the Laptime cell, so the estimated time appears
                        ' only in the out-lap column. The in-lap branch below does the same.
                        laptime = Double.MaxValue
                    End If
                    isFirstEstimatedLapOfStint = False
                ElseIf anEstimatedLap.LapNumber = anEstimatedStint.EstimatedLaps.Last.LapNumber AndAlso i <> aCurrentEstimatedRace.EstimatedStints.Count - 1 Then
                    aRow.CarStatus = eCarStatus.InPits
                    MyBase.UpdateTimeDataTypeValue(aRow.InLaptime, aRow, "InLaptime", anEstimatedLap.LapTime)
                    laptime = Double.MaxValue
                Else
                    aRow.CarStatus = eCarStatus.OnTrack
                End If

                MyBase.UpdateTimeDataTypeValue(aRow.Laptime, aRow, "Laptime", laptime)
                MyBase.UpdateTimeDataTypeValue(aRow.ElapsedTime, aRow, "ElapsedTime", anEstimatedLap.ElapsedTime)
                aRow.StintLapNumber = anEstimatedLap.StintLapNumber
                ' Set after GetRow, which had just marked the row as real.
                aRow.IsRealLap = False
                aHighestFutureLapNumberUpdated = anEstimatedLap.LapNumber
            Next
            aPreviousStint = anEstimatedStint
        Next


        ' Removes estimated rows beyond the last lap written in this pass, for example rows 31 to
        ' 33 when lap 30 was the last. If nothing was written, the limit is 0 and every estimated
        ' row goes. Unlike ClearFutureLaps, no ResetBS follows.
        Dim aListOfOldRows As List(Of CarScoreboardDataContainer) = (From aRecord In Me.myList.OriginalList Where aRecord.IsRealLap = False And aRecord.LapNumber > aHighestFutureLapNumberUpdated).ToList

        For Each aRow In aListOfOldRows
            Me.myList.Remove(aRow)
        Next
    End Sub

    Public Sub ResetTowValues()
        For Each aRow In Me.myList.OriginalList
            ' Double.MaxValue is the blank value for time cells, so every row's gap is cleared.
            MyBase.UpdateTimeDataTypeValue(aRow.MinimumLapGap, aRow, "MinimumLapGap", Double.MaxValue)
        Next
    End Sub

    Public Sub HandleTowGapUIUpdateMessage(anUpdateMessage As TowLapGapUIUpdateMessage)
        Dim lapNumber = anUpdateMessage.LapNumber
        ' Only updates a row that already exists. A gap for a lap that is not listed is dropped.
        Dim aRow As CarScoreboardDataContainer = Me.myList.OriginalList.FirstOrDefault(Function(x) x.LapNumber = lapNumber)
        If Not aRow Is Nothing Then
            MyBase.UpdateTimeDataTypeValue(aRow.MinimumLapGap, aRow, "MinimumLapGap", anUpdateMessage.MinimumLapGap)
        End If
    End Sub

    Public Sub HandleLapValidationUIUpdateMessage(anUpdateMessage As LapValidationUIUpdateMessage)
        Dim lapNumber = anUpdateMessage.LapNumber
        Dim aRow As CarScoreboardDataContainer = Me.myList.OriginalList.FirstOrDefault(Function(x) x.LapNumber = lapNumber)
        If Not aRow Is Nothing Then
            ' True only when the status is OK, and any other status sets it to False. Lap messages
            ' overwrite this when they set IsTrackLimits.
            aRow.TrackLimits = anUpdateMessage.ValidationStatus = LapValidationStatus.OK
        End If
    End Sub

    Public Sub HandleLapNumericTagUIUpdateMessage(anUpdateMessage As LapNumericTagUIUpdateMessage)
        ' Only the energy-remaining and energy-consumed tags are shown. Rows are matched by LapID,
        ' so a tag for a lap whose LapID has not been set yet is dropped.
        If anUpdateMessage.TagTypeID = BrivoVik.Core.Globals.ENERGY_REMAINING_LAP_NUMERIC_TAG_INFO.ID OrElse anUpdateMessage.TagTypeID = BrivoVik.Core.Globals.ENERGY_CONSUMED_LAP_NUMERIC_TAG_INFO.ID Then
            Dim lapID = anUpdateMessage.LapID
            Dim aRow As CarScoreboardDataContainer = Me.myList.OriginalList.FirstOrDefault(Function(x) x.LapID = lapID)
            If aRow IsNot Nothing Then
                If anUpdateMessage.TagTypeID = BrivoVik.Core.Globals.ENERGY_REMAINING_LAP_NUMERIC_TAG_INFO.ID Then
                    MyBase.UpdateTimeDataTypeValue(aRow.EnergyRemaining, aRow, "EnergyRemaining", anUpdateMessage.TagValue)
                ElseIf anUpdateMessage.TagTypeID = BrivoVik.Core.Globals.ENERGY_CONSUMED_LAP_NUMERIC_TAG_INFO.ID Then
                    MyBase.UpdateTimeDataTypeValue(aRow.EnergyConsumed, aRow, "EnergyConsumed", anUpdateMessage.TagValue)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts back the state a fresh lap has: on track, with the pit-stop, in-lap and out-lap cells
    ''' blank.
    ''' </summary>
    Private Sub ClearRowValues(ByVal row As CarScoreboardDataContainer)
        row.CarStatus = eCarStatus.OnTrack
        MyBase.UpdateTimeDataTypeValue(row.PistStopTime, row, "PistStopTime", Double.MaxValue)
        MyBase.UpdateTimeDataTypeValue(row.InLaptime, row, "InLaptime", Double.MaxValue)
        MyBase.UpdateTimeDataTypeValue(row.OutLaptime, row, "OutLaptime", Double.MaxValue)
    End Sub

    Protected Overrides Function GetSectorListColumns() As eSectorTypes
        ' The flags are combined with Or. Ghost sectors are not in this set; they are cleared and
        ' added through their own handlers.
        Return eSectorTypes.ActualSector Or eSectorTypes.ActualTeamSector Or eSectorTypes.SpeedTrap
    End Function

    Public Overrides Sub ResetBS()
        Dim aFirstColoumn As Integer = Me.myScoreboardDGV.FirstDisplayedScrollingColumnIndex
        Dim aRowIndex As Integer = Me.myScoreboardDGV.FirstDisplayedScrollingRowIndex
        Dim bottomReached As Boolean = False
        ' Tells whether the view is at the bottom. With 50 rows, 20 displayed and the first at 30,
        ' 50 − 20 = 30 ≤ 30 is true, so after rebinding the view jumps to the last row and stays
        ' there. With the first row at 10 the test is false and row 10 is restored.
        If (Me.myScoreboardDGV.RowCount - Me.myScoreboardDGV.DisplayedRowCount(True)) <= Me.myScoreboardDGV.FirstDisplayedScrollingRowIndex Then
            bottomReached = True
        End If


        myScoreboardDGV.ResetBS()
        Try
            ' The old first row is restored only if it is still in range after rebinding.
            ' Otherwise the view goes to the last row whenever there are rows.
            If aRowIndex >= 0 And aRowIndex < Me.myScoreboardDGV.RowCount And Not bottomReached Then
                Me.myScoreboardDGV.FirstDisplayedScrollingRowIndex = aRowIndex
            ElseIf Me.myScoreboardDGV.RowCount > 0 Then
                Me.myScoreboardDGV.FirstDisplayedScrollingRowIndex = Me.myScoreboardDGV.RowCount - 1
            End If
        Catch ex As Exception
            ' A failed scroll restore is logged with a fixed ID string and is not rethrown, so the
            ' rebind still counts as done.
            logger.Error(ex, "{3CF8C0AD-2E4A-4FC2-BB64-00A0EAC90594}", "Error resetting binding source in scoreboard control")
        End Try
    End Sub
End Class
