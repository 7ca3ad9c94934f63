Imports System.Reflection
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Desktop
Imports Microsoft.Data.Sqlite
Imports Xunit

''' <summary>
''' The auto report's aliases, which Main reads from the project's database, with the Main the
''' other tests of the class share.
''' </summary>
Partial Public Class MainTests

    <Fact>
    Public Sub TheAutoReportNamesTheTimedSectorsAndSpeedTrapsOfTheSessionsTrack()
        WithNewProject("Imola",
                       Sub(aFolder)
                           ' DataDistribution is a non-public property of Main, so reflection
                           ' reads it to reach the open project's database connection string.
                           Dim myDataDistribution As DataDistribution = DirectCast(GetType(Main).GetProperty("DataDistribution", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(myMain), DataDistribution)
                           Dim mySessionID As Guid = Guid.NewGuid()
                           ' A session on a track with two timed sectors, a speed trap and an on-track sector.
                           Using myConnection As New SqliteConnection(myDataDistribution.CurrentDatabaseConnectionString)
                               myConnection.Open()
                               ' One session whose TrackID matches the name given to
                               ' WithNewProject.
                               Using myCommand As New SqliteCommand("INSERT INTO SessionTable (ID, TrackID, SessionStartTime) VALUES (@ID, 'Imola', '2026-12-15 12:00:00')", myConnection)
                                   myCommand.Parameters.AddWithValue("@ID", mySessionID.ToString())
                                   myCommand.ExecuteNonQuery()
                               End Using
                               For Each mySector In {Tuple.Create("S01", TrackDefinition.SectorType.TimedSector), Tuple.Create("S02", TrackDefinition.SectorType.TimedSector),
                                                     Tuple.Create("Trap 1", TrackDefinition.SectorType.SpeedTrap), Tuple.Create("Lap", TrackDefinition.SectorType.OnTrack)}
                                   ' All four rows get SectorIndex 0 and differ only in name and
                                   ' SectorType: S01 and S02 are timed sectors, Trap 1 is a speed
                                   ' trap, and Lap is an on-track sector.
                                   Using myCommand As New SqliteCommand("INSERT INTO TrackSectorTable (SectorName, TrackID, SectorIndex, SectorType, BlockBestOnInLap, BlockBestOnOutLap) VALUES (@Name, 'Imola', 0, @Type, 0, 0)", myConnection)
                                       myCommand.Parameters.AddWithValue("@Name", mySector.Item1)
                                       myCommand.Parameters.AddWithValue("@Type", CInt(mySector.Item2))
                                       myCommand.ExecuteNonQuery()
                                   End Using
                               Next
                           End Using

                           Dim mySessions As New List(Of ReportChapterSessionItem) From {New ReportChapterSessionItem With {.SessionID = mySessionID, .IsSelected = True}}
                           ' BuildReportUIInterface is non-public, so it is invoked through
                           ' reflection with the one selected session, three empty lists and
                           ' Nothing as its last argument.
                           Dim myInterface = DirectCast(GetType(Main).GetMethod("BuildReportUIInterface", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(myMain, {mySessions, New List(Of String), New List(Of String), New List(Of String), Nothing}), BrivoVikReportUIInterface)

                           ' Each alias returns rows of values, and x(0) takes the first of each
                           ' row; the timed sectors fill SectorName1 and the speed trap fills
                           ' SpeedTrap1, while the on-track Lap sector appears in neither.
                           Assert.Equal({"S01", "S02"}, myInterface.GetAllValuesForAGivenAlias("SectorName1").Select(Function(x) x(0)))
                           Assert.Equal({"Trap 1"}, myInterface.GetAllValuesForAGivenAlias("SpeedTrap1").Select(Function(x) x(0)))
                       End Sub)
    End Sub

End Class
