' Turns pipe-delimited timing lines into timing messages for live socket feeds, database replay
' and text-file replay. A line is only read if its first field starts with "!@[" and its second
' field has six characters; the sixth character picks the record kind: track status, competitor
' data, line passings or lap data. Track records set a shared anchor that pairs session time with
' time of day, and later passing records use it to convert their times. Lap records go to per-car
' records that keep state between lines so repeats can be dropped. ParseFile sends lines through
' ProcessStream one at a time in file order, so this shared state builds up the same way it does
' on a live feed.
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.IO

<TSMessageParser("{E33242A2-9FB0-4956-97BA-9F1469A66BE0}", "Natsoft", "1.0.0")>
Public Class NatSoftProtocol
    Implements ISocketTSMessageParser, IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser

    Private myReplayTimer As Timers.Timer
    ''' <summary>
    ''' Double.MaxValue means no anchor has been set yet. Both values are set together from the same
    ''' track record.
    ''' </summary>
    Private myLastSessionTime As Double = Double.MaxValue, myLastTimeOfDay As Double = Double.MaxValue
    ''' <summary>
    ''' Per-car state for lap records, kept for the whole life of the parser and looked up by car ID
    ''' through GetCarRecord.
    ''' </summary>
    Private myCars As New List(Of CarRecord)

