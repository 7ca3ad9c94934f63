' Holds one car's row for a pit stop scoreboard, built on BaseUICar, whose fields myCarID,
' myCategoryID and myCarColour back the car number, category and row colour. Per-stop data sits in
' parallel lists indexed by stop. UpdateValues walks these lists to rebuild ListOfPitstops as one
' multi-line text per stop. UpdateLabels builds the matching Info column text. The setters for
' class position, car number, team, make and category raise NotifyColumnChangedEvent with the
' column name only when the value changes, so listeners learn which column changed.
Imports System.ComponentModel
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.Core.Definitions

Public Class MainPitStopScoreboardDataContainer
    Inherits WinFormsControls.ElementConfiguration.BaseUICar
    Implements IIdentifiableDataContainer, IHighlightRow, WinFormsControls.Filtering.IFilterableItem, ISectorListDataContainer, INotifyColumnChanged

    Public Property Position As New TimeDataType("Position", True, False, False, False, "", RefDisplayMode.ManualJumpDisplay, False, False, False, 1, True)

    Private _positionInClass As Integer = 0
    Public Property PositionInClass As Integer
        Get
            Return _positionInClass
        End Get
        Set(ByVal value As Integer)
            If _positionInClass <> value Then
                _positionInClass = value
                ' The event fires only on a real change, so assigning the same class position
                ' twice raises it once.
                RaiseNotifyColumnChangedEvent("PositionInClass")
            End If
        End Set
    End Property

    Public Property CarNumber As String
        Get
            Return myCarID
        End Get
        Set(value As String)
            ' IsNot compares string references, not contents, so assigning an equal string held in
            ' a different instance still stores it and raises the event.
            If myCarID IsNot value Then
                myCarID = value
                RaiseNotifyColumnChangedEvent("CarNumber")
            End If
        End Set
    End Property

    Private _teamName As String = ""
    Public Property TeamName As String
        Get
            Return _teamName
        End Get
        Set(value As String)
            If _teamName IsNot value Then
                _teamName = value
                RaiseNotifyColumnChangedEvent("TeamName")
            End If
        End Set
    End Property

    Private _carMake As String = ""
    Public Property CarMake As String
        Get
            Return _carMake
        End Get
        Set(value As String)
            If _carMake IsNot value Then
                _carMake = value
                RaiseNotifyColumnChangedEvent("CarMake")
            End If
        End Set
    End Property

    Public Property Category As String
        Get
            Return Me.myCategoryID
        End Get
        Set(value As String)
            If Me.myCategoryID IsNot value Then
                Me.myCategoryID = value
                RaiseNotifyColumnChangedEvent("Category")
            End If
        End Set
    End Property

    Public Property NumberOfPitstops As New TimeDataType("NumberOfPitstops", True, False, False, True)

    Public Property TotalPitStopTime As New TimeDataType("TotalPitStopTime", False, True, True, True, "0.000;-0.000;0.000")
    
    <Description("hidden")> <DisplayName("Avg Pit Time")>
    Public Property AveragePitStopTime As New TimeDataType("AveragePitStopTime", False, True, True, True, "0.000;-0.000;0.000")

    Public RawListOfPitStops As New List(Of Double)
    ''' <summary>
    ''' ListOfPitstops is rebuilt by UpdateValues and holds one formatted multi-line entry per pit
    ''' stop.
    ''' </summary>
    Public Property ListOfPitstops As New List(Of String)

    ''' <summary>
    ''' These lists are parallel: index i in each one describes stop i. UpdateValues reads every
    ''' list up to PitInTimes.Count - 1, so each list needs at least that many entries.
    ''' </summary>
    <Browsable(False)>
    Public Property StopTimes As New List(Of TimeDataType)

    <Browsable(False)>
    Public Property PitStopStatuses As New List(Of Enums.eTrackStatus)

    <Browsable(False)>
    Public Property InLapTimes As New List(Of TimeDataType)

    <Browsable(False)>
    Public Property OutLapTimes As New List(Of TimeDataType)

    <Browsable(False)>
    Public Property PitInTimes As New List(Of TimeDataType)

    <Browsable(False)>
    Public Property DriversIn As New List(Of String)

    <Browsable(False)>
    Public Property DriversOut As New List(Of String)

    <Browsable(False)>
    Public Property LapNumbers As New List(Of Integer)

    <DisplayName("Total In Lap Time")>
    Public Property TotalInLapTime As New TimeDataType("TotalInLapTime", False, True, True, True, "0.000")

    <DisplayName("Total Out Lap Time")>
    Public Property TotalOutLapTime As New TimeDataType("TotalOutLapTime", False, True, True, True, "0.000")

    ''' <summary>
    ''' DataLabel is filled by UpdateLabels.
    ''' </summary>
    <DisplayName("Info")>
    Public Property DataLabel As String

    ''' <summary>
    ''' Rows are keyed by the car number, which is myCarID, so ItemID and the filter's CarID always
    ''' agree.
    ''' </summary>
    Overloads ReadOnly Property ItemID() As String Implements IIdentifiableDataContainer.ItemID
        Get
            Return CarNumber
        End Get
    End Property

    Overloads ReadOnly Property SecondarySortID() As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            Return Position.ToString
        End Get
    End Property

    Public Sub New(ByVal aCarID As String, ByVal aColor As Drawing.Color, ByVal aCategory As String)
        MyBase.New(aCarID, aCarID, aColor, aCategory, "")
    End Sub

    Public ReadOnly Property CarID As String Implements WinFormsControls.Filtering.IFilterableItem.CarID
        Get
            Return myCarID
        End Get
    End Property

    Public ReadOnly Property CategoryID() As String Implements WinFormsControls.Filtering.IFilterableItem.CategoryID
        Get
            Return myCategoryID
        End Get
    End Property

    Public ReadOnly Property IsClassLeader As Boolean Implements WinFormsControls.Filtering.IFilterableItem.IsClassLeader
        Get
            ' The class position defaults to 0, so a car counts as class leader only after its
            ' class position is set to exactly 1.
            Return PositionInClass = 1
        End Get
    End Property

    Public Property IsRowHightLighted As Boolean Implements IHighlightRow.IsRowHightLighted

    ''' <summary>
    ''' The getter always returns the base car colour, and the setter discards assignments, so the
    ''' row colour cannot be changed through this property.
    ''' </summary>
    Public Property RowColour As Drawing.Color Implements IHighlightRow.RowColour
        Get
            Return myCarColour
        End Get
        Set(value As Drawing.Color)
            'Do nothing
        End Set
    End Property

    Public Function GetSectorList() As WinFormsControls.Scoreboards.SectorList2 Implements WinFormsControls.Scoreboards.ISectorListDataContainer.GetSectorList
        Return Nothing
    End Function

    ''' <summary>
    ''' Implement the notify events for column changes.
    ''' </summary>
    Public Event NotifyColumnChangedEvent(ByVal aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent

    Public Sub RaiseNotifyColumnChangedEvent(ByVal aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent

        RaiseEvent NotifyColumnChangedEvent(aName)

    End Sub

    ''' <summary>
    ''' Joins the labels with line breaks and adds no break after the last one; for example,
    ''' {"In","Out"} gives "In" &amp; vbCrLf &amp; "Out", and an empty list gives "". The event is
    ''' raised even when the text is unchanged.
    ''' </summary>
    Public Sub UpdateLabels(ByVal aParameters As List(Of String))
        Dim InfoDataString As String = ""
        For i = 0 To aParameters.Count - 1
            InfoDataString &= aParameters(i)
            If i <> aParameters.Count - 1 Then
                InfoDataString &= vbCrLf
            End If
        Next
        DataLabel = InfoDataString
        RaiseNotifyColumnChangedEvent("DataLabel")
    End Sub

    ''' <summary>
    ''' Returns True only when the number of stop entries differs from before the rebuild. A stop
    ''' whose text changes while the count stays the same returns False.
    ''' </summary>
    Public Function UpdateValues(ByVal aParameters As List(Of String), ByVal useReverseOrder As Boolean, ByVal isPitstopUnderYellowBetweenBrackets As Boolean) As Boolean

        ' The count is captured before the Clear below, because afterwards the comparison would
        ' always be against zero.
        Dim NumberOfPitStopsBeforeUpdate As Integer = Me.ListOfPitstops.Count

        Dim currentField As String = ""
        ListOfPitstops.Clear()

        For i = 0 To PitInTimes.Count - 1
            'Set times between brackets when in yellow
            Dim pitStopInGreen As Boolean = PitStopStatuses.Item(i) = Enums.eTrackStatus.Green

            Dim currentLine As String = ""
            ' Each requested field becomes one line of the cell in the order given, and an empty
            ' field becomes a single space. An unrecognised name adds nothing but still gets a
            ' line break, so {"StopTime","X","DriverIn"} yields an empty middle line.
            For j = 0 To aParameters.Count - 1
                Select Case aParameters.Item(j)
                    Case "InLapTime"
                        InLapTimes.Item(i).SetInBrackets(If(pitStopInGreen, False, isPitstopUnderYellowBetweenBrackets))
                        currentField = InLapTimes.Item(i).ToString
                        If currentField <> "" Then
                            currentLine &= currentField
                        Else
                            currentLine &= " "
                        End If
                    Case "OutLapTime"
                        OutLapTimes.Item(i).SetInBrackets(If(pitStopInGreen, False, isPitstopUnderYellowBetweenBrackets))
                        currentField = OutLapTimes.Item(i).ToString
                        If currentField <> "" Then
                            currentLine &= currentField
                        Else
                            currentLine &= " "
                        End If
                    Case "DriverIn"
                        currentField = DriversIn.Item(i).ToString
                        If currentField <> "" Then
                            currentLine &= currentField
                        Else
                            currentLine &= " "
                        End If
                    Case "DriverOut"
                        currentField = DriversOut.Item(i).ToString
                        If currentField <> "" Then
                            currentLine &= currentField
                        Else
                            currentLine &= " "
                        End If
                    Case "LapNumber"
                        'Rather have blank then 0
                        If LapNumbers.Item(i) > 0 Then
                            currentLine &= LapNumbers.Item(i).ToString
                        Else
                            currentLine &= " "
                        End If
                    Case "StopTime"
                        StopTimes.Item(i).SetInBrackets(If(pitStopInGreen, False, isPitstopUnderYellowBetweenBrackets))
                        currentField = StopTimes.Item(i).ToString
                        If currentField <> "" Then
                            currentLine &= currentField
                        Else
                            currentLine &= " "
                        End If
                    Case "PitInTime"
                        PitInTimes.Item(i).SetInBrackets(If(pitStopInGreen, False, isPitstopUnderYellowBetweenBrackets))
                        currentField = PitInTimes.Item(i).ToString
                        If currentField <> "" Then
                            currentLine &= currentField
                        Else
                            currentLine &= " "
                        End If
                    Case Else
                End Select
                If j <> aParameters.Count - 1 Then
                    currentLine &= vbCrLf
                End If
            Next

            ' In reverse mode, each stop with a non-negative lap number is inserted at the front,
            ' so stops on laps 5 then 12 come out as 12's entry then 5's entry. A stop with a
            ' negative lap number is still appended at the end.
            If LapNumbers.Item(i) >= 0 And useReverseOrder Then
                ListOfPitstops.Insert(0, currentLine)
            Else
                ListOfPitstops.Add(currentLine)
            End If
        Next

        ' The comparison uses the count taken before the list was cleared, so it reflects stops
        ' added or removed since the last rebuild.
        Return ListOfPitstops.Count <> NumberOfPitStopsBeforeUpdate

    End Function

End Class
