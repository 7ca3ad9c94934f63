' Turns a live-timing results web page into timing messages, one page per call to ProcessHTMLPage.
' ProcessHTMLDoc reads the session title and results table from fixed XPath positions and converts
' each table row into class, competitor, driver, sector, pit, lap and results messages. Per-car
' values are cached in myListOfCars between calls, so sector times, lap times and pit changes are
' only reported when they differ from the previous page. Elapsed times are seconds since
' mySessionStartTime, which callers can move through UpdateSessionStartTime. A changed session
' title clears the cache and emits session info followed by a five-sector track layout.
Imports BeldeVel.Core.NETStandard.Helpers
Imports NLog
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports HtmlAgilityPack
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums

<Definitions.Communication.TSMessageParserAttribute("{AFFF6BD0-9652-487C-9976-6B1DB8C9DCC8}", "VLN HTML Scraping", "1.0.0", False)>
Public Class VLNHTMLScrapeInterface : Implements IHTMLScrapeTSMessageParser
    Implements ISetSessionStartTimeMessageParser

    Private Shared logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Cars seen in the current session, matched by trimmed car-number text. This list is kept
    ''' across pages and is cleared only when the session title changes.
    ''' </summary>
    Private myListOfCars As New List(Of HTMLScrapeCar)

    ''' <summary>
    ''' Reference point for every elapsed time sent. The constructor replaces MinValue with the
    ''' creation time.
    ''' </summary>
    Private mySessionStartTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Starts empty, so the first page that has a title is always treated as a new session.
    ''' </summary>
    Private myCurrentSessionName As String = ""

    ''' <summary>
    ''' Zero-based indexes into each row's td cells. Rows are skipped unless they have more than
    ''' myS5TimeCOlumn cells, so raising the highest column index also raises the minimum row width.
    ''' </summary>
    Private myCarNumberColumn As Integer = 2
    Private myDriverNameColumn As Integer = 6
    Private myNumberOfLapsColumn As Integer = 7
    Private myBestLapColumn As Integer = 10
    Private myLastLapColumn As Integer = 9
    Private myCategoryColumn As Integer = 4
    Private myNumberOfPitStopsColumn As Integer = 11
    Private myCarMakeColumn As Integer = 12
    Private myS1TimeCOlumn As Integer = 14
    Private myS2TimeCOlumn As Integer = 16
    Private myS3TimeCOlumn As Integer = 18
    Private myS4TimeCOlumn As Integer = 20
    Private myS5TimeCOlumn As Integer = 22


    Public Sub New()
        ' Elapsed time starts near zero until a caller sets a different start.
        mySessionStartTime = Date.Now
    End Sub

    Public Function GetSessionStartTime() As DateTime Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        mySessionStartTime = aNewTime
    End Sub

    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        ' Pattern shown to the user when entering a new start time for UpdateSessionStartTime.
        Return "dd/MM/yyyy HH:mm:ss"
    End Function

    ''' <summary>
    ''' Last elapsed value sent in a heartbeat. The clock normally advances between pages, so most
    ''' pages produce one heartbeat.
    ''' </summary>
    Private myLastElapsedTime As Double

    ''' <summary>
    ''' Returns Nothing for empty input or on any parse error. Otherwise it returns the array from
    ''' ProcessHTMLDoc, which can be empty.
    ''' </summary>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage
        If aPageHTMl = "" Then Return Nothing
        Dim doc As New HtmlDocument()
        doc.LoadHtml(aPageHTMl)
        ' Saved before parsing, because ProcessHTMLDoc changes myCurrentSessionName before it
        ' reads the rows.
        Dim aPreviousSessionName As String = myCurrentSessionName
        Try

            Return ProcessHTMLDoc(doc)

        Catch ex As Exception
            ' On any exception, every message built so far for this page is dropped. The session
            ' name is restored so a new session is detected again on the next page.
            myCurrentSessionName = aPreviousSessionName
            logger.Error(ex, "{44FE135A-D313-41A7-B6F2-FEEC34B3D9A9}", "Error parsing HTML document")
        End Try
        Return Nothing
    End Function

    Private Function ProcessHTMLDoc(aDoc As HtmlDocument) As BaseTimingMessage()
        Dim anReturnValue As New List(Of BaseTimingMessage)
        ' If the page layout moves, no node is found, the session check is skipped and the
        ' previous session stays in force.
        Dim nodes As HtmlNodeCollection = aDoc.DocumentNode.SelectNodes("/body[1]/div[1]/div[1]/div[1]/div[1]/div[1]/div[1]/span[1]")
        If nodes IsNot Nothing Then
            If nodes.Count > 0 Then
                Dim aSessionName As String = nodes(0).InnerText.Trim()
                If aSessionName <> myCurrentSessionName Then
                    myCurrentSessionName = aSessionName
                    ' A title containing "rennen", in any letter case, is a race; every other
                    ' title is qualifying. For example, "24h Rennen" gives eRace.
                    Dim aSessionType As eSessionType = eSessionType.eQualifying
                    If myCurrentSessionName.ToLower().Contains("rennen") Then
                        aSessionType = eSessionType.eRace
                    End If
                    ' Clearing the cache means the first page of a new session reports every
                    ' nonzero sector, lap and pit value again.
                    myListOfCars.Clear()
                    anReturnValue.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, aSessionType, Me, Date.Now))
                    anReturnValue.Add(CreateDefault1SectorTrack())
                End If
            End If
        End If

        ' Example: start 10:00:00 and page read at 10:05:30 gives 330 seconds. This same value
        ' stamps every message built from this page.
        Dim anElapsedTime As Double = (DateTime.Now - mySessionStartTime).TotalSeconds
        If myLastElapsedTime <> anElapsedTime Then
            myLastElapsedTime = anElapsedTime
            anReturnValue.Add(New HeartbeatMessage(eTrackStatus.eGreen, -1, -1, myLastElapsedTime, -1))
        End If

        Dim aTableBody As HtmlNodeCollection = aDoc.DocumentNode.SelectNodes("/body[1]/div[1]/div[1]/div[1]/div[1]/div[2]/div[1]/div[1]/table[1]/tbody[1]")
        If aTableBody IsNot Nothing Then
            If aTableBody.Count > 0 Then
                ' ChildNodes also includes whitespace text nodes. These have no td cells, so the
                ' width check below skips them.
                Dim rows As HtmlNodeCollection = aTableBody(0).ChildNodes
                If rows.Count > 1 Then
                    ' Integer.TryParse sets this to 0 when a row's lap cell does not parse, so a
                    ' failed parse never carries over the previous row's count.
                    Dim aNumLaps As Integer = -1
                    For Each aRowNode As HtmlNode In rows
                        Dim cells As HtmlNodeCollection = aRowNode.SelectNodes("td")
                        If cells IsNot Nothing AndAlso cells.Count > myS5TimeCOlumn Then
                            Dim aCarNumber = cells(myCarNumberColumn).InnerText.Trim()
                            If aCarNumber <> "" Then
                                ' A newly seen car gets five sector slots, matching the five
                                ' sectors in CreateDefault1SectorTrack.
                                Dim aCar As HTMLScrapeCar = myListOfCars.FirstOrDefault(Function(x) x.ID = aCarNumber)
                                If aCar Is Nothing Then
                                    aCar = New HTMLScrapeCar(aCarNumber, "", "")
                                    aCar.UpdateNumberOfSectors(5)
                                    myListOfCars.Add(aCar)
                                End If

                                Dim aClassName As String = cells(myCategoryColumn).InnerText.Trim()
                                If aClassName = "" Then aClassName = "Unknown"
                                ' InnerHtml is used here, so any markup inside the make cell is
                                ' passed on unchanged.
                                Dim aCarMake As String = cells(myCarMakeColumn).InnerHtml.Trim
                                ' Class and competitor messages are sent for every row on every
                                ' page, not only when they change.
                                anReturnValue.Add(New ClassInformationMessage(aClassName, aClassName))
                                anReturnValue.Add(New CompetitorMessage(aCar.ID, aCar.ID, 0, 11, aClassName, "", aCarMake))

                                Dim aDriverName As String = "Unknown"
                                aDriverName = cells(myDriverNameColumn).InnerText.Trim()
                                anReturnValue.Add(New DriverMessage("", aDriverName, aCar.ID, True))

                                ' Each sector is sent only when positive and different from the
                                ' cached value. For example, S1 showing 32.1 on two pages in a row
                                ' is sent once. Only sector 5 passes True as the fifth argument,
                                ' and only sector 1 passes False as the seventh argument.
                                Dim aS1Time As Double = LapTimeStrings.ConvertTimeStringToDouble(cells(myS1TimeCOlumn).InnerText.Trim())
                                Dim aS2Time As Double = LapTimeStrings.ConvertTimeStringToDouble(cells(myS2TimeCOlumn).InnerText.Trim())
                                Dim aS3Time As Double = LapTimeStrings.ConvertTimeStringToDouble(cells(myS3TimeCOlumn).InnerText.Trim())
                                Dim aS4Time As Double = LapTimeStrings.ConvertTimeStringToDouble(cells(myS4TimeCOlumn).InnerText.Trim())
                                Dim aS5Time As Double = LapTimeStrings.ConvertTimeStringToDouble(cells(myS5TimeCOlumn).InnerText.Trim())

                                If aS1Time > 0 AndAlso aS1Time <> aCar.LastSectorTimes(0) Then
                                    anReturnValue.Add(New AdvSectorTimeLineCrossing(aCarNumber, "1", anElapsedTime, aS1Time, False, anElapsedTime, False))
                                    aCar.LastSectorTimes(0) = aS1Time
                                End If
                                If aS2Time > 0 AndAlso aS2Time <> aCar.LastSectorTimes(1) Then
                                    anReturnValue.Add(New AdvSectorTimeLineCrossing(aCarNumber, "2", anElapsedTime, aS2Time, False, anElapsedTime, True))
                                    aCar.LastSectorTimes(1) = aS2Time
                                End If
                                If aS3Time > 0 AndAlso aS3Time <> aCar.LastSectorTimes(2) Then
                                    anReturnValue.Add(New AdvSectorTimeLineCrossing(aCarNumber, "3", anElapsedTime, aS3Time, False, anElapsedTime, True))
                                    aCar.LastSectorTimes(2) = aS3Time
                                End If
                                If aS4Time > 0 AndAlso aS4Time <> aCar.LastSectorTimes(3) Then
                                    anReturnValue.Add(New AdvSectorTimeLineCrossing(aCarNumber, "4", anElapsedTime, aS4Time, False, anElapsedTime, True))
                                    aCar.LastSectorTimes(3) = aS4Time
                                End If
                                If aS5Time > 0 AndAlso aS5Time <> aCar.LastSectorTimes(4) Then
                                    anReturnValue.Add(New AdvSectorTimeLineCrossing(aCarNumber, "5", anElapsedTime, aS5Time, True, anElapsedTime, True))
                                    aCar.LastSectorTimes(4) = aS5Time
                                End If


                                ' A pit-stop count that parses and differs from the cached count
                                ' emits a pit-in here and a pit-out after the lap handling below,
                                ' bracketing this row's lap message.
                                Dim aPitStopCountString As String = cells(myNumberOfPitStopsColumn).InnerText.Trim()
                                Dim aNumberOfPitStops As Integer
                                Dim aPitStatusChanged As Boolean = False
                                If Integer.TryParse(aPitStopCountString, aNumberOfPitStops) AndAlso aNumberOfPitStops <> aCar.NumberOfPitStops Then
                                    aPitStatusChanged = True
                                    aCar.NumberOfPitStops = aNumberOfPitStops
                                End If

                                If aPitStatusChanged Then
                                    anReturnValue.Add(New PitInMessage(aCar.ID, anElapsedTime, -1))
                                End If

                                Dim aLastLapTimeString As String = cells(myLastLapColumn).InnerText.Trim()
                                Dim aLastLapTime As Double = -1
                                ' "IN PIT" emits one pit-in per stay. The next page with any value
                                ' other than "-" emits the pit-out before the lap time. On "IN
                                ' PIT" or "-", aLastLapTime stays -1.
                                If aLastLapTimeString = "IN PIT" Then
                                    If Not aCar.IsInPits Then
                                        aCar.IsInPits = True
                                        anReturnValue.Add(New PitInMessage(aCar.ID, anElapsedTime, -1))
                                    End If
                                Else
                                    If aLastLapTimeString <> "-" Then
                                        If aCar.IsInPits Then
                                            anReturnValue.Add(New PitOutMessage(aCar.ID, anElapsedTime, -1, -1))
                                            aCar.IsInPits = False
                                        End If
                                        aLastLapTime = LapTimeStrings.ConvertTimeStringToDouble(aLastLapTimeString)
                                        ' A converted value of -1 is not sent, and a repeat of the
                                        ' cached lap time is not sent either.
                                        If aLastLapTime <> -1 AndAlso aLastLapTime <> aCar.LastLapTime Then
                                            aCar.LastLapTime = aLastLapTime
                                            anReturnValue.Add(New BasicTimeCrossingMessage(aCar.ID, aLastLapTime, anElapsedTime, False, False))
                                        End If
                                    End If
                                End If


                                ' Closes the pit-in that was raised by the pit-count change above.
                                If aPitStatusChanged Then
                                    anReturnValue.Add(New PitOutMessage(aCar.ID, anElapsedTime, -1, -1))
                                End If

                                Integer.TryParse(cells(myNumberOfLapsColumn).InnerText.Trim(), aNumLaps)

                                Dim aBestLapTimeString As String = cells(myBestLapColumn).InnerText.Trim()
                                ' Double.MaxValue stands for no best lap when the cell shows "-".
                                Dim aBestLapTime As Double = Double.MaxValue
                                If aBestLapTimeString <> "-" Then
                                    aBestLapTime = LapTimeStrings.ConvertTimeStringToDouble(aBestLapTimeString)
                                End If
                                ' Sent for every row on every page. The last lap is -1 when the
                                ' car is in the pits or the cell shows "-".
                                anReturnValue.Add(New LaptimeResultsUpdateMessage(aCar.ID, aNumLaps, aLastLapTime, aBestLapTime, -1, -1))

                            End If

                        End If
                    Next
                End If
            End If
        End If
        Return anReturnValue.ToArray
    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.GetInitializationMessages
        ' Nothing is needed at start-up; the session and track messages arrive with the first page
        ' that has a title.
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds five chained sectors. S1 runs from line "5" to line "1", closing the loop, and only
    ''' S5 has True as its fifth argument. Each sector is 1000 long, adding up to the 5000 passed as
    ''' the track value; the IDs "1" to "5" match those used in the sector crossings.
    ''' </summary>
    Protected Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        Dim S1 As New SectorInfo("S1", "5", "1", 1000, False, True)
        Dim S2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim S3 As New SectorInfo("S3", "2", "3", 1000, False, False)
        Dim S4 As New SectorInfo("S4", "3", "4", 1000, False, False)
        Dim s5 As New SectorInfo("S5", "4", "5", 1000, True, False)
        Dim aListOfSectors As New List(Of SectorInfo) From {S1, S2, S3, S4, s5}
        Dim aSpeedTrap As New SpeedTrapInfo("Speed1", 0)

        Return New AdvTrackInformationMessage(aListOfSectors, New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), "Default VLN HTML Scrape Track", 5000, 5, "5", False)
    End Function


End Class
