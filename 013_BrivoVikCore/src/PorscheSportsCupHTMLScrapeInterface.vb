' Turns a scraped HTML results page into timing messages. ProcessHTMLPage parses the text, and
' ProcessHTMLDoc reads the session title and each row of the results table. Per-car values kept in
' myListOfCars between calls let sector, lap and pit messages go out only when a value changes. A
' new session title clears that state and sends session and track messages first. Crossing times
' are seconds since mySessionStartTime, which callers can replace through UpdateSessionStartTime.
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports HtmlAgilityPack

<TSMessageParser("{1DD4A9B8-73CA-4B26-A271-48E427261D33}", "Porsche Sports Cup HTML Scraping", "1.0.0", False)>
Public Class PorscheSportsCupHTMLScrapeInterface : Implements IHTMLScrapeTSMessageParser, ISetSessionStartTimeMessageParser

    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' Kept across calls so each page is compared with the one before; cleared when the session
    ''' title changes.
    ''' </summary>
    Private myListOfCars As New List(Of HTMLScrapeCar)
    Private mySessionStartTime As Date = Date.MinValue
    Private myCurrentSessionName As String = ""

    ''' <summary>
    ''' Zero-based indexes into a row's td cells. A row needs 19 cells for every index to resolve.
    ''' The Count &gt;= 8 check lets shorter rows through, and an out-of-range index then throws
    ''' inside the per-row Try, so that row keeps only the messages it added before the failure.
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

    ''' <summary>
    ''' Elapsed seconds of the last heartbeat; starts at 0.
    ''' </summary>
    Private myLastElapsedTime As Double


    Public Function GetSessionStartTime() As Date Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        mySessionStartTime = aNewTime
    End Sub

    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "dd/MM/yyyy HH:mm:ss"
    End Function

    Public Sub New()
        ' Until UpdateSessionStartTime is called, elapsed time counts from when the parser was
        ' created.
        mySessionStartTime = Date.Now
    End Sub

    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage

        ' In Visual Basic, Nothing compares equal to "", so both an empty and a null page return
        ' Nothing, as does a page that throws while being processed.
        If aPageHTMl <> "" Then
            Dim doc As New HtmlDocument()
            doc.LoadHtml(aPageHTMl)

            Try
                Return ProcessHTMLDoc(doc)
            Catch ex As Exception
                logger.Error(ex, "{44FE135A-D313-41A7-B6F2-FEEC34B3D9A9}", "Error parsing HTML document")
            End Try
        End If
        Return Nothing
    End Function

    Private Function ProcessHTMLDoc(aDoc As HtmlDocument) As BaseTimingMessage()
        Dim aLs = New List(Of BaseTimingMessage)

        ' This is an absolute path. If the page layout differs, nothing matches, and no session
        ' change is detected.
        Dim sessionNameNodes = aDoc.DocumentNode.SelectNodes("/body[1]/div[1]/div[1]/div[1]/div[1]/div[1]/div[1]/span[1]")
        If sessionNameNodes IsNot Nothing AndAlso sessionNameNodes.Count > 0 Then
            Dim sessionName = sessionNameNodes.Item(0).InnerText.Trim
            ' The first page with a non-empty title always counts as a change, because
            ' myCurrentSessionName starts as "".
            If sessionName <> myCurrentSessionName Then
                myCurrentSessionName = sessionName

                Dim sessionType As eSessionType = eSessionType.Training
                ' Any title containing "rennen", in any letter case, is a race; every other title
                ' is training.
                If myCurrentSessionName.ToLower.Contains("rennen") Then
                    sessionType = eSessionType.Race
                End If

                ' Clearing the list resets change detection, so every car's sector, lap and pit
                ' values are sent again under the new session.
                myListOfCars.Clear()

                aLs.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, sessionType, Me, Date.Now))
                aLs.Add(CreateDefault1SectorTrack)
            End If
        End If

        ' This can be negative if the start time was set in the future.
        Dim elapsdTime = (Date.Now - mySessionStartTime).TotalSeconds
        If myLastElapsedTime <> elapsdTime Then
            myLastElapsedTime = elapsdTime
            aLs.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, myLastElapsedTime, -1))
        End If

        ' Only the first tbody is read, and its child nodes can include non-row text nodes, which
        ' have no td cells and are skipped.
        Dim classResultsNode = aDoc.DocumentNode.SelectNodes("/body[1]/div[1]/div[1]/div[1]/div[1]/div[2]/div[1]/div[1]/table[1]/tbody[1]")
        If classResultsNode IsNot Nothing AndAlso classResultsNode.Count > 0 Then
            Dim rows = classResultsNode.Item(0).ChildNodes

            If rows.Count > 1 Then
                ' Declared outside the loop. The value later sent as the position is read from
                ' column 7, myNumberOfLapsColumn.
                Dim PositionDriver As Integer = -1
                For Each aRow In rows
                  Try
                    Dim aColNodes = aRow.SelectNodes("td")

                    If aColNodes IsNot Nothing AndAlso aColNodes.Count >= 8 Then
                        Dim CarId As String = aColNodes(myCarNumberColumn).InnerText.Trim
                        If CarId <> "" Then
                            ' A car seen for the first time gets three sector slots, matching the
                            ' three sector columns.
                            Dim aCar = myListOfCars.FirstOrDefault(Function(x) x.ID = CarId)
                            If aCar Is Nothing Then
                                aCar = New HTMLScrapeCar(CarId, "", "")
                                aCar.UpdateNumberOfSectors(3)
                                myListOfCars.Add(aCar)
                            End If

                            Dim Category As String = aColNodes(myCategoryColumn).InnerText.Trim
                            If Category = "" Then Category = "Unknown"

                            ' InnerHtml keeps any markup in the cell. The value goes in the
                            ' argument slot where the multiloop parser passes its team name.
                            Dim CarMake = aColNodes(myCarMakeColumn).InnerHtml.Trim

                            ' Class, competitor and driver messages are not gated by change
                            ' detection, so they repeat for every row on every page.
                            aLs.Add(New ClassInformationMessage(Category, Category))
                            aLs.Add(New CompetitorMessage(aCar.ID, aCar.ID, 0, 11, Category, "", CarMake))

                            Dim DriverName As String = "Unknown"

                            DriverName = aColNodes(myDriverNameColumn).InnerText.Trim

                            aLs.Add(New DriverMessage("", DriverName, aCar.ID, True))

                            Dim Sector1Time As Double = LapTimeStrings.ConvertTimeStringToDouble(aColNodes(myS1TimeCOlumn).InnerText.Trim)
                            Dim Sector2Time As Double = LapTimeStrings.ConvertTimeStringToDouble(aColNodes(myS2TimeCOlumn).InnerText.Trim)
                            Dim Sector3Time As Double = LapTimeStrings.ConvertTimeStringToDouble(aColNodes(myS3TimeCOlumn).InnerText.Trim)

                            ' A sector is sent only when it is positive and differs from the
                            ' stored value. If S1 reads 32.5 on two pages in a row, only the first
                            ' page sends it. Both the crossing time and the pass time are the
                            ' page's elapsed seconds.
                            If Sector1Time > 0 AndAlso Sector1Time <> aCar.LastSectorTimes(0) Then
                                aLs.Add(New AdvSectorTimeLineCrossing(CarId, "1", elapsdTime, Sector1Time, False, elapsdTime, False))
                                aCar.LastSectorTimes(0) = Sector1Time
                            End If

                            If Sector2Time > 0 AndAlso Sector2Time <> aCar.LastSectorTimes(1) Then
                                aLs.Add(New AdvSectorTimeLineCrossing(CarId, "2", elapsdTime, Sector2Time, False, elapsdTime, True))
                                aCar.LastSectorTimes(1) = Sector2Time
                            End If

                            If Sector3Time > 0 AndAlso Sector3Time <> aCar.LastSectorTimes(2) Then
                                aLs.Add(New AdvSectorTimeLineCrossing(CarId, "3", elapsdTime, Sector3Time, True, elapsdTime, True))
                                aCar.LastSectorTimes(2) = Sector3Time
                            End If

                            Dim PitStops As String = aColNodes(myNumberOfPitStopsColumn).InnerText.Trim
                            Dim PitsStopInt As Integer
                            Dim isPitIn As Boolean = False
                            ' An unparsable pit count is ignored. A changed count sends a PitIn
                            ' here and a PitOut further down in the same batch, so the stop
                            ' appears as a zero-length visit.
                            If Integer.TryParse(PitStops, PitsStopInt) Then
                                If PitsStopInt <> aCar.NumberOfPitStops Then
                                    isPitIn = True
                                    aCar.NumberOfPitStops = PitsStopInt
                                End If
                            End If

                            If isPitIn Then
                                aLs.Add(New PitInMessage(aCar.ID, elapsdTime, -1))
                            End If

                            Dim lapTime = aColNodes(myLastLapColumn).InnerText.Trim

                            Dim LTFromHTML As Double = -1

                            ' "IN PIT" sends a pit in once, and the next real lap time sends the
                            ' matching pit out. A "-" leaves the pit state unchanged and keeps
                            ' LTFromHTML at -1.
                            If lapTime = "IN PIT" Then
                                If Not aCar.IsInPits Then
                                    aCar.IsInPits = True
                                    aLs.Add(New PitInMessage(aCar.ID, elapsdTime, -1))
                                End If
                            Else
                                If lapTime <> "-" Then
                                    If aCar.IsInPits Then
                                        aLs.Add(New PitOutMessage(aCar.ID, elapsdTime, -1, -1))
                                        aCar.IsInPits = False
                                    End If

                                    LTFromHTML = LapTimeStrings.ConvertTimeStringToDouble(lapTime)

                                    ' A repeated lap time, or a result of -1, is not sent again.
                                    If LTFromHTML <> -1 AndAlso LTFromHTML <> aCar.LastLapTime Then
                                        aCar.LastLapTime = LTFromHTML
                                        aLs.Add(New BasicTimeCrossingMessage(aCar.ID, LTFromHTML, elapsdTime, False, False))
                                    End If
                                End If
                            End If

                            If isPitIn Then
                                aLs.Add(New PitOutMessage(aCar.ID, elapsdTime, -1, -1))
                            End If

                            ' TryParse sets PositionDriver to 0 when the cell cannot be parsed.
                            Integer.TryParse(aColNodes(myNumberOfLapsColumn).InnerText.Trim, PositionDriver)

                            ' This indexes the td list used for the other columns.
                            Dim bestLapTime = aColNodes(myBestLapColumn).InnerText.Trim

                            ' Double.MaxValue stands for no best lap when the cell shows "-".
                            Dim BL As Double = Double.MaxValue

                            If bestLapTime <> "-" Then
                                BL = LapTimeStrings.ConvertTimeStringToDouble(bestLapTime)
                            End If

                            ' This goes out for every row. The last lap is -1 when the page showed
                            ' "IN PIT" or "-".
                            aLs.Add(New LaptimeResultsUpdateMessage(aCar.ID, PositionDriver, LTFromHTML, BL, -1, -1))
                        End If
                    End If
                  Catch ex As Exception
                    ' Catching per row keeps one bad row from dropping the rows after it.
                    logger.Error(ex, "{44FE135A-D313-41A7-B6F2-FEEC34B3D9A9}", "Error parsing HTML row")
                  End Try
                Next
            End If
        End If

        ' This can be an empty array when nothing changed and no table rows were found.
        Return aLs.ToArray
    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.GetInitializationMessages
        ' This parser has no setup messages; its track and session messages come from
        ' ProcessHTMLDoc.
        Return Nothing
    End Function

    Protected Overridable Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        ' The sector ids "1", "2" and "3" are the ones used in the sector crossings above, and
        ' each sector's two line names chain around the lap: 3 to 1, 1 to 2, 2 to 3.
        Dim aSector1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim aSector2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim aSector3 As New SectorInfo("S3", "2", "3", 1000, False, False)
        Dim aSectors As New List(Of SectorInfo)
        aSectors.Add(aSector1)
        aSectors.Add(aSector2)
        aSectors.Add(aSector3)

        Dim Sect As New List(Of SectorInfo)
        Dim PitLaneSectors As New List(Of SectorInfo)

        Dim speed1 = New SpeedTrapInfo("Speed1", 0)
        Dim speedTraps As New List(Of SpeedTrapInfo)

        Return New AdvTrackInformationMessage(aSectors, Sect, PitLaneSectors, speedTraps, New List(Of SectorInfo), "Default Porsche Sports Cup HTML Scrape Track", 5000, 3, "3", False)
    End Function
End Class
