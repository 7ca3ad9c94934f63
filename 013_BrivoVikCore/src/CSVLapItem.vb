' Holds one lap of a comma-separated lap file and converts it to and from text. ReadLine fills the
' properties from a line, using the column-index properties for the fixed fields and
' caller-supplied correlation lists for sector and speed-trap columns. Writeline produces a line
' in the default column layout, so a written line reads back with the default indices. A missing
' time is stored as -1, any track status other than yellow counts as green, and the sector and
' speed lists are only ever appended to.
Imports System.Globalization
Imports BeldeVel.Core.NETStandard
Imports BrivoVik.Core.Definitions.Enums

Public Class CSVLapItem
    ''' <summary>
    ''' The default layout matches Writeline: car, category, driver, an empty column 3, lap time,
    ''' elapsed time, status and location. Change these indices before ReadLine to read other
    ''' layouts.
    ''' </summary>
    Public Property CarNumberColumnIndex As Integer = 0
    Public Property CategoryColumnIndex As Integer = 1
    Public Property DriverColumnIndex As Integer = 2
    Public Property LaptimeColumnIndex As Integer = 4
    Public Property SessionElapsedTimeColumnIndex As Integer = 5
    Public Property TrackStatusColumnIndex As Integer = 6
    Public Property TrackLocationColumnIndex As Integer = 7

    Public Property CarNumber As String = ""
    Public Property CategoryName As String = ""
    Public Property DriverName As String
    ''' <summary>
    ''' -1 marks a missing time, both by default and when the field is read empty.
    ''' </summary>
    Public Property ElapsedTime As Double = -1
    Public Property TimeOfDay As DateTime = DateTime.MinValue
    Public Property LapTime As Double = -1
    Public Property TrackStatus As eTrackStatus = eTrackStatus.Green
    Public Property IsPitLap As Boolean = False
    Public Property ListOfSectorTimes As New List(Of Double)
    Public Property ListOfSpeedTrapSpeeds As New List(Of Double)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The lists are copied element by element, so later changes to the caller's lists do not
    ''' affect this item.
    ''' </summary>
    Public Sub New(aCarNumber As String, aCategoryName As String, aDriverName As String, anElapsedTime As Double, aLapTime As Double, aTrackStatus As eTrackStatus, anIsPitLap As Boolean, aListOfSectorTimes As List(Of Double), aListOfSpeedTrapSpeeds As List(Of Double))
        CarNumber = aCarNumber
        CategoryName = aCategoryName
        DriverName = aDriverName
        ElapsedTime = anElapsedTime
        LapTime = aLapTime
        TrackStatus = aTrackStatus
        IsPitLap = anIsPitLap

        For Each myOneTime In aListOfSectorTimes
            ListOfSectorTimes.Add(myOneTime)
        Next

        For Each myOneTime In aListOfSpeedTrapSpeeds
            ListOfSpeedTrapSpeeds.Add(myOneTime)
        Next
    End Sub

    ''' <summary>
    ''' Example: car "7", category "GT", driver "Last", lap 85.2, elapsed 1200.5, green, track,
    ''' sectors 30 and 55.2 give "7,GT,Last,,85.2,1200.5,Green,Track,30,55.2". Invariant culture
    ''' keeps the decimal separator as "." so it cannot clash with the comma.
    ''' </summary>
    Public Function Writeline() As String
        Dim myLine As String = CarNumber + ","
        myLine += CategoryName + ","
        myLine += DriverName + ",,"
        myLine += LapTime.ToString(CultureInfo.InvariantCulture) & ","
        myLine += ElapsedTime.ToString(CultureInfo.InvariantCulture) & ","
        ' Every status other than Green is written as Yellow.
        If TrackStatus = eTrackStatus.Green Then
            myLine += "Green,"
        Else
            myLine += "Yellow,"
        End If
        If IsPitLap Then
            myLine += "Pit,"
        Else
            myLine += "Track,"
        End If
        For Each mySector In ListOfSectorTimes
            myLine += mySector.ToString(CultureInfo.InvariantCulture) & ","
        Next
        For Each mySpeedTrapSpeed In ListOfSpeedTrapSpeeds
            myLine += mySpeedTrapSpeed.ToString(CultureInfo.InvariantCulture) & ","
        Next

        ' TrimEnd removes all trailing commas, including the last one when there are no sectors or
        ' speeds.
        myLine = myLine.TrimEnd(","c)

        Return myLine
    End Function

    Public Function ReadLine(aLine As String, aListOfSectors As List(Of SectorCorrelation), aListOfSpeedTraps As List(Of SectorCorrelation)) As Boolean
        ' Quotes are only stripped from the ends of fields, so a comma inside quotes still splits
        ' the field. A line with no comma returns False and leaves the item unchanged.
        Dim myParts() As String = aLine.Split(",")
        If myParts.Count = 1 Then
            Return False
        End If

        ' Each field is read only if its index exists, so a short line leaves the remaining
        ' properties at their current values.
        If CarNumberColumnIndex < myParts.Count Then
            CarNumber = myParts(CarNumberColumnIndex).Trim().Trim(""""c).Trim()
        End If

        If CategoryColumnIndex < myParts.Count Then
            CategoryName = myParts(CategoryColumnIndex).Trim().Trim(""""c).Trim()
        End If

        If DriverColumnIndex < myParts.Count Then
            Dim myOrigDriverName As String = myParts(DriverColumnIndex).Trim().Trim(""""c).Trim()
            Dim myDriverName As String
            ' Keeps only the last space-separated word, so "First Last" becomes "Last".
            If myOrigDriverName.Contains(" ") Then
                myDriverName = myOrigDriverName.Split(" ").Last
            Else
                myDriverName = myOrigDriverName
            End If

            DriverName = myDriverName
        End If

        If LaptimeColumnIndex < myParts.Count Then
            Dim myLapTimeString As String = myParts(LaptimeColumnIndex).Trim().Trim(""""c).Trim()
            ' An empty lap time becomes -1 instead of being parsed.
            If myLapTimeString.Length = 0 Then
                LapTime = -1
            Else
                LapTime = Helpers.LapTimeStrings.ConvertTimeStringToDouble(myLapTimeString)
            End If
        End If

        If SessionElapsedTimeColumnIndex < myParts.Count Then
            Dim myLapString As String = myParts(SessionElapsedTimeColumnIndex).Trim().Trim(""""c).Trim()
            If myLapString.Length = 0 Then
                ElapsedTime = -1
            Else
                ElapsedTime = Helpers.LapTimeStrings.ConvertTimeStringToDouble(myLapString)
            End If
        End If

        If TrackStatusColumnIndex < myParts.Count Then
            Dim myTrackStatusString As String = myParts(TrackStatusColumnIndex).Trim().Trim(""""c).Trim().ToLower()
            ' An unknown or empty status falls back to Green.
            Select Case myTrackStatusString
                Case "green"
                    TrackStatus = eTrackStatus.Green
                Case "yellow"
                    TrackStatus = eTrackStatus.Yellow
                Case Else
                    TrackStatus = eTrackStatus.Green
            End Select
        End If

        If TrackLocationColumnIndex < myParts.Count Then
            Dim myTrackLocationString As String = myParts(TrackLocationColumnIndex).Trim().Trim(""""c).Trim().ToLower()
            ' This only ever sets the flag. A non-pit value does not clear it, so a reused item
            ' keeps an earlier True.
            If myTrackLocationString = "pit" Then
                IsPitLap = True
            End If
        End If

        ' Values are appended in the order of the correlation lists, and correlations that point
        ' past the last column are skipped. Nothing is cleared first, so reading a second line
        ' into the same item adds to the earlier values.
        For i = 0 To aListOfSectors.Count - 1
            If aListOfSectors(i).ColumnIndex < myParts.Count Then
                Dim mySectorTimeString As String = myParts(aListOfSectors(i).ColumnIndex).Trim().Trim(""""c).Trim()
                Dim mySectorTime As Double = Helpers.LapTimeStrings.ConvertTimeStringToDouble(mySectorTimeString)
                ListOfSectorTimes.Add(mySectorTime)
            End If
        Next

        For i = 0 To aListOfSpeedTraps.Count - 1
            If aListOfSpeedTraps(i).ColumnIndex < myParts.Count Then
                Dim mySpeed As Double = Helpers.StringFunctions.ParseStringAsDouble(myParts(aListOfSpeedTraps(i).ColumnIndex).Trim().Trim(""""c).Trim())
                ' An unparseable speed is stored as -1, so the trap still keeps its slot.
                If Not Double.IsNaN(mySpeed) Then
                    ListOfSpeedTrapSpeeds.Add(mySpeed)
                Else
                    ListOfSpeedTrapSpeeds.Add(-1)
                End If
            End If
        Next

        Return True
    End Function
End Class
