Imports BrivoVik.Core
Imports Microsoft.Data.Sqlite
Imports Xunit

''' <summary>
''' A stored session (track, one entered car, laps of two cars in one stint each) exported as
''' Al Kamel CSV and as IMSA CSV. Car 7 (GT3, Porsche) drives 95.0 and then 90.5 into the pit,
''' car 8 is not entered and drives 80.0 and a lap without a time.
''' </summary>
Public Class CsvExportTests
    Implements IDisposable

    Private ReadOnly myDatabase As New SessionDatabase
    ''' <summary>
    ''' GetTempFileName creates an empty file; each export writes over it, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly myFile As String = Path.GetTempFileName()

    Public Sub New()
        Dim lTrackID As String = "Track1"
        Execute("INSERT INTO TrackTable (TrackID, TrackName, TrackLength, PitStartFinish, NumberOfCorners) VALUES (@p0, @p1, @p2, @p3, @p4)", lTrackID, "Test Ring", 4.5, "", 12)
        Execute("INSERT INTO SessionTable (ID, TrackID, SessionType, SessionStartTime) VALUES (@p0, @p1, @p2, @p3)", myDatabase.SessionID.ToString(), lTrackID, 0, "2024-01-01 10:00:00")
        ' Only car 7 is entered, so car 8's class and manufacturer come out as "Unknown".
        Execute("INSERT INTO CompetitorTable (ID, SessionID, CategoryID, Team, Manufacturer) VALUES (@p0, @p1, @p2, @p3, @p4)", "7", myDatabase.SessionID.ToString(), "GT3", "Team Seven", "Porsche")
        ' Car 7's lap 2 is its in-lap; for car 8 the 0 matches no lap number, since laps count
        ' from 1.
        StoreStint("7", {95.0, 90.5}, 2)
        StoreStint("8", {80.0, 0.0}, 0)
    End Sub

    ''' <summary>
    ''' Stores one stint holding all the laps, with cumulative elapsed times and a time of day 36000
    ''' s (10:00:00) plus elapsed; car 7 gets 95 and 185.5 elapsed, at 36095 and 36185.5.
    ''' </summary>
    Private Sub StoreStint(aCarID As String, aLapTimes As Double(), anInLapNumber As Integer)
        Dim lStintID As String = Guid.NewGuid().ToString()
        Execute("INSERT INTO Stint (StintID, StartingLap, TotalNumberOfLaps, NumberOfGreenLaps, AverageLaptime, SanitizedAverageLaptime, LaptimeDegradation, DriverID, SessionID, StintNumber, CarID, StartTime, EndTime) VALUES (@p0, 1, @p1, @p1, 0, 0, 0, 'D1', @p2, 1, @p3, 0, 0)", lStintID, aLapTimes.Length, myDatabase.SessionID.ToString(), aCarID)
        Dim lElapsed As Double = 0
        For i As Integer = 0 To aLapTimes.Length - 1
            lElapsed += aLapTimes(i)
            Execute("INSERT INTO LapTable (LapID, SessionID, CarID, DriverID, Laptime, TrackStatus, Pit, ElapsedTime, LapNumber, InLap, OutLap, StintID, EnabledForCalculations, TimeOfDay) VALUES (@p0, @p1, @p2, 'D1', @p3, @p4, 0, @p5, @p6, @p7, 0, @p8, 1, @p9)",
                    Guid.NewGuid().ToString(), myDatabase.SessionID.ToString(), aCarID, aLapTimes(i), CInt(Definitions.Enums.eTrackStatus.Green), lElapsed, i + 1, If(i + 1 = anInLapNumber, 1, 0), lStintID, 36000 + lElapsed)
        Next
    End Sub

    Private Sub Execute(aSql As String, ParamArray aValues As Object())
        ' Each statement opens its own connection and binds the values as @p0, @p1, … in order.
        Using lConnection As New SqliteConnection(myDatabase.ConnectionString)
            lConnection.Open()
            Using lCommand As New SqliteCommand(aSql, lConnection)
                For i As Integer = 0 To aValues.Length - 1
                    lCommand.Parameters.AddWithValue("@p" & i, aValues(i))
                Next
                lCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myDatabase.Dispose()
        File.Delete(myFile)
    End Sub

    <Fact>
    Public Sub AStoredSessionIsExportedAsAlKamelCsvByCarThenTime()
        Call New AlKamelCsvExport().ProcessExport(myDatabase.ConnectionString, myDatabase.SessionID, myFile, False)

        Dim lLines As String() = File.ReadAllLines(myFile)
        ' A header and three laps: car 8's lap without a time (0.0) is left out.
        Assert.Equal(4, lLines.Length)
        Assert.StartsWith("NUMBER; DRIVER_NUMBER; LAP_NUMBER; LAP_TIME;", lLines(0))
        Assert.Equal("7;1;1;95.000;0;;;0;;0;;0;;95;95;;;;;D1;;GT3;;;Porsche;", lLines(1))
        ' The "B" marks lap 2 as car 7's in-lap; elapsed time 95 + 90.5 = 185.5.
        Assert.Equal("7;1;2;90.500;0;B;;0;;0;;0;;185.5;185.5;;;;;D1;;GT3;;;Porsche;", lLines(2))
        ' Car 8 has no competitor row, so class, team and make are "Unknown".
        Assert.Equal("8;1;1;80.000;0;;;0;;0;;0;;80;80;;;;;D1;;Unknown;;Unknown;Unknown;", lLines(3))
    End Sub

    <Fact>
    Public Sub AStoredSessionIsExportedAsImsaCsvInSessionTimeOrder()
        Call New ImsaCsvExport().ProcessExport(myDatabase.ConnectionString, myDatabase.SessionID, myFile, False, True, False)

        Dim lLines As String() = File.ReadAllLines(myFile)
        ' A header and three laps; the zero lap is left out here too.
        Assert.Equal(4, lLines.Length)
        Assert.Equal("""Car"",""Class"",""Driver"",""Lap"",""Lap Time"",""Session Time"",""Flag"",""Location"",""Tyre Set""", lLines(0))
        ' Sorted by session time: car 8's 80.0 comes before car 7's 95.0 and 185.5.
        Assert.Equal("""8"",""Unknown"",""D1"",""1"",""1:20.000"",""1:20.000"",""Green"",""Track"",""""", lLines(1))
        Assert.Equal("""7"",""GT3"",""D1"",""1"",""1:35.000"",""1:35.000"",""Green"",""Track"",""""", lLines(2))
        ' The in-lap is shown in the pit, and its session time of 3:05.500 is the 185.5 s elapsed.
        Assert.Equal("""7"",""GT3"",""D1"",""2"",""1:30.500"",""3:05.500"",""Green"",""Pit"",""""", lLines(3))
    End Sub

End Class
