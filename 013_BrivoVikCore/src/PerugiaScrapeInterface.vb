' Turns a scraped live-timing HTML page into an array of timing messages, using HtmlAgilityPack
' XPath queries against fixed page positions. ProcessHTMLPage parses the raw text and hands the
' document to ProcessHTMLDoc. That method reads the session name, maps header columns to indices,
' and emits track layout and heartbeat messages. It then walks each table row to build per-car
' competitor, driver, sector, speed trap, pit and lap messages. The car list, column indices,
' session name and flags persist between calls, so pages must be fed to one instance in order. A
' change of session name clears that state.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BeldeVel.Core.NETStandard.Helpers
Imports HtmlAgilityPack

''' <summary>
''' Messages are produced by comparing each page with values remembered from earlier pages. A page
''' that repeats the previous one therefore yields mainly the heartbeat and the periodic results
''' updates.
''' </summary>
Public Class PerugiaScrapeInterface
  Implements IHTMLScrapeTSMessageParser

  Private Enum ScoreboardMode
    Timed
    Race
  End Enum

  ''' <summary>
  ''' Cars seen in the current session, keyed by their ID (the text of the car number column).
  ''' Cleared whenever the session name changes.
  ''' </summary>
  Private myListOfCars As New List(Of HTMLScrapeCar)
  ''' <summary>
  ''' Session name taken from the last page that had a non-empty one. Comparing against it is how a
  ''' new session is detected.
  ''' </summary>
  Private myCurrentSessionName As String = ""
  ''' <summary>
  ''' Set after the first page whose header row was found. Together with a new session, it decides
  ''' when a track layout message is sent.
  ''' </summary>
  Private myTableInitialized As Boolean = False

  ''' <summary>
  ''' Class names already announced with a ClassInformationMessage, so each is sent once per
  ''' session.
  ''' </summary>
  Private myKnownClasses As New HashSet(Of String)

  Private myTrackMessageSent As Boolean = False

  ''' <summary>
  ''' Cleared whenever the session name changes.
  ''' </summary>
  Private mySentRaceControlMessages As New HashSet(Of String)

  ''' <summary>
  ''' ReadOnly, so it is set only by the options constructor. It stays 0 when the parameterless
  ''' constructor is used or the key is absent.
  ''' </summary>
  Private ReadOnly mySessionLength As Double
  ''' <summary>
  ''' Last computed session clock value. It is stamped on the heartbeat and on every crossing, pit
  ''' and speed message from the same page.
  ''' </summary>
  Private myLastAdjustedSessionTime As Double = -1
  Private myRolloverCount As Integer = 0

  ''' <summary>
  ''' One logger shared by all instances. The GUID-like strings passed to it identify the logging
  ''' site.
  ''' </summary>
  Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)
  Public Sub New()

  End Sub

  ''' <summary>
  ''' Only the key "Session Length (HH:MM:SS.DDD)" is read; other keys are ignored. Null options
  ''' leave the session length at 0.
  ''' </summary>
  Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
    If IsNothing(aConnectionOptions) = False Then
      For Each tAdditionalInfo In aConnectionOptions.AdditionalConnectionInformation
        If tAdditionalInfo.Key IsNot Nothing Then
          Select Case tAdditionalInfo.Key
            Case "Session Length (HH:MM:SS.DDD)"
              mySessionLength = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(tAdditionalInfo.Value)
          End Select
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Linear search of the car list by ID. Returns Nothing when no car matches.
  ''' </summary>
  Protected Function GetCarByID(anID As String) As HTMLScrapeCar
    For Each tCar In myListOfCars
      If tCar.ID = anID Then
        Return tCar
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' A null or empty page returns Nothing, because VB string comparison treats Nothing as equal to
  ''' "". An exception while processing is logged and also returns Nothing, while ProcessHTMLDoc
  ''' itself returns an empty array when no session name is found.
  ''' </summary>
  Public Function ProcessHTMLPage(aPageHTMl As String) As BaseTimingMessage() Implements IHTMLScrapeTSMessageParser.ProcessHTMLPage

    If aPageHTMl <> "" Then
      Dim tHTMLDoc As New HtmlAgilityPack.HtmlDocument
      tHTMLDoc.LoadHtml(aPageHTMl)
      Try
        Return ProcessHTMLDoc(tHTMLDoc)
      Catch ex As Exception
        logger.Error(ex, "{44FE135A-D313-41A7-B6F2-FEEC34B3D9A9}", "Error parsing HTML document")
      End Try
    End If

    Return Nothing

  End Function

  ''' <summary>
  ''' Column positions found in the header row; -1 means the column has not been seen. These are
  ''' instance fields, so they carry over between pages. They are reset only when the session name
  ''' changes.
  ''' </summary>
  Dim carNumberIndex As Integer = -1
  Dim carModelIndex As Integer = -1
  Dim driverIndex As Integer = -1
  Dim bestLapIndex As Integer = -1
  Dim lastLapIndex As Integer = -1
  Dim lastLapGapIndex As Integer = -1
  Dim speedIndex As Integer = -1
  Dim lapNumberIndex As Integer = -1
  Dim pitStopIndex As Integer = -1
  Dim s1Index As Integer = -1
  Dim s2Index As Integer = -1
  Dim s3Index As Integer = -1

  ''' <summary>
  ''' Runs in a fixed order: session name, header columns, track message, session clock, split
  ''' header values, then one pass over the body rows. The column indices must be set before the
  ''' rows are read, and the track message is queued before any per-car message. Every message is
  ''' collected into one list and returned together.
  ''' </summary>
  Private Function ProcessHTMLDoc(aDoc As HtmlAgilityPack.HtmlDocument) As BaseTimingMessage()

    Dim tReturnList As New List(Of BaseTimingMessage)

    Dim tSessionGapToPrevious As Double = -1
    Dim tSessionName As String = Nothing
    Try
      ' Session name comes from the fourth breadcrumb link. The "<!--!-->" markers are stripped
      ' from it, as from every cell text below. A failing query is swallowed, which leaves the
      ' name as Nothing.
      Dim tSesionNode = aDoc.DocumentNode.SelectNodes("/body/div[1]/div/div/div/div[1]/nav/ol/li[4]/a")
      If tSesionNode IsNot Nothing Then
        If tSesionNode.Count > 0 Then
          tSessionName = tSesionNode(0).InnerText.Replace("<!--!-->", "")
        End If
      End If
    Catch ex As Exception

    End Try

    Dim tNewSession As Boolean = False
    Dim tSessionType As eSessionType = eSessionType.Qualify

    ' A missing name ends processing with an empty array. An empty name skips the new-session
    ' check but still parses the table against the existing state.
    If tSessionName Is Nothing Then
      Return tReturnList.ToArray
    ElseIf tSessionName = "" Then
    Else
      ' A new session name resets the column indices, cars, classes and sent flags, then queues a
      ' SessionInfoMessage. The type is Race only when the name contains "race" in any case;
      ' otherwise it stays Qualify.
      If tSessionName <> myCurrentSessionName Then
        myTrackMessageSent = False
        mySentRaceControlMessages.Clear()
        carNumberIndex = -1
        carModelIndex = -1
        driverIndex = -1
        bestLapIndex = -1
        lastLapGapIndex = -1
        lapNumberIndex = -1
        pitStopIndex = -1
        lastLapIndex = -1
        s1Index = -1
        s2Index = -1
        s3Index = -1
        speedIndex = -1
        myCurrentSessionName = tSessionName
        If myCurrentSessionName.ToLower.Contains("race") Then
          tSessionType = eSessionType.Race
        End If
        myListOfCars.Clear()
        myKnownClasses.Clear()
        tReturnList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, tSessionType, Me, DateTime.Now))
        tNewSession = True
      End If
    End If


    ' Prefers the row of a second thead and falls back to the first thead when no second one
    ' exists.
    Dim tTableHeaderRow = aDoc.DocumentNode.SelectNodes("/body/div[1]/div/div/div/div[3]/table/thead[2]/tr")
    If tTableHeaderRow Is Nothing Then
      tTableHeaderRow = aDoc.DocumentNode.SelectNodes("/body/div[1]/div/div/div/div[3]/table/thead/tr")
    End If
    If tTableHeaderRow IsNot Nothing Then
      If tTableHeaderRow.Nodes IsNot Nothing Then
        Dim tColumnIndex As Integer = 0
        ' Only "th" children advance tColumnIndex, so text or whitespace nodes between header
        ' cells do not shift the positions. Matching is on trimmed lower-case text. For example, "
        ' Split 1 " at the fifth th sets s1Index to 4.
        For t As Integer = 0 To tTableHeaderRow.Nodes.Count - 1
          Dim tTableHeaderNode As HtmlNode = tTableHeaderRow.Nodes(t)

          If tTableHeaderNode.Name = "th" Then
            Select Case tTableHeaderNode.InnerText.ToLower.Trim
              Case "#"
                carNumberIndex = tColumnIndex
              Case "car"
                carModelIndex = tColumnIndex
              Case "driver"
                driverIndex = tColumnIndex
              Case "best time"
                bestLapIndex = tColumnIndex
              Case "gap"
                lastLapGapIndex = tColumnIndex
              Case "lap"
                lapNumberIndex = tColumnIndex
              Case "pit"
                pitStopIndex = tColumnIndex
              Case "last time"
                lastLapIndex = tColumnIndex
              Case "split 1"
                s1Index = tColumnIndex
              Case "split 2"
                s2Index = tColumnIndex
              Case "split 3"
                s3Index = tColumnIndex
              Case "speed"
                speedIndex = tColumnIndex
            End Select
            tColumnIndex += 1
          End If
        Next

        ' Track layout is sent on a new session or on the first page with a header row.
        If tNewSession = True OrElse myTableInitialized = False Then

          ' Before resending, two SessionInfoMessages are queued. The first uses fresh random
          ' identifiers; the second restores the current session name.
          If tNewSession = False AndAlso myTrackMessageSent = True Then
            tReturnList.Add(New SessionInfoMessage(Guid.NewGuid.ToString(), Guid.NewGuid.ToString(), tSessionType, Me, DateTime.Now))
            tReturnList.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, tSessionType, Me, DateTime.Now))
          End If

          ' The three-split layout is used only when all three split columns exist; missing any
          ' one falls back to a single sector.
          If s1Index >= 0 AndAlso s2Index >= 0 AndAlso s3Index >= 0 Then
            tReturnList.Add(CreateDefault3SectorTrack)
            myTrackMessageSent = True
          Else
            tReturnList.Add(CreateDefault1SectorTrack)
            myTrackMessageSent = True
          End If

        End If

        myTableInitialized = True

        Try
          ' The strong text in the page's info area is converted to a number with LapTimeStrings.
          ' A "-" or missing node leaves tSessionGapToPrevious at -1.
          Dim tGapToPreviousNode = aDoc.DocumentNode.SelectNodes("/body/div[1]/div/div/div/div[2]/div[3]/span/strong")
          If tGapToPreviousNode IsNot Nothing Then
            If tGapToPreviousNode.Count > 0 Then
              Dim tText As String = tGapToPreviousNode(0).InnerText
              If tText <> "-" Then
                tSessionGapToPrevious = LapTimeStrings.ConvertTimeStringToDouble(tText)
              End If
            End If
          End If

          ' Session clock is the configured length minus that value. For example, a length of 3600
          ' and a value of 1200 give 2400. When the value stays -1, the result is the length plus
          ' 1.
          myLastAdjustedSessionTime = mySessionLength - tSessionGapToPrevious

        Catch ex As Exception
          logger.Error(ex, "{AD6DC109-A55B-40BB-B58C-ADC13F560235}", "Error processing Session times in RIS HTML scrape")
        End Try

        ' A heartbeat is queued on every page with a header row, always with green track status.
        tReturnList.Add(New HeartbeatMessage(eTrackStatus.Green, -1, -1, myLastAdjustedSessionTime, -1))


        ' Find the sector times
        Dim tF2LinkNode = aDoc.DocumentNode.SelectNodes("/body/div[1]/div/div/div/div[3]/table/thead[1]/tr/th[7]/span")
        ' Each split column's header span holds a value that is added to every car's split time
        ' below. The text is normalised first: "'" becomes ":" and "," becomes ".". A "-" or
        ' missing span leaves the value at 0, which turns off the sector calculation for that
        ' split.
        Dim tSector1Gap As Double = 0
        If tF2LinkNode IsNot Nothing Then
          If tF2LinkNode.Count > 0 Then
            Dim tText As String = tF2LinkNode(0).InnerText.Replace("<!--!-->", "").Replace("'", ":").Replace(",", ".")
            If tText <> "-" Then
              tSector1Gap = LapTimeStrings.ConvertTimeStringToDouble(tText)
            End If
          End If
        End If

        Dim tF3LinkNode = aDoc.DocumentNode.SelectNodes("/body/div[1]/div/div/div/div[3]/table/thead[1]/tr/th[9]/span")
        Dim tSector2Gap As Double = 0
        If tF3LinkNode IsNot Nothing Then
          If tF3LinkNode.Count > 0 Then
            Dim tText As String = tF3LinkNode(0).InnerText.Replace("<!--!-->", "").Replace("'", ":").Replace(",", ".")
            If tText <> "-" Then
              tSector2Gap = LapTimeStrings.ConvertTimeStringToDouble(tText)
            End If
          End If
        End If

        Dim tF4LinkNode = aDoc.DocumentNode.SelectNodes("/body/div[1]/div/div/div/div[3]/table/thead[1]/tr/th[11]/span")
        Dim tSector3Gap As Double = 0
        If tF4LinkNode IsNot Nothing Then
          If tF4LinkNode.Count > 0 Then
            Dim tText As String = tF4LinkNode(0).InnerText.Replace("<!--!-->", "").Replace("'", ":").Replace(",", ".")
            If tText <> "-" Then
              tSector3Gap = LapTimeStrings.ConvertTimeStringToDouble(tText)
            End If
          End If
        End If

        ' The row loop walks the child nodes of every tbody. A row that throws, for example a node
        ' without td cells, is logged and the loop continues with the next node.
        Dim tTableBodyNodes = aDoc.DocumentNode.SelectNodes("/body/div[1]/div/div/div/div[3]/table/tbody")
        If tTableBodyNodes IsNot Nothing AndAlso tTableBodyNodes.Nodes.Count > 0 Then
          For Each tCarTableRow As HtmlNode In tTableBodyNodes.Nodes
            Try

              Dim tCarNumber As String = ""
              Dim tCar As HTMLScrapeCar = Nothing
              Dim tCarClass As String = "Unknown"
              Dim tTeam As String = ""
              Dim tDriver As String = ""
              Dim tLaptime As Double = -1
              Dim tBestLaptime As Double = -1
              ' Initial value differs from any empty cell text. A car model is therefore only
              ' reported when the column exists, and the change check below works against real
              ' cell text.
              Dim tCarModel As String = "%^&*&^%"

              Dim tIsPitting As Boolean = False
              Dim tGapToPrevious1 As Double = -1
              Dim tGapToPrevious2 As Double = -1
              Dim tGapToPrevious3 As Double = -1
              Dim tGapToPrevious4 As Double = -1
              Dim tSpeedTrap As Double = -1
              Dim tLapCount As Integer = -1

              ' Every column read checks that its index is set and within this row's td count. A
              ' short row simply leaves the value at its default.
              If carNumberIndex >= 0 AndAlso carNumberIndex < tCarTableRow.SelectNodes("td").Count Then
                tCarNumber = tCarTableRow.SelectNodes("td")(carNumberIndex).InnerText.Replace("<!--!-->", "")
              End If
              ' Rows without a car number text are skipped entirely. No car is created for them.
              If tCarNumber <> "" Then

                tCar = myListOfCars.FirstOrDefault(Function(x) x.ID = tCarNumber)

                If driverIndex >= 0 AndAlso driverIndex < tCarTableRow.SelectNodes("td").Count Then
                  tDriver = tCarTableRow.SelectNodes("td")(driverIndex).InnerText.Replace("<!--!-->", "")
                End If

                If carModelIndex >= 0 AndAlso carModelIndex < tCarTableRow.SelectNodes("td").Count Then
                  tCarModel = tCarTableRow.SelectNodes("td")(carModelIndex).InnerText.Replace("<!--!-->", "")
                End If

                If lastLapIndex >= 0 AndAlso lastLapIndex < tCarTableRow.SelectNodes("td").Count Then
                  Dim tLastLapString = tCarTableRow.SelectNodes("td")(lastLapIndex).InnerText.Replace("<!--!-->", "").Replace("'", ":").Replace(",", ".")
                  ' "PIT IN" marks the car as pitting. "PIT OUT" and an empty cell give neither a
                  ' lap time nor pitting. Any other text is parsed as the last lap time.
                  If tLastLapString = "PIT IN" Then
                    tIsPitting = True
                  ElseIf tLastLapString = "PIT OUT" Then
                    tIsPitting = False
                  ElseIf tLastLapString <> "" Then
                    tLaptime = LapTimeStrings.ConvertTimeStringToDouble(tLastLapString)
                  End If
                End If

                If bestLapIndex >= 0 AndAlso bestLapIndex < tCarTableRow.SelectNodes("td").Count Then
                  Dim tTextBLaptime As String = tCarTableRow.SelectNodes("td")(bestLapIndex).InnerText.Replace("<!--!-->", "").Replace("'", ":").Replace(",", ".")
                  If tTextBLaptime <> "" Then
                    tBestLaptime = LapTimeStrings.ConvertTimeStringToDouble(tTextBLaptime)
                  End If
                End If


                If s1Index >= 0 AndAlso s1Index < tCarTableRow.SelectNodes("td").Count Then
                  Dim tSector1Time = tCarTableRow.SelectNodes("td")(s1Index).InnerText.Replace("<!--!-->", "").Replace("'", ":").Replace(",", ".")
                  ' The split values are cumulative from the line, so each earlier sector is
                  ' subtracted out. For example, splits 30, 60 and 90 plus header values of 2 give
                  ' 32, then 62 - 32 = 30, then 92 - 30 - 32 = 30.
                  If tSector1Time <> "" And tSector1Gap > 0 Then
                    tGapToPrevious1 = LapTimeStrings.ConvertTimeStringToDouble(tSector1Time) + tSector1Gap
                  End If
                End If

                If s2Index >= 0 AndAlso s2Index < tCarTableRow.SelectNodes("td").Count Then
                  Dim tSector2Time = tCarTableRow.SelectNodes("td")(s2Index).InnerText.Replace("<!--!-->", "").Replace("'", ":").Replace(",", ".")
                  If tSector2Time <> "" And tSector2Gap > 0 Then
                    tGapToPrevious2 = LapTimeStrings.ConvertTimeStringToDouble(tSector2Time) + tSector2Gap
                    If tGapToPrevious1 > 0 Then
                      tGapToPrevious2 -= tGapToPrevious1
                    End If
                  End If
                End If

                If s3Index >= 0 AndAlso s3Index < tCarTableRow.SelectNodes("td").Count Then
                  Dim tSector3Time = tCarTableRow.SelectNodes("td")(s3Index).InnerText.Replace("<!--!-->", "").Replace("'", ":").Replace(",", ".")
                  If tSector3Time <> "" And tSector3Gap > 0 Then
                    tGapToPrevious3 = LapTimeStrings.ConvertTimeStringToDouble(tSector3Time) + tSector3Gap
                    ' Sector 3 is made relative only when both earlier sectors are positive.
                    ' Otherwise it keeps its cumulative value.
                    If tGapToPrevious1 > 0 AndAlso tGapToPrevious2 > 0 Then
                      tGapToPrevious3 -= tGapToPrevious2
                      tGapToPrevious3 -= tGapToPrevious1
                    End If
                  End If
                End If

                ' The fourth sector is the rest of the lap. For example, a lap of 125 with sectors
                ' 32, 30 and 30 gives 33. It is computed only when all three sectors and the lap
                ' time are positive.
                If tGapToPrevious1 > 0 AndAlso tGapToPrevious2 > 0 AndAlso tGapToPrevious3 > 0 AndAlso tLaptime > 0 Then
                  tGapToPrevious4 = tLaptime - tGapToPrevious3 - tGapToPrevious2 - tGapToPrevious1
                End If

                If speedIndex >= 0 AndAlso speedIndex < tCarTableRow.SelectNodes("td").Count Then
                  Dim tSpeedTrapText As String = tCarTableRow.SelectNodes("td")(speedIndex).InnerText.Replace("<!--!-->", "").Replace("'", ":").Replace(",", ".")
                  If tSpeedTrapText <> "" Then
                    ' A failed parse leaves tSpeedTrap at 0, so no speed message is sent.
                    Double.TryParse(tSpeedTrapText, tSpeedTrap)
                  End If
                End If

                ' Lap count is read only for a car already known from an earlier page. A car's
                ' first row therefore never sends a lap count.
                If lapNumberIndex >= 0 AndAlso lapNumberIndex < tCarTableRow.SelectNodes("td").Count AndAlso tCar IsNot Nothing Then
                  Dim tLapCountString = tCarTableRow.SelectNodes("td")(lapNumberIndex).InnerText.Replace("<!--!-->", "")
                  If tLapCountString <> "" Then
                    Integer.TryParse(tLapCountString, tLapCount)
                  End If
                End If

                ' Only a real, not yet announced class produces a ClassInformationMessage.
                ' "Unknown" and empty names are never announced.
                If tCarClass <> "" AndAlso tCarClass <> "Unknown" AndAlso myKnownClasses.Contains(tCarClass) = False Then
                  tReturnList.Add(New ClassInformationMessage(tCarClass, tCarClass))
                  myKnownClasses.Add(tCarClass)
                End If

                Dim tSendCompetitorMessage As Boolean = False

                ' A new car is given four sector slots, matching the four sectors of the
                ' three-split layout, and its competitor message is queued. For a known car, a
                ' competitor message is queued again only when its model or team text changes.
                If tCar Is Nothing Then
                  tCar = New HTMLScrapeCar(tCarNumber, tCarModel, tTeam)
                  tCar.UpdateNumberOfSectors(4)
                  myListOfCars.Add(tCar)
                  tReturnList.Add(New CompetitorMessage(tCar.ID, tCar.ID, 0, 11, tCarClass, tTeam, tCarModel))
                  tSendCompetitorMessage = True
                Else
                  If tCarModel <> tCar.CarMake OrElse tTeam <> tCar.Team Then
                    tCar.CarMake = tCarModel
                    tCar.Team = tTeam
                    tReturnList.Add(New CompetitorMessage(tCar.ID, tCar.ID, 0, 11, tCarClass, tTeam, tCarModel))
                  End If
                End If

                ' Driver changes are sent only for non-empty names that differ from the stored
                ' one.
                If tDriver <> "" AndAlso tDriver <> tCar.DriverName Then
                  tCar.DriverName = tDriver
                  tReturnList.Add(New DriverMessage("", tDriver, tCar.ID, True))
                End If

                ' The branch is chosen by how many leading sectors are positive. In each branch a
                ' sector is sent only when it differs from the value stored in the car's
                ' LastSectorTimes, so unchanged splits on later pages send nothing.
                If tGapToPrevious1 > 0 AndAlso tGapToPrevious2 > 0 AndAlso tGapToPrevious3 > 0 And tGapToPrevious4 > 0 Then
                  If tCar.LastSectorTimes(0) <> tGapToPrevious1 Then
                    tCar.LastSectorTimes(0) = tGapToPrevious1
                    tReturnList.Add(New AdvSectorTimeLineCrossing(tCar.ID, "1", -1, tGapToPrevious1, False, myLastAdjustedSessionTime, False))
                  End If
                  If tCar.LastSectorTimes(1) <> tGapToPrevious2 Then
                    tCar.LastSectorTimes(1) = tGapToPrevious2
                    tReturnList.Add(New AdvSectorTimeLineCrossing(tCar.ID, "2", -1, tGapToPrevious2, False, myLastAdjustedSessionTime, False))
                  End If
                  If tCar.LastSectorTimes(2) <> tGapToPrevious3 Then
                    tCar.LastSectorTimes(2) = tGapToPrevious3
                    tReturnList.Add(New AdvSectorTimeLineCrossing(tCar.ID, "3", -1, tGapToPrevious3, True, myLastAdjustedSessionTime, False))
                  End If
                  If tCar.LastSectorTimes(3) <> tGapToPrevious4 Then
                    tCar.LastSectorTimes(3) = tGapToPrevious4
                    tReturnList.Add(New AdvSectorTimeLineCrossing(tCar.ID, "4", -1, tGapToPrevious4, True, myLastAdjustedSessionTime, False))
                  End If
                ElseIf tGapToPrevious1 > 0 AndAlso tGapToPrevious2 > 0 AndAlso tGapToPrevious3 > 0 Then
                  If tCar.LastSectorTimes(0) <> tGapToPrevious1 Then
                    tCar.LastSectorTimes(0) = tGapToPrevious1
                    tReturnList.Add(New AdvSectorTimeLineCrossing(tCar.ID, "1", -1, tGapToPrevious1, False, myLastAdjustedSessionTime, False))
                  End If
                  If tCar.LastSectorTimes(1) <> tGapToPrevious2 Then
                    tCar.LastSectorTimes(1) = tGapToPrevious2
                    tReturnList.Add(New AdvSectorTimeLineCrossing(tCar.ID, "2", -1, tGapToPrevious2, False, myLastAdjustedSessionTime, False))
                  End If
                  If tCar.LastSectorTimes(2) <> tGapToPrevious3 Then
                    tCar.LastSectorTimes(2) = tGapToPrevious3
                    tReturnList.Add(New AdvSectorTimeLineCrossing(tCar.ID, "3", -1, tGapToPrevious3, True, myLastAdjustedSessionTime, False))
                  End If
                ElseIf tGapToPrevious1 > 0 AndAlso tGapToPrevious2 > 0 Then
                  If tCar.LastSectorTimes(0) <> tGapToPrevious1 Then
                    tCar.LastSectorTimes(0) = tGapToPrevious1
                    tReturnList.Add(New AdvSectorTimeLineCrossing(tCar.ID, "1", -1, tGapToPrevious1, False, myLastAdjustedSessionTime, False))
                  End If
                  If tCar.LastSectorTimes(1) <> tGapToPrevious2 Then
                    tCar.LastSectorTimes(1) = tGapToPrevious2
                    tReturnList.Add(New AdvSectorTimeLineCrossing(tCar.ID, "2", -1, tGapToPrevious2, False, myLastAdjustedSessionTime, False))
                  End If
                ElseIf tGapToPrevious1 > 0 Then
                  If tCar.LastSectorTimes(0) <> tGapToPrevious1 Then
                    tCar.LastSectorTimes(0) = tGapToPrevious1
                    tReturnList.Add(New AdvSectorTimeLineCrossing(tCar.ID, "1", -1, tGapToPrevious1, False, myLastAdjustedSessionTime, False))
                  End If
                End If

                ' Any positive speed is sent on every page, without comparing to the previous
                ' value.
                If tSpeedTrap > 0 Then
                  tReturnList.Add(New SpeedTrapCrossingMessage(tCar.ID, "Speed1", tSpeedTrap, -1, -1, myLastAdjustedSessionTime, True))
                End If

                ' Pit state is stored on the car, so PitIn and PitOut are each queued once per
                ' transition. Any row whose lap cell is not "PIT IN" ends a stored pit stop.
                If tIsPitting = True AndAlso tCar.IsInPits = False Then
                  tReturnList.Add(New PitInMessage(tCar.ID, myLastAdjustedSessionTime, -1))
                  tCar.IsInPits = True
                End If

                If Not tIsPitting AndAlso tCar.IsInPits Then
                  tReturnList.Add(New PitOutMessage(tCar.ID, myLastAdjustedSessionTime, -1, -1))
                  tCar.IsInPits = False
                End If


                Dim tProcessedLap As Boolean = False
                ' A lap crossing is queued only when the last lap time differs from the stored
                ' one. Two identical consecutive laps therefore produce a single crossing.
                If tLaptime > 0 AndAlso tCar.LastLapTime <> tLaptime Then
                  tCar.LastLapTime = tLaptime
                  tReturnList.Add(New BasicTimeCrossingMessage(tCar.ID, tLaptime, myLastAdjustedSessionTime, False, False))
                  tProcessedLap = True
                End If

                ' Results updates are sent only on pages without a new lap. They go out for a new
                ' car, when the car's ResultUpdated flag is False, or when more than one minute
                ' has passed since the car's last update. Lap count and best lap are sent as
                ' separate messages, with -1 in the fields not being reported.
                If tProcessedLap = False Then
                  If tSendCompetitorMessage = True OrElse (DateTime.Now - tCar.LastResultsUpdate).TotalMinutes > 1 OrElse tCar.ResultUpdated = False Then
                    tCar.LastResultsUpdate = DateTime.Now
                    tCar.ResultUpdated = True

                    If tLapCount <> -1 AndAlso tLapCount > 0 Then
                      tReturnList.Add(New LaptimeResultsUpdateMessage(tCar.ID, tLapCount, -1, -1, -1, -1))
                    End If

                    If tBestLaptime <> -1 Then
                      tReturnList.Add(New LaptimeResultsUpdateMessage(tCar.ID, -1, -1, tBestLaptime, -1, -1))
                    End If
                  End If
                End If
              End If

            Catch ex As Exception
              logger.Error(ex, "{1EC2F49F-D9DA-449A-AB39-27AB88368C70}", "Error processing car in RIS HTML scrape")
            End Try
          Next
        End If
      End If
    End If

    Return tReturnList.ToArray
  End Function

  ''' <summary>
  ''' Four chained sectors of 1000 each, linked 4→1, 1→2, 2→3 and 3→4. S1 alone has the last flag
  ''' set, and S4 alone has the previous one set. A single speed trap "Speed1" matches the name used
  ''' in SpeedTrapCrossingMessage. Overridable, so a subclass can supply another layout for pages
  ''' with three splits.
  ''' </summary>
  Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
    Dim tS1 As New SectorInfo("S1", "4", "1", 1000, False, True)
    Dim tS2 As New SectorInfo("S2", "1", "2", 1000, False, False)
    Dim tS3 As New SectorInfo("S3", "2", "3", 1000, False, False)
    Dim tS4 As New SectorInfo("S4", "3", "4", 1000, True, False)
    Dim tAdvSectors As New List(Of SectorInfo)
    tAdvSectors.Add(tS1)
    tAdvSectors.Add(tS2)
    tAdvSectors.Add(tS3)
    tAdvSectors.Add(tS4)
    Dim tTimedTrapsP1 As New List(Of SectorInfo)
    Dim tTimedTrapsP2 As New List(Of SectorInfo)
    Dim tSpeedtrap1 As New SpeedTrapInfo("Speed1", 0)
    Dim tLSP As New List(Of SpeedTrapInfo)
    tLSP.Add(tSpeedtrap1)
    Return New AdvTrackInformationMessage(tAdvSectors, tTimedTrapsP1, tTimedTrapsP2, tLSP, New List(Of SectorInfo), "Default SportResult Track", 3000, 3, "3", False)
  End Function

  ''' <summary>
  ''' One sector from point 1 to point 1 with both flags set, plus the same "Speed1" trap. Used when
  ''' any split column is missing.
  ''' </summary>
  Protected Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
    Dim tS1 As New SectorInfo("S1", "1", "1", 1000, True, True)
    Dim tAdvSectors As New List(Of SectorInfo)
    tAdvSectors.Add(tS1)
    Dim tTimedTrapsP1 As New List(Of SectorInfo)
    Dim tTimedTrapsP2 As New List(Of SectorInfo)
    Dim tSpeedtrap1 As New SpeedTrapInfo("Speed1", 0)
    Dim tLSP As New List(Of SpeedTrapInfo)
    tLSP.Add(tSpeedtrap1)
    Return New AdvTrackInformationMessage(tAdvSectors, tTimedTrapsP1, tTimedTrapsP2, tLSP, New List(Of SectorInfo), "Default SportResult Track", 1000, 1, "1", False)
  End Function

  ''' <summary>
  ''' Returns Nothing, so callers receive no initialization messages from this parser.
  ''' </summary>
  Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
    Return Nothing
  End Function


End Class
