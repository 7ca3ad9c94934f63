' Turns the HTML of a scraped timing page into a batch of timing messages, and keeps per-session
' state between pages so that only changes get reported. ProcessHTMLPage parses the text and hands
' the document to ProcessHTMLDoc. That method first rejects error pages and pages without a
' session name. Whenever the session name changes, it clears the stored cars and classes and
' announces a new session and a default three-sector track. It then sends a heartbeat when the
' clock has moved. Header cells are mapped to column indexes, and each body row is matched to a
' car by its number, so that class, competitor, driver, pit, sector, lap and result messages go
' out only when a value differs from what the car last held.
Imports GalveZa.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports GalveZa.Core.Definitions.Communication.Results
Imports BeldeVel.Core.NETStandard.Helpers

Imports HtmlAgilityPack
Imports BeldeVel.Core.NETStandard.Logging

<Definitions.Communication.TSMessageParser("{3BD21D3F-BCF3-482C-BF79-224294FFA976}", "TCR China HTML Scraping", "1.0.0", False)>
Public Class TCRChinaMessageParser
    Implements Definitions.Communication.IHTMLScrapeTSMessageParser
    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Name of the session being tracked; a page whose name differs from it triggers a full reset
    ''' in ProcessHTMLDoc.
    ''' </summary>
    Dim myCurrentSessionName As String = ""
    ''' <summary>
    ''' Clock value from the previous page, zero until the first page arrives; it suppresses repeat
    ''' heartbeats and time-stamps the pit and sector messages.
    ''' </summary>
    Dim myLastSessionTime As Double
    ''' <summary>
    ''' Cars seen in the current session, found by ID; the list is cleared on every session change.
    ''' </summary>
    Protected myListOfCars As New List(Of HTMLScrapeCar)

    ''' <summary>
    ''' These words are matched exactly against the lowercased, trimmed last-lap cell, so a cell
    ''' reading "pit" or "pit in" marks pit entry and "pit out" marks pit exit.
    ''' </summary>
    Private Shared myPitInWords() As String = {"pit", "pit in"}
    Private Shared myPitOutWords() As String = {"pit out"}

    ''' <summary>
    ''' Column positions found in the header row, counted over th cells only; -1 means the header
    ''' was never seen. They are never reset, so an index found on an earlier page stays in effect
    ''' if a later page lacks that header.
    ''' </summary>
    Private myCarNumberColumn As Integer = -1
    Private myTeamColumn As Integer = -1
    Private myDriverNameColumn As Integer = -1
    Private myClassColumn As Integer = -1
    Private myLastLapColumn As Integer = -1
    Private myBestLapColumn As Integer = -1
    Private myElapsedTimeColumn As Integer = -1
    Private myBestInColumn As Integer = -1
    Private myNumberOfLapsColumn As Integer = -1
    Private myS1Column As Integer = -1
    Private myS2Column As Integer = -1
    Private myS3Column As Integer = -1

    ''' <summary>
    ''' Classes already announced, so that each class gets one ClassInformationMessage per session.
    ''' </summary>
    Private myKnownClasses As New HashSet(Of String)

    ''' <summary>
    ''' Linear scan that returns the first car whose ID equals the row's car number, or Nothing when
    ''' the car is new.
    ''' </summary>
    Protected Function GetCarByID(anID As String) As HTMLScrapeCar
        For Each car As HTMLScrapeCar In myListOfCars
            If car.ID = anID Then
                Return car
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty page returns Nothing without being parsed. Any exception while reading the document
    ''' is logged and also yields Nothing, which discards the messages already built for that page.
    ''' </summary>
    Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements Definitions.Communication.IHTMLScrapeTSMessageParser.ProcessHTMLPage
        If aPageHTMl <> "" Then
            Dim doc As New HtmlDocument()
            doc.LoadHtml(aPageHTMl)
            Try
                Return ProcessHTMLDoc(doc)
            Catch ex As Exception
                logger.Error(ex, "{474F0167-69A5-4C74-81FF-F4C01437C059}", "Error parsing HTML document")
            End Try
        End If
        Return Nothing
    End Function

    Private Function ProcessHTMLDoc(aDoc As HtmlDocument) As BaseTimingMessage()
        Dim resultList As New List(Of BaseTimingMessage)

        ' A 404 page, or a page without both parts of the session name, produces an empty array
        ' and leaves all stored state untouched.
        If IsTitleError(aDoc) Then
            Return New BaseTimingMessage() {}
        End If

        Dim curSessionName = GetSessionName(aDoc)

        If curSessionName = "" Then
            Return New BaseTimingMessage() {}
        End If

        ' On a new session only cars and classes are cleared; the column indexes and the last
        ' clock value carry over.
        If curSessionName <> myCurrentSessionName Then

            myCurrentSessionName = curSessionName

            ' The session type is Race when the lowercased name contains "race" anywhere, and
            ' Practice otherwise; for example, "Round 2 - Race 1" gives Race.
            Dim curType As eSessionType = eSessionType.Practice
            If myCurrentSessionName.ToLower.Contains("race") Then
                curType = eSessionType.Race
            End If

            myKnownClasses.Clear()
            myListOfCars.Clear()
            ' The reset is queued ahead of the session info and the track, so both of them
            ' describe the new session after the old data has been dropped.
            resultList.Add(New ResetMessage)
            resultList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, curType, Me, DateTime.Now))
            resultList.Add(CreateDefault3SectorTrack())
        End If

        Dim sessionStatus As eTrackStatus = GetSessionStatus(aDoc)
        ' GetElapsedTime returns -1 when the clock is missing; that still counts as a change
        ' against a real previous value and sends a heartbeat.
        Dim elapsedTime As Double = GetElapsedTime(aDoc)

        ' A heartbeat is added only when the clock differs from the previous page, so an unchanged
        ' clock adds none.
        If myLastSessionTime <> elapsedTime Then
            myLastSessionTime = elapsedTime
            resultList.Add(New HeartbeatMessage(sessionStatus, -1, -1, elapsedTime, -1))
        End If

        ' Header cells are numbered by their position among th elements only, so whitespace text
        ' nodes between them do not shift the indexes.
        Dim node As HtmlNode = aDoc.DocumentNode.SelectSingleNode("/body/div/div[2]/div[2]/table/thead/tr")

        Dim curIndex As Integer = 0
        For Each col In node.ChildNodes
            If col.Name = "th" Then
                ' Headers are compared lowercased and trimmed. Unrecognized headers still advance
                ' the index, so later columns keep their true positions.
                Select Case col.InnerText.ToLower().Trim()
                    Case "车号"
                        myCarNumberColumn = curIndex
                    Case "车队/俱乐部"
                        myTeamColumn = curIndex
                    Case "车手"
                        myDriverNameColumn = curIndex
                    Case "最快单圈"
                        myBestLapColumn = curIndex
                    Case "总时间"
                        myElapsedTimeColumn = curIndex
                    Case "总圈数"
                        myNumberOfLapsColumn = curIndex
                    Case "所在圈"
                        myBestInColumn = curIndex
                    Case "上圈时间"
                        myLastLapColumn = curIndex
                    Case "class"
                        myClassColumn = curIndex
                    Case "s1"
                        myS1Column = curIndex
                    Case "s2"
                        myS2Column = curIndex
                    Case "s3"
                        myS3Column = curIndex

                End Select
                curIndex += 1
            End If
        Next

        Dim bodyNode As HtmlNode = aDoc.DocumentNode.SelectSingleNode("/body/div/div[2]/div[2]/table/tbody")

        For Each row In bodyNode.ChildNodes
            If row.Name = "tr" Then
                ' Non-element nodes are removed from the row, so that the ChildNodes indexes count
                ' cells alone and line up with the header indexes.
                row.ChildNodes.Where(Function(n) n.NodeType <> HtmlNodeType.Element).ToList().ForEach(Sub(n) n.Remove())
                Dim carNumber As String = row.ChildNodes(myCarNumberColumn).InnerText.Trim()
                ' Rows with an empty car number are skipped entirely.
                If carNumber <> "" Then
                    Dim car As HTMLScrapeCar = GetCarByID(carNumber)
                    Dim driverName As String = ""
                    ' Stays "Unknown" when there is no class column; neither that value nor an
                    ' empty class ever produces a class message.
                    Dim className As String = "Unknown"

                    If myClassColumn <> -1 Then
                        className = row.ChildNodes(myClassColumn).InnerText.Trim()
                    End If

                    If className <> "" AndAlso className <> "Unknown" AndAlso Not myKnownClasses.Contains(className) Then
                        Dim newClassMessage As New ClassInformationMessage(className, className)
                        resultList.Add(newClassMessage)
                        myKnownClasses.Add(className)
                    End If

                    Dim teamName As String = ""
                    If myTeamColumn <> -1 Then
                        teamName = row.ChildNodes(myTeamColumn).InnerText.Trim()
                    End If

                    ' On the first sighting of a car in this session, it is registered with three
                    ' sectors and announced as a competitor with an empty driver name; the driver
                    ' is handled by the name check below.
                    If car Is Nothing Then
                        car = New HTMLScrapeCar(carNumber, driverName, teamName)
                        myListOfCars.Add(car)
                        car.UpdateNumberOfSectors(3)
                        resultList.Add(New CompetitorMessage(car.ID, car.ID, 0, 11, className, teamName, driverName))
                    End If

                    ' With no driver column every car is named "Unknown". A DriverMessage goes out
                    ' only when the cell differs from the car's stored name.
                    Dim curDriverName As String = "Unknown"
                    If myDriverNameColumn <> -1 Then
                        curDriverName = row.ChildNodes(myDriverNameColumn).InnerText.Trim()
                    End If

                    If car.DriverName <> curDriverName Then
                        Dim newDriverMessage As New DriverMessage("", curDriverName, car.ID, True)
                        resultList.Add(newDriverMessage)
                        car.DriverName = curDriverName
                    End If

                    ' Lap start falls back to the page clock. A "-" cell gives 0; any other cell
                    ' is converted by LapTimeStrings.
                    Dim lapStartTime As Double = myLastSessionTime
                    If myElapsedTimeColumn <> -1 Then
                        Dim sessionTimeText As String = row.ChildNodes(myElapsedTimeColumn).InnerText.Trim()
                        If sessionTimeText = "-" Then
                            lapStartTime = 0
                        Else
                            lapStartTime = LapTimeStrings.ConvertTimeStringToDouble(sessionTimeText)
                        End If
                    End If

                    Dim pitString As String = row.ChildNodes(myLastLapColumn).InnerText.Trim()

                    ' Pit entry is announced only while the car is not flagged in the pits; the
                    ' flag itself is set further down, where the in-lap crossing is sent.
                    If myPitInWords.Contains(pitString.ToLower) AndAlso Not car.IsInPits Then
                        Dim message As New PitInMessage(car.ID, myLastSessionTime, -1)
                        resultList.Add(message)
                    End If

                    ' Pit exit is announced only for a car flagged in the pits. It clears the
                    ' flag, so the lap-time branch below does not send a second exit.
                    If myPitOutWords.Contains(pitString.ToLower) AndAlso car.IsInPits Then
                        car.IsInPits = False
                        Dim message As New PitOutMessage(car.ID, myLastSessionTime, -1, -1)
                        resultList.Add(message)
                    End If

                    Dim s3 As Double = -1
                    Dim s2 As Double = -1
                    Dim s1 As Double = -1


                    ' All sector, lap-time and result handling below runs only when all three
                    ' sector headers were found; otherwise the row yields only class, competitor,
                    ' driver and pit messages.
                    If myS1Column >= 0 AndAlso myS2Column >= 0 AndAlso myS3Column >= 0 Then
                        s1 = LapTimeStrings.ConvertTimeStringToDouble(row.ChildNodes(myS1Column).InnerText.Trim)
                        s2 = LapTimeStrings.ConvertTimeStringToDouble(row.ChildNodes(myS2Column).InnerText.Trim)
                        s3 = LapTimeStrings.ConvertTimeStringToDouble(row.ChildNodes(myS3Column).InnerText.Trim)

                        ' Only positive times are used, and a sector is sent only when it differs
                        ' from the car's stored value. For example, cells that give 31.2, 29.8 and
                        ' a non-positive third value take the middle branch, so sectors 1 and 2
                        ' are compared and sector 3 keeps its old value. Only the sector 3
                        ' crossing carries True as its fourth argument.
                        If s1 > 0 AndAlso s2 > 0 AndAlso s3 > 0 Then
                            If car.LastSectorTimes(0) <> s1 Then
                                car.LastSectorTimes(0) = s1
                                resultList.Add(New AdvSectorTimeLineCrossing(car.ID, "1", -1, s1, False, myLastSessionTime, False))
                            End If

                            If car.LastSectorTimes(1) <> s2 Then
                                car.LastSectorTimes(1) = s2
                                resultList.Add(New AdvSectorTimeLineCrossing(car.ID, "2", -1, s2, False, myLastSessionTime, False))
                            End If

                            If car.LastSectorTimes(2) <> s3 Then
                                car.LastSectorTimes(2) = s3
                                resultList.Add(New AdvSectorTimeLineCrossing(car.ID, "3", -1, s3, True, myLastSessionTime, False))
                            End If
                        ElseIf s1 > 0 AndAlso s2 > 0 Then
                            If car.LastSectorTimes(0) <> s1 Then
                                car.LastSectorTimes(0) = s1
                                resultList.Add(New AdvSectorTimeLineCrossing(car.ID, "1", -1, s1, False, myLastSessionTime, False))
                            End If

                            If car.LastSectorTimes(1) <> s2 Then
                                car.LastSectorTimes(1) = s2
                                resultList.Add(New AdvSectorTimeLineCrossing(car.ID, "2", -1, s2, False, myLastSessionTime, False))
                            End If
                        ElseIf s1 > 0 Then
                            If car.LastSectorTimes(0) <> s1 Then
                                car.LastSectorTimes(0) = s1
                                resultList.Add(New AdvSectorTimeLineCrossing(car.ID, "1", -1, s1, False, myLastSessionTime, False))
                            End If
                        End If

                        Dim lastLapTime As Double = -1

                        ' On pit entry the in-lap time is the sum of the stored sector times, for
                        ' example 31.2 + 29.8 + 33.0 = 94.0. It is sent as a crossing flagged True
                        ' in its fourth argument, once per stop, because the flag is set here.
                        If myPitInWords.Contains(pitString.ToLower) Then
                            If car.IsInPits = False Then
                                car.IsInPits = True
                                Dim totalSectorTime As Double = 0
                                For Each sector In car.LastSectorTimes
                                    totalSectorTime += sector
                                Next

                                Dim message As New BasicTimeCrossingMessage(car.ID, totalSectorTime, myLastSessionTime, True, False)
                                resultList.Add(message)
                            End If
                        ElseIf pitString <> "-" Then
                            lastLapTime = LapTimeStrings.ConvertTimeStringToDouble(pitString)

                            If lastLapTime <> -1 AndAlso lastLapTime <> car.LastLapTime Then
                                car.LastLapTime = lastLapTime

                                If car.IsInPits Then
                                    car.IsInPits = False
                                    Dim pitOutMessage As New PitOutMessage(car.ID, -1, -1, -1)
                                    resultList.Add(pitOutMessage)
                                End If
                                Dim message As New BasicTimeCrossingMessage(car.ID, lastLapTime, lapStartTime, False, False)
                                resultList.Add(message)
                            End If
                        End If

                        If myBestLapColumn <> -1 Then
                            ' bestInInt defaults to 1 when there is no such column, and
                            ' numberOfLaps defaults to -1 when there is no laps column.
                            ' Integer.TryParse sets either one to 0 if its cell does not parse.
                            Dim bestInInt As Integer = 1
                            If myBestInColumn <> -1 Then
                                Integer.TryParse(row.ChildNodes(myBestInColumn).InnerText.Trim(), bestInInt)
                            End If
                            Dim numberOfLaps As Integer = -1
                            If myNumberOfLapsColumn <> -1 Then
                                Integer.TryParse(row.ChildNodes(myNumberOfLapsColumn).InnerText.Trim(), numberOfLaps)
                            End If

                            Dim bestLapString As String = row.ChildNodes(myBestLapColumn).InnerText.Trim()
                            Dim bestLap As Double = Double.MaxValue

                            ' A "-" best lap stays at Double.MaxValue, which marks that no best
                            ' lap was read.
                            If bestLapString <> "-" Then
                                bestLap = LapTimeStrings.ConvertTimeStringToDouble(bestLapString)
                            End If
                            ' The results update is skipped only for an empty row: 0 laps, no last
                            ' lap, no best lap and a lap start of 0. Without a laps column,
                            ' numberOfLaps is -1, so the update is always sent.
                            If numberOfLaps <> 0 OrElse lastLapTime <> -1 OrElse bestLap <> Double.MaxValue OrElse lapStartTime <> 0 Then
                                Dim laptimeMessage As New LaptimeResultsUpdateMessage(car.ID, numberOfLaps, lastLapTime, bestLap, bestInInt, lapStartTime)
                                resultList.Add(laptimeMessage)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return resultList.ToArray()
    End Function

    Private Function GetSessionName(aDoc As HtmlDocument) As String
        ' The session name joins the text of two header spans; for example, "A" and "B" give "A -
        ' B". If either span is missing, the page counts as having no session.
        Dim firstNode As HtmlNode = aDoc.DocumentNode.SelectSingleNode("/body/div/div[2]/fieldset/table/tbody/tr[1]/th[2]/span")
        Dim secondNode As HtmlNode = aDoc.DocumentNode.SelectSingleNode("/body/div/div[2]/fieldset/table/tbody/tr[3]/th[2]/span")

        If firstNode Is Nothing OrElse secondNode Is Nothing Then
            Return ""
        End If

        Return firstNode.InnerText & " - " & secondNode.InnerText
    End Function

    Private Function GetElapsedTime(aDoc As HtmlDocument) As Double
        ' The clock text is converted by LapTimeStrings; -1 is returned when the clock span is
        ' absent.
        Dim clockNode As HtmlNode = aDoc.DocumentNode.SelectSingleNode("/body/div/div[2]/h4/label[1]/span")
        If clockNode Is Nothing Then
            Return -1
        Else
            Return LapTimeStrings.ConvertTimeStringToDouble(clockNode.InnerText)
        End If
    End Function

    Private Function IsTitleError(aDoc As HtmlDocument) As Boolean
        Dim titleNode As HtmlNode = aDoc.GetElementbyId("Title")

        ' Only an element with id "Title" whose text contains the 404 message marks an error page.
        If titleNode IsNot Nothing AndAlso titleNode.InnerText.Contains("404 - File or directory not found.") Then
            Return True
        End If

        Return False
    End Function

    Private Function GetSessionStatus(aDoc As HtmlDocument) As eTrackStatus
        ' The flag comes from the class attribute of the first child of the FlagArea element. Any
        ' missing piece gives an empty string and therefore Unknown.
        Dim tsNode As HtmlNode = aDoc.DocumentNode.SelectSingleNode("//*[@id=""FlagArea""]")
        Dim spanNode As HtmlNode = tsNode?.FirstChild
        Dim tsClass As String = spanNode?.Attributes("class")?.Value

        Dim retValue As String = If(tsClass, "").ToLower

        Select Case retValue
            Case "flag f_greenflag"
                Return eTrackStatus.Green
            Case "flag f_yellowflag"
                Return eTrackStatus.Yellow
            Case "flag f_redflag"
                Return eTrackStatus.Red
            Case "flag f_checkeredflag"
                Return eTrackStatus.Checkered
            ' A stop flag is reported as Checkered, the same as the chequered flag.
            Case "flag f_stop"
                Return eTrackStatus.Checkered
            Case Else
                Return eTrackStatus.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Builds a one-sector track of length 1000, with a single sector of length 1000 in the first
    ''' list.
    ''' </summary>
    Protected Overridable Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        Dim startFinishSector As New SectorInfo("S1", "1", "1", 1000, True, True)
        Dim startFinishSectors As New List(Of SectorInfo)
        startFinishSectors.Add(startFinishSector)

        Return New AdvTrackInformationMessage(startFinishSectors, New List(Of SectorInfo),
                                              New List(Of SectorInfo), New List(Of SpeedTrapInfo),
                                              New List(Of SectorInfo), "Default Brazil Track", 1000, 1, "1", False)
    End Function

    Private Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        ' Three sectors of 1000 each, making a 3000-long, three-sector track. Each sector's second
        ' argument repeats the previous sector's third, and S1 wraps back to "3".
        Dim S1 As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim S2 As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim S3 As New SectorInfo("S3", "2", "3", 1000, True, False)

        Dim startFinishSectors As New List(Of SectorInfo) From {S1, S2, S3}

        Dim sector1Sectors As New List(Of SectorInfo)
        Dim sector2Sectors As New List(Of SectorInfo)

        ' A single speed trap entry is included, while the second and third sector lists stay
        ' empty.
        Dim speedTrap As New SpeedTrapInfo("Speed1", 0)
        Dim sttrapLocs As New List(Of SpeedTrapInfo)
        sttrapLocs.Add(speedTrap)

        Return New AdvTrackInformationMessage(startFinishSectors, sector1Sectors,
                                              sector2Sectors, sttrapLocs,
                                              New List(Of SectorInfo), "Default Cronococa HTML Track", 3000, 3, "3", False)
    End Function

#Region "IMessageParser"
    ''' <summary>
    ''' No initialization messages are supplied; ProcessHTMLDoc sends the session and track setup
    ''' when a session name first appears.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements Definitions.Communication.IMessageParser.GetInitializationMessages
        Return Nothing
    End Function
#End Region

End Class
