' Keeps a best-laps scoreboard with one "All Drivers" summary row plus one row per driver, and
' updates it from best-lap, best-sector, live-sector, ghost-sector and speed-trap UI messages.
' Rows are found by FullDriverName, or by the "All Drivers" DriverName for the summary row. A
' driver row is created the first time a best-lap or best-sector message names an unknown driver,
' with a display name taken from the dictionary passed to the constructor. After a change the grid
' is either rebound through ResetBS or repainted through Invalidate. A companion comparer orders
' column options so that columns shown in the scoreboard come before hidden ones.
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.ElementConfiguration
Public Class ScoreboardColumnManager

End Class
Public Class ColumnOptionComparer
    Implements IComparer(Of ScoreboardColumnOptions)
    ''' <summary>
    ''' Columns in the scoreboard sort before hidden ones, and ColumnOrder decides within each
    ''' group; e.g. x shown and y hidden gives -1, while both hidden with orders 3 and 1 gives 1, so
    ''' y comes first.
    ''' </summary>
    Public Function Compare(ByVal x As ScoreboardColumnOptions, ByVal y As ScoreboardColumnOptions) As Integer Implements System.Collections.Generic.IComparer(Of ScoreboardColumnOptions).Compare
        If x.IsColumnInScoreboard = False And y.IsColumnInScoreboard = False Then
            'both values get ordered by index
            Return x.ColumnOrder.CompareTo(y.ColumnOrder)
        ElseIf x.IsColumnInScoreboard = False Then
            'y is in the scoreboard -> y first
            Return 1
        ElseIf y.IsColumnInScoreboard = False Then
            'x is in the scoreboard -> x first
            Return -1
        Else
            'both in scoreboard -> order by index
            Return x.ColumnOrder.CompareTo(y.ColumnOrder)
        End If
    End Function

End Class
Public Class BestsScoreboardControl
    Inherits BaseScoreboardControl(Of BestLapsScoreboardDataContainer)
    ''' <summary>
    ''' The same list instance is passed into the grid below and registered through SetListAndDGV,
    ''' so rows added here are what the grid shows.
    ''' </summary>
    Private myList As AdvBindingList(Of BestLapsScoreboardDataContainer) = New AdvBindingList(Of BestLapsScoreboardDataContainer)("DriverName")
    Private myDGV As ScoreboardDGVInternal(Of BestLapsScoreboardDataContainer) = New ScoreboardDGVInternal(Of BestLapsScoreboardDataContainer)(myList, "\g", Nothing, True, False, True)
    Private myDriverReportNameDictionary As Dictionary(Of String, String)

    ''' <summary>
    ''' The dictionary must be stored before any row is created, because new driver rows look up
    ''' their display names in it; the summary row is added before ResetBS so the first binding
    ''' already contains it.
    ''' </summary>
    Public Sub New(ByVal aDriverReportNameDictionary As Dictionary(Of String, String))
        myDriverReportNameDictionary = aDriverReportNameDictionary
        SetListAndDGV(myList, myDGV)
        SetAppearanceOptions()
        'Add All Drivers Row
        AddNewItem(New BestLapsScoreboardDataContainer("All Drivers", "All Drivers"))
        ResetBS()
    End Sub

    ''' <summary>
    ''' Falls back to the raw ID when no report name is mapped; e.g. ID "12" with no entry is shown
    ''' as "12".
    ''' </summary>
    Private Function GetDriverReportNameFromID(ByVal aDriverID As String) As String
        If myDriverReportNameDictionary.ContainsKey(aDriverID) Then
            Return myDriverReportNameDictionary(aDriverID)
        Else
            Return aDriverID
        End If
    End Function

    Public Sub UpdateAllDriverNames(ByVal aDriverID As String, ByVal aNewDriverName As String)
        ' Walks OriginalList and renames every row whose DriverID matches, not only the first.
        For Each tmpLBC In myList.OriginalList
            If tmpLBC.DriverID = aDriverID Then
                tmpLBC.DriverName = aNewDriverName
            End If
        Next
    End Sub

    Public Sub HandleResetGhostSectors()
        For Each lSDC As BestLapsScoreboardDataContainer In myList
            lSDC.SectorList.ClearList(eSectorTypes.GhostSector)
        Next
        ' Rebinds after clearing ghost sectors from every row so the grid drops the cleared
        ' values.
        ResetBS()
    End Sub

    Public Overrides Sub HandleResetUIUpdateMessage()
        ' The base reset runs first, and the "All Drivers" row is added again afterwards so the
        ' summary row survives a reset.
        MyBase.HandleResetUIUpdateMessage()
        'Add All Drivers Row
        AddNewItem(New BestLapsScoreboardDataContainer("All Drivers", "All Drivers"))
    End Sub

    Public Sub HandleBestLapUIUpdateMessage(ByVal aMessage As BestLapUIUpdateMessage)
        ' Messages with an empty driver or a category not above None are ignored; the All and
        ' Single checks below are independent, so one message can update both the summary row and
        ' a driver row.
        If Not aMessage.BestDriver = "" AndAlso aMessage.BestType > eBestCategory.None Then
            If aMessage.BestType >= eBestCategory.All Then
                'Handle All Drivers
                For Each mySDC As BestLapsScoreboardDataContainer In myList
                    If mySDC.DriverName = "All Drivers" Then
                        UpdateTimeDataTypeValue(mySDC.BestLapTime, mySDC, "BestLapTime", aMessage.LapTime)
                        mySDC.BestLapIn = aMessage.BestLapIn
                    End If
                Next
            End If

            If aMessage.BestType >= eBestCategory.Single Then
                'Handle single Driver
                For Each mySDC As BestLapsScoreboardDataContainer In myList
                    ' On the first matching row, a time equal to Double.MaxValue is treated as no
                    ' time and leaves the values unchanged; Exit Sub then stops the loop and skips
                    ' row creation.
                    If mySDC.FullDriverName = aMessage.BestDriver Then
                        If aMessage.LapTime < Double.MaxValue Then
                            UpdateTimeDataTypeValue(mySDC.BestLapTime, mySDC, "BestLapTime", aMessage.LapTime)
                            mySDC.BestLapIn = aMessage.BestLapIn
                        End If
                        Exit Sub
                    End If
                Next
                ' The message's driver becomes FullDriverName so later messages can find this row;
                ' when it equals the string compared here, the display name is empty instead of
                ' looked up.
                Dim NewSDC As New BestLapsScoreboardDataContainer(If(aMessage.BestDriver = "%^&*&^%", "", GetDriverReportNameFromID(aMessage.BestDriver)), aMessage.BestDriver)
                If aMessage.LapTime < Double.MaxValue Then
                    NewSDC.BestLapTime.SetValue(aMessage.LapTime)
                    NewSDC.BestLapIn = aMessage.BestLapIn
                End If

                AddNewItem(NewSDC)
            End If
        End If
    End Sub
    Public Sub HandleBestSectorUIUpdateMessage(ByVal aMessage As BestSectorUIUpdateMessage)
        Dim bResetBS = False
        If Not aMessage.BestType <= eBestCategory.None Then
            'Check if first element gets added
            If myList.Count = 0 Then bResetBS = True
            Dim bAddElement As Boolean = False
            If Not aMessage.BestType < eBestCategory.All Then
                'Handle All Drivers
                For Each mySDC As BestLapsScoreboardDataContainer In myList
                    If mySDC.DriverName = "All Drivers" Then
                        If aMessage.SectorTime < Double.MaxValue Then UpdateSectorListElement(mySDC, NameOf(mySDC.SectorList), mySDC.SectorList, aMessage.SectorName, aMessage.SectorIndex, aMessage.SectorType, aMessage.SectorTime)
                        If aMessage.SectorType = eSectorTypes.PredictedSector AndAlso aMessage.NewTheoreticalBestLap(eLaptimeIndizes.PredictedLaptime) < Double.MaxValue Then
                            ' The summary row takes the PredictedLaptime entry of
                            ' NewTheoreticalBestLap, while driver rows below take the LastLap
                            ' entry.
                            UpdateTimeDataTypeValue(mySDC.TheoreticalBestLap, mySDC, NameOf(mySDC.TheoreticalBestLap), aMessage.NewTheoreticalBestLap(eLaptimeIndizes.PredictedLaptime))
                        End If
                    End If
                Next
            End If

            If Not aMessage.BestType < eBestCategory.Single Then
                'Handle single Driver
                For Each mySDC As BestLapsScoreboardDataContainer In myList
                    ' Unlike the best-lap handler, the loop does not exit on a match, so every row
                    ' with this FullDriverName is updated; bAddElement only records that one was
                    ' found.
                    If mySDC.FullDriverName = aMessage.BestDriver Then
                        If aMessage.SectorTime < Double.MaxValue Then UpdateSectorListElement(mySDC, NameOf(mySDC.SectorList), mySDC.SectorList, aMessage.SectorName, aMessage.SectorIndex, aMessage.SectorType, aMessage.SectorTime)
                        If aMessage.SectorType = eSectorTypes.PredictedSector AndAlso aMessage.NewTheoreticalBestLap(eLaptimeIndizes.LastLap) < Double.MaxValue Then
                            UpdateTimeDataTypeValue(mySDC.TheoreticalBestLap, mySDC, NameOf(mySDC.TheoreticalBestLap), aMessage.NewTheoreticalBestLap(eLaptimeIndizes.LastLap))
                        End If
                        bAddElement = True
                    End If
                Next
                ' Builds a new row the same way as the best-lap handler, filling in its sector and
                ' theoretical best before it is added.
                If Not bAddElement Then
                    Dim NewSDC As New BestLapsScoreboardDataContainer(If(aMessage.BestDriver = "%^&*&^%", "", GetDriverReportNameFromID(aMessage.BestDriver)), aMessage.BestDriver)
                    If aMessage.SectorTime < Double.MaxValue Then UpdateSectorListElement(NewSDC, NameOf(NewSDC.SectorList), NewSDC.SectorList, aMessage.SectorName, aMessage.SectorIndex, aMessage.SectorType, aMessage.SectorTime)
                    If aMessage.SectorType = eSectorTypes.PredictedSector AndAlso aMessage.NewTheoreticalBestLap(eLaptimeIndizes.LastLap) < Double.MaxValue Then
                        NewSDC.TheoreticalBestLap.SetValue(aMessage.NewTheoreticalBestLap(eLaptimeIndizes.LastLap))
                    End If
                    AddNewItem(NewSDC)
                End If
                bAddElement = False
            End If
            ' ResetBS rebinds the whole list, while Invalidate only repaints the rows already
            ' bound.
            If bResetBS Then
                ResetBS()
            Else
                myDGV.Invalidate()
            End If
        End If
    End Sub

    Public Sub HandleSectorUIUpdateMessage(ByVal aMessage As SectorUIUpdateMessage)
        ' Only live-time and normal sectors are handled, and both are stored as LiveTimeSector.
        If aMessage.SectorMode = eSectorTypes.LiveTimeSector OrElse aMessage.SectorMode = eSectorTypes.NormalSector Then
            'Handle Single Driver
            If aMessage.BestSectorType >= eBestCategory.Single Then
                For i As Integer = 0 To myList.Count - 1
                    If myList(i).FullDriverName = aMessage.DriverName Then
                        ' The row position is passed one-based; e.g. the row at list index 0 is
                        ' passed as 1.
                        AddSectorToLapsList(aMessage.SectorName, aMessage.SectorIndex, i + 1, aMessage.SectorTime, eSectorTypes.LiveTimeSector, NameOf(BestLapsScoreboardDataContainer.SectorList), myList(i))
                    End If
                Next
            End If
        End If
    End Sub

    Public Sub HandleGhostSectorMessage(ByVal aMessage As GhostSectorUIUpdateMessage)
        'Handle Ghost Sectors
        If aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.Init Then
            'Handle Single Driver
            For i As Integer = 0 To myList.Count - 1
                ' Init messages add the ghost sector to each row of the named driver, whereas
                ' Final messages use the overload that takes no row.
                If myList(i).FullDriverName = aMessage.DriverName Then
                    AddSectorToLapsList(aMessage.SectorName, aMessage.SectorIndex, i + 1, aMessage.SectorTime, eSectorTypes.GhostSector, NameOf(BestLapsScoreboardDataContainer.SectorList), myList(i))
                End If
            Next
        ElseIf aMessage.GhostSectorMessageType = GhostSectorUIUpdateMessage.GhostSectorType.Final Then
            'Handle Single Driver
            AddSectorToLapsList(aMessage.SectorName, aMessage.SectorIndex, eSectorTypes.GhostSector)
        End If
    End Sub

    Public Sub HandleSpeedTrapMessage(ByVal aMessage As BestSpeedTrapUIUpdateMessage)
        ' The trap speed is stored in the sector list with the SpeedTrap type, using the same
        ' All/Single split as the best-sector handler; unlike that handler, no row is created for
        ' an unknown driver.
        If Not aMessage.BestSectorType <= eBestCategory.None Then
            If aMessage.BestSectorType >= eBestCategory.All Then
                'Handle All Drivers
                For i As Integer = 0 To myList.Count - 1
                    If myList(i).DriverName = "All Drivers" Then
                        AddSectorToLapsList(aMessage.TrapName, aMessage.TrapIndex, i + 1, aMessage.TrapSpeed, eSectorTypes.SpeedTrap, NameOf(BestLapsScoreboardDataContainer.SectorList), myList(i))
                    End If
                Next
            End If

            If aMessage.BestSectorType >= eBestCategory.Single Then
                'Handle single Driver
                For i As Integer = 0 To myList.Count - 1
                    If myList(i).FullDriverName = aMessage.DriverName Then
                        AddSectorToLapsList(aMessage.TrapName, aMessage.TrapIndex, i + 1, aMessage.TrapSpeed, eSectorTypes.SpeedTrap, NameOf(BestLapsScoreboardDataContainer.SectorList), myList(i))
                    End If
                Next
            End If
        End If
    End Sub

    Protected Overrides Function GetNewDataContainer() As BestLapsScoreboardDataContainer
        ' Containers created through the base class get "Unknown" as both display and full name.
        Return New BestLapsScoreboardDataContainer("Unknown", "Unknown")
    End Function
    Protected Overrides Function GetSectorListColumns() As eSectorTypes
        ' The two flags are combined with Or, so both predicted-sector and speed-trap columns are
        ' requested.
        Return eSectorTypes.PredictedSector Or eSectorTypes.SpeedTrap
    End Function
End Class
