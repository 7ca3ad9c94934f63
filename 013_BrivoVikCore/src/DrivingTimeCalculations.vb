''' <summary>
''' Computes race-time limits for an endurance driver from a list of stints, with all times in
''' seconds of race time. It answers four questions: when the driver may next take a four-hour
''' stint, how long they have rested, the latest time they can get in and drive to the flag, and
''' until when they may drive under a limit of 14400 seconds (four hours) within any 21600-second
''' (six-hour) window. The methods are Shared and keep no state, and the six-hour sums near the end
''' feed the two larger calculations. Several methods treat the list's last element as the latest
''' stint. A stint whose EndTime is not above its StartTime counts as unfinished.
''' </summary>
Public Class DrivingTimeCalculations
	''' <summary>
	''' Returns the race time from which the driver may start a full four-hour stint, or Nothing
	''' when their remaining allowance (max minus current driving time) is under 14400 seconds. A
	''' driver in the latest stint gets now plus 7200, capped at sessionLength. Otherwise it is
	''' their last stint's end plus 7200, so an end at 10000 gives 17200. With an empty list, or a
	''' driver who has not driven, the driver may go now.
	''' </summary>
	Public Shared Function GetNextTimeDriverCanGetInCarFor4Hours(ByVal stints As List(Of IStint),
	                                                             ByVal currentDriverId As String,
	                                                             ByVal currentDrivingTimeOfDriver As Double,
	                                                             ByVal maxDrivingTimeForDriver As Double?,
	                                                             ByVal currentRaceTime As Double,
	                                                             ByVal carIsCurrentlyInPits As Boolean,
	                                                             ByVal sessionLength As Double) As Double?
		If stints.Count = 0 Then
			Return currentRaceTime
		End If
		
		If maxDrivingTimeForDriver.HasValue Then
			If maxDrivingTimeForDriver - currentDrivingTimeOfDriver < 4 * 3600 Then Return Nothing
		End If

		If stints.Last.DriverID = currentDriverId
			Return Math.Min(currentRaceTime + 2 * 3600, sessionLength)
		Else
			' DirectCast requires the matching element to be a Stint instance; any other IStint
			' implementation throws InvalidCastException here.
			Dim lastStintOfDriver As Stint = DirectCast(stints.LastOrDefault(Function(x) x.DriverID = currentDriverId), Stint)
			If lastStintOfDriver Is Nothing Then
				Return currentRaceTime
			End If
			
			Return lastStintOfDriver.EndTime + 2 * 3600
		End If
	End Function

	''' <summary>
	''' Rest runs from the end of the driver's last stint to now, so an end at 20000 with race time
	''' 30000 gives 10000. A driver in the latest stint has rested 0. A driver who has not driven,
	''' or an empty list, counts as resting since the start, so the full race time is returned.
	''' </summary>
	Public Shared Function GetCurrentRestTimeForDriver(ByVal stints As List(Of IStint),
	                                                   ByVal currentDriverId As String,
	                                                   ByVal currentRaceTime As Double,
	                                                   ByVal carIsCurrentlyInPits As Boolean,
	                                                   ByVal sessionLength As Double) As Double
		If stints.Count = 0 Then
			Return currentRaceTime
		End If

		If stints.Last.DriverID = currentDriverId
			Return 0
		End If

		Dim lastStintOfDriver As Stint = DirectCast(stints.LastOrDefault(Function(x) x.DriverID = currentDriverId), Stint)
		If lastStintOfDriver Is Nothing Then
			Return currentRaceTime
		End If

		Return currentRaceTime - lastStintOfDriver.EndTime
	End Function

	''' <summary>
	''' Returns the latest race time at which the driver can get in and stay until the session ends
	''' without passing four-in-six or their total allowance. With over six hours left and an
	''' allowance set, only the last four hours or the remaining allowance matter. Without an
	''' allowance, that early branch falls through to the window calculation.
	''' </summary>
	Public Shared Function TimeDriverCanGoInCarAndFinishRace(ByVal stints As List(Of IStint),
	                                                         ByVal currentDriverId As String,
	                                                         ByVal currentDrivingTimeOfDriver As Double,
	                                                         ByVal maxDrivingTimeForDriver As Double?,
	                                                         ByVal currentRaceTime As Double,
	                                                         ByVal carIsCurrentlyInPits As Boolean,
	                                                         ByVal sessionLength As Double) As Double
		'First deal with any session that has longer than 6 hours left.
		If sessionLength - currentRaceTime > 21600
			Dim TimeIHaveToBeOutOfCar = sessionLength - 14400
			If maxDrivingTimeForDriver.HasValue Then
				' With under four hours of allowance left, the driver can only cover the final
				' allowance seconds, so the answer is sessionLength minus that allowance.
				If maxDrivingTimeForDriver - currentDrivingTimeOfDriver < 14400 Then
					Dim timeWithoutTotalDrivingTime = sessionLength
					Dim TotalAvailableTime As Double? = maxDrivingTimeForDriver - currentDrivingTimeOfDriver
					Dim timeThatICantGo As Double? = timeWithoutTotalDrivingTime - TotalAvailableTime
					Return timeThatICantGo.Value
				Else
					Return TimeIHaveToBeOutOfCar
				End If
			End If
		End If

		' The final six hours of the session form the window, and driving already done inside it
		' reduces the 14400 left. For example, session 86400 gives a window from 64800; 5400
		' already driven there leaves 9000, so the latest entry is 77400.
		Dim timeBehaviorCouldBeOutOfCar = sessionLength - 21600
		Dim drivingTimeSinceThatTime = GetDrivingTimeInSixHourWindow(stints, currentDriverId, timeBehaviorCouldBeOutOfCar, carIsCurrentlyInPits)
		Dim timeLeftCanGo = 14400 - drivingTimeSinceThatTime
		Dim timeBecauseOfRace = sessionLength - timeLeftCanGo

		If maxDrivingTimeForDriver.HasValue Then
			Dim TotalAvailableTime As Double? = maxDrivingTimeForDriver - currentDrivingTimeOfDriver
			' A smaller remaining allowance wins: with 3600 left, the same example returns 86400 -
			' 3600 = 82800.
			If TotalAvailableTime < timeLeftCanGo Then
				Dim timeWithoutTotalDrivingTime = sessionLength
				Dim timeThatICantGo As Double? = timeWithoutTotalDrivingTime - TotalAvailableTime
				Return timeThatICantGo.Value
			End If
		End If

		Return timeBecauseOfRace
	End Function

	''' <summary>
	''' Returns the race time until which the driver may drive under four-in-six, capped by the
	''' remaining allowance and finally by sessionLength. An empty list returns the absolute time
	''' 14400, or now plus allowance if that is lower. Later cases offset from currentRaceTime
	''' instead.
	''' </summary>
	Public Shared Function Calculate4In6DrivingTime(ByVal stints As List(Of IStint),
	                                                ByVal currentDriverId As String,
	                                                ByVal currentDrivingTimeOfDriver As Double,
	                                                ByVal maxDrivingTimeForDriver As Double?,
	                                                ByVal currentRaceTime As Double,
	                                                ByVal carIsCurrentlyInPits As Boolean,
	                                                ByVal sessionLength As Double) As Double
		If stints.Count = 0 Then
			If maxDrivingTimeForDriver.HasValue Then
				Return Math.Min(14400, currentRaceTime + maxDrivingTimeForDriver.Value - currentDrivingTimeOfDriver)
			Else
				Return 14400
			End If
		End If

		' A single stint by this driver is handled like the empty case. A single stint by another
		' driver gives now plus four hours, capped by allowance.
		If stints.Count = 1 Then
			If stints(0).DriverID = currentDriverId Then
				If maxDrivingTimeForDriver.HasValue Then
					Return Math.Min(14400, currentRaceTime + maxDrivingTimeForDriver.Value - currentDrivingTimeOfDriver)
				Else
					Return 14400
				End If
			Else
				If maxDrivingTimeForDriver.HasValue Then
					Return Math.Min(currentRaceTime + 14400, currentRaceTime + maxDrivingTimeForDriver.Value - currentDrivingTimeOfDriver)
				Else
					Return currentRaceTime + 14400
				End If
			End If
		End If

		' This keeps stints of every driver, this one included, that ended within six hours before
		' now. The query is deferred, so Count and the loop below each enumerate it again.
		Dim otherDrivers = stints.Where(Function(x) x.EndTime > currentRaceTime - 21600)
		Dim otherDriverCount = otherDrivers.Count

		If otherDriverCount = 0 Then
			If maxDrivingTimeForDriver.HasValue Then
				Return Math.Min(currentRaceTime + 14400, currentRaceTime + maxDrivingTimeForDriver.Value - currentDrivingTimeOfDriver)
			Else
				Return currentRaceTime + 14400
			End If
		End If

		' Seconds this driver has used in the six hours up to now; the walk below recomputes it as
		' currentCanStartAt moves forward.
		Dim currentUsedTimeFromLast6Hours = GetDrivingTimeInLastSixHours(stints, currentDriverId, currentRaceTime, carIsCurrentlyInPits, currentRaceTime)

		'Ok here we should work on till when they can get into the car.
		Dim currentCanStartAt = currentRaceTime
		Dim lastStint As IStint = Nothing

		' Within the first six hours the window still reaches back to the start, so the code
		' assumes driving straight on to the 21600 mark. For example, now 10800 with 7200 used
		' adds 10800 for 18000, which is 3600 over, so 18000 is returned. Otherwise the walk
		' continues from 21600.
		If currentRaceTime <= 21600 Then
			Dim curStartNewTime = 21600 - currentRaceTime
			If maxDrivingTimeForDriver.HasValue AndAlso maxDrivingTimeForDriver - currentDrivingTimeOfDriver < curStartNewTime Then
				Return currentRaceTime + maxDrivingTimeForDriver.GetValueOrDefault - currentDrivingTimeOfDriver
			Else
				currentUsedTimeFromLast6Hours += curStartNewTime
				If currentUsedTimeFromLast6Hours > 14400 Then
					'When currenttime-6 < 0 they should be able to go.
					Dim timeOver = currentUsedTimeFromLast6Hours - 14400
					Dim timeWithoutCalculation As Double = 21600 - timeOver
					'But if then time available can be less, then no.
					Return timeWithoutCalculation
				Else
					currentCanStartAt = 21600
				End If
			End If
		End If

		' Walks the recent stints in list order, advancing currentCanStartAt by each stint's
		' contribution and recomputing used time at the new point. The first check that would pass
		' 14400 pulls the time back by the excess and ends the walk.
		If currentUsedTimeFromLast6Hours < 14400 Then
			For Each stint In otherDrivers
				If stint.EndTime > stint.StartTime Then 'Only care about finished stints.
					' A stint starting at 0 contributes its whole end time. Before the six-hour
					' mark, the contribution is the time since the previous stint ended. After it,
					' the contribution is the stint's end minus the start of the six hours ending
					' at currentCanStartAt.
					Dim valueForUs = If(stint.StartTime = 0, stint.EndTime,
					                    If(currentCanStartAt < 21600, stint.EndTime - lastStint.EndTime,
					                       stint.EndTime - (currentCanStartAt - 21600)))

					If lastStint IsNot Nothing Then
						' This is the gap between the previous stint's end and this one's start.
						' If adding it would pass 14400, the point advances only by the gap minus
						' the excess.
						Dim timeDriverWasNotInCar As Double = stint.StartTime - lastStint.EndTime
						If currentUsedTimeFromLast6Hours + timeDriverWasNotInCar > 14400
							Dim timeOver = currentUsedTimeFromLast6Hours + timeDriverWasNotInCar - 14400
							Dim newNumber = currentCanStartAt + timeDriverWasNotInCar - timeOver
							currentCanStartAt = newNumber
							Exit For
						End If
					End If

					currentCanStartAt += valueForUs

					If stint.DriverID <> currentDriverId Then
						' Other drivers' stints get a 40-second tolerance before cutting, but the
						' cut still removes the full excess over 14400.
						If currentUsedTimeFromLast6Hours + valueForUs > 14400 + 40 Then 'Add a small buffer.
							Dim timeOver = currentUsedTimeFromLast6Hours + valueForUs - 14400
							Dim newNumber = currentCanStartAt - timeOver
							currentCanStartAt = newNumber
							Exit For
						End If
					End If

					' Recomputes usage with the window ending at the advanced time, so older
					' driving that has slid out of the window no longer counts.
					Dim nextUsedTimeFromLast6Hours = GetDrivingTimeInLastSixHours(stints, currentDriverId, currentRaceTime, carIsCurrentlyInPits, currentCanStartAt)
					currentUsedTimeFromLast6Hours = nextUsedTimeFromLast6Hours
					If nextUsedTimeFromLast6Hours > 14400 Then
						Dim timeOver = nextUsedTimeFromLast6Hours - 14400
						Dim newNumber = currentCanStartAt - timeOver
						currentCanStartAt = newNumber
						Exit For
					End If

					lastStint = stint
				End If
			Next
		End If

		' While still before the six-hour mark, the driver may add whatever remains of the 14400
		' on top of the current point.
		If currentCanStartAt < 21600 Then 'After this there will be a 6 hour window open.
			Dim timeTheyCanGoWith6 = 14400 - currentUsedTimeFromLast6Hours
			currentCanStartAt += timeTheyCanGoWith6
		End If

		'Now we have to check if this driver can go at all with the driving time remaining.
		If maxDrivingTimeForDriver.HasValue Then
			' If the stretch from now to currentCanStartAt exceeds the remaining allowance, the
			' end is pulled in to now plus allowance.
			Dim maxTimeItCanGo = currentCanStartAt - currentRaceTime
			If maxDrivingTimeForDriver - currentDrivingTimeOfDriver < maxTimeItCanGo Then
				currentCanStartAt = currentRaceTime + maxDrivingTimeForDriver.GetValueOrDefault - currentDrivingTimeOfDriver
			End If
		End If

		If currentCanStartAt > sessionLength Then
			Return sessionLength
		End If

		Return currentCanStartAt
	End Function

	''' <summary>
	''' Sums this driver's finished stints, clipped to the six hours ending at
	''' currentLocationOfCalculation, then adds ongoing time. For example, a stint from 0 to 10800
	''' with the location at 25200 is cut at 3600 and counts 7200. Stints ending six hours or more
	''' before the location add nothing.
	''' </summary>
	Public Shared Function GetDrivingTimeInLastSixHours(ByVal stints As List(Of IStint),
	                                                    ByVal currentDriverId As String,
	                                                    ByVal currentRaceTime As Double,
	                                                    ByVal carIsCurrentlyInPits As Boolean,
	                                                    ByVal currentLocationOfCalculation As Double) As Double
		'So if we do a calculate for a time during the race later than the current race time, we have to use
		'The Location Of Calculation to calculate that last 6 hours. Not simply the current location.

		Dim rTime As Double = 0
		If stints.Count = 0 Then
			Return 0
		End If

		For Each stint In stints
			If stint.EndTime > stint.StartTime Then 'Otherwise has not ever finished...
				If stint.DriverID = currentDriverId Then 'We only want a stint of this person
					'Basic calc, the amount of time that we're in the stint, but limited to the last
					'Six hours;
					Dim timeDiff As Double = stint.EndTime - stint.StartTime
					If currentLocationOfCalculation - stint.EndTime < 21600 Then
						If currentLocationOfCalculation - stint.StartTime < 21600 Then
							rTime += timeDiff 'So fully in driving window and done so already, no redux. Add full time.
						Else
							timeDiff = stint.EndTime - (currentLocationOfCalculation - 21600)
							If timeDiff < 0 Then timeDiff = 0
							rTime += timeDiff
						End If
					End If
				End If
			End If
		Next

		'And then, if not in the pits, locationcurrent trumps stinttiming.
		If Not carIsCurrentlyInPits Then
			'Calculation goes through the end of the last stint
			'Until currentRaceTime.
			Dim ageOfTime As Double = 0
			If stints.Last.DriverID = currentDriverId Then
				'Special case of currently driving.
				Dim timeCalc = currentRaceTime - stints.Last.EndTime
				If timeCalc > 0 Then ageOfTime += timeCalc
			End If
			'But also if a stint.

			If stints.Last.StartTime > 0 AndAlso
				stints.Last.EndTime = 0 Then
				' An open latest stint (StartTime above 0, EndTime 0) is aged from its start, and
				' a finished one from its end.
				ageOfTime = currentLocationOfCalculation - stints.Last.StartTime
			Else
				ageOfTime = currentLocationOfCalculation - stints.Last.EndTime
			End If

			' That age is added only when it is positive and the latest stint belongs to this
			' driver.
			If ageOfTime > 0 AndAlso stints.Last.DriverID = currentDriverId Then rTime += ageOfTime
		Else
			'Calculation goes through current race time.
			rTime += currentLocationOfCalculation - currentRaceTime
		End If

		' In the pits, rTime also includes currentLocationOfCalculation minus currentRaceTime for
		' any driver; this is zero when the location is now.
		Return rTime
	End Function

	''' <summary>
	''' Clips this driver's finished stints to the fixed window from startOfWindow to startOfWindow
	''' + 21600. Stints wholly inside count in full. One starting before the window counts from
	''' startOfWindow, and one ending at or after the window's end counts up to that end.
	''' </summary>
	Public Shared Function GetDrivingTimeInSixHourWindow(ByVal stints As List(Of IStint),
	                                                     ByVal currentDriverId As String,
	                                                     ByVal startOfWindow As Double,
	                                                     ByVal carIsCurrentlyInPits As Boolean) As Double
		Dim rTime As Double = 0
		If stints.Count = 0 Then
			Return 0
		End If

		For Each stint In stints
			If stint.EndTime > stint.StartTime Then 'Otherwise has not ever finished...
				If stint.DriverID = currentDriverId Then 'We only want a stint of this person
					'Basic calc, the amount of time that we're in the stint, but limited to the
					'Six hour window;
					Dim timeDiff As Double = stint.EndTime - stint.StartTime
					If startOfWindow < stint.EndTime AndAlso
						startOfWindow + 21600 > stint.StartTime Then
						If stint.StartTime > startOfWindow AndAlso
							stint.EndTime < startOfWindow + 21600 Then
							rTime += timeDiff 'So fully in driving window and done so already, no redux. Add full time.
						ElseIf stint.StartTime < startOfWindow Then
							'Only add part of stint.
							timeDiff = stint.EndTime - startOfWindow
							If timeDiff < 0 Then timeDiff = 0
							rTime += timeDiff
						ElseIf stint.EndTime >= startOfWindow + 21600 Then
							'Only add part of stint.
							timeDiff = (startOfWindow + 21600) - stint.StartTime
							If timeDiff < 0 Then timeDiff = 0
							rTime += timeDiff
						End If
					End If
				End If
			End If
		Next

		Return rTime
	End Function

	''' <summary>
	''' Applies the same clipping as GetDrivingTimeInLastSixHours to one stint against the six hours
	''' before currentRaceTime. It gives 0 for an unfinished stint or one that ended six hours or
	''' more ago. For example, a stint from 0 to 10800 at race time 25200 gives 10800 - 25200 +
	''' 21600 = 7200.
	''' </summary>
	Public Shared Function GetPortionOfStintInLast6Hours(ByVal stint As IStint,
	                                                     ByVal currentRaceTime As Double) As Double
		If stint.EndTime > stint.StartTime Then
			Dim timeCalc = stint.EndTime - stint.StartTime
			If currentRaceTime - stint.EndTime < 21600 Then
				If currentRaceTime - stint.StartTime < 21600 Then
					Return timeCalc
				Else
					timeCalc = stint.EndTime - currentRaceTime + 21600
					If timeCalc < 0 Then
						Return 0
					Else
						Return timeCalc
					End If
				End If
			End If
		End If

		Return 0
	End Function
	
End Class
