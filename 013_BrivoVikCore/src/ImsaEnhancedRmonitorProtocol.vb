' Turns comma-separated timing records that begin with "$" into timing messages, and can also
' relay telemetry from a separate reader. ProcessIndividualString sends each record to a handler
' by its first field, and each handler returns the raw text first, followed by any derived
' messages. Any record type it does not handle goes to the base protocol. The handlers share
' per-car state: the pit-lane list, the last start/finish times of day, the last line crossed and
' the cars that have reached the track. As a result, a $J record depends on the $L records before
' it, and $G depends on earlier $J records. HandleNewSession clears most of this state, and the
' options passed to the constructor turn on optional behaviour.
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.CS
Imports BrivoVik.Core.CS.CommunicationInterfaces
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports GalveZa.Core.Definitions.Comp
Imports GalveZa.Core.Definitions.CompDTM
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums

''' <summary>
''' This identifier must stay the same as the value returned by GetProtocolID.
''' </summary>
<Definitions.Communication.TSMessageParser("{D6B3FA57-8EC8-4E80-9599-0ECB00E24CE7}", "IMSA Enhanced RMon Timing", "1.0.0")>
Public Class ImsaEnhancedRMonitorProtocol
    Inherits RMonitorProtocol
    Implements IRequestSendTimingDataMessageParser

    ''' <summary>
    ''' Starts as True and is recomputed only by a $T record that does not have exactly three
    ''' sectors. It lets an SFP crossing count as a pit entry.
    ''' </summary>
    Private myPitLaneDoesStraddleStartFinishLine As Boolean = True
    ''' <summary>
    ''' Gets each accepted $L crossing and adds its own messages to the reply. It supplies the speed
    ''' traps and sectors for $T, and it is reset when a new session starts.
    ''' </summary>
    Protected myFeedManager As New BaseDoubleFeedManager


    ''' <summary>
    ''' When set, a $C class named "GTDPRO" is reported as "GTD".
    ''' </summary>
    Private _combineGTD As Boolean = False
    ''' <summary>
    ''' Holds each car's latest $J time of day, adjusted for midnight rollover. $G uses it to decide
    ''' whether a qualifying time is recent enough to report.
    ''' </summary>
    Private myMostRecentSFElapsedTimes As Dictionary(Of String, Double)
    ''' <summary>
    ''' Holds the most recent SFT crossing. Any record other than $J clears it, so only a $J that
    ''' follows directly for the same car can turn it into a heartbeat.
    ''' </summary>
    Private myLastSftSectorMessage As LastSftSectorMessage = Nothing
    ''' <summary>
    ''' Holds each car's time of day, in seconds since the epoch, from its last SFP or SFT crossing.
    ''' The value held before it is moved to myPreviousSfTod.
    ''' </summary>
    Private myLastSfTod As Dictionary(Of String, Double)
    Private myPreviousSfTod As Dictionary(Of String, Double)
    ''' <summary>
    ''' Lists cars seen leaving the pits or crossing SFT. Implied pit entries from SFP, and PIP
    ''' entries on the early-return path, are accepted only for cars in this list.
    ''' </summary>
    Private myListOfCarsThatHitTheTrack As New List(Of String)
    ''' <summary>
    ''' When set, a POT crossing from a car already in the pits is reported only as raw text.
    ''' </summary>
    Private _detectDuplicatePotPop As Boolean = False
    ''' <summary>
    ''' When set, only the first $J for a car in the pit lane is processed. Later ones return raw
    ''' text until the car leaves the pits.
    ''' </summary>
    Private _throttleSFCrossingsInPits As Boolean = False


    ''' <summary>
    ''' Holds the "record telemetry" option until a telemetry reader exists to receive it.
    ''' </summary>
    Private myRecordTelemetryInDatabase As System.Nullable(Of Boolean)
    ''' <summary>
    ''' Holds the energy refill rate until a telemetry reader exists to receive it.
    ''' </summary>
    Private myEnergyRefillRate As System.Nullable(Of Double)

    ''' <summary>
    ''' Holds at most one item per car, because HandleCarEnterPits skips cars already listed. Each
    ''' item can hold a driver message that is released when the car leaves.
    ''' </summary>
    Protected myListOfCarsInPits As New List(Of CarInPitsItem)

    ''' <summary>
    ''' Holds one record per car, created when first needed, with the last line ID and crossing
    ''' time. It is not cleared when a new session starts.
    ''' </summary>
    Private myListOfSectorCrossingRecordKeeper As New List(Of SectorCrossingRecordKeeper)

    Private _imsaTelemetryReader As CS.CommunicationInterfaces.ImsaTelemetryReader

    ''' <summary>
    ''' Subclasses can override this to add a "TS" speed trap to every $T track message.
    ''' </summary>
    Protected Overridable ReadOnly Property IncludeTSSpeedTrap As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the same identifier as the class attribute.
    ''' </summary>
    Protected Overrides Function GetProtocolID() As Guid
        Return Guid.Parse("{D6B3FA57-8EC8-4E80-9599-0ECB00E24CE7}")
    End Function

    ''' <summary>
    ''' Uses an empty, read-only options dictionary, so only the default settings apply.
    ''' </summary>
    Public Sub New()
        Me.New(New CommunicationInterfaceOptions(New Dictionary(Of String, String)().AsReadOnly()))
    End Sub

    ''' <summary>
    ''' Option keys are compared in lower case, and flag options count only when the value is "true"
    ''' in any letter case. Telemetry settings that arrive before the reader exists are stored in
    ''' the nullable fields, then copied to the reader when the "enable telemetry reading" key
    ''' creates it.
    ''' </summary>
    Public Sub New(ByVal anOptions As CommunicationInterfaceOptions)
        ' Passes False to the base constructor.
        MyBase.New(False)

        myMostRecentSFElapsedTimes = New Dictionary(Of String, Double)
        myLastSfTod = New Dictionary(Of String, Double)
        myPreviousSfTod = New Dictionary(Of String, Double)

        For Each aKVPair As KeyValuePair(Of String, String) In anOptions.AdditionalConnectionInformation
            Select Case aKVPair.Key.ToLower
                Case "ignore the $h best lap time correction messages"
                    If aKVPair.Value IsNot Nothing AndAlso aKVPair.Value.ToLower.Equals("true") Then Me.myIgnoreBestLapTimeMessages = True

                Case "enable telemetry reading"
                    If aKVPair.Value IsNot Nothing AndAlso aKVPair.Value.ToLower.Equals("true") Then
                        ' The reader sends its message lists back through
                        ' RaiseRequestSendTimingData, which raises the RequestSendTimingData
                        ' event.
                        _imsaTelemetryReader = New ImsaTelemetryReader(Sub(x) RaiseRequestSendTimingData(x))
                        If myRecordTelemetryInDatabase IsNot Nothing Then
                            _imsaTelemetryReader.RecordTelemetryInDatabase = myRecordTelemetryInDatabase
                        End If
                        If myEnergyRefillRate IsNot Nothing Then _imsaTelemetryReader.EnergyRefillRate = myEnergyRefillRate
                    End If

                Case "record telemetry in the database"
                    If aKVPair.Value IsNot Nothing Then
                        If _imsaTelemetryReader Is Nothing Then
                            myRecordTelemetryInDatabase = aKVPair.Value.ToLower = "true"
                        Else
                            _imsaTelemetryReader.RecordTelemetryInDatabase = aKVPair.Value.ToLower = "true"
                        End If

                        ' Reapplies a stored refill rate, because reading this key does not
                        ' otherwise touch the rate.
                        If myEnergyRefillRate IsNot Nothing AndAlso _imsaTelemetryReader IsNot Nothing Then _imsaTelemetryReader.EnergyRefillRate = myEnergyRefillRate
                    End If

                Case "energy refill rate"
                    If aKVPair.Value IsNot Nothing Then
                        ' Values that cannot be parsed are ignored, and the earlier rate, if any,
                        ' stays in effect.
                        Dim aDoubleResult As Double = -1
                        If Double.TryParse(aKVPair.Value, aDoubleResult) Then
                            If _imsaTelemetryReader Is Nothing Then
                                myEnergyRefillRate = aDoubleResult
                            Else
                                _imsaTelemetryReader.EnergyRefillRate = aDoubleResult
                            End If
                        End If
                    End If

                Case "detect duplicate pot pop"
                    If aKVPair.Value IsNot Nothing AndAlso aKVPair.Value.ToLower.Equals("true") Then
                        _detectDuplicatePotPop = True
                    End If


                Case "combine gtd"
                    If aKVPair.Value IsNot Nothing AndAlso aKVPair.Value.ToLower.Equals("true") Then
                        Me._combineGTD = True
                    End If

                Case "block duplicate sf crossings in pits"
                    If aKVPair.Value IsNot Nothing AndAlso aKVPair.Value.ToLower.Equals("true") Then
                        Me._throttleSFCrossingsInPits = True
                    End If
            End Select
        Next

        ' The feed manager is initialized after the option loop, using the same options and the
        ' argument 1.
        myFeedManager.Initialize(anOptions, 1)
    End Sub


    ''' <summary>
    ''' Outer whitespace is trimmed before splitting, and every comma starts a new field. Empty
    ''' input or a first field not beginning with "$" returns Nothing. Each handled record type
    ''' returns from its Select branch, so only record types it does not recognise reach the base
    ''' protocol at the end.
    ''' </summary>
    Protected Overrides Function ProcessIndividualString(aString As String) As BaseTimingMessage()
        aString = aString.Trim

        Dim aStringParts() As String = aString.Split(","c.ToString, StringSplitOptions.None)

        If aStringParts.Count = 0 Then Return Nothing

        Dim aFirstChar As String = ""

        If aStringParts(0).Length < 1 Then Return Nothing

        aFirstChar = aStringParts(0)(0)

        If aFirstChar <> "$" Then Return Nothing

        ' This step must come before dispatch. It ensures that only a $J immediately after an SFT
        ' crossing can pair with it.
        If aStringParts(0) <> "$J" Then myLastSftSectorMessage = Nothing

        Select Case aStringParts(0)
            Case "$A"
                ' A short $A record with at least 3 fields still registers the car, using start
                ' position -999, an unknown status and the class "Unknown".
                If aStringParts.Count < 8 Then
                    If aStringParts.Count < 3 Then Return {New RawTextMessage(aString)}
                    Try
                        Dim aCarNumber As String = aStringParts(2).Trim(""""c).Trim
                        If Not IsCarNumberValue(aCarNumber) Then
                            Return {New RawTextMessage(aString)}
                        End If
                        ' The last argument is the same literal marker used by the full $A form.
                        Return {New RawTextMessage(aString), New CompetitorMessage(aCarNumber, aCarNumber, -999, eOverallCompStatus.RaceUnknown, "Unknown", "", "%^&*&^%")}
                    Catch ex As Exception
                        Return {New RawTextMessage(aString)}
                    End Try
                End If

                ' Full layout is: field 2 car, 3 start position, 4 driver, 5 team, 6 status, 7
                ' category. Any exception, such as a missing field, reduces the reply to raw text
                ' only.
                Try

                    Dim aCarNumber As String = aStringParts(2).Trim(""""c).Trim
                    If Not IsCarNumberValue(aCarNumber) Then
                        Return {New RawTextMessage(aString)}
                    End If

                    Dim aStartPosition As Integer
                    Try
                        If aStringParts(3) Is Nothing Then
                            aStartPosition = -1
                        ElseIf aStringParts(3).Length <= 0 Then
                            aStartPosition = -1
                        Else
                            ' CInt throws on text that is not numeric. The catch turns that into
                            ' -1, the same value used for an empty field.
                            aStartPosition = CInt(aStringParts(3))
                        End If
                    Catch ex As Exception
                        aStartPosition = -1
                    End Try

                    Dim aDriver As String = aStringParts(4).Trim(""""c).Trim
                    Dim aCarTeam As String = aStringParts(5).Trim(""""c).Trim

                    ' When only the driver field is filled, its text is moved into the team field,
                    ' so one name in either field is treated the same way.
                    If aCarTeam = "" AndAlso aDriver <> "" Then aCarTeam = aDriver : aDriver = ""

                    Dim DriverCollection As New List(Of DriverMessage)
                    ' Builds a driver message only when neither field contains "/". The name
                    ' becomes "driver team"; for example, "A" and "B" give "A B", and "" with "B"
                    ' gives " B".
                    If aDriver.Contains("/") = False AndAlso aCarTeam.Contains("/") = False Then
                        If aCarTeam <> "" Then
                            aCarTeam = $"{aDriver} {aCarTeam}"
                            ' While the car is in the pits, the message sent now is marked False.
                            ' A copy marked True is stored on the pit item and sent when the car
                            ' leaves the pits.
                            If Me.IsCarInPits(aCarNumber) Then
                                DriverCollection.Add(New DriverMessage("", aCarTeam, aCarNumber, False))
                                Me.AddDriverMessageToCarItem(aCarNumber, New DriverMessage("", aCarTeam, aCarNumber, True))
                            Else
                                DriverCollection.Add(New DriverMessage("", aCarTeam, aCarNumber, True))
                            End If
                        End If
                    End If

                    Dim aCategory As String = aStringParts(7)
                    Dim aDriverCount As Integer = DriverCollection.Count
                    ' Room for the raw text, the competitor and every driver message, so 0 drivers
                    ' gives 2 slots and 1 driver gives 3.
                    Dim aMessages(aDriverCount + 2 - 1) As BaseTimingMessage
                    ' Only "Ret", "Retired" and "Excluded" change the status. Any other text
                    ' leaves it as RaceUnknown.
                    Dim aStatus As Integer = eOverallCompStatus.RaceUnknown

                    Dim aProvidedStatus = aStringParts(6).Trim(""""c).Trim
                    Select Case aProvidedStatus
                        Case "Ret", "Retired"
                            aStatus = eOverallCompStatus.Retired
                        Case "Excluded"
                            aStatus = eOverallCompStatus.Excluded
                    End Select

                    aMessages(0) = New RawTextMessage(aString)
                    aMessages(1) = New CompetitorMessage(aCarNumber, aCarNumber, aStartPosition, aStatus, myCategoryAlias.GetCategoryDescription(aCategory), "", "%^&*&^%")

                    For aIndex As Integer = 0 To aDriverCount - 1
                        aMessages(aIndex + 2) = DriverCollection(aIndex)
                    Next

                    Return aMessages

                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try

            Case "$C"
                ' Field 1 is the category ID and field 2 is the class name.
                If aStringParts.Count < 3 Then Return {New RawTextMessage(aString)}
                Try
                    Dim aCategoryID As String = aStringParts(1)
                    Dim aCarClass As String = aStringParts(2).Trim(""""c).Trim
                    If _combineGTD AndAlso aCarClass = "GTDPRO" Then aCarClass = "GTD"
                    Dim aClass As String = myCategoryAlias.GetCategoryDescription(aCategoryID, aCarClass)

                    ' Gets any follow-up messages that the base class produces for this category
                    ' ID.
                    Dim aList As List(Of BaseTimingMessage) = HandleNewCategoryIDReceived(aCategoryID)

                    ' Inserting twice at index 0 puts the class message first and the raw text
                    ' second, followed by the follow-up messages.
                    If aList.Count > 0 Then
                        aList.Insert(0, New RawTextMessage(aString))
                        aList.Insert(0, New ClassInformationMessage(aClass, aClass))
                        Return aList.ToArray
                    Else
                        Return {New RawTextMessage(aString), New ClassInformationMessage(aClass, aClass)}
                    End If
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try

            Case "$COMP"
                ' A short $COMP record with 4 to 7 fields registers the car with the class from
                ' field 3, start position -999 and an unknown status.
                If aStringParts.Count < 8 Then
                    If aStringParts.Count < 4 Then Return {New RawTextMessage(aString)}
                    Try
                        Dim aCarNumber As String = aStringParts(2).Trim(""""c).Trim
                        Dim aCategory As String = aStringParts(3)
                        If Not IsCarNumberValue(aCarNumber) Then
                            Return {New RawTextMessage(aString)}
                        End If

                        Dim aClass As String = myCategoryAlias.GetCategoryDescription(aCategory)
                        Return {New RawTextMessage(aString), New CompetitorMessage(aCarNumber, aCarNumber, -999, eOverallCompStatus.RaceUnknown, aClass, "", "%^&*&^%")}
                    Catch ex As Exception
                        Return {New RawTextMessage(aString)}
                    End Try
                End If

                ' Full layout is: field 2 car, 3 category, 4 driver, 5 team, 6 status, 7 extra
                ' data. Unlike $A, the start position is always -999.
                Try
                    Dim aCarNumber As String = aStringParts(2).Trim(""""c).Trim
                    Dim aCategory As String = aStringParts(3)
                    Dim aDriver As String = aStringParts(4).Trim(""""c).Trim
                    Dim aCarTeam As String = aStringParts(5).Trim(""""c).Trim

                    If Not IsCarNumberValue(aCarNumber) Then
                        Return {New RawTextMessage(aString)}
                    End If

                    If aCarTeam = "" AndAlso aDriver <> "" Then aCarTeam = aDriver : aDriver = ""

                    Dim DriverCollection As New List(Of DriverMessage)
                    Dim aStatus As Integer = eOverallCompStatus.RaceUnknown

                    If aDriver.Contains("/") = False AndAlso aCarTeam.Contains("/") = False Then
                        If aCarTeam <> "" Then
                            aCarTeam = $"{aDriver} {aCarTeam}"
                            If Me.IsCarInPits(aCarNumber) Then
                                DriverCollection.Add(New DriverMessage("", aCarTeam, aCarNumber, False))
                                Me.AddDriverMessageToCarItem(aCarNumber, New DriverMessage("", aCarTeam, aCarNumber, True))
                            Else
                                DriverCollection.Add(New DriverMessage("", aCarTeam, aCarNumber, True))
                            End If
                        End If
                    End If

                    Dim aProvidedStatus As String
                    If aStringParts.Count >= 7 Then
                        aProvidedStatus = aStringParts(6).Trim(""""c).Trim
                        Select Case aProvidedStatus
                            Case "Ret", "Retired"
                                aStatus = eOverallCompStatus.Retired
                            Case "Excluded"
                                aStatus = eOverallCompStatus.Excluded
                        End Select
                    Else
                        aStatus = eOverallCompStatus.RaceUnknown
                    End If

                    Dim aAdditionalData As String = ""
                    ' Field 7 becomes the competitor's extra data instead of the marker used by
                    ' $A.
                    If aStringParts.Count >= 7 Then
                        aAdditionalData = aStringParts(7).Trim(""""c).Trim
                    End If

                    Dim aDriverCount As Integer = DriverCollection.Count
                    Dim aMessages(aDriverCount + 2 - 1) As BaseTimingMessage

                    aMessages(0) = New RawTextMessage(aString)
                    Dim aClass As String = myCategoryAlias.GetCategoryDescription(aCategory)
                    aMessages(1) = New CompetitorMessage(aCarNumber, aCarNumber, -999, aStatus, aClass, "", aAdditionalData)

                    ' A competitor whose category has no alias yet is stored as a copy together
                    ' with its category ID, for the unknown-category list that HandleNewSession
                    ' clears.
                    If aClass = "Unknown" Then
                        AddMessageToUnknownCatList(CType(aMessages(1), CompetitorMessage).Clone(), aCategory)
                    End If

                    For aIndex As Integer = 0 To aDriverCount - 1
                        aMessages(aIndex + 2) = DriverCollection(aIndex)
                    Next

                    Return aMessages

                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try

            Case "$G"
                ' Records that are too short, have an empty grid field, a grid position of 0 or
                ' text that is not numeric return Nothing, with no raw text.
                If aStringParts.Count < 5 Then
                    Return Nothing
                End If

                Try
                    Dim aCarNumber As String = aStringParts(2).Trim(""""c).Trim

                    If aStringParts(3) = "" Then Return Nothing

                    Dim aGridPosition As Integer
                    If Integer.TryParse(aStringParts(3), aGridPosition) Then
                        If aGridPosition = 0 Then Return Nothing
                    Else
                        Return Nothing
                    End If

                    ' Field 4 is a time string that is converted to seconds.
                    Dim aQualifyingTimeInSeconds As Double = LapTimeStrings.ConvertTimeStringToDouble(aStringParts(4).Trim(""""c).Trim, Globalization.CultureInfo.InvariantCulture)

                    Dim aPreviousTime As Double = -1
                    ' Reports only cars with a stored $J time that is no more than 1 s below, and
                    ' no more than 3600 s above, the qualifying time. For example, with a
                    ' qualifying time of 100, stored values 99 and 3700 pass, while 98.5 and
                    ' 3700.5 do not.
                    If myMostRecentSFElapsedTimes.TryGetValue(aCarNumber, aPreviousTime) Then
                        If aPreviousTime < aQualifyingTimeInSeconds - 1 Then Return {New RawTextMessage(aString)}
                        If aPreviousTime - aQualifyingTimeInSeconds > 3600 Then Return {New RawTextMessage(aString)}
                    Else
                        Return {New RawTextMessage(aString)}
                    End If

                    ' A qualifying time that is zero or negative gives raw text only. Otherwise
                    ' the grid position and time are sent, and the other update values are -1.
                    If aQualifyingTimeInSeconds > 0 Then
                        Return {New RawTextMessage(aString), New LaptimeResultsUpdateMessage(aCarNumber, aGridPosition, -1, -1, -1, aQualifyingTimeInSeconds)}
                    Else
                        Return {New RawTextMessage(aString)}
                    End If
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try

            Case "$I"
                Return {New RawTextMessage(aString)}

            Case "$J"
                ' Layout is: field 1 car, 2 lap time, 3 time of day. Records with fewer than 4
                ' fields return Nothing.
                If aStringParts.Count < 4 Then Return Nothing

                Try
                    Dim aDTMMessages As New List(Of BaseTimingMessage)

                    aDTMMessages.Add(New RawTextMessage(aString))

                    Dim aCarID As String = aStringParts(1).Trim(""""c).Trim
                    If _throttleSFCrossingsInPits Then
                        ' Returns only the raw text, so none of the time-of-day bookkeeping below
                        ' runs for blocked records.
                        If IsSFBlockedByInPitsThrottle(aCarID) Then Return aDTMMessages.ToArray()
                    End If


                    Dim aLapLength As Double = LapTimeStrings.ConvertTimeStringToDouble(aStringParts(2).Trim(""""c), Globalization.CultureInfo.InvariantCulture)
                    Dim aTimeOfDay As Double = LapTimeStrings.ConvertTimeStringToDouble(aStringParts(3).Trim(""""c), Globalization.CultureInfo.InvariantCulture)

                    Dim anIntermediateHeartbeat As HeartbeatMessage = Nothing
                    Dim aPotentialSFCrossingTime As Double = -1

                    ' A time of day of zero or less skips all bookkeeping. The crossing is still
                    ' sent, with a potential start/finish time of -1.
                    If aTimeOfDay > 0 Then
                        If (Me.myMostRecentSFElapsedTimes.ContainsKey(aCarID) = True) Then
                            ' Handles midnight rollover. For example, a stored value of 86350
                            ' followed by a new value of 30 differs by 86320, which is more than
                            ' 86000, so the value becomes 86430.
                            If myMostRecentSFElapsedTimes(aCarID) - aTimeOfDay > 86000 Then
                                aTimeOfDay += 86400
                            End If
                            Me.myMostRecentSFElapsedTimes(aCarID) = aTimeOfDay
                        Else
                            Me.myMostRecentSFElapsedTimes.Add(aCarID, aTimeOfDay)
                        End If

                        ' When this $J directly follows the same car's SFT crossing, a green
                        ' heartbeat is sent with both times. The SFT record is then cleared so it
                        ' is used only once.
                        If myLastSftSectorMessage IsNot Nothing AndAlso myLastSftSectorMessage.CarId = aCarID Then
                            anIntermediateHeartbeat = New HeartbeatMessage(eTrackStatus.Green, -1, -1, aTimeOfDay, myLastSftSectorMessage.TimeOfDay)
                            myLastSftSectorMessage = Nothing
                        End If

                        If Me.myLastSfTod.ContainsKey(aCarID) Then
                            ' When the last two start/finish times are within 1 s of each other,
                            ' the next one is estimated. For example, previous 1000 and last
                            ' 1000.4 with a lap of 95.2 give 1095.2. Otherwise the last recorded
                            ' time is used as it is.
                            If Me.myPreviousSfTod.ContainsKey(aCarID) = True AndAlso Math.Abs(Me.myPreviousSfTod(aCarID) - Me.myLastSfTod(aCarID)) <= 1 Then
                                Me.myLastSfTod(aCarID) = Me.myPreviousSfTod(aCarID) + aLapLength

                                aPotentialSFCrossingTime = Me.myLastSfTod(aCarID)
                                Me.myPreviousSfTod(aCarID) = Me.myLastSfTod(aCarID)
                            Else
                                aPotentialSFCrossingTime = Me.myLastSfTod(aCarID)
                                Me.myPreviousSfTod(aCarID) = Me.myLastSfTod(aCarID)
                            End If
                        End If
                    End If

                    If anIntermediateHeartbeat IsNot Nothing Then
                        aDTMMessages.Add(anIntermediateHeartbeat)
                    End If

                    ' The crossing reports whether the car is in the pits now, after any changes
                    ' to the pit list made by earlier $L records.
                    aDTMMessages.Add(New BasicTimeCrossingMessage(aCarID, aLapLength, aTimeOfDay, IsCarInPits(aCarID), False, aPotentialSFCrossingTime))

                    Return aDTMMessages.ToArray
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try


            Case "$L"
                ' Layout is: field 1 car, 2 line ID, 3 transponder code, 4 date (MM/dd/yyyy), 5
                ' crossing time. The line ID needs at least 2 characters; shorter IDs throw and
                ' end in the catch.
                If aStringParts.Count < 6 Then Return {New RawTextMessage(aString)}
                Try

                    Dim aDTMMessages As New List(Of BaseTimingMessage)

                    aDTMMessages.Add(New RawTextMessage(aString))

                    Dim aCarCrossingStartFinishID As String = aStringParts(1).Trim(""""c).Trim
                    ' Takes only the second character of the line ID, so "T3" gives "3".
                    Dim aCrossingLine As String = aStringParts(2).Trim(""""c).Trim.Chars(1)
                    Dim aCrossingLineFull As String = aStringParts(2).Trim(""""c).Trim

                    Dim aCarRegistered As Boolean = True
                    Dim aPitOutMessage As PitOutMessage = Nothing
                    Dim aDriverMessage As DriverMessage = Nothing

                    ' Only line IDs beginning with "P" or "T" are processed. Any others return
                    ' only the raw text.
                    If aStringParts(2).Trim(""""c).Trim.Chars(0) <> "P"c AndAlso aStringParts(2).Trim(""""c).Trim.Chars(0) <> "T"c Then
                        Return aDTMMessages.ToArray
                    End If

                    Dim aTransponderID As String = aStringParts(3).Trim(""""c).Trim

                    Dim aCrossingTime As Double = LapTimeStrings.ConvertTimeStringToDouble(aStringParts(5).Trim(""""c).Trim, Globalization.CultureInfo.InvariantCulture)
                    ' Seconds from the epoch to midnight of the record's date. For example, a date
                    ' one day after the epoch gives 86400, and a crossing time of 3600 then gives
                    ' 90000.
                    Dim aTimeOfDayForCrossing As Double = (DateTime.ParseExact(aStringParts(4).Trim(""""c).Trim, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) - (New DateTime(1970, 1, 1, 0, 0, 0))).TotalSeconds

                    ' A negative crossing time or Double.MaxValue stops the record before any pit
                    ' or sector state changes.
                    If aCrossingTime < 0 OrElse aCrossingTime = Double.MaxValue Then
                        'this is unknown crossing time, therefore don't send the message
                        Return aDTMMessages.ToArray
                    Else
                        aTimeOfDayForCrossing += aCrossingTime
                    End If

                    If _detectDuplicatePotPop AndAlso IsCarInPits(aCarCrossingStartFinishID) AndAlso aTransponderID = "POT" Then
                        'pit lane crossing is a duplicate, therefore, don't send the message
                        Return aDTMMessages.ToArray
                    End If

                    'determine if line is skipping a line
                    Dim aRecordKeeper As SectorCrossingRecordKeeper = Me.GetSectorCrossingRecordKeeper(aCarCrossingStartFinishID)
                    ' The record keeper's line is read before HandleLineCrossing updates it, so
                    ' this compares the previous line with the new one.
                    Dim aCurrentLineID As Integer
                    Dim aNewLineID As Integer
                    ' If the new line number is not one more than the previous one and is not 1, a
                    ' POP or POT crossing is left out of the sector crossings. For example, "T3"
                    ' followed by "P5" gives a gap of 2. If either line cannot be parsed, the
                    ' check is skipped.
                    If aRecordKeeper.LineID <> "" AndAlso Integer.TryParse(aRecordKeeper.LineID.Substring(1), aCurrentLineID) AndAlso Integer.TryParse(aCrossingLine, aNewLineID) Then

                        'The numbers should be going in ascending order so the current should be one less than the new (eg should be 4 then 5)
                        If aNewLineID - aCurrentLineID <> 1 Then
                            'Skipped a number.
                            If aNewLineID <> 1 Then
                                'This isn't in the pits.
                                If aTransponderID = "POP" OrElse aTransponderID = "POT" Then
                                    aCarRegistered = False
                                End If
                            End If
                        End If
                    End If

                    ' Every accepted crossing sends a loop crossing, even when the pit-only path
                    ' or the safety-car path returns early.
                    aDTMMessages.Add(New LoopCrossingMessage(aCarCrossingStartFinishID, aCrossingLine, -1, aCrossingTime, False))

                    'pit specific message
                    If Me.HandleLineCrossing(aCarCrossingStartFinishID, aStringParts(2).Trim(""""c).Trim, aCrossingTime) = False Then
                        If aTransponderID = "POP" Then
                            If Me.IsCarInPits(aCarCrossingStartFinishID) Then
                                Dim aCarInPitsItem As CarInPitsItem = Me.HandleCarLeavePits(aCarCrossingStartFinishID)
                                If aCarInPitsItem IsNot Nothing Then
                                    aDriverMessage = aCarInPitsItem.DriverMessage
                                    aPitOutMessage = New PitOutMessage(aCarCrossingStartFinishID, -1, -1, aCrossingTime)
                                    If Not myListOfCarsThatHitTheTrack.Contains(aCarCrossingStartFinishID) Then myListOfCarsThatHitTheTrack.Add(aCarCrossingStartFinishID)
                                    If aDriverMessage IsNot Nothing Then aDTMMessages.Add(aDriverMessage)
                                    aDTMMessages.Add(aPitOutMessage)
                                End If
                            End If
                        ElseIf aTransponderID = "PIP" Then
                            ' On this path, a PIP counts as a pit entry only for a car that has
                            ' already reached the track and is not yet in the pits.
                            If Me.IsCarInPits(aCarCrossingStartFinishID) = False AndAlso myListOfCarsThatHitTheTrack.Contains(aCarCrossingStartFinishID) Then
                                Me.HandleCarEnterPits(aCarCrossingStartFinishID)
                                'We hit pit in on another line, but we haven't hit it on sector 1 (and we know this isn't going to be our first message)
                                aDTMMessages.Add(New PitInMessage(aCarCrossingStartFinishID, -1, aCrossingTime))
                            End If
                        End If

                        Return aDTMMessages.ToArray
                    End If

                    'end of pit specific message
                    Dim IsLapSector As Boolean = False

                    ' Start/finish and pit handling happens only after pre-race, and only when a
                    ' race time is set.
                    If Me.LastTrackStatus <> eTrackStatus.PreRace AndAlso Me.myRaceTime <> Double.MaxValue Then
                        Select Case aTransponderID
                            Case "SFP"
                                IsLapSector = True
                                If (Me.myLastSfTod.ContainsKey(aCarCrossingStartFinishID) = True) Then
                                    Me.myPreviousSfTod(aCarCrossingStartFinishID) = Me.myLastSfTod(aCarCrossingStartFinishID)
                                End If
                                Me.myLastSfTod(aCarCrossingStartFinishID) = aTimeOfDayForCrossing

                                ' SFP counts as entering the pits only when the pit lane straddles
                                ' the line, the track is not red, and the car has reached the
                                ' track and is not already in the pits.
                                If IsCarInPits(aCarCrossingStartFinishID) = False AndAlso LastTrackStatus <> eTrackStatus.Red AndAlso myPitLaneDoesStraddleStartFinishLine AndAlso myListOfCarsThatHitTheTrack.Contains(aCarCrossingStartFinishID) Then
                                    Me.HandleCarEnterPits(aCarCrossingStartFinishID)
                                    'add to messages here the pit in message
                                    aDTMMessages.Add(New PitInMessage(aCarCrossingStartFinishID, -1, aCrossingTime))
                                End If

                            Case "PIP"
                                ' PIP and POP change the pit state only once race time is above
                                ' zero.
                                If Me.myRaceTime > 0 Then
                                    'need to handle the last sector of race is not being counted
                                    Me.HandleCarEnterPits(aCarCrossingStartFinishID)
                                    'add to messages here the pit in message
                                    aDTMMessages.Add(New PitInMessage(aCarCrossingStartFinishID, -1, aCrossingTime))
                                End If

                            Case "POP"
                                If Me.myRaceTime > 0 Then
                                    'add to messages here the pit out message
                                    Dim aCarInPitsItem As CarInPitsItem = Me.HandleCarLeavePits(aCarCrossingStartFinishID)

                                    ' Marks the car as having reached the track even if it was not
                                    ' in the pit list.
                                    If Not myListOfCarsThatHitTheTrack.Contains(aCarCrossingStartFinishID) Then myListOfCarsThatHitTheTrack.Add(aCarCrossingStartFinishID)

                                    If aCarInPitsItem IsNot Nothing Then
                                        aDriverMessage = aCarInPitsItem.DriverMessage
                                        aPitOutMessage = New PitOutMessage(aCarCrossingStartFinishID, -1, -1, aCrossingTime)
                                    End If
                                End If

                            Case "SFT"
                                IsLapSector = True
                                '10/27/17; clear SF reference overhead screen's pit icon; in-car pit icon is working
                                If IsCarInPits(aCarCrossingStartFinishID) Then
                                    Dim aCarInPitsItem As CarInPitsItem = HandleCarLeavePits(aCarCrossingStartFinishID)
                                    If aCarInPitsItem IsNot Nothing Then aDriverMessage = aCarInPitsItem.DriverMessage
                                    aPitOutMessage = New PitOutMessage(aCarCrossingStartFinishID, -1, -1, aCrossingTime)
                                End If

                                If Not myListOfCarsThatHitTheTrack.Contains(aCarCrossingStartFinishID) Then myListOfCarsThatHitTheTrack.Add(aCarCrossingStartFinishID)

                                ' Stores the crossing time, not the time of day. A $J for the same
                                ' car that directly follows uses it for its heartbeat.
                                myLastSftSectorMessage = New LastSftSectorMessage With {.CarId = aCarCrossingStartFinishID, .TimeOfDay = aCrossingTime}

                                If Me.myLastSfTod.ContainsKey(aCarCrossingStartFinishID) Then
                                    Me.myPreviousSfTod(aCarCrossingStartFinishID) = Me.myLastSfTod(aCarCrossingStartFinishID)
                                End If
                                Me.myLastSfTod(aCarCrossingStartFinishID) = aTimeOfDayForCrossing
                        End Select
                    End If

                    ' Cars whose IDs start with "SC" and a digit are reported as a safety car and
                    ' nothing else. The pit and start/finish bookkeeping above has already been
                    ' applied. The two flags are True for PIP and SFP crossings.
                    If aCarCrossingStartFinishID.Length >= 3 AndAlso (aCarCrossingStartFinishID(0) = "S"c And aCarCrossingStartFinishID(1) = "C"c And Char.IsNumber(aCarCrossingStartFinishID(2))) Then
                        'safety car has cross the line
                        Return {New RawTextMessage(aString),
                                New SafetyCarMessage(aCarCrossingStartFinishID,
                                                   aCrossingLine,
                                                   Double.MaxValue,
                                                   aCrossingTime,
                                                   aTransponderID = "PIP" OrElse aTransponderID = "SFP",
                                                   aTransponderID = "PIP" OrElse aTransponderID = "SFP")}
                    End If


                    ' The pit-out message is added before the sector crossing, and the driver
                    ' message after it. The driver message stored when the car entered the pits is
                    ' only sent now.
                    If aPitOutMessage IsNot Nothing Then aDTMMessages.Add(aPitOutMessage)

                    ' Sector crossings count as laps only for SFP and SFT.
                    If aCarRegistered Then aDTMMessages.Add(New AdvSectorTimeLineCrossing(aCarCrossingStartFinishID, aCrossingLine, aCrossingTime, -1, IsLapSector, Double.MaxValue, False))

                    If aDriverMessage IsNot Nothing Then aDTMMessages.Add(aDriverMessage)

                    ' The feed manager gets the full line ID, the crossing time minus myRaceTime,
                    ' and the raw crossing time. Its messages are added last.
                    aDTMMessages.AddRange(myFeedManager.ProcessExternalLoopCrossing(aCarCrossingStartFinishID, aCrossingLineFull, aCrossingTime - myRaceTime, aCrossingTime))

                    Return aDTMMessages.ToArray
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try


            Case "$T"
                Try
                    Dim aTrackName As String = aStringParts(1).Trim(""""c).Trim
                    ' A length that cannot be parsed becomes -1. A length below 10 is treated as
                    ' miles and converted to metres, and any other value is used as it is.
                    Dim aTrackLength As Double = StringFunctions.ParseStringAsDouble(aStringParts(3).Trim(""""c).Trim)
                    If Double.IsNaN(aTrackLength) Then
                        aTrackLength = -1
                    ElseIf aTrackLength < 10 Then
                        aTrackLength = Definitions.Helpers.CalculationHelpers.ConvertMilesToMeters(aTrackLength)
                    End If

                    Dim aTrackTemp As Integer
                    If Integer.TryParse(aStringParts(4).Trim, aTrackTemp) = False Then aTrackTemp = -1

                    Dim aPointCounter As Integer = 5
                    ' Section groups start at field 5. The section named "LAP" must appear exactly
                    ' once, because Single throws otherwise and the reply becomes raw text only.
                    Dim aRawInfo As List(Of RawSectionInfo) = GetRawSectionInfos(aStringParts, 5)
                    Dim aTrackLoopName As String = aRawInfo.Single(Function(x) x.Name = "LAP").EndLine

                    ' Sections whose names contain "S" followed by two digits become sectors, and
                    ' names starting with "SP" become speed-trap sections.
                    Dim aSectorList As List(Of SectorInfo) = (From aItem In aRawInfo
                                                             Where System.Text.RegularExpressions.Regex.IsMatch(aItem.Name, "S\d{2}")
                                                             Select aItem.GetSectorInfo()).ToList
                    Dim aSpeedTrapSectionList As List(Of SectorInfo) = (From aItem In aRawInfo
                                              Where aItem.Name.StartsWith("SP")
                                              Select aItem.GetSectorInfo()).ToList
                    Dim aSpeedTrapList As New List(Of SpeedTrapInfo)

                    Dim aLoopList As New List(Of LoopInfo)

                    If Me.IncludeTSSpeedTrap Then
                        aSpeedTrapList.Add(New SpeedTrapInfo("TS", 0))
                    End If

                    ' Each sector adds a "T" loop for its starting line.
                    For Each aSectorInfo As SectorInfo In aSectorList
                        aLoopList.Add(New LoopInfo("T" & aSectorInfo.StartTimeLine))
                    Next

                    For Each aSpeedTrap As SpeedTrapInfo In myFeedManager.GetSpeedTraps()
                        aSpeedTrapList.Add(aSpeedTrap)
                    Next

                    Dim aCleanSectorList As New List(Of SectorInfo)

                    ' Removes duplicate feed-manager sectors by name, keeping the first one with
                    ' each name.
                    For Each aMCItem In myFeedManager.GetSectors()
                        If aCleanSectorList.Any(Function(x) x.SectorName = aMCItem.SectorName) = False Then
                            aCleanSectorList.Add(aMCItem)
                        End If
                    Next

                    ' With exactly three sectors, exactly one PIT section adds loops P<start>, P1
                    ' and P<end>. In this case no pit sections or speed-trap sections are sent,
                    ' and the straddle flag is left unchanged.
                    If aSectorList.Count = 3 Then
                        aPointCounter += 4

                        Dim aFullPitInfo As List(Of SectorInfo) = (From aItem In aRawInfo
                                                            Where aItem.Name = "PIT"
                                                            Select aItem.GetSectorInfo).ToList

                        If aFullPitInfo.Count = 1 Then
                            aLoopList.Add(New LoopInfo("P" & aFullPitInfo(0).StartTimeLine))
                            aLoopList.Add(New LoopInfo("P1"))
                            aLoopList.Add(New LoopInfo("P" & aFullPitInfo(0).EndTimeLine))
                        End If

                        Return {New RawTextMessage(aString), New AdvTrackInformationMessage(aSectorList, New List(Of SectorInfo), New List(Of SectorInfo), aSpeedTrapList, aCleanSectorList, aLoopList, aTrackName, aTrackLength, aTrackTemp, aTrackLoopName, False)}
                    Else
                        aPointCounter += 4

                        Dim aPitCollection As List(Of SectorInfo) = (From aItem In aRawInfo
                                                                 Where aItem.Name = "PIT"
                                                                 Select aItem.GetSectorInfo).ToList

                        If aPitCollection.Count > 0 Then
                            Dim aFirstSection As Char = aPitCollection(0).StartTimeLine
                            Dim aLastSection As Char = aPitCollection(aPitCollection.Count - 1).EndTimeLine

                            ' Compares line characters. For example, a pit starting at '4' and
                            ' ending at '2' gives '4' > '2', which means the pit lane straddles
                            ' the start/finish line.
                            If aFirstSection > aLastSection Then
                                Me.myPitLaneDoesStraddleStartFinishLine = True
                            Else
                                Me.myPitLaneDoesStraddleStartFinishLine = False
                            End If

                            ' A sector ending where the pit lane begins is marked to block bests
                            ' on in-laps. A sector starting where the pit lane ends is marked to
                            ' block bests on out-laps.
                            For Each aSectorInfo As SectorInfo In aSectorList
                                If aSectorInfo.EndTimeLine = aFirstSection Then
                                    aSectorInfo.BlockBestOnInLap = True
                                End If
                                If aSectorInfo.StartTimeLine = aLastSection Then
                                    aSectorInfo.BlockBestOnOutLap = True
                                End If
                            Next
                        End If

                        Return {New RawTextMessage(aString), New AdvTrackInformationMessage(aSectorList, aPitCollection, aSpeedTrapSectionList, aSpeedTrapList, aCleanSectorList, aLoopList, aTrackName, aTrackLength, aTrackTemp, aTrackLoopName, False)}
                    End If
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try

        End Select

        ' Records starting with "$" that are not handled above are processed by the base protocol.
        Return MyBase.ProcessIndividualString(aString)
    End Function


    ''' <summary>
    ''' Accepts values shorter than 4 characters that contain no "$". For example, "123" is
    ''' accepted, while "1234" and "$1" are rejected.
    ''' </summary>
    Protected Function IsCarNumberValue(aCarNumber As String) As Boolean
        If aCarNumber.Length >= 4 OrElse aCarNumber.Contains("$") Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Clears the session's pit, track, start/finish and unknown-category state and resets the feed
    ''' manager. The sector record keepers, the straddle flag and the SFT record are kept.
    ''' </summary>
    Protected Overrides Sub HandleNewSession()
        MyBase.HandleNewSession()
        myListOfUnkownCategoryContainers.Clear()
        myListOfCarsInPits.Clear()
        myListOfCarsThatHitTheTrack.Clear()
        myMostRecentSFElapsedTimes.Clear()
        myLastSfTod.Clear()
        myPreviousSfTod.Clear()

        myFeedManager.Reset()
    End Sub


    ''' <summary>
    ''' Reads complete groups of four fields (name, start line, end line, length in inches) starting
    ''' at startIndex. A trailing partial group is ignored. For example, 13 fields starting at 5
    ''' give groups at 5 and 9.
    ''' </summary>
    Private Function GetRawSectionInfos(line() As String, startIndex As Integer) As List(Of RawSectionInfo)
        Dim aPointCounter As Integer = startIndex
        Dim aRawInfo As New List(Of RawSectionInfo)

        While aPointCounter + 3 < line.Count
            Dim aSectionName = line(aPointCounter).Trim(""""c).Trim
            Dim aSectionStartLine = line(aPointCounter + 1).Trim(""""c).Trim
            Dim aSectionEndLine = line(aPointCounter + 2).Trim(""""c).Trim
            Dim aSectionLength As String = line(aPointCounter + 3)

            Dim aFixedSectionLength As Integer = 0
            If Integer.TryParse(aSectionLength, aFixedSectionLength) Then
                ' Converts inches to metres and rounds to a whole number, so 39370 inches gives
                ' 1000. A length that is not numeric becomes -1.
                aFixedSectionLength = CInt(ConvertInchesToMeters(aFixedSectionLength))
            Else
                aFixedSectionLength = -1
            End If

            aRawInfo.Add(New RawSectionInfo(aSectionName, aSectionStartLine, aSectionEndLine, aFixedSectionLength))

            aPointCounter += 4
        End While

        Return aRawInfo
    End Function

    ''' <summary>
    ''' Returns Nothing, so this protocol sends no initialization messages.
    ''' </summary>
    Protected Overrides Function GetInitializationMessages() As BaseTimingMessage()
        Return Nothing
    End Function


    ''' <summary>
    ''' Adding a car that is already listed does nothing, so the list keeps at most one item per
    ''' car.
    ''' </summary>
    Private Sub HandleCarEnterPits(ByVal anID As String)
        If Not IsCarInPits(anID) Then
            myListOfCarsInPits.Add(New CarInPitsItem(anID))
        End If
    End Sub

    Protected Function IsCarInPits(ByVal anID As String) As Boolean
        For Each aCarItem As CarInPitsItem In myListOfCarsInPits
            If aCarItem.CarID = anID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Works with the "block duplicate sf crossings in pits" option. The first call for a car in
    ''' the pits sets its flag and returns False, and later calls return True. Cars not in the pits
    ''' always return False.
    ''' </summary>
    Private Function IsSFBlockedByInPitsThrottle(id As String) As Boolean
        For Each aCarItem As CarInPitsItem In myListOfCarsInPits
            If aCarItem.CarID = id Then
                If aCarItem.HasReceivedSFLine Then
                    Return True
                Else
                    aCarItem.HasReceivedSFLine = True
                    Return False
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Does nothing when the car is not in the pits. A stored message replaces any earlier one.
    ''' </summary>
    Protected Sub AddDriverMessageToCarItem(ByVal anID As String, ByVal aDriverMessage As DriverMessage)
        For Each aCarItem As CarInPitsItem In myListOfCarsInPits
            If aCarItem.CarID = anID Then
                aCarItem.DriverMessage = aDriverMessage
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the pit item of the departing car.  Returns nothing if none departs
    ''' </summary>
    ''' <param name="anID"></param>
    ''' <returns></returns>
    Private Function HandleCarLeavePits(ByVal anID As String) As CarInPitsItem
        ' Searches from the end and removes only the first match found there. Because there are no
        ' duplicates, this removes the car's single item.
        For aIndex As Integer = myListOfCarsInPits.Count - 1 To 0 Step -1
            If myListOfCarsInPits(aIndex).CarID = anID Then
                Dim aReturnValue As CarInPitsItem = myListOfCarsInPits(aIndex)
                myListOfCarsInPits.RemoveAt(aIndex)
                Return aReturnValue
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates a record keeper with an empty line and a time of -1 the first time a car is seen, so
    ''' every car has exactly one.
    ''' </summary>
    Private Function GetSectorCrossingRecordKeeper(ByVal aCarID As String) As SectorCrossingRecordKeeper
        'return sector crossing record keeper
        'if it doesn't exist then create it
        For aIndex As Integer = 0 To Me.myListOfSectorCrossingRecordKeeper.Count - 1
            If Me.myListOfSectorCrossingRecordKeeper(aIndex).CarID = aCarID Then
                Return Me.myListOfSectorCrossingRecordKeeper(aIndex)
            End If
        Next

        Dim aSectorItem As New SectorCrossingRecordKeeper With {.CarID = aCarID, .LineID = "", .LastTimeOfLineCrossing = -1}

        Me.myListOfSectorCrossingRecordKeeper.Add(aSectorItem)

        Return aSectorItem
    End Function

    ''' <summary>
    ''' Returns True only when the line's number part changes. For example, "T3" changes to "T4",
    ''' but "T4" and "P4" have the same number part. The crossing must also be newer than the last
    ''' one, or more than 300 s older. True updates the record. A car's first call only stores the
    ''' line, leaving the time at -1.
    ''' </summary>
    Protected Function HandleLineCrossing(ByVal aCarID As String, ByVal aLineID As String, ByVal aCrossingTime As Double) As Boolean

        Dim aSectorCrossingRecordKeeper As SectorCrossingRecordKeeper = Me.GetSectorCrossingRecordKeeper(aCarID)

        'if the registered line id is the same as the passed in the line id then this is a backwards pit condition
        'if the crossing time is greater than the last known crossing time then pit flow process must take place so return true
        'or if the the passed in crossing time is less than 300 seconds different then this is a pit flow process

        If aSectorCrossingRecordKeeper.LineID <> "" AndAlso aSectorCrossingRecordKeeper.LineID.Count > 1 AndAlso aLineID.Count > 1 AndAlso aSectorCrossingRecordKeeper.LineID.Substring(1) <> aLineID.Substring(1) Then
            If aCrossingTime > aSectorCrossingRecordKeeper.LastTimeOfLineCrossing OrElse aCrossingTime + 300 < aSectorCrossingRecordKeeper.LastTimeOfLineCrossing Then
                aSectorCrossingRecordKeeper.LineID = aLineID
                aSectorCrossingRecordKeeper.LastTimeOfLineCrossing = aCrossingTime
                Return True
            End If
        End If

        'otherwise set the value and at last post which should be an s1
        If aSectorCrossingRecordKeeper.LineID = "" Then
            aSectorCrossingRecordKeeper.LineID = aLineID
            Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' One inch is exactly 0.0254 metres, so 100 inches gives 2.54.
    ''' </summary>
    Public Shared Function ConvertInchesToMeters(ByVal inches As Double) As Double
        Return inches * 0.0254
    End Function

    ''' <summary>
    ''' Holds the car and the crossing time from an SFT crossing, for pairing with the $J record
    ''' that comes next.
    ''' </summary>
    Private Class LastSftSectorMessage
        Public Property CarId As String
        Public Property TimeOfDay As Double
    End Class

    Private Class RawSectionInfo
        Public Property Name As String
        Public Property StartLine As String
        Public Property EndLine As String
        Public Property Length As Integer

        Public Sub New(name As String, startLine As String, endLine As String, length As Integer)
            Me.Name = name
            Me.StartLine = startLine
            Me.EndLine = endLine
            Me.Length = length
        End Sub

        ''' <summary>
        ''' Shortens names such as "S01" to "S1", and uses only the second character of each line
        ''' ID. For example, "T3" gives '3'.
        ''' </summary>
        Public Function GetSectorInfo() As SectorInfo
            Return New SectorInfo(Name.Replace("S0", "S"), StartLine.Chars(1), EndLine.Chars(1), Length, False, False)
        End Function
    End Class


    ''' <summary>
    ''' A car's entry in the pit list, with the driver message to release when the car leaves and
    ''' the flag used to block repeated $J records.
    ''' </summary>
    Protected Class CarInPitsItem
        Public Property CarID As String
        Public Property DriverMessage As DriverMessage
        Public Sub New(ByVal aCarID As String)
            CarID = aCarID
        End Sub

        Public Property HasReceivedSFLine As Boolean = False
    End Class

    ''' <summary>
    ''' Holds each car's last line ID and crossing time, which HandleLineCrossing and the
    ''' skipped-line check use.
    ''' </summary>
    Protected Class SectorCrossingRecordKeeper
        Public Property CarID As String
        Public Property LineID As String
        Public Property LastTimeOfLineCrossing As Double
    End Class


    ''' <summary>
    ''' Raised when the telemetry reader sends messages through its callback.
    ''' </summary>
    Public Event RequestSendTimingData As EventHandler(Of RequestSendTimingDataEventArgs) Implements IRequestSendTimingDataMessageParser.RequestSendTimingData
    Public Sub RaiseRequestSendTimingData(messages As List(Of BaseTimingMessage))
        RaiseEvent RequestSendTimingData(Me, New RequestSendTimingDataEventArgs(messages))
    End Sub

    ''' <summary>
    ''' Starts the telemetry reader after the base class has handled the connection. Nothing happens
    ''' if telemetry reading is not enabled.
    ''' </summary>
    Public Overrides Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs)
        MyBase.HandleSocketConnectionMade(args)

        _imsaTelemetryReader?.Start()
    End Sub

    Public Overrides Sub HandleSocketConnectionEnded()
        MyBase.HandleSocketConnectionEnded()

        _imsaTelemetryReader?.Stop()
    End Sub

    ''' <summary>
    ''' Sends the "IMSATelem" stream directly to the reader and unzips the "IMSATelemGzipped" stream
    ''' first. Without a reader, both return Nothing. Other socket IDs go to the base protocol.
    ''' </summary>
    Public Overrides Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage()
        If socketID = "IMSATelem" Then
            Return _imsaTelemetryReader?.ProcessDbStream(streamData, True).ToArray
        ElseIf socketID = "IMSATelemGzipped" Then
            Dim aUngzippedString = CS.Utilities.Compression.GetUnGzippedString(streamData)
            Return _imsaTelemetryReader?.ProcessDbStream(aUngzippedString, True).ToArray
        Else
            Return MyBase.ProcessDatabaseStream(streamData, socketID)
        End If

    End Function
End Class
