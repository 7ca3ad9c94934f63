Imports System.Globalization
Imports BeldeVel.Core.NETStandard.Helpers
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication

''' <summary>
''' Cronococa Enhanced RMonitor protocol - inherits from ImsaEnhancedRMonitorProtocol
''' Handles $COMP, $M, $S, $L and $J messages itself and delegates all other message types to the IMSA ProcessIndividualString
''' Overrides specific handlers to add Cronococa-specific variations
''' </summary>
<TSMessageParserAttribute("{B4B1B7F8-6F3C-4A4E-8A2F-1C8D6C5B7E90}", "Cronococa Enhanced RMon Timing", "1.0.0")>
Public Class CronococaEnhancedRMonitorProtocol
    Inherits ImsaEnhancedRMonitorProtocol

    ' Track the last $SFT entry time for duplicate detection
    Private _lastSftElapsedTime As New Dictionary(Of String, Double)
    ''' <summary>
    ''' Holds car ids whose last $L SFT/SFP line was not newer than the stored $J elapsed time. The
    ''' next $J for such a car is returned as raw text only, and the id is then cleared.
    ''' </summary>
    Private _duplicateSftCarIds As New HashSet(Of String)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(options As CommunicationInterfaceOptions)
        MyBase.New(options)
    End Sub

    Protected Overrides Function GetProtocolID() As Guid
        ' This must stay equal to the GUID in the TSMessageParserAttribute on this class.
        Return Guid.Parse("{B4B1B7F8-6F3C-4A4E-8A2F-1C8D6C5B7E90}")
    End Function

    Protected Overrides ReadOnly Property IncludeTSSpeedTrap As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Override ProcessIndividualString to handle Cronococa message variations
    ''' </summary>
    Protected Overrides Function ProcessIndividualString(aString As String) As BaseTimingMessage()
        If String.IsNullOrEmpty(aString) Then Return Nothing

        ' A line of only whitespace returns Nothing, the same as an empty or null line.
        Dim cleanString = aString.Trim()
        If String.IsNullOrEmpty(cleanString) Then Return Nothing

        ' Extract the message type (before first comma)
        Dim commaIndex = cleanString.IndexOf(","c)
        ' With no comma, the whole line is the message type, so a bare "$M" still routes to its
        ' handler.
        Dim messageType = If(commaIndex >= 0, cleanString.Substring(0, commaIndex), cleanString)

        ' Route to specific handlers based on message type
        Select Case messageType
            Case "$COMP"
                ' Handle variable-length $COMP messages
                Return HandleCOMP(cleanString)

            Case "$M"
                ' Handle race control messages with CSV parsing
                Return HandleRaceControlMessage(cleanString)

            Case "$S"
                ' Handle speedtrap messages with 7-9 fields  
                Return HandleSpeedTrap(cleanString)

            Case "$L"
                ' Handle $L messages as potential new laps (with duplicate filtering)
                Return HandleLWithDuplicateFilter(cleanString)

            Case "$J"
                ' Handle $J messages as potential new laps (with duplicate filtering)
                Return HandleJWithDuplicateFilter(cleanString)

            ' The base handler receives the original untrimmed line, not cleanString.
            Case Else
                ' Delegate all other message types to IMSA base class
                Return MyBase.ProcessIndividualString(aString)
        End Select
    End Function

    ''' <summary>
    ''' Parse elapsed time string to seconds (e.g., "16.523" or "1:19.640")
    ''' </summary>
    Private Function ParseElapsedSeconds(timeStr As String) As Double
        ' Invariant culture makes "1:19.640" read as 79.64 seconds whatever the machine culture
        ' is.
        Return LapTimeStrings.ConvertTimeStringToDouble(timeStr, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Split a CSV line on commas that are outside double quotes. Quote characters are kept in the fields.
    ''' </summary>
    Private Shared Function SplitQuotedCsv(line As String) As String()
        Dim fields As New List(Of String)
        Dim current As New System.Text.StringBuilder()
        Dim inQuotes = False
        For Each c In line
            If c = """"c Then
                inQuotes = Not inQuotes
                current.Append(c)
            ElseIf c = ","c AndAlso Not inQuotes Then
                fields.Add(current.ToString())
                current.Clear()
            Else
                current.Append(c)
            End If
        Next
        fields.Add(current.ToString())
        Return fields.ToArray()
    End Function

    ''' <summary>
    ''' Handle $L messages, treating those with SFT/SFP as potential new laps.
    ''' If the new SFT/SFP time is not greater than the last $SFT entry time, skip it.
    ''' </summary>
    Private Function HandleLWithDuplicateFilter(aString As String) As BaseTimingMessage()
        ' Any exception in this block skips the filtering, and the line goes to the base handler.
        Try

            Dim parts = aString.Split(","c)
            ' $L,<carNumber>,<operator>,<description>,<date>,<elapsedTime>,...
            ' elapsedTime is at index 5
            If parts.Length >= 6 Then
                ' Only SFT and SFP descriptions are filtered; every other $L passes straight to
                ' the base handler.
                Dim description = parts(3).Trim(""""c).Trim()
                If description = "SFT" OrElse description = "SFP" Then
                    Dim carId = parts(1).Trim(""""c).Trim()
                    Dim elapsedStr = parts(5).Trim(""""c).Trim()
                    Dim newElapsed = ParseElapsedSeconds(elapsedStr)
                    ' -1.0 means no $J has been seen for this car yet, so any non-negative time
                    ' counts as newer.
                    Dim lastElapsed = If(_lastSftElapsedTime.ContainsKey(carId), _lastSftElapsedTime(carId), -1.0)
                    ' Equal times count as duplicates. For example, if the last $J elapsed time
                    ' was 79.64 and $L SFT also reads 79.64, the $L is skipped and the car is
                    ' marked.
                    If newElapsed <= lastElapsed Then
                        ' Not newer than last $SFT - skip this $L entry
                        _duplicateSftCarIds.Add(carId)
                        ' The skipped line is still kept as raw text, but the base handler never
                        ' sees it.
                        Return {New RawTextMessage(aString)}
                    Else
                        ' This is a new lap we missed because no $J 
                        ' Remove from duplicates since this is a legitimate new lap
                        _duplicateSftCarIds.Remove(carId)
                    End If
                End If
            End If
        Catch

        End Try

        ' Otherwise, use the base handler
        Return MyBase.ProcessIndividualString(aString)
    End Function


    ''' <summary>
    ''' Handle $J messages, checking if they match recent $L SFT entries to avoid duplicates
    ''' </summary>
    Private Function HandleJWithDuplicateFilter(aString As String) As BaseTimingMessage()
        Try

            Dim parts = aString.Split(","c)
            ' $J,<carNumber>,<lapTime>,<elapsedTime>
            If parts.Length >= 2 Then
                Dim carId = parts(1).Trim(""""c).Trim()
                ' Each mark swallows exactly one $J. Its elapsed time is not stored, so the
                ' previous value stays in _lastSftElapsedTime.
                If _duplicateSftCarIds.Contains(carId) Then
                    ' This $J is a duplicate of a recent $L with SFT - skip it
                    _duplicateSftCarIds.Remove(carId)
                    Return {New RawTextMessage(aString)}
                Else
                    ' Only $J lines update the last elapsed time; an accepted $L SFT never does. A
                    ' $J with fewer than 4 fields leaves the stored time unchanged.
                    If parts.Length >= 4 Then
                        Dim newElapsed = ParseElapsedSeconds(parts(3).Trim(""""c).Trim())
                        _lastSftElapsedTime(carId) = newElapsed
                    End If

                End If
            End If

        Catch
        End Try
        ' Not a duplicate, or no matching $L found - use the base handler
        Return MyBase.ProcessIndividualString(aString)
    End Function


    ''' <summary>
    ''' Handle $M race control messages
    ''' CSV Format: $M,<index>,<date>,<time>,<message>,<color>
    ''' Example: $M,10,"19/01/2025","13:59:55:263","Timed Practice Started","FFFFFF"
    ''' Indices (0-based): [0]=$M, [1]=index, [2]=date, [3]=time, [4]=message, [5]=color (optional), more elements may follow
    ''' </summary>
    Private Function HandleRaceControlMessage(aString As String) As BaseTimingMessage()

        ' Parse CSV format
        Dim parts = SplitQuotedCsv(aString)

        ' Lines with fewer than 5 fields yield only the raw message.
        If parts.Length < 5 Then
            ' Return just the raw message for unparseable formats
            Return {New RawTextMessage(aString)}
        End If

        ' A bad index or date, or a date not in dd/MM/yyyy form, raises an exception here, and
        ' only the raw message is returned.
        Try
            ' Parse CSV format: $M,<index>,<date>,<time>,<message>,<color>,more...
            Dim index = Integer.Parse(parts(1).Trim())
            Dim dateStr = parts(2).Trim().Trim(""""c)
            Dim timeStr = parts(3).Trim().Trim(""""c)
            Dim messageText = If(parts.Length > 4,
                parts(4).Trim().Trim(""""c),
                $"Race Control Message #{index}")

            ' Parse date and time
            Dim messageDate = DateTime.ParseExact(dateStr, "dd/MM/yyyy", CultureInfo.InvariantCulture)
            'this time is wrong - only the relative time is used to get the time in the seg.  Issues will only arrise on the day of change
            Dim messageTimeSpan = LapTimeStrings.ConvertTimeStringToDouble(timeStr, CultureInfo.InvariantCulture)

            ' Create messages collection
            Dim messages As New List(Of BaseTimingMessage) From {
                New RawTextMessage(aString),
                New GeneralRaceControlMessage(messageText, Double.MinValue, messageTimeSpan)
            }

            ' Add TrackSectorStatusMessages for session starts and finishes
            Dim sectorMessages = AlKamelStandardProtocol.GetTrackSectorStatusMessagesFromAlKamelRaceControlMessage(messageText, -1.0)
            ' Sector status messages always follow the raw message and the race control message,
            ' in that order.
            messages.AddRange(sectorMessages)

            Return messages.ToArray()

        Catch ex As Exception
            ' If parsing fails, return raw message
            Return {New RawTextMessage(aString)}
        End Try

    End Function


    ''' <summary>
    ''' Handle $S SpeedTrap messages
    ''' CSV Format: $S,Velocity,0,73,i,2704,31.891,0,7 and $S,Velocity,0,4,0,119,23.73,0,7,,
    ''' Wherein Velocity is the category and 73 is the CarNumber, followed by 2704, 31.891 and then 0 and 7.
    ''' The speed monitors seem to be identified at the start in the lines beginning with $F - example $F,Velocity,0,4,0,119,31.5,0,7,,,0,Lap Bonus,127,1.5,7,,,0,Pit Lane Time,291,0,7
    ''' </summary>
    Private Function HandleSpeedTrap(aString As String) As BaseTimingMessage()
        ' Parse CSV format: $S,<category>,?,<carNumber>,?,<elapsedTime>,<speed>,<classIndex>,<records>,,
        Dim parts = aString.Split(","c)

        ' Lines with fewer than 7 fields yield only the raw message.
        If parts.Length < 7 Then
            Return {New RawTextMessage(aString)}
        End If

        Try
            ' Extract key fields
            Dim category = parts(1).Trim().Trim(""""c)           ' parts(1) = "Velocity"
            Dim field2 = parts(2).Trim().Trim(""""c)
            Dim carNumber = parts(3).Trim().Trim(""""c)          ' parts(3) = carnumber
            Dim field4 = parts(4).Trim().Trim(""""c)
            Dim elapsedTimeStr = parts(5).Trim().Trim(""""c)     ' parts(5) = elapsedTime
            Dim speedkph = parts(6).Trim().Trim(""""c)           ' parts(6) = speed
            Dim speed As Double = 0
            ' If the speed does not parse, speed stays 0 and the message is still produced.
            Double.TryParse(speedkph, NumberStyles.Any, CultureInfo.InvariantCulture, speed)


            ' Parse optional trailing fields if present
            Dim classIndex As Integer = -1

            ' classIndex stays -1 only when field 7 is absent. If it is present but not numeric
            ' (for example empty), TryParse sets it to 0. For "$S,Velocity,0,4,0,119,23.73,0,7,,",
            ' split gives 11 parts and classIndex becomes 0.
            If parts.Length >= 8 Then
                Integer.TryParse(parts(7).Trim().Trim(""""c), classIndex)
            End If
            Dim records = If(parts.Length >= 9, parts(8).Trim().Trim(""""c), Nothing)


            ' Convert elapsed time to seconds
            Dim elapsedTime = LapTimeStrings.ConvertTimeStringToDouble(elapsedTimeStr, CultureInfo.InvariantCulture)


            ' Create speed trap crossing message
            Dim speedTrapMessage As New SpeedTrapCrossingMessage(
                    category, carNumber,
                    speed, classIndex, -1.0, -1, elapsedTime, True)
            ' Return both raw message and processed SpeedTrapCrossingMessage
            Return {New RawTextMessage(aString), speedTrapMessage}

        Catch ex As Exception
            ' If parsing fails, return raw message
            Return {New RawTextMessage(aString)}
        End Try
    End Function

    ''' <summary>
    ''' Handle $COMP messages with additional fields like kart number and sponsor after driver fields
    ''' Kart numbers and sponsors appear at the end (positions 8, 9) and should be used for driver setup
    '''   For 12 field $COMPS, with first name and last name, and last two fields appear to be kart number and sponsor
    ''' 11 Field $COMPS do not have first name, so last name is in index3 and sponsor index 9, double check index 9 is not a number or it may be company 
    ''' 10 Field COMPS use the sponsor field as the comment, which will likely be a variable in the db, not sponsor, no need to store in competitor comment
    ''' $COMPs may not always have a first and lastname
    '''   Example: $COMP,7,SM,,,L 51,0
    '''   Other variations in other sites the race format changes after competitor name, not worth dealing with those
    ''' </summary>
    Private Function HandleCOMP(aString As String) As BaseTimingMessage()
        ' Count is taken on the split array, so a trailing comma adds an empty field to the count.
        Dim parts = aString.Split(","c)

        ' Short $COMP messages are processed without driver fields
        If parts.Count < 8 Then
            ' Handle basic cases
            If parts.Count >= 4 Then
                Try
                    ' Extract basic competitor info
                    Dim carNumber = parts(2).Trim(""""c).Trim()
                    ' Lines with 4 to 7 fields produce a competitor but never a DriverMessage.
                    Dim categoryId = parts(3)

                    ' Check if this is a valid timing row (same check as base class)
                    If Not IsCarNumberValue(carNumber) Then
                        ' Not a valid car number - return as raw text
                        Return {New RawTextMessage(aString)}
                    End If

                    ' Standard result for basic competitor
                    Dim resultCatName = myCategoryAlias.GetCategoryDescription(categoryId)
                    Return {
                        New RawTextMessage(aString),
                        New CompetitorMessage(carNumber, carNumber, -999, eOverallCompStatus.RaceUnknown, resultCatName, "", "%^&*&^%")
                    }
                Catch ex As Exception
                    ' If parsing fails, return raw message
                    Return {New RawTextMessage(aString)}
                End Try
            Else
                ' Too few parts for basic processing
                Return {New RawTextMessage(aString)}
            End If
        Else
            ' For $COMP message with 8+ fields, use Cronococa enhanced parsing
            Try
                ' Extract basic competitor info
                Dim carNumber = parts(2).Trim(""""c).Trim()
                Dim categoryId = parts(3)

                ' Extract driver name fields
                Dim firstName = parts(4).Trim(""""c).Trim()
                Dim lastName = parts(5).Trim(""""c).Trim()

                ' Check if this is a valid timing row (same check as base class)
                If Not IsCarNumberValue(carNumber) Then
                    ' Not a valid car number - return as raw text
                    Return {New RawTextMessage(aString)}
                End If

                ' Handle case where second field is empty but first has data
                If lastName = "" AndAlso firstName <> "" Then
                    lastName = firstName
                    firstName = ""
                End If

                ' Create driver entries list to hold additional drivers if needed
                Dim driverEntries As New List(Of DriverMessage)

                Dim lastnameItl = 11
                ' A name containing "/" yields no driver entry, and so does an empty name.
                ' Otherwise the parts are joined: "Ann","Lee" becomes "Ann Lee".
                If Not firstName.Contains("/") AndAlso Not lastName.Contains("/") _
                    AndAlso lastName <> "" Then
                    lastName = $"{firstName} {lastName}".Trim
                    driverEntries.Add(New DriverMessage("", lastName, carNumber, True))
                End If

                ' Handle kart number and sponsor if present (fields 8 and 9)
                Dim kartNumber As String = ""
                If Not parts.Count < 8 Then
                    kartNumber = parts(7).Trim(""""c).Trim()
                End If

                Dim sponsor As String = ""
                ' On a line with exactly 8 fields, sponsor stays empty.
                If Not parts.Count < 9 Then
                    sponsor = parts(8).Trim(""""c).Trim()
                End If

                ' Build result array with raw message, main competitor and any additional drivers
                ' Note: kartNumber should be passed as part of competitor setup, not as driver name
                Dim resultCount = driverEntries.Count
                ' Index 0 holds the raw message, index 1 the competitor, and drivers start at
                ' index 2. At most one driver is added here, so the length is 2 or 3.
                Dim resultArray(resultCount + 2 - 1) As BaseTimingMessage
                resultArray(0) = New RawTextMessage(aString)
                Dim catname = myCategoryAlias.GetCategoryDescription(categoryId)
                resultArray(1) = New CompetitorMessage(carNumber, carNumber, -999, lastnameItl, catname, kartNumber, sponsor)

                ' Only competitors whose category description is exactly "Unknown" are recorded,
                ' together with the raw category id.
                If catname = "Unknown" Then
                    AddMessageToUnknownCatList(DirectCast(resultArray(1), CompetitorMessage).Clone(), categoryId)

                End If

                ' Add additional drivers (if any)
                For i = 0 To resultCount - 1
                    resultArray(i + 2) = driverEntries(i)
                Next

                Return resultArray

            Catch ex As Exception
                ' If parsing fails, return raw message
                Return {New RawTextMessage(aString)}
            End Try
        End If

    End Function

End Class
