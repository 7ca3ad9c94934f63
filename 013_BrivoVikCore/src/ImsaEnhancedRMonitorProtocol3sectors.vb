' Turns each incoming line of an enhanced RMonitor timing feed into timing messages, and keeps
' per-car pit, lap-crossing and sector state on top of the base RMonitorProtocol; lines whose tag
' is not handled here go to the base class. ProcessIndividualString splits a line on commas and
' dispatches on the leading tag: $A and $COMP build competitor and driver messages, $C class
' information, $G lap times, $J start-finish passings, $L loop crossings and $T the track layout.
' The $T handler fills the sector and speed-trap lists that later $L crossings read, and a $J
' consumes the SFT crossing that the $L just before it recorded, so results depend on message
' order. Pit occupancy, the last lapping line of each car and the latest start-finish time per car
' live in fields shared by all handlers; HandleNewSession clears part of that state.
Imports System.Globalization
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BeldeVel.Core.NETStandard.Helpers

''' <summary>
''' Formats examples:
'''  $D,S1,WDT,WatkinsGlen
'''  $T,1,LAP,18,S1,ENT_01,111,BOU_01,5157.5
'''  $T,1,SPE,18,SU1,ENT_00,111,END_00,5157.5
'''  $F,1,08:14:00,371.062,0,0,0,0,"Rain"
'''  $C, 1,'Champcar' (3 boats not on the water and getting ready to sail)
''' </summary>
''' <remarks></remarks>
<TSMessageParser("{BE32A062-A0C2-45D4-944D-8DC702EA4543}", "IMSA Enhanced RMon Timing (pre-2019)", "1.0.0")>
Public Class ImsaEnhancedRMonitorProtocol3sectors : Inherits RMonitorProtocol

    ''' <summary>
    ''' Whether the pit lane spans the start-finish line. It starts True and is recomputed by each
    ''' $T message that has pit sectors, by comparing the pit entry and exit line characters. Only
    ''' the SFP case of $L reads it.
    ''' </summary>
    Dim myPitLaneDoesStraddleStartFinishLine As Boolean = True
    ''' <summary>
    ''' Line names at the ends of sectors one to three, in order. $L emits sector crossings only for
    ''' these and reads entries 0 to 2, so it needs at least three entries or its catch returns only
    ''' raw text; the LAP sector read uses them to rename sectors S1 to S3.
    ''' </summary>
    Dim myBoundarySectorList As New List(Of String)
    ''' <summary>
    ''' Every track sector read from the most recent $T message, in message order; the pit-lane walk
    ''' in $T indexes it by position and wraps from its end back to the start.
    ''' </summary>
    Dim tempTrackSectorList As New List(Of SectorInfo)
    ''' <summary>
    ''' Per car, the time of day of its latest $J passing, raised by 86400 when the clock wraps past
    ''' midnight; $G compares lap times against it and drops those that do not fit.
    ''' </summary>
    Dim myMostRecentSFElapsedTimes As Dictionary(Of String, Double)

#Region " General stuff "
    ''' <summary>
    ''' Returns the same GUID as the parser attribute on the class.
    ''' </summary>
    Protected Overrides Function GetProtocolID() As Guid
        Return Guid.Parse("{BE32A062-A0C2-45D4-944D-8DC702EA4543}")
    End Function

    ''' <summary>
    ''' Collects boundary line names from the connection options: each value under the keys S01, S02
    ''' or S03 is split on commas and every piece is appended, so one key can supply several names.
    ''' Other keys are ignored.
    ''' </summary>
    Public Sub New(ByVal anOptions As CommunicationInterfaceOptions)
        MyBase.New(False)
        myMostRecentSFElapsedTimes = New Dictionary(Of String, Double)
        For Each tempKey In anOptions.AdditionalConnectionInformation.Keys
            Select Case True
                Case tempKey = "S01", tempKey = "S02", tempKey = "S03"
                    Dim tempSectorSplit = anOptions.AdditionalConnectionInformation.Item(tempKey).Split(",")
                    For Each s In tempSectorSplit
                        myBoundarySectorList.Add(s)
                    Next
            End Select
        Next
    End Sub
#End Region

#Region " Process incoming strings "
    ''' <summary>
    ''' Splits one trimmed line on commas, keeping empty fields, and dispatches on the first field.
    ''' Returns Nothing for lines that do not start with $ and for some skipped $G and $J lines.
    ''' Otherwise most results begin with a RawTextMessage, and an exception inside a branch yields
    ''' only that raw message.
    ''' </summary>
    Protected Overrides Function ProcessIndividualString(ByVal aString As String) As BaseTimingMessage()
        aString = aString.Trim
        Dim tempSplit = aString.Split(","c.ToString, StringSplitOptions.None)
        If tempSplit.Count = 0 Then Return Nothing
        If tempSplit(0).Length < 1 Then Return Nothing
        If tempSplit(0)(0) <> "$" Then Return Nothing
        ' Any tag other than $J drops the pending SFT crossing, so a $J can only pair with an SFT
        ' crossing from the line directly before it.
        If tempSplit(0) <> "$J" Then myLastSftSectorMessage = Nothing
        Select Case tempSplit(0)
            Case "$A"
                ' $A fields used: 2 car number, 3 start number, 4 and 5 driver names, 6 status, 7
                ' class. With three to seven fields only a placeholder competitor with start
                ' number -999 and class Unknown is produced.
                If tempSplit.Count < 8 Then
                    If tempSplit.Count >= 3 Then
                        ' Competitor message with missing fields
                        Try
                            Dim tempCarNumber As String = tempSplit(2).Trim(""""c).Trim
                            ' Car numbers of four or more characters, or containing $, get only
                            ' the raw text back.
                            If Me.IsCarNumberValue(tempCarNumber) = False Then Return {New RawTextMessage(aString)}
                            Return {New RawTextMessage(aString), New CompetitorMessage(tempCarNumber, tempCarNumber, -999, eOverallCompStatus.RaceUnknown, "Unknown", "", "%^&*&^%")}
                        Catch ex As Exception
                            Return {New RawTextMessage(aString)}
                        End Try
                    Else
                        ' Competitor message with way too few fields
                        Return {New RawTextMessage(aString)}
                    End If
                End If
                Try
                    Dim tempCarNumber As String = tempSplit(2).Trim(""""c).Trim
                    If Me.IsCarNumberValue(tempCarNumber) = False Then Return {New RawTextMessage(aString)}
                    Dim tempStartNumber As Integer
                    ' An empty or non-numeric start field gives -1; the catch covers failed
                    ' conversions such as A12.
                    Try
                        If tempSplit(3) Is Nothing Then
                            tempStartNumber = -1
                        Else
                            If tempSplit(3).Length <= 0 Then
                                tempStartNumber = -1
                            Else
                                tempStartNumber = CType(tempSplit(3), Integer)
                            End If
                        End If
                    Catch ex As Exception
                        tempStartNumber = -1
                    End Try
                    Dim tempDriver1Name = tempSplit(4).Trim(""""c).Trim
                    Dim tempDriver2Name = tempSplit(5).Trim(""""c).Trim
                    ' A single name given in field 4 is moved to field 5, so the second name is
                    ' the one used; fields 4 and 5 as X and empty end with driver 2 = X and driver
                    ' 1 empty.
                    If tempDriver2Name = "" AndAlso tempDriver1Name <> "" Then
                        tempDriver2Name = tempDriver1Name
                        tempDriver1Name = ""
                    End If
                    Dim tempDriverList As New List(Of DriverMessage)
                    ' A driver message is made only for a non-empty second name when neither name
                    ' holds a slash. For a car in the pits it goes out flagged False now, and a
                    ' True-flagged copy is parked on the pit item so $L can emit it when the car
                    ' leaves.
                    If tempDriver1Name.Contains("/") = False AndAlso tempDriver2Name.Contains("/") = False AndAlso tempDriver2Name <> "" Then
                        If Me.IsCarInPits(tempCarNumber) = True Then
                            tempDriverList.Add(New DriverMessage("", tempDriver2Name, tempCarNumber, False))
                            Me.AddDriverMessageToCarItem(tempCarNumber, New DriverMessage("", tempDriver2Name, tempCarNumber, True))
                        Else
                            tempDriverList.Add(New DriverMessage("", tempDriver2Name, tempCarNumber, True))
                        End If
                    End If
                    Dim tempClassName = tempSplit(7)

                    Dim tempArraySize As Integer
                    tempArraySize = tempDriverList.Count

                    ' Slot 0 holds the raw text, slot 1 the competitor and slots 2 onward the
                    ' drivers; with one driver the array has three elements.
                    Dim tempBaseMessages(tempArraySize + 2 - 1) As BaseTimingMessage
                    Dim tempStatus As Integer = eOverallCompStatus.RaceUnknown
                    Dim tempStatusString As String = tempSplit(6).Trim(""""c).Trim
                    ' Only Ret, Retired and Excluded change the status; any other text leaves
                    ' RaceUnknown.
                    Select Case tempStatusString
                        Case "Ret"
                            tempStatus = eOverallCompStatus.Retired
                        Case "Retired"
                            tempStatus = eOverallCompStatus.Retired
                        Case "Excluded"
                            tempStatus = eOverallCompStatus.Excluded
                    End Select
                    tempBaseMessages(0) = New RawTextMessage(aString)
                    tempBaseMessages(1) = New CompetitorMessage(tempCarNumber, tempCarNumber, tempStartNumber, tempStatus, myCategoryAlias.GetCategoryDescription(tempClassName), "", "%^&*&^%")
                    For tempN = 0 To tempArraySize - 1
                        tempBaseMessages(tempN + 2) = tempDriverList(tempN)
                    Next
                    Return tempBaseMessages
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try
            ' $C: field 1 is the category ID and field 2 its name; fewer than three fields give
            ' raw text only.
            Case "$C"
                If tempSplit.Count < 3 Then
                    Return {New RawTextMessage(aString)}
                End If
                Try
                    Dim tempID As String = tempSplit(1)
                    Dim tempName As String = tempSplit(2).Trim(""""c).Trim

                    Dim tempClassDescription = myCategoryAlias.GetCategoryDescription(tempID, tempName)
                    ' The base class hands back messages held for this category ID. When there are
                    ' any, the result order is class information, raw text, then those messages;
                    ' otherwise raw text comes before class information.
                    Dim tempAdditionalMessages = HandleNewCategoryIDReceived(tempID)
                    If tempAdditionalMessages.Count > 0 Then
                        tempAdditionalMessages.Insert(0, New RawTextMessage(aString))
                        tempAdditionalMessages.Insert(0, New ClassInformationMessage(tempClassDescription, tempClassDescription))
                        Return tempAdditionalMessages.ToArray
                    End If
                    Return {New RawTextMessage(aString), New ClassInformationMessage(tempClassDescription, tempClassDescription)}

                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try
            ' $COMP fields used: 2 car number, 3 category ID, 4 and 5 names, 6 status, 7 class
            ' colour. With four to seven fields only a placeholder competitor carrying the
            ' category's description is sent.
            Case "$COMP"
                If tempSplit.Count < 8 Then
                    If tempSplit.Count >= 4 Then
                        ' Competitor message with missing fields
                        Try
                            Dim tempCarNumber As String = tempSplit(2).Trim(""""c).Trim
                            Dim tempCategoryID = tempSplit(3)
                            If Me.IsCarNumberValue(tempCarNumber) = False Then Return {New RawTextMessage(aString)}
                            Dim tempClassDescription = myCategoryAlias.GetCategoryDescription(tempCategoryID)
                            Return {New RawTextMessage(aString), New CompetitorMessage(tempCarNumber, tempCarNumber, -999, eOverallCompStatus.RaceUnknown, tempClassDescription, "", "%^&*&^%")}
                        Catch ex As Exception
                            Return {New RawTextMessage(aString)}
                        End Try
                    Else
                        ' Competitor message with way too few fields
                        Return {New RawTextMessage(aString)}
                    End If
                End If
                Try
                    Dim tempCarNumber As String = tempSplit(2).Trim(""""c).Trim
                    Dim tempCategoryID = tempSplit(3)
                    Dim tempStartNumber As String = tempSplit(4).Trim(""""c).Trim
                    Dim tempCustomerName As String = tempSplit(5).Trim(""""c).Trim
                    If Me.IsCarNumberValue(tempCarNumber) = False Then Return {New RawTextMessage(aString)}

                    ' As in $A, a lone name in field 4 is moved to field 5, and field 5 becomes
                    ' the driver name under the same slash and pit rules.
                    If tempCustomerName = "" AndAlso tempStartNumber <> "" Then
                        tempCustomerName = tempStartNumber
                        tempStartNumber = ""
                    End If
                    Dim tempDriverList As New List(Of DriverMessage)
                    Dim tempRetirementState As Integer = eOverallCompStatus.RaceUnknown
                    If tempStartNumber.Contains("/") = False AndAlso tempCustomerName.Contains("/") = False AndAlso tempCustomerName <> "" Then
                        If Me.IsCarInPits(tempCarNumber) = True Then
                            tempDriverList.Add(New DriverMessage("", tempCustomerName, tempCarNumber, False))
                            Me.AddDriverMessageToCarItem(tempCarNumber, New DriverMessage("", tempCustomerName, tempCarNumber, True))
                        Else
                            tempDriverList.Add(New DriverMessage("", tempCustomerName, tempCarNumber, True))
                        End If
                    End If

                    If tempSplit.Count >= 7 Then
                        Dim tempRetirementStatus = tempSplit(6).Trim(""""c).Trim
                        Select Case tempRetirementStatus
                            Case "Ret"
                                tempRetirementState = eOverallCompStatus.Retired
                            Case "Retired"
                                tempRetirementState = eOverallCompStatus.Retired
                            Case "Excluded"
                                tempRetirementState = eOverallCompStatus.Excluded
                        End Select
                    Else
                        tempRetirementState = eOverallCompStatus.RaceUnknown
                    End If

                    Dim tempClassColor As String = ""
                    If tempSplit.Count >= 7 Then
                        tempClassColor = tempSplit(7).Trim(""""c).Trim
                    End If

                    Dim tempArraySize As Integer = tempDriverList.Count
                    Dim tempBaseMessages(tempArraySize + 2 - 1) As BaseTimingMessage
                    tempBaseMessages(0) = New RawTextMessage(aString)

                    Dim catName As String = myCategoryAlias.GetCategoryDescription(tempCategoryID)
                    ' The start number is always -999 here; fields 4 and 5 only feed the driver
                    ' name.
                    tempBaseMessages(1) = New CompetitorMessage(tempCarNumber,
                                                                tempCarNumber,
                                                                -999,
                                                                tempRetirementState,
                                                                catName,
                                                                "",
                                                                tempClassColor)
                    ' When the category description comes back as Unknown, a clone of the
                    ' competitor is handed to the base class together with the raw category ID.
                    If catName = "Unknown" Then
                        Me.AddMessageToUnknownCatList(DirectCast(tempBaseMessages(1), CompetitorMessage).Clone, tempCategoryID)
                    End If
                    For n = 0 To tempArraySize - 1
                        tempBaseMessages(n + 2) = tempDriverList(n)
                    Next
                    Return tempBaseMessages
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try
            ' $G: field 2 car, field 3 lap number, field 4 lap time. Lap 0, an empty lap field and
            ' unreadable lap numbers return Nothing.
            Case "$G"
                If tempSplit.Count < 5 Then Return Nothing
                Try
                    Dim tempAC As String = tempSplit(2).Trim(""""c).Trim
                    If tempSplit(3) = "" Then Return Nothing
                    Dim tempLapNumber As Integer
                    If Integer.TryParse(tempSplit(3), tempLapNumber) Then
                        '' OK Lap number was read, let's go on
                        If tempLapNumber = 0 Then Return Nothing ' We don't care about the "in-lap-crossing-S-F" message
                    Else
                        Return Nothing
                    End If
                    Dim tempLaptimeDouble As Double = LapTimeStrings.ConvertTimeStringToDouble(tempSplit(4).Trim(""""c).Trim, CultureInfo.InvariantCulture)
                    Dim tempTimeOfDay As Double = -1
                    ' Lap times that do not fit the car's last $J time of day are dropped. A
                    ' stored 120 s with a 125 s lap fails the first test (120 < 124); a stored
                    ' 4000 s with a 300 s lap fails the second (3700 > 3600). Either way only raw
                    ' text returns.
                    If myMostRecentSFElapsedTimes.TryGetValue(tempAC, tempTimeOfDay) Then
                        If tempTimeOfDay < tempLaptimeDouble - 1 Then Return {New RawTextMessage(aString)}
                        If tempTimeOfDay - tempLaptimeDouble > 3600 Then Return {New RawTextMessage(aString)}
                    End If

                    ' Only a positive lap time produces an update; the position arguments are
                    ' passed as -1.
                    If tempLaptimeDouble > 0 Then
                        Return {New RawTextMessage(aString), New LaptimeResultsUpdateMessage(tempAC, tempLapNumber, -1, -1, -1, tempLaptimeDouble)}
                    End If
                    Return {New RawTextMessage(aString)}
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try
            Case "$I"
                Return {New RawTextMessage(aString)}
            ' $J: field 1 car, field 2 elapsed time, field 3 time of day.
            Case "$J"
                If tempSplit.Count < 4 Then Return Nothing
                '' $J,enterprise,03000000,46799.4797130955,"3:44:50"
                ' Example  $J,G-16,01000000,352914.219958715,"98:02:34"
                Try
                    Dim tempCarId As String = tempSplit(1).Trim(""""c).Trim
                    Dim tempElapsedTimeOfDay As Double = LapTimeStrings.ConvertTimeStringToDouble((tempSplit(2).Trim(""""c)), CultureInfo.InvariantCulture)
                    Dim tempTimeOfDay As Double = LapTimeStrings.ConvertTimeStringToDouble((tempSplit(3).Trim(""""c)), CultureInfo.InvariantCulture)
                    Dim tempHeartbeat As HeartbeatMessage = Nothing

                    ' A non-positive time of day skips the per-car store and any heartbeat, but
                    ' the crossing message is still sent.
                    If tempTimeOfDay > 0 Then
                        If Me.myMostRecentSFElapsedTimes.ContainsKey(tempCarId) Then
                            ' Midnight wrap: a stored 86390 and a new 5 differ by 86385, more than
                            ' 86000, so the new time is kept as 86405 and stays ahead of the
                            ' earlier one.
                            If Me.myMostRecentSFElapsedTimes(tempCarId) - tempTimeOfDay > 86000 Then tempTimeOfDay += 86400
                            Me.myMostRecentSFElapsedTimes(tempCarId) = tempTimeOfDay
                        Else
                            Me.myMostRecentSFElapsedTimes.Add(tempCarId, tempTimeOfDay)
                        End If

                        ' When the car in this $J is the car that just crossed SFT in $L, a
                        ' heartbeat with status SessionStopped is sent carrying both times. The
                        ' pending crossing is then cleared so it is used once.
                        If myLastSftSectorMessage IsNot Nothing AndAlso myLastSftSectorMessage.CarId = tempCarId Then
                            tempHeartbeat = New HeartbeatMessage(Enums.eTrackStatus.SessionStopped, -1, -1, tempTimeOfDay, myLastSftSectorMessage.TimeOfDay)
                            Me.myLastSftSectorMessage = Nothing
                        End If
                    End If

                    Dim tempMessageList As New List(Of BaseTimingMessage)
                    tempMessageList.Add(New RawTextMessage(aString))
                    If tempHeartbeat IsNot Nothing Then
                        tempMessageList.Add(tempHeartbeat)
                    End If
                    ' Every accepted $J ends with a crossing message that carries the car's
                    ' current pit state.
                    tempMessageList.Add(New BasicTimeCrossingMessage(tempCarId, tempElapsedTimeOfDay, tempTimeOfDay, Me.IsCarInPits(tempCarId), False))
                    Return tempMessageList.ToArray
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try
            ' $L: field 1 car, field 2 a loop code whose first character must be P or T and whose
            ' second character is the line name, field 3 a pit flag, field 5 the crossing time.
            Case "$L"
                If tempSplit.Count < 6 Then Return {New RawTextMessage(aString)}
                Try
                    Dim tempStringBuilder As New List(Of BaseTimingMessage)
                    tempStringBuilder.Add(New RawTextMessage(aString))
                    Dim tempCarNumber As String = tempSplit(1).Trim(""""c).Trim
                    Dim tempSectorFlag As String = CChar(tempSplit(2).Trim(""""c).Trim()(1))
                    If CChar(tempSplit(2).Trim(""""c).Trim()(0)) <> "P" AndAlso CChar(tempSplit(2).Trim(""""c).Trim()(0)) <> "T" Then Return tempStringBuilder.ToArray
                    Dim tempPITFlag = tempSplit(3).Trim(""""c).Trim
                    Dim tempLinecrossingTime As Double = LapTimeStrings.ConvertTimeStringToDouble(tempSplit(5).Trim(""""c).Trim, CultureInfo.InvariantCulture)
                    ' Negative times and Double.MaxValue stop processing after the raw text.
                    If (tempLinecrossingTime < 0) OrElse (tempLinecrossingTime = Double.MaxValue) Then Return tempStringBuilder.ToArray

                    ' Every crossing time is stored per car and line, including crossings not
                    ' counted as lapping, so a later speed-sector exit can find the start-line
                    ' time.
                    If myCars.ContainsKey(tempCarNumber) = False Then
                        myCars.Add(tempCarNumber, New Car)
                    End If
                    If myCars(tempCarNumber).MostRecentSessionTimes.ContainsKey(tempSectorFlag) = False Then
                        myCars(tempCarNumber).MostRecentSessionTimes.Add(tempSectorFlag, tempLinecrossingTime)
                    Else
                        myCars(tempCarNumber).MostRecentSessionTimes(tempSectorFlag) = tempLinecrossingTime
                    End If

                    ' When this line ends a speed sector whose start line the car has already
                    ' crossed, speed is sector length in metres over elapsed seconds, times 3.6.
                    ' For 131 m in 2.5 s that is 52.4 m/s, or 188.64 km/h. Without a stored
                    ' start-line time there is no estimate.
                    If Me.speedTrapExitNames.Contains(tempSectorFlag) = True Then
                        '' if this is the end of a speed sector, we can possibly calculate an 'estimated speed trap speed' 
                        For Each aSector In speedSectorList
                            If aSector.EndTimeLine = tempSectorFlag Then
                                If myCars(tempCarNumber).MostRecentSessionTimes.ContainsKey(aSector.StartTimeLine) Then
                                    Dim speedSectorLength As Double = aSector.SectorLength
                                    Dim elapsedSectorTime As Double = tempLinecrossingTime - myCars(tempCarNumber).MostRecentSessionTimes(aSector.StartTimeLine)
                                    Dim speed As Double = speedSectorLength / elapsedSectorTime * 3.6    'convert to km/h
                                    Dim estimatedSpeedTrapMessage As New SpeedTrapCrossingMessage(tempCarNumber, aSector.SectorName, speed, -1, -1, tempLinecrossingTime, True)
                                    tempStringBuilder.Add(estimatedSpeedTrapMessage)
                                End If
                            End If
                        Next
                    End If

                    Dim tempPitOutMessage As PitOutMessage = Nothing
                    Dim tempDriverMessage As DriverMessage = Nothing
                    ' HandleLineCrossing decides whether this crossing is on a different line from
                    ' the car's last lapping crossing; everything after the early return below
                    ' applies only to such crossings.
                    Dim tempCarIsLapping As Boolean = Me.HandleLineCrossing(tempCarNumber, tempSplit(2).Trim(""""c).Trim, tempLinecrossingTime)
                    ' A non-lapping crossing only updates pit state. POP takes a car out of the
                    ' pits and sends any parked driver message before the pit-out; PIP puts a car
                    ' that is not yet in the pits in and sends pit-in. The method then returns.
                    If tempCarIsLapping = False Then
                        If tempPITFlag = "POP" Then
                            If Me.IsCarInPits(tempCarNumber) = True Then
                                Dim tempCarItem = Me.HandleCarLeavePits(tempCarNumber)
                                If tempCarItem IsNot Nothing Then
                                    tempDriverMessage = tempCarItem.DriverMessage
                                    tempPitOutMessage = New PitOutMessage(tempCarNumber, -1, -1, tempLinecrossingTime)
                                    If tempDriverMessage IsNot Nothing Then tempStringBuilder.Add(tempDriverMessage)
                                    tempStringBuilder.Add(tempPitOutMessage)
                                End If
                            End If
                        ElseIf tempPITFlag = "PIP" Then
                            If Me.IsCarInPits(tempCarNumber) = False Then
                                Me.HandleCarEnterPits(tempCarNumber)
                                Dim pitInMessage As New PitInMessage(tempCarNumber, -1, tempLinecrossingTime)
                                tempStringBuilder.Add(pitInMessage)
                            End If


                        End If
                        Return tempStringBuilder.ToArray
                    End If

                    Dim carLaps As Boolean = False

                    Dim pitSFOut As Boolean = False
                    Dim pitSFIn As Boolean = False


                    ' Pit-flag handling is skipped once the track is Finished or while myRaceTime
                    ' is Double.MaxValue; the crossing is then still reported, with carLaps False.
                    If Me.LastTrackStatus <> Enums.eTrackStatus.Finished AndAlso myRaceTime <> Double.MaxValue Then
                        Select Case tempPITFlag
                            ' SFP counts as a lap. With a non-caution track and a pit lane that
                            ' spans the start-finish line, a car not yet in the pits is put in the
                            ' pits here.
                            Case "SFP"
                                pitSFOut = True
                                pitSFIn = False
                                carLaps = True

                                ' We are NOT in the pit, so the car should be getting into the pit lane...
                                If Me.IsCarInPits(tempCarNumber) = False AndAlso Me.LastTrackStatus <> Enums.eTrackStatus.Caution AndAlso Me.myPitLaneDoesStraddleStartFinishLine = True Then
                                    '' Special handling for the short mosport pit lane... they get a PIP sent at S-F if track is green
                                    Me.HandleCarEnterPits(tempCarNumber)
                                    Dim pitInMessage As New PitInMessage(tempCarNumber, -1, tempLinecrossingTime)
                                    tempStringBuilder.Add(pitInMessage)
                                End If
                            Case "PIP"
                                ' PIP and POP act only once myRaceTime is positive.
                                If myRaceTime > 0 Then
                                    pitSFOut = True
                                    pitSFIn = True
                                    Me.HandleCarEnterPits(tempCarNumber)
                                    Dim pitInMessage As New PitInMessage(tempCarNumber, -1, tempLinecrossingTime)
                                    tempStringBuilder.Add(pitInMessage)
                                End If
                            Case "POP"
                                If myRaceTime > 0 Then
                                    pitSFOut = True
                                    pitSFIn = False
                                    ' The pit-out message is added later, after the safety car
                                    ' check, and the parked driver message is added after the
                                    ' sector crossing.
                                    Dim tempCarItem = Me.HandleCarLeavePits(tempCarNumber)
                                    If tempCarItem IsNot Nothing Then
                                        tempDriverMessage = tempCarItem.DriverMessage
                                        tempPitOutMessage = New PitOutMessage(tempCarNumber, -1, -1, tempLinecrossingTime)
                                    End If
                                End If
                            ' SFT counts as a lap and takes the car out of the pits if it was in.
                            ' It is also remembered so the next line, if it is a $J for the same
                            ' car, can build a heartbeat.
                            Case "SFT"
                                carLaps = True
                                If Me.IsCarInPits(tempCarNumber) Then
                                    Dim tempSftCarItem = Me.HandleCarLeavePits(tempCarNumber)
                                    If tempSftCarItem IsNot Nothing Then tempDriverMessage = tempSftCarItem.DriverMessage
                                    tempPitOutMessage = New PitOutMessage(tempCarNumber, -1, -1, tempLinecrossingTime)
                                End If

                                myLastSftSectorMessage = New LastSftSectorMessage() With {.CarId = tempCarNumber, .TimeOfDay = tempLinecrossingTime}
                            Case Else
                                pitSFOut = False
                                pitSFIn = False
                        End Select
                    End If

                    ' Safety car numbers (SC followed by a digit) are reported as safety car crossings only
                    If tempCarNumber.Length >= 3 Then
                        If tempCarNumber(0) = "S" And tempCarNumber(1) = "C" And Char.IsNumber(tempCarNumber(2)) Then
                            ' Only the safety-car message is returned, so the raw text, speed
                            ' estimates and any pit-in message built above are not sent.
                            Return {New SafetyCarMessage(tempCarNumber, tempSectorFlag, Double.MaxValue, tempLinecrossingTime, pitSFOut, pitSFIn)}
                        End If
                    End If

                    ' Output order on this path: raw text, speed estimates, pit-in, pit-out,
                    ' sector crossing, driver message.
                    If tempPitOutMessage IsNot Nothing Then tempStringBuilder.Add(tempPitOutMessage)

                    ' Sector crossings go out only on the three boundary lines. The flag is one
                    ' character, so a boundary name must be a single character to match.
                    If tempSectorFlag = myBoundarySectorList.Item(0) Or tempSectorFlag = myBoundarySectorList.Item(1) Or tempSectorFlag = myBoundarySectorList.Item(2) Then
                        tempStringBuilder.Add(New AdvSectorTimeLineCrossing(tempCarNumber, tempSectorFlag, tempLinecrossingTime, -1, carLaps, Double.MaxValue, False))
                    End If

                    If tempDriverMessage IsNot Nothing Then tempStringBuilder.Add(tempDriverMessage)
                    Return tempStringBuilder.ToArray
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try
            ' $T carries the whole track layout: field 1 name, field 3 length, field 4 number.
            ' From field 5 on come groups of four fields (sector name, start line, end line,
            ' length), split into lap, pit and speed lists by marker fields.
            Case "$T"
                Try
                    Dim sectorName = tempSplit(1).Trim(""""c).Trim
                    Dim sectorLength = StringFunctions.ParseStringAsDouble(tempSplit(3).Trim(""""c).Trim)
                    ' An unreadable length gives -1. A value under 10 is taken as miles, so 3.4
                    ' becomes about 5471.77 m.
                    If Double.IsNaN(sectorLength) Then
                        sectorLength = -1
                    ElseIf sectorLength < 10 Then
                        sectorLength = ConvertMilesToMeters(sectorLength)
                    End If
                    Dim sectorNumber As Integer
                    If Integer.TryParse(tempSplit(4).Trim, sectorNumber) = False Then sectorNumber = -1

                    Dim index As Integer = 5
                    ' Lap sectors run up to the field containing LAP. The group starting there
                    ' supplies the start-finish line, and index then skips past it. Pit sectors
                    ' run to the field containing SP, and every remaining group becomes a speed
                    ' sector. index is passed ByRef, so each read continues where the last one
                    ' stopped.
                    Dim lapSectorList = Me.ReadInListOfSectors(tempSplit, index, "LAP")
                    Dim startLine = Me.ReadInSectorString(tempSplit, index).EndTimeLine
                    index = index + 4
                    Dim pitSectorList = Me.ReadInListOfSectors(tempSplit, index, "SP")
                    Me.speedSectorList = Me.ReadInListOfSectors(tempSplit, index, "")

                    ' A speed trap is added only if its name is not already in speedTrapList. Its
                    ' number is the count of traps added in this message so far, starting at 0.
                    ' Entry and exit line names are appended for every speed sector, including
                    ' repeats.
                    Dim counter As Integer = 0
                    For Each aSector In Me.speedSectorList
                        Dim st As New SpeedTrapInfo(aSector.SectorName, counter)
                        Dim addNewSpeedTrap As Boolean = True
                        For Each tempST In Me.speedTrapList
                            If tempST.SpeedTrapName = st.SpeedTrapName Then addNewSpeedTrap = False
                        Next
                        If addNewSpeedTrap = True Then
                            counter = counter + 1
                            Me.speedTrapList.Add(st)
                        End If
                        Me.speedTrapEntriesNames.Add(aSector.StartTimeLine)
                        Me.speedTrapExitNames.Add(aSector.EndTimeLine)
                    Next

                    Dim pitStart As Char
                    Dim pitEnd As Char
                    ' Pit entry is the start line of the first pit sector and pit exit the end
                    ' line of the last. Entry greater than exit as characters means the lane wraps
                    ' past start-finish, for example entry 4 and exit 2.
                    If pitSectorList.Count > 0 Then
                        pitStart = CChar(pitSectorList(0).StartTimeLine)
                        pitEnd = CChar(pitSectorList(pitSectorList.Count - 1).EndTimeLine)
                        If pitStart > pitEnd Then
                            Me.myPitLaneDoesStraddleStartFinishLine = True
                        Else
                            Me.myPitLaneDoesStraddleStartFinishLine = False
                        End If


                        ' Lap sectors ending at pit entry are marked to block bests on in-laps,
                        ' and those starting at pit exit to block bests on out-laps.
                        For Each toRemove In lapSectorList
                            If toRemove.EndTimeLine = pitStart Then
                                toRemove.BlockBestOnInLap = True
                            End If
                            If toRemove.StartTimeLine = pitEnd Then
                                toRemove.BlockBestOnOutLap = True
                            End If
                        Next
                    End If

                    'Refine the sectors so that the relevant SFP circuits are recorded.
                    Dim tempStartCount As Integer = 0
                    Dim tempCounterPit As Integer = 1
                    Dim boundStartFound As Boolean = True
                    ' Finds the first track sector that starts at the pit entry line.
                    While boundStartFound = True And tempStartCount < Me.tempTrackSectorList.Count
                        If Me.tempTrackSectorList(tempStartCount).StartTimeLine = pitStart Then
                            boundStartFound = False
                        Else
                            tempStartCount += 1
                        End If
                    End While
                    'If the front straight/previous seciton is not found, then just assume the second to the last.
                    If boundStartFound = True Then tempStartCount = Me.tempTrackSectorList.Count - 2
                    boundStartFound = True

                    'Rebuild the list assuming that the start of the SFP pit lane 
                    If pitSectorList.Count > 0 Then
                        ' The pit list read from the message is replaced by copies of the track
                        ' sectors from pit entry to pit exit, named PIT1, PIT2 and so on. With
                        ' track sectors 1→2, 2→3, 3→4, 4→1, entry 4 and exit 2, the walk starts at
                        ' 4→1 (PIT1), wraps to 1→2 (PIT2) and stops.
                        pitSectorList.Clear()

                        ' This walk ends when some track sector ends at the pit exit line, or once
                        ' every track sector has been visited. It starts at the sector that begins
                        ' at the pit entry line and wraps from the last index back to 0.
                        While boundStartFound = True And tempCounterPit <= Me.tempTrackSectorList.Count

                            If Me.tempTrackSectorList(tempStartCount).EndTimeLine = pitEnd Then
                                boundStartFound = False
                            End If

                            pitSectorList.Add(New SectorInfo("PIT" & tempCounterPit,
                                                                 Me.tempTrackSectorList(tempStartCount).StartTimeLine,
                                                                 Me.tempTrackSectorList(tempStartCount).EndTimeLine,
                                                                 Me.tempTrackSectorList(tempStartCount).SectorLength, True, True))

                            tempCounterPit += 1

                            If tempStartCount < Me.tempTrackSectorList.Count - 1 Then
                                tempStartCount += 1
                            Else
                                tempStartCount = 0
                            End If
                        End While
                    End If


                    ' Lap, pit and speed-trap lists go out together with the name, length, number
                    ' and start-finish line parsed above.
                    Return {New RawTextMessage(aString),
                        New AdvTrackInformationMessage(lapSectorList,
                                                       pitSectorList,
                                                       New List(Of SectorInfo),
                                                       speedTrapList,
                                                       New List(Of SectorInfo),
                                                        sectorName,
                                                        sectorLength,
                                                        sectorNumber,
                                                        startLine,
                                                        False)}
                Catch ex As Exception
                    Return {New RawTextMessage(aString)}
                End Try
            Case Else
                ' Tags not handled here, including unknown ones, go to the base RMonitorProtocol.
                Return MyBase.ProcessIndividualString(aString)
        End Select
    End Function
    ''' <summary>
    ''' Replaces the boundary list with the caller's own list object, so changes the caller makes
    ''' later are seen here; $L needs at least three entries in it.
    ''' </summary>
    Public Sub AddSectorBoundaries(ByVal aSectorBoundaryList As List(Of String))
        myBoundarySectorList = aSectorBoundaryList
    End Sub

    ''' <summary>
    ''' Accepts up to three characters without a $, such as 12A; 1234 and $5 are refused. An empty
    ''' string passes.
    ''' </summary>
    Private Function IsCarNumberValue(ByVal aCarNumber As String) As Boolean
        If aCarNumber.Length >= 4 OrElse aCarNumber.Contains("$") Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' After the base reset, clears pit occupants, held unknown-category competitors and
    ''' start-finish times. Per-car line times, lapping records and speed-trap lists are kept.
    ''' </summary>
    Protected Overrides Sub HandleNewSession()
        MyBase.HandleNewSession()
        Me.myListOfUnkownCategoryContainers.Clear()
        myListOfCarsInPits.Clear()
        myMostRecentSFElapsedTimes.Clear()
    End Sub


#Region " Sector info "

    ''' <summary>
    ''' Reads four-field sector groups starting at counter and advances counter by 4 per group
    ''' through the ByRef argument. An empty marker or SPI reads to the end of the line. LAP
    ''' rebuilds tempTrackSectorList and stops at a field containing LAP. Any other marker stops at
    ''' the first field containing it. The empty, SPI and LAP readings also add to
    ''' tempTrackSectorList.
    ''' </summary>
    Private Function ReadInListOfSectors(ByVal line() As String, ByRef counter As Integer, ByVal boundarySectorNameSubString As String) As List(Of SectorInfo)
        '$T,1,LAP,18,S1,ENT_00,111,END_00, 5111
        '    TRACK INFORMATION  - BASIC -
        '    COUNTING COLUMNS START AT '1'
        '    COLUMN 1 = $T
        '    COLUMN 2 = TRACK (1) OR COURSE (0)
        '    COLUMN 3 = LAP OR SPEED
        '    COLUMN 4 = TOTAL NUMBER OF SECTORS IN THAT LIST
        '    COLUMN 5 = SECTOR NAME
        '    COLUMN 6 = START LINE NAME
        '    COLUMN 7 = LINE TYPE '1'
        '    COLUMN 8 = END LINE NAME
        '    COLUMN 9 = LINE TYPE '1'
        '    COLUMN 10 = SECTOR LENGTH IN DISTANCE UNITS (METERS OR FEET) - DEPENDS ON $J MESSAGE
        '    COLUMN 11 = SPEED TRAP NAME OR NULL
        '    COLUMN 12 = SECTOR TYPE "SECTOR"/"SCORING"-"SPEED TRAP"
        Dim tempSectorList As New List(Of SectorInfo)

        ' Count on a string is its character count, so this tests for an empty marker.
        If boundarySectorNameSubString.Count = 0 Then
            ' Read in ALL the sectors.. thank god for simple protocols...
            Do Until counter >= line.Count
                Dim tempSector = Me.ReadInSectorString(line, counter)
                tempSectorList.Add(tempSector)
                Me.tempTrackSectorList.Add(tempSector)
                counter = counter + 4
            Loop
        Else
            Select Case boundarySectorNameSubString
                Case "LAP"
                    ' LAP is the first list read in a $T message, so it resets the track list that
                    ' later reads append to.
                    Me.tempTrackSectorList.Clear()
                    While line(counter).Trim(""""c).Trim.Contains(boundarySectorNameSubString) = False
                        Dim tempCurrent = line(counter).Trim(""""c).Trim

                        Dim tempSector = Me.ReadInSectorString(line, counter)

                        ''TRY to parse the sector information so that it is following the sector convention of the amateur ones.
                        Me.tempTrackSectorList.Add(tempSector)
                        If myBoundarySectorList.Count > 2 Then
                            If tempSector.EndTimeLine = Me.myBoundarySectorList(0) Then
                                tempSector.StartTimeLine = "1"
                                tempSector.SectorName = "S1"
                                tempSectorList.Add(tempSector)
                            ElseIf tempSector.EndTimeLine = Me.myBoundarySectorList(1) Then
                                tempSector.StartTimeLine = myBoundarySectorList(0)
                                tempSector.SectorName = "S2"
                                tempSectorList.Add(tempSector)
                            ElseIf tempSector.EndTimeLine = myBoundarySectorList(2) Then
                                tempSector.StartTimeLine = myBoundarySectorList(1)
                                tempSector.SectorName = "S3"
                                tempSectorList.Add(tempSector)
                            End If
                        End If
                        counter = counter + 4
                    End While
                Case "SPI"
                    Do Until counter >= line.Count
                        Dim tempSector = Me.ReadInSectorString(line, counter)
                        tempSectorList.Add(tempSector)
                        Me.tempTrackSectorList.Add(tempSector)
                        counter = counter + 4
                    Loop
                Case Else
                    Do Until line(counter).Trim(""""c).Trim.Contains(boundarySectorNameSubString)
                        tempSectorList.Add(Me.ReadInSectorString(line, counter))
                        counter = counter + 4
                    Loop
            End Select
        End If
        Return tempSectorList
    End Function
    ''' <summary>
    ''' Builds one sector from the four fields at counter. S0 in the name becomes S, so S03 gives
    ''' S3. The start and end lines keep only the second character of their fields, so a field
    ''' shorter than two characters throws.
    ''' </summary>
    Private Function ReadInSectorString(ByVal line() As String, ByVal counter As Integer) As SectorInfo
        Dim sectorName = line(counter).Trim(""""c).Trim
        sectorName = sectorName.Replace("S0", "S")
        Dim sectorNumber = sectorName.Substring(1)
        Dim startTimeline As String = line(counter + 1).Trim(""""c).Trim()(1)
        Dim endTimeLine As String = line(counter + 2).Trim(""""c).Trim()(1)
        Dim sectorLen As Integer
        Dim sectorLenValue As Double
        ' A length that is not a number becomes -1. A number is taken as inches
        ' and rounded to meters; for example, 5157 inches becomes 131.
        If Double.TryParse(line(counter + 3).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, sectorLenValue) = False Then
            sectorLen = -1
        Else
            sectorLen = CInt(Me.ConvertInchesToMeters(sectorLenValue))
        End If

        Return New SectorInfo(sectorName, startTimeline, endTimeLine, sectorLen, False, False)
    End Function
#End Region


    ''' <summary>
    ''' This protocol sends nothing on startup.
    ''' </summary>
    Protected Overrides Function GetInitializationMessages() As BaseTimingMessage()
        Return Nothing
    End Function


#End Region

#Region " Car management "

    ''' <summary>
    ''' This method never adds a second entry for a car that is already in the pits.
    ''' </summary>
    Private Sub HandleCarEnterPits(ByVal anID As String)
        If Me.IsCarInPits(anID) = True Then Exit Sub
        Me.myListOfCarsInPits.Add(New CarInPitsItem(anID))
    End Sub
    Private Function IsCarInPits(ByVal anID As String) As Boolean
        For Each tempString In Me.myListOfCarsInPits
            If tempString.CarID = anID Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Stores the parked driver message on the car's pit entry; a car not in the pits gets nothing
    ''' stored.
    ''' </summary>
    Private Sub AddDriverMessageToCarItem(ByVal anID As String, ByVal aDriverMessage As DriverMessage)
        For Each tempCarItem In Me.myListOfCarsInPits
            If tempCarItem.CarID = anID Then
                tempCarItem.DriverMessage = aDriverMessage
            End If
        Next
    End Sub
    ''' <summary>
    ''' Removes and returns the car's pit entry, searching from the end. Returns Nothing when the
    ''' car is not in the pits, and the POP branches then send no pit-out.
    ''' </summary>
    Private Function HandleCarLeavePits(ByVal anID As String) As CarInPitsItem
        For n = Me.myListOfCarsInPits.Count - 1 To 0 Step -1
            If Me.myListOfCarsInPits.Item(n).CarID = anID Then
                Dim tempItem = Me.myListOfCarsInPits.Item(n)
                Me.myListOfCarsInPits.RemoveAt(n)
                Return tempItem
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Get-or-create: a new car starts with an empty LineID and time -1, which HandleLineCrossing
    ''' reads as having no recorded line yet.
    ''' </summary>
    Private Function GetSectorCrossingRecordKeeper(ByVal aCarID As String) As SectorCrossingRecordKeeper
        For Each tempItem In Me.myListOfSectorCrossingRecordKeeper
            If tempItem.CarID = aCarID Then Return tempItem
        Next
        Dim tempNewItem As New SectorCrossingRecordKeeper With {.CarID = aCarID, .LineID = "", .LastTimeOfLineCrossing = -1}
        Me.myListOfSectorCrossingRecordKeeper.Add(tempNewItem)
        Return tempNewItem
    End Function

#End Region

#Region " Keeping track of whether we have crossed the same line before "
    ''' <summary>
    ''' Returns True when the crossing counts as lapping. That requires a recorded line, both IDs
    ''' longer than one character, IDs that differ after the first character, and a time that is
    ''' later or more than 300 s earlier (10 after 86390 qualifies). P1 at 100 followed by T2 at 130
    ''' gives True and stores T2/130; P2 at 140 then gives False. The very first crossing only
    ''' stores its ID, not its time, and returns False.
    ''' </summary>
    Protected Function HandleLineCrossing(ByVal aCarID As String, ByVal aLineID As String, ByVal aCrossingTime As Double) As Boolean
        Dim sCR As SectorCrossingRecordKeeper = Me.GetSectorCrossingRecordKeeper(aCarID)
        If sCR.LineID <> "" Then
            If sCR.LineID.Count > 1 Then
                If aLineID.Count > 1 Then
                    If sCR.LineID.Substring(1) <> aLineID.Substring(1) Then
                        '' Potential lapping crossing
                        If aCrossingTime > sCR.LastTimeOfLineCrossing OrElse (aCrossingTime + 300 < sCR.LastTimeOfLineCrossing) Then
                            '' Yes, lapping crossing
                            sCR.LineID = aLineID
                            sCR.LastTimeOfLineCrossing = aCrossingTime
                            Return True
                        End If
                    End If
                End If
            End If
        End If
        If sCR.LineID = "" Then
            '' We set the first line crossing we get
            sCR.LineID = aLineID
            Return False
        End If
        '' We have NOT recognized this msg as a lapping crossing
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Statute mile in metres; 2.5 gives 4023.36.
    ''' </summary>
    Public Shared Function ConvertMilesToMeters(ByVal miles As Double) As Double
        Return miles * 1609.344
    End Function
    ''' <summary>
    ''' Inch in metres; the result stays a Double, and ReadInSectorString rounds it.
    ''' </summary>
    Public Shared Function ConvertInchesToMeters(ByVal inches As Double) As Double
        Return inches * 0.0254
    End Function

    ''' <summary>
    ''' Per car number, the latest $L crossing time on each line flag; an entry is created at the
    ''' car's first crossing.
    ''' </summary>
    Private myCars As New Dictionary(Of String, Car)
    Private Class Car
        Public Property CarId As String
        Public MostRecentSessionTimes As New Dictionary(Of String, Double)
    End Class

    ''' <summary>
    ''' The last SFT crossing from $L, cleared by any line other than $J or once a heartbeat has
    ''' been built from it.
    ''' </summary>
    Private myLastSftSectorMessage As LastSftSectorMessage = Nothing
    Private Class LastSftSectorMessage
        Public Property CarId As String
        Public Property TimeOfDay As Double
    End Class

    ''' <summary>
    ''' Speed-trap state built by $T messages: the unique traps, plus the entry and exit line names
    ''' of every speed sector. $L checks the exit names to decide when to estimate a speed.
    ''' </summary>
    Private ReadOnly speedTrapList As New List(Of SpeedTrapInfo)
    Private ReadOnly speedTrapEntriesNames As New List(Of String)
    Private ReadOnly speedTrapExitNames As New List(Of String)
    ''' <summary>
    ''' Speed sectors from the latest $T, replaced each time; $L matches their end lines against the
    ''' crossing flag.
    ''' </summary>
    Private speedSectorList As New List(Of SectorInfo)

    ''' <summary>
    ''' Cars currently in the pits, each with an optional driver message parked until the car
    ''' leaves.
    ''' </summary>
    Protected myListOfCarsInPits As New List(Of CarInPitsItem)
    Protected Class CarInPitsItem
        Public Property CarID As String
        Public Property DriverMessage As DriverMessage
        Public Sub New(ByVal aCarID As String)
            Me.CarID = aCarID
        End Sub
    End Class
    ''' <summary>
    ''' Per car, the line ID and time of the last crossing that HandleLineCrossing accepted as
    ''' lapping.
    ''' </summary>
    Private myListOfSectorCrossingRecordKeeper As New List(Of SectorCrossingRecordKeeper)
    Protected Class SectorCrossingRecordKeeper
        Public Property CarID As String
        Public Property LineID As String
        Public Property LastTimeOfLineCrossing As Double
    End Class
End Class
