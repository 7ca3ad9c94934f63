' Base for importers that collect per-car lap data, fill in cumulative elapsed times, merge all
' cars' laps into one time-ordered list and turn that list into a stream of timing messages. A
' subclass registers cars through GetImportCar, then calls SetElapsedTime, GetOrderedListOfLaps
' and GetHHMessages in that order, because the ordering and every message timestamp depend on
' ElapsedTime. The per-car last-lap dictionary persists across GetHHMessages calls, so missed-lap
' filling carries on from earlier imports.
Imports System.Collections.Generic
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Public MustInherit Class AbstractCSVImporter
    ''' <summary>
    ''' Defaults to 3 and is used only to flag which sector crossing ends the lap.
    ''' </summary>
    Protected numberOfSectorsOnTrack As Integer = 3
    Protected myListOfCars As List(Of ImportCar) = New List(Of ImportCar)()


    ''' <summary>
    ''' Maps a car id to the next lap number expected for that car; it is never cleared.
    ''' </summary>
    Private myDictOfLastLap As System.Collections.Generic.Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

    Public Sub New()

    End Sub

    Public Sub New(aNumberOfSectorsOnTrack As Integer)
        Me.numberOfSectorsOnTrack = aNumberOfSectorsOnTrack
    End Sub

    ''' <summary>
    ''' Does a linear search by CarID and creates and registers a new car when none matches, so
    ''' repeated calls with one id return the same instance.
    ''' </summary>
    Protected Function GetImportCar(anID As String) As ImportCar
        For Each c As ImportCar In Me.myListOfCars
            If c.CarID = anID Then
                Return c
            End If
        Next

        Dim newCar = New ImportCar(anID)
        Me.myListOfCars.Add(newCar)
        Return newCar
    End Function

    ''' <summary>
    ''' Keeps a running sum per car, for example lap times 90, 88 and 91 give elapsed times 90, 178
    ''' and 269; cars without laps are left untouched.
    ''' </summary>
    Protected Sub SetElapsedTime(aListOfCars As List(Of ImportCar))
        For Each c As ImportCar In aListOfCars
            If c.ListOfLaps.Count > 0 Then
                c.ListOfLaps.Item(0).ElapsedTime = c.ListOfLaps.Item(0).LapTime
                For l As Integer = 1 To c.ListOfLaps.Count - 1 Step 1
                    c.ListOfLaps.Item(l).ElapsedTime = c.ListOfLaps.Item(l - 1).ElapsedTime + c.ListOfLaps.Item(l).LapTime
                Next
            End If


        Next
    End Sub

    Protected Overridable Function GetOrderedListOfLaps(aListOfCars As List(Of ImportCar)) As List(Of ImportLap)
        Dim result As List(Of ImportLap) = New List(Of ImportLap)

        For Each c As ImportCar In aListOfCars
            result.AddRange(c.ListOfLaps)
        Next

        ' OrderBy is a stable sort, so laps with equal elapsed times keep their car order and then
        ' their lap order.
        Return result.OrderBy(Function(x) x.ElapsedTime).ToList
    End Function

    ''' <summary>
    ''' Emits the optional session message, the track message, the class, competitor and driver
    ''' messages for each car, and then the messages for each lap in the given order.
    ''' </summary>
    Protected Overridable Function GetHHMessages(aSessionName As String, aListOfCars As List(Of ImportCar), aListOfLaps As List(Of ImportLap), aTrackMessage As AdvTrackInformationMessage, aCreateNewSession As Boolean, aSessionType As eSessionType) As List(Of BaseTimingMessage)

        Dim result As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)

        If aCreateNewSession Then
            Dim s As SessionInfoMessage = New SessionInfoMessage(aSessionName, aSessionName, aSessionType, New BrivoVikJSONInterface, Date.Now)
            result.Add(s)
        End If

        result.Add(aTrackMessage)

        'Add car messages
        Dim cat As CategoryAlias = New CategoryAlias
        For Each c As ImportCar In aListOfCars
            Dim catDesc As String = cat.GetCategoryDescription(c.CarCategory, c.CarCategory)
            ' An "Unknown" category gets no class message but is still passed to the competitor
            ' message.
            If catDesc <> "Unknown" Then
                result.Add(New ClassInformationMessage(catDesc, catDesc))
            End If
            result.Add(New CompetitorMessage(c.CarID, c.CarID, 0, 0, catDesc, c.TeamName, c.CarMake))
            If c.DriverName <> "" AndAlso c.DriverName <> "Unknown" Then
                result.Add(New DriverMessage("", c.DriverName, c.CarID, True))
            End If

            'Add names of all drivers
            For Each name In c.DriverNames
                If String.IsNullOrEmpty(name) = False AndAlso name <> "Unknown" AndAlso name <> c.DriverName Then
                    result.Add(New DriverMessage("", name, c.CarID, False))
                End If
            Next
        Next

        'Add Lap and sector times
        For Each l As ImportLap In aListOfLaps

            ' The first lap seen for a car starts the expectation at lap 1.
            If myDictOfLastLap.ContainsKey(l.CarID) = False Then
                myDictOfLastLap.Item(l.CarID) = 1
            End If

            'Fill in with empty lap updates in case laps were missed
            For i As Integer = myDictOfLastLap.Item(l.CarID) To l.LapNumber - 1 Step 1 'Laps may have been missed during import (OK time drop).
                ' Emits one empty update per skipped lap, for example an expected lap of 4
                ' followed by lap 6 emits updates for laps 4 and 5 with all times -1.
                result.Add(New LaptimeResultsUpdateMessage(l.CarID, i, -1, -1, -1, -1))
            Next

            myDictOfLastLap.Item(l.CarID) = l.LapNumber + 1

            ' The heartbeat carries the lap's track status and end elapsed time ahead of that
            ' lap's crossings.
            result.Add(New HeartbeatMessage(l.TrackStatus, -1, -1, l.ElapsedTime, -1))

            'Update driver
            If l.Driver <> "" Then
                result.Add(New DriverMessage("", l.Driver, l.CarID, True))
            End If

            'Add Track sectors
            For i As Integer = 0 To l.ListOfSectors.Count - 1 Step 1
                ' Sector names are 1-based strings; the end-of-lap flag is set only when the index
                ' equals numberOfSectorsOnTrack - 1, so a lap with fewer sectors flags none.
                result.Add(New AdvSectorTimeLineCrossing(l.CarID, (i + 1).ToString, -1, l.ListOfSectors.Item(i).SectorTime, i = Me.numberOfSectorsOnTrack - 1, GetSectorElapsedTime(l, i), False))
            Next

            'Add SpeedTraps
            For i As Integer = 0 To l.ListOfSpeedTraps.Count - 1 Step 1
                ' Speed traps and non-track sectors are stamped with the lap's end elapsed time
                ' and not their own crossing time.
                Dim laptimeOfSpeedTrap As Double = l.ElapsedTime
                result.Add(New SpeedTrapCrossingMessage(l.CarID, l.ListOfSpeedTraps.Item(i).SpeedTrapName, l.ListOfSpeedTraps.Item(i).Speed, -1, -1, laptimeOfSpeedTrap, True))
            Next

            For Each nonTrackSector In l.ListOfNonTrackSectors
                Dim laptimeOfSector = l.ElapsedTime
                result.Add(New AdvSectorTimeLineCrossing(l.CarID, nonTrackSector.SectorName, -1, nonTrackSector.SectorTime, False, laptimeOfSector, False))
            Next

            If l.StintTyreSet IsNot Nothing Then
                result.Add(New StintTyresMessage(l.CarID, l.StintTyreSet))
            End If

            'Pit Information
            If l.IsInLap_NotInPitsAtStartOfLap Then
                result.Add(New PitInMessage(l.CarID, -1, -1))
            End If

            If l.IsPitOut Then
                result.Add(New PitOutMessage(l.CarID, -1, l.PitStopTimeIfPitOut, -1))
            End If

            ' A pit-in time of -1 falls back to the lap's elapsed time.
            If l.IsInLap Then
                result.Add(New PitInMessage(l.CarID, If(l.PitInTime = -1, l.ElapsedTime, l.PitInTime), -1))
            Else
                If l.PitStop IsNot Nothing Then
                    result.Add(New PitInMessage(l.CarID, l.PitStop.PitInTime, -1))
                End If
            End If

            ' The crossing is marked as a pit lap when the lap is an in-lap or carries a pit stop.
            result.Add(New BasicTimeCrossingMessage(l.CarID, l.LapTime, l.ElapsedTime, (l.IsInLap OrElse l.PitStop IsNot Nothing), False))

            ' The pit-out messages come after the line crossing so that they follow it in the
            ' stream.
            If l.PitOutRequiredAfterSF Then
                result.Add(New PitOutMessage(l.CarID, -1, -1, -1))
            Else
                If l.PitStop IsNot Nothing Then
                    result.Add(New PitOutMessage(l.CarID, l.PitStop.PitOutTime, -1, -1))
                End If
            End If

        Next

        Return result
    End Function

    ''' <summary>
    ''' Subtracts the times of the sectors after the given index from the lap's elapsed time, for
    ''' example sectors 30, 40 and 20 with an elapsed time of 500 give 440 for index 0, 480 for
    ''' index 1 and 500 for index 2.
    ''' </summary>
    Private Function GetSectorElapsedTime(lap As ImportLap, index As Integer) As Double
        Dim result As Double = 0
        Dim indexOfSector As Integer = lap.ListOfSectors.Count - 1

        For i = lap.ListOfSectors.Count - 1 To 0 Step -1
            If indexOfSector = index Then
                Exit For
            End If

            result += lap.ListOfSectors(i).SectorTime
            indexOfSector -= 1
        Next

        Return lap.ElapsedTime - result
    End Function

End Class
