' A scoreboard grid over UIScoreboardDataContainer rows, built on ScoreboardDGVInternal, which
' shows a fixed set of standard columns at construction and hides the rest. It paints the
' "BestSectorsPowerModes" column itself as a row of coloured squares and fills the "\s" and "\h"
' header placeholders from the column's list index and the track's non-track sectors. It keeps its
' own tyre colour map, which the base class reads through GetTyreColour. Changes to the property
' named by the list's sort string mark a re-sort as needed. On each Excel export tick it writes a
' session time, time remaining and track status row, then the grid array two rows below it.
Imports BrivoVik.WinFormsControls
Imports BeldeVel.Core.WinForms.Helpers

Public Class BasicScoreboardDGV
    Inherits ScoreboardDGVInternal(Of UIScoreboardDataContainer)

    Private myScoreboardInstanceID As Guid
    Private myTrackInfo As BrivoVik.Core.Definitions.DataContainers.TrackDefinition
    Private myListOfHighlightedCars As New List(Of String)
    Private myLockObject As New Object
    Private Property ListOfGhostSectorNames As List(Of String)
    Private myIsSortRequired As Boolean = False
    Private ReadOnly myTyreColourDictionary As New Dictionary(Of String, Color)

    Public Sub New(aList As BasicScoreboardList, aScoreboardInstanceID As Guid, aUICarManager As ElementConfiguration.BasicUICarManager, customItemType As Type)
        MyBase.New(aList, "\g - \p", aUICarManager, True, False, True, customItemType)
        myScoreboardInstanceID = aScoreboardInstanceID
        ' Visibility flags are set before column information is applied, so the applied columns
        ' start with the default visibility.
        SetDefaultColumns()
        ApplyColumnInformationToAllColumns()
    End Sub

    ''' <summary>
    ''' For the power mode column it draws its own squares and returns False. Every other case gets
    ''' the base class result.
    ''' </summary>
    Public Overrides Function HandleAdditionalDrawingAfterPainting(graphics As Graphics, cellBounds As Rectangle, columnIndex As Integer, value As Object) As Boolean
        If value IsNot Nothing And columnIndex < myListOfColumns.Count Then
            If myListOfColumns(columnIndex).ColumnName = "BestSectorsPowerModes" Then
                Dim lClearSectorCount As Integer
                ' The cell text is split on spaces, one square per part; for example "250 350 300"
                ' gives three squares.
                Dim lParts() As String = value.ToString.Split(" ")
                lClearSectorCount = lParts.Count
                If lClearSectorCount > 0 Then
                    ' Square size is (width - 4) / parts, capped at height - 2 so a square fits
                    ' the row. With width 104, 4 parts and height 20, that gives 25, capped to 18.
                    Dim lRectSize As Integer = (cellBounds.Width - 4) / lClearSectorCount
                    If (cellBounds.Height - 2) < lRectSize Then
                        lRectSize = cellBounds.Height - 2
                    End If 'Work out the X coordinate of the first sector rectangle
                    Dim X As Integer = 0
                    If lClearSectorCount Mod 2 = 0 Then 'This means it's even
                        ' Even count: the group of squares, with 1-pixel gaps, is centred. With X
                        ' 0, width 104, size 18 and 4 parts: 0 + 52 - 36 - 2 + 1 = 15, so squares
                        ' start at 15, 34, 53 and 72.
                        X = cellBounds.X + (cellBounds.Width / 2) - ((lRectSize * lClearSectorCount) / 2) - (lClearSectorCount / 2) + 1
                    Else
                        Dim lMiddleSector As Integer = lClearSectorCount \ 2
                        ' Odd count: the middle square is centred on the cell. With 3 parts of
                        ' size 18: 0 + 52 - 9 - 18 - 1 + 1 = 25, so squares start at 25, 44 and
                        ' 63.
                        X = cellBounds.X + (cellBounds.Width / 2) - (lRectSize / 2) - (lRectSize * lMiddleSector) - lMiddleSector + 1
                    End If
                    For i As Integer = 0 To lClearSectorCount - 1
                        Dim lRect As New Rectangle(X, cellBounds.Y + 1, lRectSize, lRectSize)
                        Dim sectorColour As Color = Color.Gray
                        Dim formulaEPowerModeVal As Integer = 350
                        ' The FormulaEPowerMode option, parsed as an integer, is the value shown
                        ' in blue.
                        Integer.TryParse(CStr(WinFormsControlsUserOptions.FormulaEPowerMode), formulaEPowerModeVal)
                        Dim lPartValue As Double
                        ' The text "250" is checked first, so it stays orange even when the option
                        ' is also 250. Parts matching neither test stay gray.
                        If lParts(i) = "250" Then
                            sectorColour = Color.Orange
                        ElseIf Double.TryParse(lParts(i), lPartValue) AndAlso lPartValue = formulaEPowerModeVal Then
                            sectorColour = Color.Blue
                        End If
                        Using sBrush As New SolidBrush(sectorColour)
                            graphics.FillRectangle(sBrush, lRect)
                        End Using
                        ' Advance by one square plus a 1-pixel gap.
                        X += lRectSize + 1
                    Next
                    Return False
                End If
            End If
        End If
        Return MyBase.HandleAdditionalDrawingAfterPainting(graphics, cellBounds, columnIndex, value)
    End Function

    ''' <summary>
    ''' Only the ten listed columns become visible; every other column is hidden.
    ''' </summary>
    Private Sub SetDefaultColumns()
        For Each lColInfo In myListOfColumns
            If lColInfo.ColumnName = "Position" _
            Or lColInfo.ColumnName = "PositionInClass" _
            Or lColInfo.ColumnName = "CarNumber" _
            Or lColInfo.ColumnName = "DriverName" _
            Or lColInfo.ColumnName = "TeamName" _
            Or lColInfo.ColumnName = "Category" _
            Or lColInfo.ColumnName = "NumberOfLaps" _
            Or lColInfo.ColumnName = "BestLapTime" _
            Or lColInfo.ColumnName = "GapToClassLeader" _
            Or lColInfo.ColumnName = "LastLapTime" Then
                lColInfo.IsColumnVisible = True
            Else
                lColInfo.IsColumnVisible = False
            End If
        Next
    End Sub

    Protected Overrides Function GetColumnHeaderTextFromEscapedText(anEscapedColumnHeader As String, aColName As String) As String
        anEscapedColumnHeader = MyBase.GetColumnHeaderTextFromEscapedText(anEscapedColumnHeader, aColName)
        ' "\s" becomes the list index taken from the column name. If no index is found (index
        ' below 0), the placeholder stays.
        If anEscapedColumnHeader.Contains("\s") Then
            Dim lIndex As Integer = GetListIndexFromColumnName(aColName)
            If lIndex >= 0 Then
                anEscapedColumnHeader = anEscapedColumnHeader.Replace("\s", CStr(lIndex))
            End If
        End If
        If anEscapedColumnHeader.Contains("\h") Then
            If myTrackInfo IsNot Nothing Then
                ' Index 1 maps to the first non-track sector. Out-of-range indexes, or no track
                ' info, leave "\h" in the header.
                Dim lIndex As Integer = GetListIndexFromColumnName(aColName) - 1
                If lIndex >= 0 And lIndex < myTrackInfo.ListOfNonTrackSectors.Count Then
                    anEscapedColumnHeader = anEscapedColumnHeader.Replace("\h", myTrackInfo.ListOfNonTrackSectors(lIndex).SectorName)
                End If
            End If
        End If

        Return anEscapedColumnHeader
    End Function

    Public Sub SetTyreColour(aTyreID As String, aTyreColour As Color)
        ' An existing entry is replaced, so the last colour set for a tyre ID wins.
        If myTyreColourDictionary.ContainsKey(aTyreID) Then
            myTyreColourDictionary.Remove(aTyreID)
        End If
        myTyreColourDictionary.Add(aTyreID, aTyreColour)
    End Sub

    Protected Overrides Function GetTyreColour(aTyreID As String) As Color
        Dim lTyreColour As Color
        If myTyreColourDictionary.TryGetValue(aTyreID, lTyreColour) Then
            Return lTyreColour
        Else
            ' Tyre IDs with no colour set give Color.Empty.
            Return Color.Empty
        End If
    End Function

    Protected Overrides Sub HandleListChangedEvent(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        MyBase.HandleListChangedEvent(sender, e)
        Select Case e.ListChangedType
            Case System.ComponentModel.ListChangedType.ItemChanged
                If e.PropertyDescriptor IsNot Nothing Then
                    ' Only an item change to the property named by the list's SortString sets the
                    ' flag. Other change types leave it as it is.
                    If e.PropertyDescriptor.Name = myList.SortString Then
                        myIsSortRequired = True
                    End If
                End If
        End Select
    End Sub

#Region " XML Methods "

    Public Overrides Sub LoadAdditionalInfoFromXML(parentXMLElement As Xml.XmlElement)
        MyBase.LoadAdditionalInfoFromXML(parentXMLElement)
    End Sub

#End Region

    ''' <summary>
    ''' -1 means not yet known; the export writes a blank for it.
    ''' </summary>
    Public Property SessionTime As Double = -1
    Public Property SessionTimeRemaining As Double = -1
    Public Property TrackStatus As String = ""

    Protected Overrides Sub HandleExcelExportTimerTick()
        ' One row of three label/value pairs: session time, time remaining and track status.
        Dim lMiscElementsArray(0, 5) As String 'List of miscelaneous elements
        lMiscElementsArray(0, 0) = "Session Time"
        lMiscElementsArray(0, 1) = IIf(SessionTime >= 0, SessionTime.ToString("0.000"), "")
        lMiscElementsArray(0, 2) = "Time Remaining"
        ' A negative value or Double.MaxValue counts as not set.
        If SessionTimeRemaining >= 0 AndAlso SessionTimeRemaining <> Double.MaxValue Then
            lMiscElementsArray(0, 3) = SessionTimeRemaining.ToString("0.000")
        ElseIf SessionTime >= 0 AndAlso SessionTime <> Double.MaxValue AndAlso UserOptions.GetInstance.SessionLength >= 0 AndAlso UserOptions.GetInstance.SessionLength <> Double.MaxValue Then
            'If the time remaining is not yet calculated then try calculation it here
            lMiscElementsArray(0, 3) = ((UserOptions.GetInstance.SessionLength * 3600) - SessionTime).ToString("0.000")
        Else
            ' Blank when neither the remaining time nor the session time and length are usable.
            ' Otherwise the remaining time is SessionLength hours minus SessionTime; for example,
            ' 2 h and 1800 s give 7200 - 1800 = 5400.000.
            lMiscElementsArray(0, 3) = ""
        End If
        lMiscElementsArray(0, 4) = "Track Status"
        lMiscElementsArray(0, 5) = TrackStatus
        LiveExcelExportWriter.Instance.AddElementToWrite(New ExcelExportElementToWrite_Array(LiveExcelExportConfiguration.WorkbookPath, LiveExcelExportConfiguration.StartingRow, LiveExcelExportConfiguration.StartingColumn, LiveExcelExportConfiguration.WorksheetName, lMiscElementsArray, ExcelExportID, False))
        Dim lArray(,) As String = BuildArrayForExcelExport()
        ' The grid array starts two rows below the info row, leaving one empty row between them.
        LiveExcelExportWriter.Instance.AddElementToWrite(New ExcelExportElementToWrite_Array(LiveExcelExportConfiguration.WorkbookPath, LiveExcelExportConfiguration.StartingRow + 2, LiveExcelExportConfiguration.StartingColumn, LiveExcelExportConfiguration.WorksheetName, lArray, ExcelExportID, False))
    End Sub

    ''' <summary>
    ''' Returns {background, text}. The background is always the blank row colour for that row. A
    ''' custom tyre colour becomes the text colour, with black swapped to white on a black
    ''' background and white swapped to black otherwise, so the text stays visible. Without a custom
    ''' colour, the text colour comes from GetTextColor of the row colour.
    ''' </summary>
    Public Shared Function GetTyreCellColours(tyreValue As String, rowIndex As Integer, blackBackground As Boolean) As Color()
        If Not String.IsNullOrEmpty(tyreValue) AndAlso UserOptions.GetInstance.CustomTyreSpecificationColours.ContainsKey(tyreValue) Then
            Dim lColour As Color = ColorFunctionsWinForms.GetColourFromHTMLString(UserOptions.GetInstance.CustomTyreSpecificationColours(tyreValue))
            Dim lRowColour As Color = GetRowBlankColor(rowIndex, blackBackground)
            If blackBackground Then
                If lColour.ToArgb = Color.Black.ToArgb Then lColour = Color.White
            Else 'black background set to false
                If lColour.ToArgb = Color.White.ToArgb Then lColour = Color.Black
            End If
            Return {lRowColour, lColour}
        Else
            Return {GetRowBlankColor(rowIndex, blackBackground), ColorFunctionsWinForms.GetTextColor(GetRowBlankColor(rowIndex, blackBackground))}
        End If
    End Function

End Class
