''' <summary>
''' Computes speeds over named track sections from timing-line crossings. Traps are registered by
''' start line, end line and length. Each crossing passed to HandleTimelineCrossing is matched
''' against traps ending at that line, using the car's last recorded time at each trap's start line.
''' The crossing time is then stored as that car's latest time for the line. Reset clears cars and
''' traps together.
''' </summary>
Public Class SpeedTrapCalculatorResult

    Public Sub New(speedTrapName As String, speed As Double)
        _SpeedTrapName = speedTrapName
        _Speed = speed
    End Sub

    ReadOnly Property SpeedTrapName As String
    ReadOnly Property Speed As Double


End Class

Public Class SpeedTrapCalculator

    Private _listOfSpeedTrapDefinitions As List(Of SpeedTrap) = New List(Of SpeedTrap)
    Private _listOfCars As List(Of Car) = New List(Of Car)

    Private Class SpeedTrap

        Public Property StartLine As String
        Public Property EndLine As String
        Public Property SpeedTrapName As String
        Public Property Distance As Double

        Public Sub New(startLine As String, endLine As String, speedTrapName As String, distance As Double)
            Me.StartLine = startLine
            Me.EndLine = endLine
            Me.SpeedTrapName = speedTrapName
            Me.Distance = distance
        End Sub

    End Class

    Private Class Car

        Public Property CarId As String
        ''' <summary>
        ''' Keyed by line name; holds the session time of the car's most recent crossing of that
        ''' line.
        ''' </summary>
        Public MostRecentSessionTimes As Dictionary(Of String, Double) = New Dictionary(Of String, Double)

        Public Sub New(carId As String)
            Me.CarId = carId
        End Sub

    End Class

    Sub AddSpeedTrap(startTimeline As String, endTimeline As String, speedTrapName As String, length As Double)
        ' A second trap with an existing name is ignored, so the first definition stays.
        If Not _listOfSpeedTrapDefinitions.Any(Function(x) x.SpeedTrapName = speedTrapName) Then
            _listOfSpeedTrapDefinitions.Add(New SpeedTrap(startTimeline, endTimeline, speedTrapName, length))
        End If
    End Sub

    Sub Reset()
        _listOfCars.Clear()
        _listOfSpeedTrapDefinitions.Clear()
    End Sub

    Function HandleTimelineCrossing(carId As String, loopName As String, sessionTime As Double) As List(Of SpeedTrapCalculatorResult)
        Dim car = _listOfCars.FirstOrDefault(Function(x) x.CarId = carId)
        Dim retList = New List(Of SpeedTrapCalculatorResult)
        ' A car seen for the first time has no stored crossings, so its first crossing yields no
        ' results.
        If car Is Nothing Then
            car = New Car(carId)
            _listOfCars.Add(car)
        End If

        Dim speedTraps = _listOfSpeedTrapDefinitions.Where(Function(x) x.EndLine = loopName)
        If speedTraps.Count > 0 Then
            For Each speedTrap In speedTraps
                Dim startLine = speedTrap.StartLine
                If car.MostRecentSessionTimes.ContainsKey(startLine) Then
                    ' Distance over elapsed time, times 3.6 (metres per second to kilometres per
                    ' hour for metres and seconds). For example, 100 over 4 seconds gives 25 × 3.6
                    ' = 90.
                    Dim resultSpeed = speedTrap.Distance / (sessionTime - car.MostRecentSessionTimes(startLine)) * 3.6
                    ' Equal times divide by zero and give infinity, which is dropped.
                    If Not Double.IsInfinity(resultSpeed) Then
                        retList.Add(New SpeedTrapCalculatorResult(speedTrap.SpeedTrapName, resultSpeed))
                    End If
                End If
            Next
        End If

        ' Stored only after the speeds are computed, so a trap whose start and end are the same
        ' line measures from the previous crossing.
        If Not car.MostRecentSessionTimes.ContainsKey(loopName) Then
            car.MostRecentSessionTimes.Add(loopName, sessionTime)
        Else
            car.MostRecentSessionTimes(loopName) = sessionTime
        End If
        Return retList
    End Function

End Class
