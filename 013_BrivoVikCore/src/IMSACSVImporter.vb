' Turns a timing CSV export into a list of timing messages. The header row is scanned for sector
' columns and speed-trap columns, which together define the track-layout message. Each data row
' then becomes heartbeat, class, competitor, driver, sector, speed-trap, pit and lap messages.
' StartDataImport and GetListOfCSVLapItems both rebuild the shared sector and speed-trap
' correlation lists from the header before reading any row. ReadLine depends on those lists and on
' the set of cars that StartDataImport creates, so rows are parsed only after that setup.
' AppendFile reuses the lap-item parse to append one closing line per car to the same file.
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.Enums

<DataImporter("{DCC37CBB-FBAD-4BEF-9C1D-AB5363FAF5DB}", "IMSA Timing", "1.0.0")>
Public Class IMSACSVImporter
    Inherits AbstractCSVImporter
    Implements IDataImporter

    ''' <summary>
    ''' Index of the first data row. The header is always read from row 0 whatever this holds, so
    ''' the default of 1 skips only the header.
    ''' </summary>
    Public Property StartingRow As Integer = 1
    ''' <summary>
    ''' Zero-based CSV column positions used by ReadLine. A column whose index is at or beyond a
    ''' row's column count is ignored for that row, and its default value is kept.
    ''' </summary>
    Public Property CarNumberColumnIndex As Integer = 0
    Public Property CategoryColumnIndex As Integer = 1
    Public Property DriverColumnIndex As Integer = 2
    Public Property LaptimeColumnIndex As Integer = 4
    Public Property SessionElapsedTimeColumnIndex As Integer = 5
    Public Property TrackStatusColumnIndex As Integer = 6
    Public Property TrackLocationColumnIndex As Integer = 7
    ''' <summary>
    ''' Timed and race sessions both accept the same single CSV file description.
    ''' </summary>
    Public Overridable ReadOnly Property ProtocolImportDescriptionsTimedSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get
            Return {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)}
        End Get
    End Property
    Public Overridable ReadOnly Property ProtocolImportDescriptionsRaceSession() As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get
            Return {New ProtocolFileDescription("T&&S Import File", "CSV|*.csv", True)}
        End Get
    End Property
    ''' <summary>
    ''' Header columns recognised as sectors. After sorting, each entry's SectorIndex and
    ''' SectorFinishLine are overwritten with its 1-based position.
    ''' </summary>
    Private myListOfSectors As List(Of SectorCorrelation) = New List(Of SectorCorrelation)
    ''' <summary>
    ''' Header columns recognised as speed traps. SectorIndex holds the column index here, not a
    ''' sector number.
    ''' </summary>
    Private myListOfSpeedTraps As List(Of SectorCorrelation) = New List(Of SectorCorrelation)
    Private myCategoryAlias As CategoryAlias = New CategoryAlias
    ''' <summary>
    ''' Hook for subclasses. Returning Nothing is treated as an empty list by StartDataImport.
    ''' </summary>
    Protected Overridable Function GetListNonTrackSectorDefinitions() As List(Of SectorInfo)
        Return Nothing
    End Function
    ''' <summary>
    ''' Hook for subclasses to add extra crossings per row from the sector-name-to-time map.
    ''' Returning Nothing adds nothing.
    ''' </summary>
    Protected Overridable Function GetNonTrackSectorTimes(aCarID As String, aSectorNamesTimesDictionary As Dictionary(Of String, Double), aLapElapsedTime As Double) As List(Of AdvSectorTimeLineCrossing)
        Return Nothing
    End Function
    ''' <summary>
    ''' Car numbers already given a driver message. It is created only in StartDataImport, which
    ''' ReadLine depends on.
    ''' </summary>
    Private myCarsSeen As HashSet(Of String)
    ''' <summary>
    ''' Only the first path is read; any other paths, and aMergeSessions, are not used here.
    ''' Clearing the correlation lists first keeps a previous import's columns out of this one.
    ''' </summary>
    Public Overridable Function StartDataImport(aFilePaths() As String, aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        myCarsSeen = New HashSet(Of String)
        Me.myListOfSectors.Clear()
        Me.myListOfSpeedTraps.Clear()
        Dim theTimingMessages As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)
        Dim theFileContents As String
        Using theStreamReader As New IO.StreamReader(aFilePaths(0))
            theFileContents = theStreamReader.ReadToEnd()
        End Using

        Dim theLines() As String = theFileContents.Split(vbCrLf)
        Dim theSectorRegexpMatch = New Regex("S\d{2}")
        Dim theSpeedTrapRegEx = New Regex("SP\w{1}")
        If (theLines.Count > 0) Then
            'Read header
            If (aStartNewSession) Then
                ' Only when a new session is requested is a session info message emitted first. It
                ' uses the file name without extension as both of its name arguments.
                Dim theSessionInfoMessage As New SessionInfoMessage(IO.Path.GetFileNameWithoutExtension(aFilePaths(0)), IO.Path.GetFileNameWithoutExtension(aFilePaths(0)), aSessionType, New BrivoVikJSONInterface, DateTime.Now)
                theTimingMessages.Add(theSessionInfoMessage)
            End If
            ' Header cells are compared after trimming spaces and double quotes. Only 3-character
            ' names qualify. A name matching S plus two digits is a sector: "S01" gets sector
            ' number 1 and the name "S1". Otherwise a name starting with SP plus one word
            ' character, such as "SPT", is a speed trap.
            Dim theHeaders As String() = theLines(0).Split(",")
            For theColumnId As Integer = 0 To theHeaders.Count - 1
                Dim theColumnString As String = theHeaders(theColumnId).Trim().Trim(Chr(34)).Trim
                If (theColumnString.Length = 3 AndAlso theSectorRegexpMatch.IsMatch(theColumnString)) Then
                    Me.myListOfSectors.Add(New SectorCorrelation(theColumnId, Int32.Parse(theColumnString.Substring(1)), theColumnString))
                ElseIf (theColumnString.Length = 3 AndAlso theSpeedTrapRegEx.IsMatch(theColumnString)) Then
                    Me.myListOfSpeedTraps.Add(New SectorCorrelation(theColumnId, theColumnId, theColumnString))
                End If
            Next


            ' Sorting by the parsed sector number lets sector columns appear in any order. For
            ' example, headers S02,S01 end up as S1 then S2.
            Me.myListOfSectors.Sort(New SectorCorrelationSorter)

            Dim theSectors As List(Of SectorInfo) = New List(Of SectorInfo)
            ' Each sector's third SectorInfo value is its position n, and its second is the
            ' previous position, so the first sector wraps to the count. With S1,S2,S3 the pairs
            ' are (3,1), (1,2), (2,3). The first sector gets flags (False, True) and the last gets
            ' (True, False). A single sector takes only the first branch.
            For theSectorIterator As Integer = 0 To Me.myListOfSectors.Count - 1
                Me.myListOfSectors(theSectorIterator).SectorIndex = theSectorIterator + 1
                Me.myListOfSectors(theSectorIterator).SectorFinishLine = theSectorIterator + 1
                If (theSectorIterator = 0) Then
                    theSectors.Add(New SectorInfo(Me.myListOfSectors(theSectorIterator).SectorName, Me.myListOfSectors.Count, theSectorIterator + 1, 1000, False, True))
                ElseIf (theSectorIterator = Me.myListOfSectors.Count - 1) Then
                    theSectors.Add(New SectorInfo(Me.myListOfSectors(theSectorIterator).SectorName, theSectorIterator, theSectorIterator + 1, 1000, True, False))
                Else
                    theSectors.Add(New SectorInfo(Me.myListOfSectors(theSectorIterator).SectorName, theSectorIterator, theSectorIterator + 1, 1000, False, False))
                End If
            Next
            Dim theSpeedTraps As List(Of SpeedTrapInfo) = New List(Of SpeedTrapInfo)
            For theSpeedTrapIterator As Integer = 0 To Me.myListOfSpeedTraps.Count - 1
                theSpeedTraps.Add(New SpeedTrapInfo(Me.myListOfSpeedTraps(theSpeedTrapIterator).SectorName, theSpeedTrapIterator))
            Next

            ' The layout message's total length is 1000 per sector, matching the 1000 passed to
            ' each SectorInfo. With three sectors it is 3000.
            Dim theNonTrackSectors As List(Of SectorInfo) = Me.GetListNonTrackSectorDefinitions()
            If (theNonTrackSectors Is Nothing) Then
                theNonTrackSectors = New List(Of SectorInfo)
            End If
            Dim theTrackInfoMessage As New AdvTrackInformationMessage(theSectors, New List(Of SectorInfo), New List(Of SectorInfo), theSpeedTraps, theNonTrackSectors, Guid.NewGuid.ToString, 1000 * theSectors.Count, 10, Me.myListOfSectors.Count, False)
            theTimingMessages.Add(theTrackInfoMessage)
            ' ReadLine returns Nothing for lines without a comma, such as a trailing empty line,
            ' and those are skipped.
            For theLineNumber As Integer = Me.StartingRow To theLines.Count - 1
                Dim theParseLineResult As List(Of BaseTimingMessage) = Me.ReadLine(theLines(theLineNumber))
                If (theParseLineResult IsNot Nothing) Then
                    theTimingMessages.AddRange(theParseLineResult)
                End If
            Next

        End If
        Return New DataImportResult() With {.TimingMessages = theTimingMessages}
    End Function

    Private Function ReadLine(aLine As String) As List(Of BaseTimingMessage)
        ' Columns are split on every comma, so a quoted value containing a comma would shift all
        ' later columns.
        Dim theColumns As String() = aLine.Split(",")
        If (theColumns.Count = 1) Then
            Return Nothing
        End If
        Dim theReturnValue As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)
        Dim theCarNumber As String = ""
        Dim theCategory As String = ""
        ' A row too short to reach the elapsed-time column keeps 0. An empty cell gives -1
        ' instead.
        Dim theSessionElapsedTime As Double = 0
        Dim theLapTime As Double = 0
        Dim theTrackStatus As eTrackStatus = eTrackStatus.Green
        If (Me.SessionElapsedTimeColumnIndex < theColumns.Count) Then
            Dim theSessionElapsedTimeColumn As String = theColumns(SessionElapsedTimeColumnIndex).Trim().Trim(Chr(34)).Trim
            If (theSessionElapsedTimeColumn.Length = 0) Then
                theSessionElapsedTime = -1
            Else
                theSessionElapsedTime = LapTimeStrings.ConvertTimeStringToDouble(theSessionElapsedTimeColumn)
            End If
        End If
        If (Me.TrackStatusColumnIndex < theColumns.Count) Then

            ' Matching is case-insensitive. Only "yellow" yields Yellow; any other value,
            ' including an empty cell, is treated as Green.
            Select Case theColumns(Me.TrackStatusColumnIndex).Trim().Trim(Chr(34)).Trim.ToLower
                Case "green"
                    theTrackStatus = eTrackStatus.Green
                Case "yellow"
                    theTrackStatus = eTrackStatus.Yellow
                Case Else
                    theTrackStatus = eTrackStatus.Green
            End Select
        End If
        ' The heartbeat is always the first message of a row, so later messages in the row share
        ' its elapsed time.
        Dim theHeartbeatMessage As New HeartbeatMessage(theTrackStatus, -1, -1, theSessionElapsedTime, -1)

        theReturnValue.Add(theHeartbeatMessage)
        If (Me.CategoryColumnIndex < theColumns.Count) Then
            theCategory = theColumns(Me.CategoryColumnIndex).Trim().Trim(Chr(34)).Trim
            ' The raw category is passed twice to the alias lookup. The result names both the
            ' class message and the competitor's class.
            theCategory = myCategoryAlias.GetCategoryDescription(theCategory, theCategory)
            Dim theClassInfoMessage As New ClassInformationMessage(theCategory, theCategory)
            theReturnValue.Add(theClassInfoMessage)
        End If
        If (Me.CarNumberColumnIndex < theColumns.Count) Then
            theCarNumber = theColumns(Me.CarNumberColumnIndex).Trim().Trim(Chr(34)).Trim
            ' The car number serves as both identifiers of the competitor. If the car column is
            ' missing, the car number stays "" for all later messages.
            Dim theCompetitorMessage As New CompetitorMessage(theCarNumber, theCarNumber, 1, 0, theCategory, "%^&*&^%", "%^&*&^%")
            theReturnValue.Add(theCompetitorMessage)
        End If

        Dim theIsInPit As Boolean = False
        If (Me.TrackLocationColumnIndex < theColumns.Count) Then
            If (theColumns(Me.TrackLocationColumnIndex).Trim().Trim(Chr(34)).Trim.ToLower = "pit") Then
                theIsInPit = True
            End If
        End If
        ' A driver message is sent for the first row of each car, even a pit row. After that it is
        ' sent only for rows that are not in the pit.
        If (Not theIsInPit OrElse Not Me.myCarsSeen.Contains(theCarNumber)) Then
            If (Not Me.myCarsSeen.Contains(theCarNumber)) Then
                Me.myCarsSeen.Add(theCarNumber)
            End If
            If (Me.DriverColumnIndex < theColumns.Count) Then
                Dim theDriverNumber As String = theColumns(Me.DriverColumnIndex).Trim().Trim(Chr(34)).Trim
                Dim theDriverMessage As New DriverMessage("", theDriverNumber, theCarNumber, True)
                theReturnValue.Add(theDriverMessage)
            End If
        End If


        ' Sector names must be unique, because Dictionary.Add throws on a repeated key.
        Dim theSectorTimes As Dictionary(Of String, Double) = New Dictionary(Of String, Double)
        For theSectorIterator As Integer = 0 To Me.myListOfSectors.Count - 1
            If (Me.myListOfSectors(theSectorIterator).ColumnIndex < theColumns.Count) Then
                Dim theSectorTimeString As String = theColumns(Me.myListOfSectors(theSectorIterator).ColumnIndex).Trim().Trim(Chr(34)).Trim
                Dim theSectorTime As Double = LapTimeStrings.ConvertTimeStringToDouble(theSectorTimeString)
                theSectorTimes.Add(Me.myListOfSectors(theSectorIterator).SectorName, theSectorTime)
                ' A time of zero or below, such as an empty or unparsable cell, is sent as -1. The
                ' crossing is still emitted, so every sector produces a message. The final
                ' sector's crossing is flagged as the last one.
                If (theSectorTime > 0) Then
                    Dim theSectorTimeLineCrossing As AdvSectorTimeLineCrossing = New AdvSectorTimeLineCrossing(theCarNumber, Me.myListOfSectors(theSectorIterator).SectorFinishLine, theSessionElapsedTime, theSectorTime, theSectorIterator = Me.myListOfSectors.Count - 1, theSessionElapsedTime, False)
                    theReturnValue.Add(theSectorTimeLineCrossing)
                Else
                    Dim theSectorTimeLineCrossing As AdvSectorTimeLineCrossing = New AdvSectorTimeLineCrossing(theCarNumber, Me.myListOfSectors(theSectorIterator).SectorFinishLine, theSessionElapsedTime, -1, theSectorIterator = Me.myListOfSectors.Count - 1, theSessionElapsedTime, False)
                    theReturnValue.Add(theSectorTimeLineCrossing)
                End If
            End If
        Next

        'Non track sector times may be added here
        Dim theNonTrackSectorCrossings As List(Of AdvSectorTimeLineCrossing) = Me.GetNonTrackSectorTimes(theCarNumber, theSectorTimes, theSessionElapsedTime)
        If (theNonTrackSectorCrossings IsNot Nothing) Then
            For Each theCrossing In theNonTrackSectorCrossings
                theReturnValue.Add(theCrossing)
            Next
        End If

        For theSpeedTrapIterator As Integer = 0 To Me.myListOfSpeedTraps.Count - 1
            If (Me.myListOfSpeedTraps(theSpeedTrapIterator).ColumnIndex < theColumns.Count) Then
                Dim theSpeedTrapSpeedString As String = theColumns(Me.myListOfSpeedTraps(theSpeedTrapIterator).ColumnIndex).Trim().Trim(Chr(34)).Trim
                ' A cell that parses to NaN produces no speed-trap message.
                Dim theSpeedTrapSpeed As Double = StringFunctions.ParseStringAsDouble(theSpeedTrapSpeedString)
                If (Not Double.IsNaN(theSpeedTrapSpeed)) Then
                    ' Values are converted from miles per hour to kilometres per hour. For
                    ' example, 100 becomes 160.934.
                    theSpeedTrapSpeed = theSpeedTrapSpeed * 1.60934
                    Dim theSpeedTrapMessage As New SpeedTrapCrossingMessage(theCarNumber, Me.myListOfSpeedTraps(theSpeedTrapIterator).SectorName, theSpeedTrapSpeed, -1, -1, -1, False)
                    theReturnValue.Add(theSpeedTrapMessage)
                End If
            End If
        Next

        ' A row whose location is "pit" produces a pit-in before the lap crossing and a pit-out
        ' after it, so the lap is bracketed by both.
        If (Me.TrackLocationColumnIndex < theColumns.Count) Then
            If (theColumns(Me.TrackLocationColumnIndex).Trim().Trim(Chr(34)).Trim.ToLower = "pit") Then
                Dim thePitInMessage As New PitInMessage(theCarNumber, theSessionElapsedTime, -1)
                theReturnValue.Add(thePitInMessage)
                theIsInPit = True
            End If
        End If

        If (Me.LaptimeColumnIndex < theColumns.Count) Then
            theLapTime = LapTimeStrings.ConvertTimeStringToDouble(theColumns(Me.LaptimeColumnIndex).Trim().Trim(Chr(34)).Trim)
            ' Only a positive lap time produces a lap crossing. A zero or unparsable time leaves
            ' the pit messages to stand alone.
            If (theLapTime > 0) Then
                Dim theTimeCrossingMessage As New BasicTimeCrossingMessage(theCarNumber, theLapTime, theSessionElapsedTime, False, False)
                theReturnValue.Add(theTimeCrossingMessage)
            End If
        End If
        If (theIsInPit) Then
            Dim thePitOutMessage As New PitOutMessage(theCarNumber, theSessionElapsedTime, -1, -1)
            theReturnValue.Add(thePitOutMessage)
        End If

        Return theReturnValue
    End Function

    ''' <summary>
    ''' Repeats StartDataImport's header parsing and sector numbering, but turns each data row into
    ''' a CSVLapItem. A row is kept only when CSVLapItem.ReadLine returns True. The shared
    ''' correlation lists are left filled, so the next import clears them again.
    ''' </summary>
    Public Function GetListOfCSVLapItems(aFilePath As String) As List(Of CSVLapItem)
        Dim theReturnValue As List(Of CSVLapItem) = New List(Of CSVLapItem)
        Me.myListOfSectors.Clear()
        Me.myListOfSpeedTraps.Clear()
        Dim theFileContents As String
        Using theStreamReader As New IO.StreamReader(aFilePath)
            theFileContents = theStreamReader.ReadToEnd()
        End Using

        Dim theLines() As String = theFileContents.Split(vbCrLf)
        Dim theSectorRegexpMatch = New Regex("S\d{2}")
        Dim theSpeedTrapRegEx = New Regex("SP\w{1}")
        If (theLines.Count > 0) Then
            'Read header

            Dim theHeaders As String() = theLines(0).Split(",")
            For theColumnId As Integer = 0 To theHeaders.Count - 1
                Dim theColumnString As String = theHeaders(theColumnId).Trim().Trim(Chr(34)).Trim
                If (theColumnString.Length = 3 AndAlso theSectorRegexpMatch.IsMatch(theColumnString)) Then
                    Me.myListOfSectors.Add(New SectorCorrelation(theColumnId, Int32.Parse(theColumnString.Substring(1)), theColumnString))
                ElseIf (theColumnString.Length = 3 AndAlso theSpeedTrapRegEx.IsMatch(theColumnString)) Then
                    Me.myListOfSpeedTraps.Add(New SectorCorrelation(theColumnId, theColumnId, theColumnString))
                End If
            Next


            Me.myListOfSectors.Sort(New SectorCorrelationSorter)

            ' The sector and speed-trap info lists built here mirror StartDataImport but are not
            ' returned.
            Dim theSectors As List(Of SectorInfo) = New List(Of SectorInfo)
            For theSectorIterator As Integer = 0 To Me.myListOfSectors.Count - 1
                Me.myListOfSectors(theSectorIterator).SectorIndex = theSectorIterator + 1
                Me.myListOfSectors(theSectorIterator).SectorFinishLine = theSectorIterator + 1
                If (theSectorIterator = 0) Then
                    theSectors.Add(New SectorInfo(Me.myListOfSectors(theSectorIterator).SectorName, Me.myListOfSectors.Count, theSectorIterator + 1, 1000, False, True))
                ElseIf (theSectorIterator = Me.myListOfSectors.Count - 1) Then
                    theSectors.Add(New SectorInfo(Me.myListOfSectors(theSectorIterator).SectorName, theSectorIterator, theSectorIterator + 1, 1000, True, False))
                Else
                    theSectors.Add(New SectorInfo(Me.myListOfSectors(theSectorIterator).SectorName, theSectorIterator, theSectorIterator + 1, 1000, False, False))
                End If
            Next
            Dim theSpeedTraps As List(Of SpeedTrapInfo) = New List(Of SpeedTrapInfo)
            For theSpeedTrapIterator As Integer = 0 To Me.myListOfSpeedTraps.Count - 1
                theSpeedTraps.Add(New SpeedTrapInfo(Me.myListOfSpeedTraps(theSpeedTrapIterator).SectorName, theSpeedTrapIterator))
            Next

            For theLineNumber As Integer = Me.StartingRow To theLines.Count - 1
                Dim theCSVLapItem As CSVLapItem = New CSVLapItem
                If (theCSVLapItem.ReadLine(theLines(theLineNumber), Me.myListOfSectors, Me.myListOfSpeedTraps)) Then
                    theReturnValue.Add(theCSVLapItem)
                End If
            Next

        End If
        Return theReturnValue
    End Function

    ''' <summary>
    ''' The whole file is parsed before anything is written, so lines appended during this call are
    ''' not read back.
    ''' </summary>
    Public Sub AppendFile(aFilePath As String)
        Dim theCSVLapItemList As List(Of CSVLapItem) = Me.GetListOfCSVLapItems(aFilePath)
        Dim theseenDrivers As List(Of String) = New List(Of String)
        ' Walking backwards means the first row seen for each car is its last row in the file. The
        ' car is recorded even when that row is a pit lap, so only the final row per car is ever
        ' considered.
        For theLineNumber As Integer = theCSVLapItemList.Count - 1 To 0 Step -1
            If (Not theseenDrivers.Contains(theCSVLapItemList(theLineNumber).CarNumber)) Then
                If (Not theCSVLapItemList(theLineNumber).IsPitLap) Then
                    ' The file is opened in append mode once for each car that gets a line.
                    Using theStreamWriter As New IO.StreamWriter(aFilePath, True)
                        Dim theNegativeSectorTimes As List(Of Double) = New List(Of Double)
                        Dim theNegativeSpeedTraps As List(Of Double) = New List(Of Double)
                        For Each theSectorTime As Double In theCSVLapItemList(theLineNumber).ListOfSectorTimes
                            theNegativeSectorTimes.Add(-1)
                        Next
                        For Each theSpeedTrapSpeed As Double In theCSVLapItemList(theLineNumber).ListOfSpeedTrapSpeeds
                            theNegativeSpeedTraps.Add(-1)
                        Next
                        ' The new line copies car, category and driver. Its elapsed time is the
                        ' last row's plus 600 and its lap value is 600: a last row at 3600 gives
                        ' 4200. It carries a True flag and one -1 for each sector time and
                        ' speed-trap value in the source row.
                        Dim theCSVLapItem As CSVLapItem = New CSVLapItem(theCSVLapItemList(theLineNumber).CarNumber, theCSVLapItemList(theLineNumber).CategoryName, theCSVLapItemList(theLineNumber).DriverName, theCSVLapItemList(theLineNumber).ElapsedTime + 600, 600, eTrackStatus.Green, True, theNegativeSectorTimes, theNegativeSpeedTraps)
                        theStreamWriter.WriteLine(theCSVLapItem.Writeline)
                    End Using
                End If
                theseenDrivers.Add(theCSVLapItemList(theLineNumber).CarNumber)
            End If
        Next
    End Sub


End Class

''' <summary>
''' Maps one CSV column to a sector or speed trap. The first constructor leaves SectorFinishLine as
''' Nothing until the importer assigns the position.
''' </summary>
Public Class SectorCorrelation
    Public ColumnIndex As Integer
    Public SectorIndex As Integer
    Public SectorName As String
    Public SectorFinishLine As String
    Sub New(aColumnIndex As Integer, aSectorIndex As Integer, aSectorName As String)
        Me.ColumnIndex = aColumnIndex
        Me.SectorIndex = aSectorIndex
        ' Every "S0" becomes "S", so "S01" becomes "S1" while "S10" is unchanged.
        Me.SectorName = aSectorName.Replace("S0", "S")
    End Sub
    Sub New(aColumnIndex As Integer, aSectorIndex As Integer, aSectorName As String, aFinishLine As String)
        Me.ColumnIndex = aColumnIndex
        Me.SectorIndex = aSectorIndex
        Me.SectorName = aSectorName.Replace("S0", "S")
        Me.SectorFinishLine = aFinishLine
    End Sub
End Class
Public Class SectorCorrelationSorter
    Implements IComparer(Of SectorCorrelation)
    ''' <summary>
    ''' Orders ascending by SectorIndex. Equal indices compare as 0, and List.Sort is unstable, so
    ''' duplicate sector numbers may keep either order.
    ''' </summary>
    Public Function Compare(x As SectorCorrelation, y As SectorCorrelation) As Integer Implements IComparer(Of SectorCorrelation).Compare
        If (x.SectorIndex > y.SectorIndex) Then
            Return 1
        ElseIf (x.SectorIndex < y.SectorIndex) Then
            Return -1
        End If
        Return 0

    End Function
End Class
