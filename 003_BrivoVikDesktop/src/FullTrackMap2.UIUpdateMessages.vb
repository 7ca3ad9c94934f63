' Turns incoming UI update messages into track map state: the track definition, zone and course
' status, per-car sector timing, safety car progress and per-class sector tables used for reports.
' ReceiveUIUpdateMessage is the single entry point; it checks the message type and either updates
' shared fields directly or hands off to a handler. Most handlers look up the car by ItemID, then
' the sector in myTrackMapDefinitionContainer, and do nothing if either is missing. A track
' contour message must arrive first, because sector, loop, track status and distance handling all
' depend on myTrackMapDefinitionContainer. Safety car sector times recorded here are reused later
' to estimate car sector times under yellow.
Imports System.Drawing.Drawing2D
Imports DevComponents.DotNetBar
Imports BeldeVel.Core.NETStandard.Extensions
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Helpers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.My.Resources
Imports BrivoVik.WinFormsControls.BaseStateObjects
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.TrackMaps
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap

Partial Public Class FullTrackMap2
    Inherits BaseTrackMapControl
    Implements IReportJsonChartProvider

    ''' <summary>
    ''' Pen width is aScalingValue times aWidth. Fewer than two points draws nothing. Two or three
    ''' points draw one straight segment from the first point to the last, so a middle point is
    ''' skipped. Four or more points draw a spline using the container's SplineTension. The spline
    ''' branch reads myTrackMapDefinitionContainer without a null check, so callers need a loaded
    ''' definition.
    ''' </summary>
    Private Sub DrawCurve(aGraphics As Graphics, aColour As Color, aScalingValue As Double, aWidth As Double, aListOfPoints As PointF())
        If aListOfPoints.Count <= 1 Then
            Exit Sub
        End If

        If aListOfPoints.Count <= 3 Then
            Using aPen As Pen = New Pen(aColour, aScalingValue * aWidth)
                aGraphics.DrawLine(aPen, aListOfPoints(0), aListOfPoints(aListOfPoints.Count - 1))
            End Using
        Else
            Using aPen As Pen = New Pen(aColour, aScalingValue * aWidth)
                aGraphics.DrawCurve(aPen, aListOfPoints, myTrackMapDefinitionContainer.SplineTension)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Passes the loop crossing to the car only when both the car and a sector starting at that
    ''' loop are found. The car receives the contour index (-1 for the main contour), the sector and
    ''' the crossing time.
    ''' </summary>
    Private Sub HandleLoopCrossingUIUpdateMessage(message As LoopCrossingUIUpdateMessage)
        Dim aCar As FullTrackMapCar2 = GetCar(message.ItemID)
        If aCar Is Nothing Then
            return
        End If

        Dim aSectorData = GetSectorForLoopCrossing(message.LoopNumber)
        If aSectorData Is Nothing Then
            Exit Sub
        End If

        aCar.HandleLoopMessage(aSectorData.Item1, aSectorData.Item2, message.LoopCrossingTime)
    End Sub

    ''' <summary>
    ''' The main contour is searched first, so a loop name that also starts a sector on an
    ''' additional contour resolves to the main one. A main-contour match is returned with index -1.
    ''' A match on an additional contour is returned with its zero-based position in
    ''' AdditionalTrackContourContainers. Nothing is returned when no definition is loaded or no
    ''' sector starts at the loop.
    ''' </summary>
    Private Function GetSectorForLoopCrossing(loopName As String) As Tuple(Of Integer, ProcessedTrackMapSector)
        If myTrackMapDefinitionContainer Is Nothing Then
            Return Nothing
        End If

        Dim mySectorToReturn = myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP.FirstOrDefault(Function(s) s.SectorHasStartTimeline(loopName))
        If mySectorToReturn IsNot Nothing Then
            Return New Tuple(Of Integer, ProcessedTrackMapSector)(-1, mySectorToReturn)
        End If

        For aLoop = 0 To myTrackMapDefinitionContainer.AdditionalTrackContourContainers.Count - 1
            mySectorToReturn = myTrackMapDefinitionContainer.AdditionalTrackContourContainers(aLoop).SectorsPP.FirstOrDefault(Function(s) s.SectorHasStartTimeline(loopName))
            If mySectorToReturn IsNot Nothing Then
                Return New Tuple(Of Integer, ProcessedTrackMapSector)(aLoop, mySectorToReturn)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only estimate-mode sector messages are used. The expected time for the next sector depends
    ''' on track status. Slow or VSC uses a fixed-speed time from the sector length. Yellow prefers
    ''' the safety car time recorded for that sector. Green uses the message's green average.
    ''' </summary>
    Private Sub HandleSectorMessage(aMessage As SectorUIUpdateMessage)
        If aMessage.SectorMode <> eSectorTypes.Estimate Then
            Exit Sub
        End If

        Dim aCar As FullTrackMapCar2 = GetCar(aMessage.ItemID)
        If aCar Is Nothing Then
            Exit Sub
        End If

        Dim aSectorIndex As Integer = aMessage.NextSectorIndex

        ' Without a loaded sector list, the car gets only index, time, exit time and status, with
        ' no geometry. The branch returns early, so last-lap sector accumulation below is skipped
        ' too.
        If myTrackMapDefinitionContainer Is Nothing OrElse myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP Is Nothing Then
            If TrackStatusHelpers.IsTrackStatusYellow(myTrackStatus) Then
                aCar.HandleSectorMessage(aSectorIndex, aMessage.NextSectorAverageYellow, aMessage.SectorExitTime, aMessage.TrackStatus)
                Exit Sub
            End If

            aCar.HandleSectorMessage(aSectorIndex, aMessage.NextSectorAverageGreen, aMessage.SectorExitTime, aMessage.TrackStatus)
            Exit Sub
        End If

        ' A sector index that is not in the main contour's sector list drops the whole message,
        ' including last-lap accumulation.
        Dim aFullTrackMapSector = myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP.FirstOrDefault(Function(s) s.Index = aSectorIndex)
        If aFullTrackMapSector Is Nothing Then
            Exit Sub
        End If

        If myTrackStatus = eTrackStatus.Slow OrElse myTrackStatus = eTrackStatus.VSC Then
            ' Worked example: a sector of length 1000 gives 1000 / 22.2222 ≈ 45.0. A zero or
            ' negative length falls back to the message's yellow average, which also avoids a zero
            ' time.
            If aFullTrackMapSector.Length > 0 Then
                Dim aSlowZoneSectorTime As Double = aFullTrackMapSector.Length / 22.2222 'on slow zones we just do an average with a speed of 80 Km/h
                aCar.HandleSectorMessage(aSectorIndex, aSlowZoneSectorTime, aMessage.SectorExitTime, aFullTrackMapSector.Length, aFullTrackMapSector.StartDistance, aFullTrackMapSector.StartIndex, aFullTrackMapSector.EndIndex, aMessage.TrackStatus)
            Else
                aCar.HandleSectorMessage(aSectorIndex, aMessage.NextSectorAverageYellow, aMessage.SectorExitTime, aFullTrackMapSector.Length, aFullTrackMapSector.StartDistance, aFullTrackMapSector.StartIndex, aFullTrackMapSector.EndIndex, aMessage.TrackStatus)

            End If

        ElseIf TrackStatusHelpers.IsTrackStatusYellow(myTrackStatus) Then
            Dim aSafetyCarTime As Double

            ' Uses the expected time that HandleSafetyCarMessage stored for this sector, if there
            ' is one. Otherwise it divides the length by 27.7777; a length of 1000 gives about
            ' 36.0. With no usable length it falls back to NextSectorAverageYellow.
            If mySafetyCarExpectedTimeBySector.TryGetValue(aSectorIndex, aSafetyCarTime) = False Then
                aSafetyCarTime = If(aFullTrackMapSector.Length > 0, aFullTrackMapSector.Length / 27.7777, aMessage.NextSectorAverageYellow)
            End If

            aCar.HandleSectorMessage(aSectorIndex, aSafetyCarTime, aMessage.SectorExitTime, aFullTrackMapSector.Length, aFullTrackMapSector.StartDistance, aFullTrackMapSector.StartIndex, aFullTrackMapSector.EndIndex, aMessage.TrackStatus)
        Else
            aCar.HandleSectorMessage(aSectorIndex, aMessage.NextSectorAverageGreen, aMessage.SectorExitTime, aFullTrackMapSector.Length, aFullTrackMapSector.StartDistance, aFullTrackMapSector.StartIndex, aFullTrackMapSector.EndIndex, aMessage.TrackStatus)
        End If

        ' Reached only when a definition is loaded and the sector exists. When the car reports
        ' that its last-lap sectors changed, the class's last-lap table is rebuilt. The expected
        ' sector count comes from the contour definition's Sectors list.
        If aCar.AccumulateLastLapSector(aMessage.SectorName, aMessage.SectorTime, aMessage.LapNumber, GetExpectedSectorCount()) Then
            UpdateLastLapSectorsByClass(aCar)
        End If
    End Sub

    ''' <summary>
    ''' All four outputs are reset to -1 first, so callers get -1 for every value when there is no
    ''' definition or no sector with that index. Otherwise the first sector whose Index matches
    ''' fills them, and the search stops there.
    ''' </summary>
    Private Sub GetNextFullTrackMapSectorParameters(isInPitLane As Boolean, sectorName As String, aSectorIndex As Integer, ByRef aSectorLength As Double, ByRef aStartDistance As Double, ByRef aStartIndex As Integer, ByRef anEndIndex As Integer)
        aSectorLength = -1
        aStartDistance = -1
        aStartIndex = -1
        anEndIndex = -1


        If myTrackMapDefinitionContainer Is Nothing OrElse myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP Is Nothing Then
            Exit Sub
        End If

        For Each aSector In myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP
            If aSector.Index = aSectorIndex Then
                aSectorLength = aSector.Length
                aStartDistance = aSector.StartDistance
                aStartIndex = aSector.StartIndex
                anEndIndex = aSector.EndIndex
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matches the safety car by CarID across the list. On a match, deployment follows the message.
    ''' If both the entry time and the expected time are valid, the car is placed on the sector with
    ''' yellow status; otherwise the car is marked undeployed. Unmatched safety cars take the
    ''' message's deployed flag only in GPS position mode. An unknown ID creates a new safety car.
    ''' </summary>
    Private Sub HandleSafetyCarMessage(aMessage As SafetyCarUIUpdateMessage)
        Dim aSafetyCarFound As Boolean = False

        For Each aSafetyCar In myListOfSafetyCars
            If aSafetyCar.CarID = aMessage.SafetyCarID Then
                aSafetyCarFound = True
                aSafetyCar.IsDeployed = aMessage.SafetyCarDeployed

                If aMessage.CurrentSectorEntryTime.IsValid() AndAlso aMessage.CurrentSectorExpectedTimeToComplete.IsValid() Then
                    Dim aSectorindex As Integer = aMessage.CurrentSectorIndex

                    If myTrackMapDefinitionContainer Is Nothing OrElse myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP Is Nothing Then
                        Exit Sub
                    End If

                    For Each aSector In myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP
                        If aSector.Index = aSectorindex Then
                            aSafetyCar.HandleSectorMessage(aSectorindex, aMessage.CurrentSectorExpectedTimeToComplete, aMessage.CurrentSectorEntryTime, aSector.Length, aSector.StartDistance, aSector.StartIndex, aSector.EndIndex, eTrackStatus.Yellow)

                            ' Only positive expected times are stored per sector, so a zero or
                            ' negative value keeps any earlier estimate that HandleSectorMessage
                            ' reads under yellow.
                            If aMessage.CurrentSectorExpectedTimeToComplete > 0 Then
                                mySafetyCarExpectedTimeBySector(aSectorindex) = aMessage.CurrentSectorExpectedTimeToComplete
                            End If

                            Exit For
                        End If
                    Next
                Else
                    aSafetyCar.IsDeployed = False
                End If
            Else
                If myCarPositionMode = eFullTrackMapCarPositionMode.GPS Then
                    aSafetyCar.IsDeployed = aMessage.SafetyCarDeployed
                End If
            End If
        Next

        ' A known safety car was already updated above, so only unknown IDs go on to create a new
        ' entry.
        If aSafetyCarFound Then
            Exit Sub
        End If

        Dim aNewSafetyCar As FullTrackMapSafetyCar = New FullTrackMapSafetyCar(aMessage.SafetyCarID)
        myListOfSafetyCars.Add(aNewSafetyCar)
        aNewSafetyCar.IsDeployed = aMessage.SafetyCarDeployed

        ' Same sector placement as for an existing safety car, except that a missing definition
        ' here just skips the placement instead of leaving the method.
        If aMessage.CurrentSectorEntryTime.IsValid() AndAlso aMessage.CurrentSectorExpectedTimeToComplete.IsValid() Then
            Dim aSectorindex As Integer = aMessage.CurrentSectorIndex

            If myTrackMapDefinitionContainer IsNot Nothing AndAlso myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP IsNot Nothing Then
                For Each aSector In myTrackMapDefinitionContainer.MainTrackContourContainer.SectorsPP
                    If aSector.Index = aSectorindex Then
                        aNewSafetyCar.HandleSectorMessage(aSectorindex, aMessage.CurrentSectorExpectedTimeToComplete, aMessage.CurrentSectorEntryTime, aSector.Length, aSector.StartDistance, aSector.StartIndex, aSector.EndIndex, eTrackStatus.Yellow)

                        If aMessage.CurrentSectorExpectedTimeToComplete > 0 Then
                            mySafetyCarExpectedTimeBySector(aSectorindex) = aMessage.CurrentSectorExpectedTimeToComplete
                        End If

                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each branch handles one message type. MyBase.ReceiveUIUpdateMessage runs after every branch
    ''' except two early exits: a track status message with no definition loaded, and a car
    ''' highlighting message when the stopped-cars arrow is off. In those two cases the base class
    ''' never sees the message.
    ''' </summary>
    Public Overrides Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage)
        If TypeOf anUpdateMessage Is TrackContourUIUpdateMessage2 Then
            Dim aTrackContourUIUpdateMessage As TrackContourUIUpdateMessage2 = anUpdateMessage
            ' A null or empty definition unloads the map, which turns most other handlers into
            ' no-ops.
            If aTrackContourUIUpdateMessage.Definition Is Nothing OrElse aTrackContourUIUpdateMessage.Definition.Points.Count < 1 Then
                myTrackMapDefinitionContainer = Nothing
            Else
                If aTrackContourUIUpdateMessage.Definition.Points.Any Then
                    ' Track length is taken as the Distance of the last contour point, so points
                    ' are expected in increasing distance order.
                    myCurrentTrackLength = aTrackContourUIUpdateMessage.Definition.Points.Last.Distance
                End If

                ' The live map and the report each get a container built from its own Clone() of
                ' the definition. Cached contour parameters are then cleared and a forced resize
                ' recalculates the layout.
                myTrackMapDefinitionContainer = New TrackMapDefinitionContainer(aTrackContourUIUpdateMessage.Definition.Clone())
                myReportTrackMapDefinitionContainer = New TrackMapDefinitionContainer(aTrackContourUIUpdateMessage.Definition.Clone())

                myMainContourCalculatedContourParameters.Clear()

                HandleResize(True)
            End If
        ElseIf TypeOf anUpdateMessage Is TrackStatusUIUpdateMessage Then
            Dim aTrackStatusUIUpdateMessage As TrackStatusUIUpdateMessage = anUpdateMessage

            If myTrackMapDefinitionContainer Is Nothing Then
                Exit Sub
            End If

            ' Zone updates apply only when ZoneToUpdate differs from the fixed marker string. The
            ' same alias is looked up separately in the marshall sectors and the slow-zone
            ' sectors. Each lookup result is checked against the marker before being stored, so
            ' one alias can update both tables.
            If aTrackStatusUIUpdateMessage.ZoneToUpdate <> "%^&*&^%" Then
                Dim aZoneName As String

                aZoneName = GetSectorNameFromAlias(aTrackStatusUIUpdateMessage.ZoneToUpdate, myTrackMapDefinitionContainer.MainTrackContourContainer.MarshallSectorsPP)

                If aZoneName <> "%^&*&^%" Then
                    ' Remove-then-Add replaces any earlier status for the zone, so each zone keeps
                    ' only its latest status.
                    If myDictionaryOfMarshallSectorStatuses.ContainsKey(aZoneName) Then
                        myDictionaryOfMarshallSectorStatuses.Remove(aZoneName)
                    End If

                    myDictionaryOfMarshallSectorStatuses.Add(aZoneName, aTrackStatusUIUpdateMessage.ZoneStatus)
                End If

                aZoneName = GetSectorNameFromAlias(aTrackStatusUIUpdateMessage.ZoneToUpdate, myTrackMapDefinitionContainer.MainTrackContourContainer.SlowZoneSectorsPP)

                If aZoneName <> "%^&*&^%" Then
                    If myDictionaryOfSlowZoneSectorStatuses.ContainsKey(aZoneName) Then
                        myDictionaryOfSlowZoneSectorStatuses.Remove(aZoneName)
                    End If

                    myDictionaryOfSlowZoneSectorStatuses.Add(aZoneName, aTrackStatusUIUpdateMessage.ZoneStatus)
                End If
            End If

            ' Closed and SlipstreamOff never overwrite myCurrentTrackStatus. Finished is stored
            ' and also ends the session.
            If aTrackStatusUIUpdateMessage.FullCourseStatus <> eTrackStatus.Closed AndAlso aTrackStatusUIUpdateMessage.FullCourseStatus <> eTrackStatus.SlipstreamOff Then
                myCurrentTrackStatus = aTrackStatusUIUpdateMessage.FullCourseStatus
            End If

            If aTrackStatusUIUpdateMessage.FullCourseStatus = eTrackStatus.Finished Then
                mySessionIsStarted = False
            End If
        ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            ' Reset clears all zone, safety car and per-class sector state and sets both status
            ' fields back to Closed. myNeedToUpdateClassHighlight is set before the second
            ' UpdateClassHighlight call, so that call runs with the flag raised.
            myDictionaryOfMarshallSectorStatuses.Clear()
            myDictionaryOfSlowZoneSectorStatuses.Clear()
            myListOfSafetyCars.Clear()
            UpdateClassHighlight()
            mySessionIsStarted = False
            myCurrentTrackStatus = eTrackStatus.Closed
            myTrackStatus = eTrackStatus.Closed
            myBestSectorsByClass.Clear()
            myBestLapSectorsByClass.Clear()
            myBestRollingSectorsByClass.Clear()
            myLastLapSectorsByClass.Clear()

            myExtraCars = Nothing

            myNeedToUpdateClassHighlight = True
            UpdateClassHighlight()

        ElseIf TypeOf anUpdateMessage Is SectorUIUpdateMessage Then
            HandleSectorMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is LoopCrossingUIUpdateMessage Then
            HandleLoopCrossingUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is SafetyCarUIUpdateMessage Then
            HandleSafetyCarMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            ' Class highlighting is refreshed only for plain update car messages while my-class
            ' highlighting is on.
            If myHighlightMyClasses = True AndAlso DirectCast(anUpdateMessage, CarUIUpdateMessage).CarMessageType = CarUIUpdateMessage.MessageType.OnlyUpdate Then
                UpdateClassHighlight()
            End If
        ElseIf TypeOf anUpdateMessage Is BulkGpsUIUpdateMessage Then
            Dim message As BulkGpsUIUpdateMessage = anUpdateMessage

            ' A bulk GPS message is expanded into single GPS messages, and each one goes through
            ' the same handler as an individual GPS message.
            For Each aGpsMessage In BulkGpsMessageHelper.ExpandBulkGpsMessage(message)
                HandleGpsUIUpdateMessage(aGpsMessage)
            Next
        ElseIf TypeOf anUpdateMessage Is GpsUIUpdateMessage Then
            HandleGpsUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is TrackDistanceUIUpdateMessage Then
            HandleTrackDistanceUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is LapUIUpdateMessage Then
            HandleLapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is BestLapUIUpdateMessage Then
            HandleBestLapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is BestSectorUIUpdateMessage Then
            HandleBestSectorUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is BestRollingLapUIUpdateMessage Then
            HandleBestRollingLapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is CarHighlightingUIUpdateMessage Then
            If Not myShowStoppedCarsArrow Then
                Exit Sub
            End If

            Dim message As CarHighlightingUIUpdateMessage = anUpdateMessage
            UpdateExtraCars(message.CarsToHighlight)
        End If

        MyBase.ReceiveUIUpdateMessage(anUpdateMessage)
    End Sub

    Private Sub HandleTrackDistanceUIUpdateMessage(message As TrackDistanceUIUpdateMessage)
        ' Values below -1 are ignored. The incoming distance is multiplied by the largest point
        ' Distance on the main contour. Worked example: 0.25 with a maximum of 4000 gives 1000.
        If myTrackMapDefinitionContainer Is Nothing OrElse myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points.Count = 0 OrElse message.TrackDistance < -1 Then
            Exit Sub
        End If

        Dim aCar As FullTrackMapCar2 = myListOfCars.FirstOrDefault(Function(c) c.CarID = message.ItemID)

        If aCar IsNot Nothing Then
            Dim aMaxTrackDistance As Double = myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Points.Max(Function(x) x.Distance)
            aCar.TrackDistance = (message.TrackDistance + 0) * aMaxTrackDistance
        End If

        Dim aSafetyCar As FullTrackMapSafetyCar = myListOfSafetyCars.FirstOrDefault(Function(c) c.CarID = message.ItemID)
    End Sub

    ''' <summary>
    ''' Cars not in myListOfCars are ignored. When the car reports that a completed lap changed its
    ''' last-lap sectors, the class table is rebuilt.
    ''' </summary>
    Private Sub HandleLapUIUpdateMessage(lapMsg As LapUIUpdateMessage)
        Dim aCar As FullTrackMapCar2 = DirectCast(myListOfCars.FirstOrDefault(Function(c) c.CarID = lapMsg.ItemID), FullTrackMapCar2)
        If aCar Is Nothing Then
            Exit Sub
        End If

        Dim expectedSectorCount As Integer
        expectedSectorCount = GetExpectedSectorCount()

        If aCar.HandleLapUIUpdateMessage(lapMsg, expectedSectorCount) Then
            UpdateLastLapSectorsByClass(aCar)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when no definition or contour is loaded. That value is passed on to the car's lap
    ''' and sector accumulation.
    ''' </summary>
    Private Function GetExpectedSectorCount() As Integer
        If myTrackMapDefinitionContainer Is Nothing Then
            Return 0
        End If

        If myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition Is Nothing Then
            Return 0
        End If

        Return myTrackMapDefinitionContainer.MainTrackContourContainer.ContourDefinition.Sectors.Count
    End Function

    ''' <summary>
    ''' The triggering car must have last-lap sectors, but the stored table comes from the car in
    ''' the same CategoryID with the lowest LastLap. Worked example: class laps of 92.1 and 91.7
    ''' store the 91.7 car's sectors. Ties go to the first such car in myListOfCars. An empty class
    ''' list yields Double.MaxValue and exits, leaving the empty entry created above.
    ''' </summary>
    Private Sub UpdateLastLapSectorsByClass(car As FullTrackMapCar2)
        If car.LastLapSectors.Count = 0 Then
            Exit Sub
        End If

        If myLastLapSectorsByClass.ContainsKey(car.CategoryID) = False Then
            myLastLapSectorsByClass.Add(car.CategoryID, New Dictionary(Of String, Double))
        End If

        Dim aBestLapTime As Double = myListOfCars.OfType(Of FullTrackMapCar2).Where(Function(c) c.CategoryID = car.CategoryID).Select(Function(c) c.LastLap).DefaultIfEmpty(Double.MaxValue).Min
        If aBestLapTime >= Double.MaxValue Then
            Exit Sub
        End If

        Dim aBestCar As FullTrackMapCar2 = myListOfCars.OfType(Of FullTrackMapCar2).FirstOrDefault(Function(c) c.CategoryID = car.CategoryID AndAlso c.LastLap = aBestLapTime)

        If aBestCar IsNot Nothing Then
            ' A new dictionary is built from the best car's sectors, so later changes to that
            ' car's dictionary do not alter the class table.
            myLastLapSectorsByClass(car.CategoryID) = New Dictionary(Of String, Double)(aBestCar.LastLapSectors)
        End If
    End Sub

    Private Sub HandleBestRollingLapUIUpdateMessage(anUpdateMessage As BestRollingLapUIUpdateMessage)
        Dim aCar As FullTrackMapCar2 = myListOfCars.FirstOrDefault(Function(c) c.CarID = anUpdateMessage.ItemID)

        If aCar IsNot Nothing Then
            aCar.HandleBestRollingLapUIUpdateMessage(anUpdateMessage)

            ' Relies on eBestType ordering: levels at or above PersonalBest replace the class's
            ' rolling sector table with the message's sector times. Lower levels only update the
            ' car itself.
            If anUpdateMessage.BestLevel >= eBestType.PersonalBest Then
                If myBestRollingSectorsByClass.ContainsKey(aCar.CategoryID) = False Then
                    myBestRollingSectorsByClass.Add(aCar.CategoryID, New Dictionary(Of String, Double))
                End If

                myBestRollingSectorsByClass(aCar.CategoryID) = anUpdateMessage.ListOfSectorTimes
            End If
        End If
    End Sub
End Class
