' Lists yellow-flag segments, each with start and end session time, length, laps, location, type
' and an extra-time length. HandleYellowFlagUIUpdateMessage finds a segment by ID and updates it,
' or builds a new container and adds it. Time-of-day values are kept twice: the unshifted original
' from the feed and a displayed copy shifted by the sum of a user offset and a feed offset. When
' either offset changes, ReapplyAllOffsets recomputes every displayed time of day from the stored
' originals, so shifts never accumulate.
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BeldeVel.Core.NETStandard.Extensions
Imports BrivoVik.WinFormsControls.ElementConfiguration

Public Class YellowFlagScoreboardControl
    Inherits WinFormsControls.Scoreboards.BaseScoreboardControl(Of YellowFlagDataContainer)

    Private myList As WinFormsControls.Scoreboards.AdvBindingList(Of YellowFlagDataContainer)
    Private myDGV As ScoreboardDGVInternal(Of YellowFlagDataContainer)

    ''' <summary>
    ''' Exposes the grid built in the constructor.
    ''' </summary>
    Public ReadOnly Property DGV() As ScoreboardDGVInternal(Of YellowFlagDataContainer)
        Get
            Return myDGV
        End Get
    End Property

    Private myTimeZoneOffset As Double = 0.0#
    Private myTimeZoneOffsetFromFeed As Double = 0.0#

    Private ReadOnly Property TotalOffset As Double
        Get
            ' Sum of the user offset and the feed offset, in hours; this sum is what ApplyOffset
            ' uses.
            Return myTimeZoneOffset + myTimeZoneOffsetFromFeed
        End Get
    End Property

    Public Property TimeZoneOffset As Double
        Get
            Return myTimeZoneOffset
        End Get
        Set(value As Double)
            If myTimeZoneOffset <> value Then
                myTimeZoneOffset = value
                OnPropertyChanged("TotalOffset")
                OnPropertyChanged("TimeZoneOffset")

                ' Shifted values are rebuilt from the originals with the new total, so changing
                ' the offset twice gives the same result as changing it once.
                ReapplyAllOffsets()
            End If
        End Set
    End Property

    Public Property TimeZoneOffsetFromFeed As Double
        Get
            Return myTimeZoneOffsetFromFeed
        End Get
        Set(value As Double)
            If myTimeZoneOffsetFromFeed <> value Then
                myTimeZoneOffsetFromFeed = value
                OnPropertyChanged("TotalOffset")
                OnPropertyChanged("TimeZoneOffsetFromFeed")

                ReapplyAllOffsets()
            End If
        End Set
    End Property

    Public Sub HandleSessionStatusUIUpdateMessage(aMessage As SessionStatusUIUpdateMessage)
        ' Double.MaxValue is treated as "no offset in this message", which keeps the last feed
        ' offset.
        If (aMessage.UTCOffset <> Double.MaxValue) Then
            TimeZoneOffsetFromFeed = aMessage.UTCOffset
        End If
    End Sub

    Private Shared Function ApplyOffset(originalTod As Double, deltaHours As Double) As Double
        ' Shifts a time of day in seconds by whole or fractional hours and wraps it into 0 to
        ' 86400. VB Mod keeps the dividend's sign, hence the extra +86400 and second Mod. Example:
        ' 3600 (01:00) shifted by −2 hours gives −3600, then −3600 + 86400 = 82800 (23:00).
        Return ((originalTod + 3600.0 * deltaHours) Mod 86400.0 + 86400.0) Mod 86400.0
    End Function

    Private Sub ReapplyAllOffsets()
        For Each ycOuter As YellowFlagDataContainer In myList.OriginalList
            ' Double.MinValue marks a time of day never received, and such a cell is left as it
            ' is.
            If Not (ycOuter.OriginalYellowStartTimeOfDay = Double.MinValue) Then
                UpdateTimeDataTypeValue(ycOuter.YellowStartTimeOfDay, ycOuter, NameOf(YellowFlagDataContainer.YellowStartTimeOfDay), ApplyOffset(ycOuter.OriginalYellowStartTimeOfDay, TotalOffset))
            End If

            If Not (ycOuter.OriginalYellowEndTimeOfDay = Double.MinValue) Then
                UpdateTimeDataTypeValue(ycOuter.YellowEndTimeOfDay, ycOuter, NameOf(YellowFlagDataContainer.YellowEndTimeOfDay), ApplyOffset(ycOuter.OriginalYellowEndTimeOfDay, TotalOffset))

            End If
        Next
    End Sub

    Public Sub New()
        ' The list is given the YellowStartTime property name and no template container.
        myList = New WinFormsControls.Scoreboards.AdvBindingList(Of YellowFlagDataContainer)(NameOf(YellowFlagDataContainer.YellowStartTime))
        myDGV = New ScoreboardDGVInternal(Of YellowFlagDataContainer)(myList, "", Nothing, True, False, True)

        SetListAndDGV(myList, myDGV)

        SetAppearanceOptions()
    End Sub

    Public Sub HandleYellowFlagUIUpdateMessage(ByVal aMessage As YellowFlagSegmentUIUpdateMessage)
        Dim flagsegment As YellowFlagDataContainer = Nothing
        ' Segments are matched by ID; flagsegment stays Nothing when no match is found, which
        ' sends control to the add branch below.
        For Each ycOuter As YellowFlagDataContainer In myList.OriginalList
            If ycOuter.ID = aMessage.ID Then
                'Found a match!
                flagsegment = ycOuter
                ' update existing message
                UpdateTimeDataTypeValue(ycOuter.YellowStartTime, ycOuter, NameOf(YellowFlagDataContainer.YellowStartTime), aMessage.StartTime)

                UpdateTimeDataTypeValue(ycOuter.YellowEndTime, ycOuter, NameOf(YellowFlagDataContainer.YellowEndTime), aMessage.EndTime)

                ' −1 in the message means the time of day is not supplied, so the stored original
                ' and displayed value stay as they were.
                If aMessage.StartTimeOfDay <> -1 Then
                    ycOuter.OriginalYellowStartTimeOfDay = aMessage.StartTimeOfDay
                    UpdateTimeDataTypeValue(ycOuter.YellowStartTimeOfDay, ycOuter, NameOf(YellowFlagDataContainer.YellowStartTimeOfDay), ApplyOffset(aMessage.StartTimeOfDay, TotalOffset))
                End If

                If aMessage.EndTimeOfDay <> -1 Then
                    ycOuter.OriginalYellowEndTimeOfDay = aMessage.EndTimeOfDay
                    UpdateTimeDataTypeValue(ycOuter.YellowEndTimeOfDay, ycOuter, NameOf(YellowFlagDataContainer.YellowEndTimeOfDay), ApplyOffset(aMessage.EndTimeOfDay, TotalOffset))
                End If

                ycOuter.StartLap = aMessage.StartLapNumber
                ycOuter.EndLap = aMessage.EndLapNumber

                ' Length is only computed when both ends are valid, so an open segment keeps its
                ' previous length.
                If (aMessage.StartTime.IsValid AndAlso aMessage.EndTime.IsValid) Then
                    UpdateTimeDataTypeValue(ycOuter.YellowLength, ycOuter, NameOf(YellowFlagDataContainer.YellowLength), aMessage.EndTime - aMessage.StartTime)

                    ' Extra time is only derived for segments whose EndTime divided by 60 is below
                    ' the user limit.
                    If aMessage.EndTime / 60 < UserOptions.GetInstance().ExtraTimeSessionElapsedTimeLimit Then
                        Dim llength = (aMessage.EndTime - aMessage.StartTime)
                        ' Whole minutes times 45. Example: a length of 130 gives CLng 130, 130 \
                        ' 60 = 2, so 2 × 45 = 90. CLng rounds before the integer division.
                        Dim lextraTimeYellowLength As Double = (CLng(llength) \ 60) * 45
                        UpdateTimeDataTypeValue(ycOuter.ExtraTimeLength, ycOuter, NameOf(YellowFlagDataContainer.ExtraTimeLength), lextraTimeYellowLength)
                    End If
                End If

                ' A location equal to this marker string leaves the current location unchanged.
                If aMessage.Location <> "%^&*&^%" Then
                    ycOuter.Location = aMessage.Location
                End If

                ycOuter.UpdateYellowType(aMessage.TrackStatus)
                Exit For
            End If
        Next

        ' The add branch repeats the update steps on a fresh container but does not set StartLap
        ' or EndLap.
        If flagsegment Is Nothing Then
            'add new message
            Dim container = New YellowFlagDataContainer()
            container.ID = aMessage.ID

            UpdateTimeDataTypeValue(container.YellowStartTime, container, NameOf(YellowFlagDataContainer.YellowStartTime), aMessage.StartTime)

            UpdateTimeDataTypeValue(container.YellowEndTime, container, NameOf(YellowFlagDataContainer.YellowEndTime), aMessage.EndTime)

            If aMessage.StartTimeOfDay <> -1 Then
                container.OriginalYellowStartTimeOfDay = aMessage.StartTimeOfDay
                UpdateTimeDataTypeValue(container.YellowStartTimeOfDay, container, NameOf(YellowFlagDataContainer.YellowStartTimeOfDay), ApplyOffset(aMessage.StartTimeOfDay, TotalOffset))
            End If

            If aMessage.EndTimeOfDay <> -1 Then
                container.OriginalYellowEndTimeOfDay = aMessage.EndTimeOfDay

                UpdateTimeDataTypeValue(container.YellowEndTimeOfDay, container, NameOf(YellowFlagDataContainer.YellowEndTimeOfDay), ApplyOffset(aMessage.EndTimeOfDay, TotalOffset))
            End If

            If (aMessage.StartTime.IsValid AndAlso aMessage.EndTime.IsValid) Then
                UpdateTimeDataTypeValue(container.YellowLength, container, NameOf(YellowFlagDataContainer.YellowLength), aMessage.EndTime - aMessage.StartTime)
                If aMessage.EndTime / 60 < UserOptions.GetInstance().ExtraTimeSessionElapsedTimeLimit Then
                    Dim llength = (aMessage.EndTime - aMessage.StartTime)
                    Dim lextraTimeYellowLength As Double = (CLng(llength) \ 60) * 45
                    UpdateTimeDataTypeValue(container.ExtraTimeLength, container, NameOf(YellowFlagDataContainer.ExtraTimeLength), lextraTimeYellowLength)
                End If
            End If

            If aMessage.Location <> "%^&*&^%" Then
                container.Location = aMessage.Location
            End If

            container.UpdateYellowType(aMessage.TrackStatus)

            ' The container is filled completely before AddNewItem, so it enters the list with all
            ' its values.
            AddNewItem(container)
        End If
    End Sub

    Protected Overrides Function GetNewDataContainer() As YellowFlagDataContainer
        ' Unlike the WEC qualifying control, this one returns a fresh empty container.
        Return New YellowFlagDataContainer()
    End Function

End Class
