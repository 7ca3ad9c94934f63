' Turns WIGE timing nodes for a three-sector track into timing messages, and builds a default
' track layout for that protocol. HandleTimeNode reads the node's TYPE, STNR, COUNT and DAYTIME
' values and drops nodes whose COUNT the base class has already seen. It then adds a competitor
' message and an optional driver message, and branches on TYPE to emit sector, lap, heartbeat,
' speed-trap or pit messages. Sector names "1" to "3" and speed traps "Spd1"/"Spd2" produced there
' match those built by CreateDefaultWigeTrack. Per-car state in the private dictionary and set
' lasts across calls on the same instance.
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports BeldeVel.Core.NETStandard.Helpers

''' <summary>
''' An implementation of the WIGE protocol parser with three sectors.
''' </summary>
<TSMessageParser("{3FE4D169-F2FB-4C16-8D12-80B170C6B2BF}", "Wige 3 Sectors", "1.0.0")>
Public Class Wige3Sectors
    Inherits WigeProtocol

    ''' <summary>
    ''' Sets the same GUID as the TSMessageParser attribute, so both constructors report one
    ''' protocol identity.
    ''' </summary>
    Public Sub New()
        Me.PROTOCOL_ID = Guid.Parse("{3FE4D169-F2FB-4C16-8D12-80B170C6B2BF}")
    End Sub

    ''' <inheritdoc />
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions)
        ' Assigned after the base constructor runs, so the value set here is the one the instance
        ' keeps.
        Me.PROTOCOL_ID = Guid.Parse("{3FE4D169-F2FB-4C16-8D12-80B170C6B2BF}")
    End Sub

    ''' <inheritdoc />
    Protected Overrides Property PROTOCOL_ID As Guid

    ''' <inheritdoc />
    Protected Overrides Function HandleTimeNode(aTimeNode As HtmlAgilityPack.HtmlNode) As List(Of WigeTSMessageContainer)

        Dim messages As New List(Of WigeTSMessageContainer)

        Dim typeString As String = aTimeNode.Descendants("TYPE")(0).InnerText.Trim
        Dim carId As String = aTimeNode.Descendants("STNR")(0).InnerText.Trim
        Dim count As UInt64
        ' An unparsable COUNT returns Nothing rather than an empty list, and no messages are
        ' produced for the node.
        If Not UInt64.TryParse(aTimeNode.Descendants("COUNT")(0).InnerText.Trim, count) Then
            Return Nothing 'return nothing for now as we can't parse the COUNT value
        End If

        ' Checked before any message is built, so a node repeated with an already seen COUNT
        ' yields nothing at all.
        If MyBase.MessageHasBeenReceived(count) Then
            Return Nothing 'return nothing as we've already got a message with that count
        End If

        ' Added for every accepted node with time -1, ahead of the type check; unknown types still
        ' return Nothing below, so this message is then discarded.
        messages.Add(New WigeTSMessageContainer(-1, New CompetitorMessage(carId, carId, 1, 11, "Unknown", "%^&*&^%", "%^&*&^%"))) 'update dictionary

        Dim crossingTime As Double = LapTimeStrings.ConvertTimeStringToDouble(aTimeNode.Descendants("DAYTIME")(0).InnerText.Trim)
        'This is the session time in seconds since the start of day
        Dim sessionTimeInSeconds As Double
        ' Example: DAYTIME 10:00:00.5 converted to 36000.5 seconds with a session start of
        ' 09:30:00 gives 36000.5 - 32400 - 1800 - 0 = 1800.5 seconds into the session.
        sessionTimeInSeconds = crossingTime - (GetSessionStartTime.Hour * 3600) - (GetSessionStartTime.Minute * 60) - GetSessionStartTime.Second

        ' -1 means no speed; a missing SPEED tag or a NaN parse both leave it at -1, and only
        ' other values produce a speed-trap message.
        Dim speed As Double = -1

        If (aTimeNode.Descendants("SPEED") IsNot Nothing AndAlso aTimeNode.Descendants("SPEED").Count > 0) Then
            speed = StringFunctions.ParseStringAsDouble(aTimeNode.Descendants("SPEED")(0).InnerText)
            If Double.IsNaN(speed) Then speed = -1
        End If

        ' Keeps the latest TYPE string per car, overwriting the previous entry or adding one for a
        ' new car.
        If Me.myDictionaryOfLastCrossings.ContainsKey(carId) Then
            Dim lastCrossingType As String = Me.myDictionaryOfLastCrossings(carId)
            Me.myDictionaryOfLastCrossings(carId) = typeString
        Else
            Me.myDictionaryOfLastCrossings.Add(carId, typeString)
        End If

        'DRIVER is optional - only output a driver message if we have one and we handle the driver id (i.e. it's between 1 and 9)
        If (aTimeNode.Descendants("DRIVER") IsNot Nothing AndAlso aTimeNode.Descendants("DRIVER").Count > 0) Then
            'Get the driver id from the list
            Dim driverIdS As String = aTimeNode.Descendants("DRIVER")(0).InnerText
            Dim driverId As Integer = -1
            ' A driver message needs a positive integer id, a car information entry for this car
            ' and a matching DriverLookup key; if any is missing, no driver message is added.
            If Integer.TryParse(driverIdS, driverId) AndAlso driverId > 0 Then
                Dim carInfo As WigeCarInformation = myCarInformations.FirstOrDefault(Function(x) x.CarId = carId)
                If carInfo IsNot Nothing AndAlso carInfo.DriverLookup.ContainsKey(driverId) Then
                    Dim driverMsg As New DriverMessage("", carInfo.DriverLookup(driverId), carId, True)
                    messages.Add(New WigeTSMessageContainer(crossingTime, driverMsg))
                End If
            End If
        End If


        ' Types other than the ones listed return Nothing, discarding the competitor and driver
        ' messages built above.
        Select Case typeString
            Case "IT1", "IT2" 'Intermediate crossings
                Dim intTime As Double = LapTimeStrings.ConvertTimeStringToDouble(aTimeNode.Descendants("INTTIME")(0).InnerText.Trim)

                ' When INTTIME is not positive, the returned list holds only the competitor and
                ' optional driver messages.
                If intTime > 0 Then
                    'Get the sector number from the type string
                    If crossingTime < 0 Then Return Nothing
                    ' "IT1" becomes "1" and "IT2" becomes "2", which serve both as the sector name
                    ' and as the suffix of the speed trap "Spd1" or "Spd2".
                    Dim sectorNumString As String = typeString.Replace("IT", "")

                    ' A heartbeat is added ahead of the sector message only when the base check
                    ' returns True for this session time.
                    If CheckAndUpdateLastSessionTime(sessionTimeInSeconds) Then
                        Dim heartbeatMessage As New HeartbeatMessage(eTrackStatus.Green, -1, -1, sessionTimeInSeconds, crossingTime)
                        messages.Add(New WigeTSMessageContainer(crossingTime, heartbeatMessage))
                    End If

                    Dim ipm As New AdvSectorTimeLineCrossing(carId, sectorNumString, crossingTime, intTime, False, sessionTimeInSeconds, True)
                    messages.Add(New WigeTSMessageContainer(crossingTime, ipm))

                    If speed <> -1 Then
                        Dim speedMessage As New SpeedTrapCrossingMessage(carId, "Spd" & sectorNumString, speed, speed, 1, sessionTimeInSeconds, False)
                        messages.Add(New WigeTSMessageContainer(crossingTime, speedMessage))
                    End If

                End If

                Return messages

            ' These types mark the finishing line, which closes sector 3 and the lap.
            Case "IT3", "ITZ", "PF" 'Finishing line crossings
                Dim intTime As Double = LapTimeStrings.ConvertTimeStringToDouble(aTimeNode.Descendants("INTTIME")(0).InnerText.Trim)
                Dim lapTime As Double = LapTimeStrings.ConvertTimeStringToDouble(aTimeNode.Descendants("LAPTIME")(0).InnerText.Trim)

                Dim lapNumber As Integer
                ' A non-positive LAPTIME adds nothing more; a LAP value that does not parse or is
                ' not positive returns Nothing for the whole node.
                If lapTime > 0 Then
                    If Not Integer.TryParse(aTimeNode.Descendants("LAP")(0).InnerText.Trim, lapNumber) Then Return Nothing
                    If lapNumber <= 0 Then Return Nothing
                    If CheckAndUpdateLastSessionTime(sessionTimeInSeconds) Then
                        Dim heartbeatMessage As New HeartbeatMessage(eTrackStatus.Green, -1, -1, sessionTimeInSeconds, crossingTime)
                        messages.Add(New WigeTSMessageContainer(crossingTime, heartbeatMessage))
                    End If

                    ' Without a positive INTTIME the sector 3 crossing is still sent, with -1 as
                    ' its time.
                    If intTime > 0 Then
                        'finishing sector crossing, so intermediate is 3
                        Dim ipmS3 As New AdvSectorTimeLineCrossing(carId, "3", crossingTime, intTime, True, sessionTimeInSeconds, True)
                        messages.Add(New WigeTSMessageContainer(crossingTime, ipmS3))
                    Else
                        'finishing sector crossing, so intermediate is 3
                        Dim ipmS3 As New AdvSectorTimeLineCrossing(carId, "3", crossingTime, -1, True, sessionTimeInSeconds, True)
                        messages.Add(New WigeTSMessageContainer(crossingTime, ipmS3))
                    End If

                    'Now send the crossing message
                    Dim btcm As BasicTimeCrossingMessage
                    ' PF crossings send Double.MaxValue as the lap time and False as the last
                    ' flag, while IT3/ITZ send the real lap time and True.
                    If typeString = "PF" Then
                        btcm = New BasicTimeCrossingMessage(carId, Double.MaxValue, sessionTimeInSeconds, typeString = "PF", False) 'PF messages come from the pass front aerial, so no need to do lap counts here
                    Else
                        btcm = New BasicTimeCrossingMessage(carId, lapTime, sessionTimeInSeconds, typeString = "PF", True) 'PF messages come from the pass front aerial, so no need to do lap counts here
                    End If

                    messages.Add(New WigeTSMessageContainer(crossingTime, btcm))

                    ' The field is False at construction and nothing in this class changes it.
                    ' When set, non-PF cars are recorded once in the set. Otherwise each non-PF
                    ' finish sends a results update with the parsed lap number.
                    If myAllowGpLaps Then
                        If typeString <> "PF" AndAlso Not myCarsWithLapCountsInitialized.Contains(carId) Then
                            myCarsWithLapCountsInitialized.Add(carId)
                        End If
                    Else
                        If typeString <> "PF" Then
                            'Send a lap update to the timing screen
                            messages.Add(New WigeTSMessageContainer(crossingTime, New SessionResultsUpdateMessage(True, carId, lapNumber, Double.MaxValue, sessionTimeInSeconds)))
                        End If
                    End If
                End If

                Return messages
            Case "OU" 'Pit out message
                ' Pit-out is emitted for any OU node without reading INTTIME or LAPTIME, passing
                ' -1 for the two numeric arguments.
                Dim pom As New PitOutMessage(carId, -1, -1, crossingTime)
                messages.Add(New WigeTSMessageContainer(crossingTime, pom))
                Return messages
            Case "PT" 'Pit Entrance message
                ' Pit-in likewise uses only the car and the crossing time.
                Dim pim As New PitInMessage(carId, -1, crossingTime)
                messages.Add(New WigeTSMessageContainer(crossingTime, pim))
                Return messages
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <inheritdoc />
    Protected Overrides Function CreateDefaultWigeTrack() As AdvTrackInformationMessage
        ' S1 runs from line "3" to line "1", S2 from "1" to "2" and S3 from "2" to "3", using the
        ' same sector strings that HandleTimeNode emits. Each is 1000 long, matching the 3000
        ' total passed below.
        Dim s1 As New Definitions.DataContainers.SectorInfo("S1", "3", "1", 1000, False, True)
        Dim s2 As New Definitions.DataContainers.SectorInfo("S2", "1", "2", 1000, False, False)
        Dim s3 As New Definitions.DataContainers.SectorInfo("S3", "2", "3", 1000, False, False)

        Dim sectors As New List(Of Definitions.DataContainers.SectorInfo) From {
            s1, s2, s3
        }

        ' Speed trap names match the "Spd" plus sector number names built for IT1 and IT2
        ' crossings.
        Dim speedTraps As New List(Of Definitions.DataContainers.SpeedTrapInfo) From {
            New Definitions.DataContainers.SpeedTrapInfo("Spd1", 0),
            New Definitions.DataContainers.SpeedTrapInfo("Spd2", 1)
        }

        Return New AdvTrackInformationMessage(sectors, New List(Of Definitions.DataContainers.SectorInfo),
                                              New List(Of Definitions.DataContainers.SectorInfo), speedTraps,
                                              New List(Of Definitions.DataContainers.SectorInfo),
                                              "Default WIGE Track - 3 Sectors", 3000, 1, "1", False)
    End Function

    ''' <summary>
    ''' Maps car id to that car's last crossing TYPE; it is filled by HandleTimeNode and kept for
    ''' the instance's lifetime.
    ''' </summary>
    Private myDictionaryOfLastCrossings As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds car ids whose lap counts have started; it is filled only when GP laps are allowed.
    ''' </summary>
    Private myCarsWithLapCountsInitialized As New HashSet(Of String)

    Private myAllowGpLaps As Boolean = False

End Class
