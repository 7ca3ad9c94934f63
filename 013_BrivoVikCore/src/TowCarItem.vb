' Tracks one car's section crossings to find its fastest rolling lap driven in clean air, and
' turns the result into UI update messages. ProcessSectionCrossing is the core. It stores each
' crossing, times it against the same section one lap earlier and tags it with the smallest gap to
' the car ahead over that window. The fastest lap whose gap stays above a threshold becomes
' _currentBestCrossing. HandlePitCrossing and ResetTowItems clear the crossing history, so the
' next crossing of each section starts a new window, and the Get methods read the stored state.
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Public Class TowCarItem
    ''' <summary>
    ''' Latest crossing time keyed by timing line name; GetSectorTime reads the previous line's
    ''' entry from it, and HandlePitCrossing empties it.
    ''' </summary>
    Private _lastCrossingTimePerCar As Dictionary(Of String, Double) = New Dictionary(Of String, Double)
    Private _listOfCrossings As New List(Of TowSectionCrossingItem)
    Private _currentBestCrossing As TowSectionCrossingItem
    Private _lastCrossing As TowSectionCrossingItem

    Public Property CarNumber As String
    Public Property NoTowRank As Integer = -1

    Private _lastLoopCrossingSessionTime As Double = 0

    Sub New(carNumber As String)
        Me.CarNumber = carNumber
    End Sub

    ''' <summary>
    ''' Stores crossingTime for this loop first, then returns the time since the previous timing
    ''' line was crossed, or Nothing when that line has no entry yet, for example after
    ''' HandlePitCrossing. Example: previous line at 512.3 and this one at 530.0 gives 17.7.
    ''' </summary>
    Public Function GetSectorTime(onTrackLoopInformation As OnTrackLoopInformation, crossingTime As Double) As Double?
        _lastCrossingTimePerCar(onTrackLoopInformation.Name) = crossingTime
        If _lastCrossingTimePerCar.ContainsKey(onTrackLoopInformation.PreviousTimeLine) Then
            Return crossingTime - _lastCrossingTimePerCar(onTrackLoopInformation.PreviousTimeLine)
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' True when sessionTime is earlier than the stored last loop crossing time; ResetTowItems sets
    ''' that value back to 0, after which no non-negative time is ignored.
    ''' </summary>
    Public Function ShouldIgnoreLoopCrossing(sessionTime As Double) As Boolean
        Return sessionTime < _lastLoopCrossingSessionTime
    End Function

    ''' <summary>
    ''' Clears the history but keeps the best and last crossing, so the best survives a pit stop
    ''' while no rolling lap reaches back past this point.
    ''' </summary>
    Public Sub HandlePitCrossing()
        _lastCrossingTimePerCar.Clear()
        _listOfCrossings.Clear()
    End Sub
    ''' <summary>
    ''' Double.MaxValue when no best exists, so any real lap time compares as faster.
    ''' </summary>
    Public ReadOnly Property NoTowBestRollingLapTime As Double
        Get
            If _currentBestCrossing Is Nothing Then
                Return Double.MaxValue
            End If
            Return _currentBestCrossing.RollingLapTime
        End Get
    End Property
    Public Sub ResetTowItems()
        _currentBestCrossing = Nothing
        _lastCrossing = Nothing
        _listOfCrossings.Clear()
        _lastLoopCrossingSessionTime = 0
    End Sub

    ''' <summary>
    ''' Returns True only when this crossing becomes the new best clean-air rolling lap.
    ''' </summary>
    Public Function ProcessSectionCrossing(sectorMessage As SectorUIUpdateMessage, gapInFront As Double, minimumGap As Double, extraSectorsToTake As Integer) As Boolean

        ' A crossing with the same section and exit time was already processed, so the repeated
        ' message changes nothing.
        If _listOfCrossings.LastOrDefault(Function(x) x.SectionName = sectorMessage.SectorName AndAlso x.ElapsedTime = sectorMessage.SectorExitTime) IsNot Nothing Then
            ' Handle processing in same session (out and data in race)
            Return False
        End If

        ' Most recent earlier crossing of this section, one lap back, which the rolling time is
        ' measured from.
        Dim lastCrossing = _listOfCrossings.LastOrDefault(Function(x) x.SectionName = sectorMessage.SectorName)

        Dim currentCrossing As New TowSectionCrossingItem With {
                .ElapsedTime = sectorMessage.SectorExitTime,
                .SectionName = sectorMessage.SectorName,
                .GapInFront = gapInFront,
                .LapNumber = sectorMessage.LapNumber
            }

        _lastCrossing = currentCrossing

        ' With no earlier crossing of this section, or on the first lap of a stint, the crossing
        ' is only kept as a future reference and gets no rolling time.
        If lastCrossing Is Nothing OrElse sectorMessage.StintLapNumber = 1 Then
            _listOfCrossings.Add(currentCrossing)
            Return False
        End If

        ' Example: the section is left now at 190.5 and was last left at 100.0, so the rolling lap
        ' is 90.5.
        Dim rollingTime As Double = sectorMessage.SectorExitTime - lastCrossing.ElapsedTime

        currentCrossing.RollingLapTime = rollingTime

        ' Need to take away extra sectors from the last sector where we may see the leader
        Dim rollingMinimumGap As Double = gapInFront
        ' Scans from extraSectorsToTake entries before the reference crossing, clamped at 0, to
        ' the newest stored one. For example, a reference at index 5, extraSectorsToTake 2 and 12
        ' stored crossings scans indexes 3 to 11, starting from gapInFront.
        For i = Math.Max(0, _listOfCrossings.IndexOf(lastCrossing) - extraSectorsToTake) To _listOfCrossings.Count - 1
            rollingMinimumGap = Math.Min(rollingMinimumGap, _listOfCrossings(i).GapInFront)
        Next


        _listOfCrossings.Add(currentCrossing)
        currentCrossing.MinimumRollingGapInFront = rollingMinimumGap

        ' A faster lap only counts if its window's smallest gap is a real value above minimumGap;
        ' otherwise the best stays unchanged and False is returned.
        If _currentBestCrossing Is Nothing OrElse rollingTime < _currentBestCrossing.RollingLapTime Then
            If rollingMinimumGap <> Double.MaxValue AndAlso rollingMinimumGap > minimumGap Then
                _currentBestCrossing = currentCrossing
                Return True
            Else
                ' We are then in dirty air
            End If
        End If

        Return False

    End Function
    Private mylapGapsLookup As New Dictionary(Of Integer, Double)

    ''' <summary>
    ''' Uses the newest crossing's minimum rolling gap, treating 0 as no value, and caches the
    ''' result per lap for GetMinimumGapByLap.
    ''' </summary>
    Public Function GetMinimumGapEOL(lapNumber As Integer) As Double
        Dim toReturn As Double = Double.MaxValue

        If _listOfCrossings.Any() AndAlso _listOfCrossings.Last().MinimumRollingGapInFront <> 0.0 Then
            toReturn = _listOfCrossings.Last().MinimumRollingGapInFront
        End If

        mylapGapsLookup(lapNumber) = toReturn
        Return toReturn
    End Function

    ' Looked up after a best is set which qualifies - and is recorded at EOL
    Public Function GetMinimumGapByLap(lapNumber As Integer) As Double
        ' Double.MaxValue when GetMinimumGapEOL was never called for this lap.
        If mylapGapsLookup.ContainsKey(lapNumber) Then
            Return mylapGapsLookup(lapNumber)
        End If
        Return Double.MaxValue
    End Function

    Public Function GetCarBestMessage() As TowBestRollingLapUIUpdateMessage
        ' Without a best, the message carries lap -1 and Double.MaxValue for lap time, exit time
        ' and gap.
        If _currentBestCrossing Is Nothing Then
            Return New TowBestRollingLapUIUpdateMessage(Me.CarNumber, Guid.Empty, Guid.Empty, Me.NoTowRank, -1, Double.MaxValue, Double.MaxValue, Double.MaxValue)
        End If
        Return New TowBestRollingLapUIUpdateMessage(Me.CarNumber, Guid.Empty, Guid.Empty, Me.NoTowRank, _currentBestCrossing.LapNumber, NoTowBestRollingLapTime, _currentBestCrossing.ElapsedTime, _currentBestCrossing.MinimumRollingGapInFront)
    End Function

    Public Function GetCarLastCrossingMessage() As TowRawCrossingUIUpdateMessage
        ' Nothing when no crossing has been processed yet, or when the last one has a
        ' Double.MaxValue rolling time.
        If _lastCrossing Is Nothing OrElse _lastCrossing.RollingLapTime = Double.MaxValue Then Return Nothing
        Return New TowRawCrossingUIUpdateMessage(Me.CarNumber, Guid.Empty, Guid.Empty, _lastCrossing)
    End Function
End Class