#Region "Private Methods"
    ''' <summary>
    ''' Adds the time elapsed since the anchored time of day to the anchored session time. For
    ''' example, an anchor of session 300 at time of day 36000, given 36090, yields 390. It returns
    ''' Double.MaxValue until a track record has set both anchors.
    ''' </summary>
    Private Function GetSessionTimeFromTimeOfDay(aTimeOfDay As Double) As Double
        If myLastSessionTime = Double.MaxValue OrElse myLastTimeOfDay = Double.MaxValue Then
            Return Double.MaxValue
        End If
        Dim timeDifference As Double = aTimeOfDay - myLastTimeOfDay
        Return myLastSessionTime + timeDifference
    End Function

    ''' <summary>
    ''' Returns Nothing for lines that are not records at all. When the kind is known but the line
    ''' is too short, it returns only the raw message.
    ''' </summary>
    Protected Function ProcessIndividualString(aString As String) _
        As BaseTimingMessage()

        aString = aString.Trim
        Dim theData() As String = aString.Split("|"c)
        ' Blank or unrelated lines split into two fields or fewer, so they are ignored here.
        If theData.Count <= 2 Then Return Nothing
        If Not theData(0).StartsWith("!@[") Or theData(1).Count <> 6 Then Return Nothing

        Select Case theData(1)(5)
            Case "T" 'Track
                Dim theRawMessage As RawTextMessage = New RawTextMessage(aString)
                ' Fields used: 2 is the event name, 3 the time of day, 4 the session time, 6 the
                ' flag letter, 8 the time remaining, 9 the flag number and 10 an optional name
                ' prefix.
                If theData.Count >= 10 Then
                    Dim theColor As eTrackStatus
                    Select Case theData(6)
                        Case "W"
                            theColor = eTrackStatus.White
                        Case "S"
                            theColor = eTrackStatus.Green
                        Case "Y"
                            theColor = eTrackStatus.Yellow
                        Case "R"
                            theColor = eTrackStatus.Red
                        ' Both "C" and "E" map to a full-course yellow, and any unknown letter
                        ' falls back to white.
                        Case "C", "E" 'Caution
                            theColor = eTrackStatus.Full_Course_Yellow
                        Case Else
                            theColor = eTrackStatus.White
                    End Select
                    Dim theFlagNumber As Integer = -1
                    If Not Integer.TryParse(theData(9), theFlagNumber) Then
                        theFlagNumber = -1
                    End If

                    Dim theTimeRemaining As Double = LapTimeStrings.ConvertTimeStringToDouble(theData(8))
                    Dim theSessionTime As Double = LapTimeStrings.ConvertTimeStringToDouble(theData(4))
                    Dim theTimeOfDay As Double = LapTimeStrings.ConvertTimeStringToDouble(theData(3))
                    ' The anchor moves only when both times are positive and both differ from the
                    ' stored pair, so a repeated heartbeat or a zero time keeps the previous
                    ' anchor.
                    If theSessionTime > 0 AndAlso theTimeOfDay > 0 AndAlso theSessionTime <> myLastSessionTime AndAlso
                        theTimeOfDay <> myLastTimeOfDay Then
                        myLastSessionTime = theSessionTime
                        myLastTimeOfDay = theTimeOfDay
                    End If

                    Dim theTrackInfo As New HeartbeatMessage(theColor,
                                                             theFlagNumber,
                                                             theTimeRemaining,
                                                             theSessionTime,
                                                             theSessionTime)
                    Dim theEventName As String = theData(2)
                    Dim theSessionType As eSessionType = eSessionType.Unknown
                    ' The session type comes from the first letter of the bare event name. This is
                    ' decided before the field-10 prefix is added below, so the prefix cannot
                    ' change it.
                    If theEventName.Length > 0 Then
                        Select Case theEventName(0)
                            Case "Q"c
                                theSessionType = eSessionType.Qualification
                            Case "R"c
                                theSessionType = eSessionType.Race
                            Case Else
                                theSessionType = eSessionType.Unknown
                        End Select
                    End If

                    If theData.Count >= 11 Then
                        theEventName = theData(10).Trim & " - " & theEventName
                    End If

                    Dim theEventMessage As New EventMessage(theEventName, theRawMessage.MessageTime)
                    Dim theSessionInfoMessage As New SessionInfoMessage(theEventName, theEventName, theSessionType, Me, theRawMessage.MessageTime)
                    ' A full track record yields four messages in a fixed order: raw, event,
                    ' session info and heartbeat.
                    Return {theRawMessage, theEventMessage, theSessionInfoMessage, theTrackInfo}
                Else
                    Return {theRawMessage}
                End If
            Case "F" 'Flag
                Dim theRawMessage As RawTextMessage = New RawTextMessage(aString)
                ' Fields used: 4 is the car ID, 5 the driver (apostrophes removed), 6 the
                ' category, 10 the best lap number and 11 the best lap time.
                If theData.Count >= 12 Then
                    Dim theCarID As String = theData(4).Trim
                    Dim theDriver As String = theData(5).Trim.Replace("'", "")
                    Dim theCategory As String = theData(6).Trim
                    Dim theStatus As eCarStatus = eCarStatus.Normal

                    Dim theReturn As New List(Of BaseTimingMessage)
                    theReturn.Add(theRawMessage)
                    ' When the category is empty, the competitor is filed under "Unknown" and no
                    ' class message is emitted for it.
                    If theCategory = "" Then
                        theCategory = "Unknown"
                    Else
                        theReturn.Add(New ClassInformationMessage(theCategory, theCategory))
                    End If
                    theReturn.Add(New CompetitorMessage(theCarID, theCarID, -1, theStatus, theCategory, "%^&*&^%", "%^&*&^%"))
                    theReturn.Add(New DriverMessage("", theDriver, theCarID, True))

                    Dim theBestLapTime As Double = LapTimeStrings.ConvertTimeStringToDouble(theData(11))
                    Dim theBestLapNumber As Integer = -1
                    ' A best-lap result is emitted only when the lap number parses and the lap
                    ' time is positive.
                    If Integer.TryParse(theData(10), theBestLapNumber) Then
                        If theBestLapTime > 0 Then
                            theReturn.Add(New SessionResultsUpdateMessage(False, theCarID, theBestLapNumber, theBestLapTime, Double.MaxValue))
                        End If
                    End If
                    Return theReturn.ToArray
                Else
                    Return {theRawMessage}
                End If
            Case "P" 'Passing
                Dim theRawString As RawTextMessage = New RawTextMessage(aString)
                ' Unlike the other record kinds, a short passing line returns Nothing, so it
                ' produces no message at all, not even the raw one.
                If theData.Count < 7 Then Return Nothing
                Dim theTransponder As String = theData(2)
                Dim theCarID As String = theData(3).Trim
                ' Field 4 is used both as the sector crossing time and as the time of day that is
                ' converted through the anchor.
                Dim theSessionTime As Double = LapTimeStrings.ConvertTimeStringToDouble(theData(4))
                If theSessionTime <= 0 Then
                    Return {theRawString}
                End If
                Dim theRaceHHTime As Double = GetSessionTimeFromTimeOfDay(theSessionTime)
                ' With no anchor yet, or a time earlier than the anchored time of day, only the
                ' raw message is returned.
                If theRaceHHTime = Double.MaxValue OrElse theRaceHHTime < 0 Then
                    Return {theRawString}
                End If
                Select Case theTransponder
                    ' Codes "01" and "02" both record a crossing of time line "3" plus a lap
                    ' crossing. They differ only in the fourth argument of the lap crossing.
                    Case "01" 'Start Finish
                        Dim theS2Crossing As New AdvSectorTimeLineCrossing(theCarID, "3", theSessionTime, -1, True, theRaceHHTime, False)
                        Dim theLapCrossing As New BasicTimeCrossingMessage(theCarID, Double.MaxValue, theRaceHHTime, False, False)
                        Return {theRawString, theS2Crossing, theLapCrossing}
                    Case "02" 'Timing Line
                        Dim theS2Crossing As New AdvSectorTimeLineCrossing(theCarID, "3", theSessionTime, -1, True, theRaceHHTime, False)
                        Dim theLapCrossing As New BasicTimeCrossingMessage(theCarID, Double.MaxValue, theRaceHHTime, True, False)
                        Return {theRawString, theS2Crossing, theLapCrossing}
                    Case "03" 'Pit In 
                        Dim thePitCrossing As New PitInMessage(theCarID, theRaceHHTime, theSessionTime)
                        Return {theRawString, thePitCrossing}
                    Case "04"
                        Dim thePitCrossing As New PitOutMessage(theCarID, theRaceHHTime, -1, theSessionTime)
                        Return {theRawString, thePitCrossing}
                    ' Codes "05" and "06" record crossings of time lines "1" and "2". These match
                    ' the line names used by the default three-sector track.
                    Case "05" 'Timing Line Start S1
                        Dim theS1Crossing As New AdvSectorTimeLineCrossing(theCarID, "1", theSessionTime, -1, False, theRaceHHTime, False)
                        Return {theRawString, theS1Crossing}
                    Case "06" 'Timing Line Start S2
                        Dim theS2Crossing As New AdvSectorTimeLineCrossing(theCarID, "2", theSessionTime, -1, False, theRaceHHTime, False)
                        Return {theRawString, theS2Crossing}
                    Case Else
                        Return {theRawString}
                End Select
            Case "L" 'Lap
                Dim theRawString As New RawTextMessage(aString)
                ' Lap records need at least 23 fields, because the car record reads up to field
                ' 22.
                If theData.Length < 23 Then
                    Return {theRawString}
                End If
                Dim theCarID As String = theData(4).Trim
                Dim theCarRecord = GetCarRecord(theCarID)
                Dim theTimingMessages As List(Of BaseTimingMessage) = theCarRecord.HandleLMessage(theData)
                If theTimingMessages Is Nothing Then
                    Return {theRawString}
                Else
                    ' The raw message is placed first, which keeps the same ordering as the other
                    ' record kinds.
                    theTimingMessages.Insert(0, theRawString)
                    Return theTimingMessages.ToArray()
                End If
        End Select
        Return Nothing
    End Function
#End Region

#Region "Interface Methods"
    Public Function ProcessStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream, IDatabaseReplayTSMessageParser.ProcessDatabaseStream

        Dim theReturn As New List(Of BaseTimingMessage)
        Dim theExpandedMessages As New List(Of BaseTimingMessage)

        ' Breaks the chunk into lines and parses each one independently. All messages from every
        ' line are collected into one flat array.
        Dim theStreamData() As String = streamData.Split(vbCrLf, StringSplitOptions.None)
        For theIndex As Integer = 0 To theStreamData.Count - 1
            Dim theMessage() As BaseTimingMessage
            Try
                ' An exception on one line is swallowed so that the remaining lines in the chunk
                ' are still parsed.
                theMessage = ProcessIndividualString(theStreamData(theIndex).Trim)
            Catch ex As Exception
                theMessage = Nothing
            End Try
            If theMessage Is Nothing Then Continue For
            For theIndex2 As Integer = 0 To theMessage.Count - 1
                theReturn.Add(theMessage(theIndex2))
            Next
        Next

        Return theReturn.ToArray
    End Function

    ''' <summary>
    ''' Reads the whole file first, then parses it line by line through ProcessStream. This way the
    ''' anchor and the car records evolve in file order.
    ''' </summary>
    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        Dim theFileText As New List(Of String)
        Using theFile As StreamReader = File.OpenText(aFilePath)
            Do Until theFile.EndOfStream
                theFileText.Add(theFile.ReadLine)
            Loop
        End Using
        Dim theFileTextArr = theFileText.ToArray
        Dim theReturn As New List(Of BaseTimingMessage)
        For theIndex As Integer = 0 To theFileTextArr.Count - 1
            theFileTextArr(theIndex) = theFileTextArr(theIndex).Trim
            ' Removes any leftover carriage return, then appends a line break so each call
            ' receives exactly one terminated line.
            theFileTextArr(theIndex) = theFileTextArr(theIndex).Trim(CChar(vbCrLf))
            theFileTextArr(theIndex) &= vbCrLf
            Dim theMessage() As BaseTimingMessage = ProcessStream(theFileTextArr(theIndex), "")
            If theMessage IsNot Nothing Then
                theReturn.AddRange(theMessage)
            End If
        Next
        Return theReturn.ToArray
    End Function

    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            ' A fixed value that the socket host reads through the interface.
            Return 6000
        End Get
    End Property

    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer
    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer
#End Region

#Region "Customized Extension Functions"
    ''' <summary>
    ''' Holds per-car state that survives between lap records for the same car ID.
    ''' </summary>
    Private Class CarRecord
        Public Sub New(anID As String)
            CarID = anID
        End Sub
        Public Property CarID As String
        Public ReadOnly Property LastTimeLine As String
            Get
                Return myLastTimeLine
            End Get
        End Property

        Private myLastTimeLine As String = ""
        ''' <summary>
        ''' Starts at -11 so the first lap record for a car can never match the duplicate check.
        ''' </summary>
        Private myLastNumberOfLaps As Integer = -11
        Private myLastSectorTimes As List(Of Double) = {-1.0, -1.0, -1.0}.ToList
        ''' <summary>
        ''' Each entry gives a field index for one sector, and optionally a field to subtract from
        ''' it (-1 means none). Sector 1 is field 20 on its own, sector 2 is field 21 minus field
        ''' 20, and sector 3 is field 8 minus field 21.
        ''' </summary>
        Private myListOfSectorIndices As List(Of List(Of Integer)) =
            {
                {20, -1}.ToList,
                {21, 20}.ToList,
                {8, 21}.ToList
            }.ToList

        Private myListOfSectorHHTimeLines As List(Of String) =
            {
            "1",
            "2",
            "3"
            }.ToList
        Private mySectorIndexDictionary As Dictionary(Of String, Integer) =
            New Dictionary(Of String, Integer) From
                {
                    {"1", 0},
                    {"2", 1},
                    {"M", 2}
                }
        Private myLastLapTime As Double = -1
        ''' <summary>
        ''' Field 7 is the lap count and field 22 is the time-line code. If the lap count does not
        ''' parse, Nothing is returned and the stored state is left unchanged.
        ''' </summary>
        Public Function HandleLMessage(aMessage() As String) As List(Of BaseTimingMessage)
            Dim theSector As String = aMessage(22).Trim
            Dim theLap As Integer
            Dim theLint As Integer
            If Not Integer.TryParse(aMessage(7), theLint) Then
                Return Nothing
            End If
            theLap = theLint
            ' A record with the same lap count and time line as the previous one for this car is
            ' treated as a repeat and dropped.
            If theLap = myLastNumberOfLaps AndAlso theSector = myLastTimeLine Then 'Check for duplicates
                Return Nothing
            Else
                myLastTimeLine = theSector
                myLastNumberOfLaps = theLap
            End If

            Dim theMessage As New List(Of BaseTimingMessage)
            ' Line "M" yields an empty list rather than Nothing, so the caller still returns just
            ' the raw message.
            If theSector <> "M" Then
                theMessage.Add(New SessionResultsUpdateMessage(True, CarID, theLap, Double.MaxValue, Double.MaxValue))
            End If
            Return theMessage
        End Function

        ''' <summary>
        ''' Derives one sector time from cumulative field values. For example, field 20 = 30.5 and
        ''' field 21 = 62.0 give sector 2 = 31.5. It returns Nothing for an out-of-range index, a
        ''' non-positive input, a negative difference or a value equal to the stored one.
        ''' </summary>
        Private Function HandleSectorTime(anIndex As Integer,
                                          aMessage() As String) _
            As AdvSectorTimeLineCrossing
            If anIndex >= myLastSectorTimes.Count Then Return Nothing
            Dim theMainSectorIndex = myListOfSectorIndices(anIndex)(0)
            Dim theMainSectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(aMessage(theMainSectorIndex))
            If theMainSectorTime <= 0 Then Return Nothing
            Dim theModifiedTime As Double
            If myListOfSectorIndices(anIndex)(1) >= 0 Then
                Dim theSubtractedSectorIndex = myListOfSectorIndices(anIndex)(1)
                Dim theSubtractedTime As Double =
                        LapTimeStrings.ConvertTimeStringToDouble(aMessage(theSubtractedSectorIndex))
                If theSubtractedTime <= 0 Then Return Nothing
                theModifiedTime = theMainSectorTime - theSubtractedTime
                If theModifiedTime < 0 Then Return Nothing
            Else
                theModifiedTime = theMainSectorTime
            End If
            If theModifiedTime = myLastSectorTimes(anIndex) Then 'duplication check
                Return Nothing
            End If
            ' The crossing is placed on time lines "1", "2" or "3", and only the last sector is
            ' flagged as completing the lap.
            Return New AdvSectorTimeLineCrossing(CarID, myListOfSectorHHTimeLines(anIndex), -1, theModifiedTime,
                                                 anIndex = myListOfSectorHHTimeLines.Count - 1, -1, False)
        End Function


    End Class
#End Region

#Region "EZ Methods"
    ''' <summary>
    ''' Uses a linear search with an exact, case-sensitive ID match, and creates and stores a new
    ''' record the first time a car ID is seen.
    ''' </summary>
    Private Function GetCarRecord(aCarID As String) As CarRecord
        For Each theRecord In myCars
            If theRecord.CarID = aCarID Then
                Return theRecord
            End If
        Next
        Dim theNewRecord As New CarRecord(aCarID)
        myCars.Add(theNewRecord)
        Return theNewRecord
    End Function
#End Region
    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade

    End Sub
    ''' <summary>
    ''' Always reports position zero.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer _
        Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Return 0
    End Function

    ''' <summary>
    ''' Three sectors of 1000 each, making a length of 3000, chained through lines "3"→"1"→"2"→"3".
    ''' These match the line names that passing records emit. Because the method is overridable, a
    ''' subclass can supply a different layout.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        Dim theSector1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim theSector2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim theSector3 As New SectorInfo("S3", "2", "3", 1000, True, False)
        Dim theSectors As New List(Of SectorInfo)
        theSectors.Add(theSector1)
        theSectors.Add(theSector2)
        theSectors.Add(theSector3)
        Dim theDZs As New List(Of SectorInfo)
        Dim thePZs As New List(Of SectorInfo)
        Dim theSpeedTraps As New List(Of SpeedTrapInfo)
        Return New AdvTrackInformationMessage(theSectors,
                                              theDZs,
                                              thePZs,
                                              theSpeedTraps,
                                              New List(Of SectorInfo),
                                              "Default NatSoft Track",
                                              3000,
                                              3,
                                              "3",
                                              False)
    End Function

    ''' <summary>
    ''' Sends the default track layout as the only initialization message.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements ISocketTSMessageParser.GetInitializationMessages
        Return {CreateDefault3SectorTrack()}
    End Function

    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded

    End Sub
End Class
