Imports System.ComponentModel
Imports BrivoVik.Core
Imports BrivoVik.Desktop
Imports BrivoVik
Imports Xunit

''' <summary>
''' The project's car, category and tyre manufacturer items saved to their files and loaded back
''' with what the user set.
''' </summary>
Public Class ProjectItemFileTests

    ''' <summary>
    ''' Each test builds its own manager with empty lists and a fresh object, so no test sees items
    ''' that another test added; the two Nothing arguments are passed as they stand.
    ''' </summary>
    Private Shared Function NewManager() As UIUpdateMessageManager
        Return New UIUpdateMessageManager(Nothing, Nothing, New Object, New List(Of CarDataItem), New BindingList(Of CategoryCorrelationItem), New StatisticsSettingsContainer)
    End Function

    Private Shared Function TempFile() As String
        ' The "N" format gives 32 hex digits with no dashes, so each call names a new file in the
        ' temp folder and parallel tests never share one; the file exists only once Save writes
        ' it.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
    End Function

    <Fact>
    Public Sub CarSavedToItsFileLoadsBackWithWhatTheUserSet()
        Dim myManager As UIUpdateMessageManager = NewManager()
        ' Every value given here, and each one set below, is read back after Load into a separate
        ' instance, so a field that Save skips or Load misreads fails its own assert.
        Dim myCar As New CarProjectItem("C7", "7", "GT3", "Porsche", "Team Seven", Color.Blue, Nothing, myManager, Guid.NewGuid())
        myCar.CarReportName = "Porsche #7"
        myCar.CarImage = "car7.png"
        myCar.ExcelWorkbookName = "car7.xlsx"
        myCar.ListOfDrivers.Add(New DriverProjectItem("C7", myManager, Guid.NewGuid()) With {.MarkerSize = 8})
        Dim myFile As String = TempFile()
        Try
            myCar.Save(myFile)

            ' A new item with its own Guid, so any value it reports after Load can only have come
            ' from the file.
            Dim myLoaded As New CarProjectItem(myManager, Nothing, Guid.NewGuid())
            Assert.True(myLoaded.Load(myFile))
            Assert.Equal("C7", myLoaded.CarID)
            Assert.Equal("7", myLoaded.CarNumber)
            ' Colours are compared as ARGB integers because Color equality also compares whether a
            ' colour is a named one, and a colour rebuilt from stored values need not be named
            ' even when its channels match.
            Assert.Equal(Color.Blue.ToArgb(), myLoaded.CarColor.ToArgb())
            Assert.Equal("GT3", myLoaded.CurrentCategoryID)
            Assert.Equal("Porsche", myLoaded.CarMake)
            Assert.Equal("Team Seven", myLoaded.TeamName)
            Assert.Equal("Porsche #7", myLoaded.CarReportName)
            Assert.Equal("car7.png", myLoaded.CarImage)
            Assert.Equal("car7.xlsx", myLoaded.ExcelWorkbookName)
            ' Single fails unless exactly one driver comes back, so this also checks that the
            ' driver list is neither dropped nor duplicated on load.
            Assert.Equal(8, myLoaded.ListOfDrivers.Single().MarkerSize)
        Finally
            ' Runs even when an assert fails; File.Delete does nothing when Save never created the
            ' file.
            File.Delete(myFile)
        End Try
    End Sub

    <Fact>
    Public Sub CategorySavedToItsFileLoadsBackWithWhatTheUserSet()
        Dim myManager As UIUpdateMessageManager = NewManager()
        Dim myCategory As New CategoryProjectItem("GT3", Color.Green, myManager)
        ' Set after construction so the assert shows that the later value, Orange, is the one Save
        ' writes, not the constructor's Green.
        myCategory.CategoryColor = Color.Orange
        Dim myFile As String = TempFile()
        Try
            myCategory.Save(myFile)

            Dim myLoaded As New CategoryProjectItem(myManager)
            Assert.True(myLoaded.Load(myFile))
            Assert.Equal("GT3", myLoaded.CategoryName)
            Assert.Equal("GT3", myLoaded.Name)
            Assert.Equal(Color.Orange.ToArgb(), myLoaded.CategoryColor.ToArgb())
        Finally
            File.Delete(myFile)
        End Try
    End Sub

    <Fact>
    Public Sub CategoryLoadOfATruncatedFileReportsFailure()
        Dim myFile As String = TempFile()
        ' Only two lines are written, so the file is cut short and Load has to report False
        ' instead of throwing or claiming success.
        File.WriteAllLines(myFile, {"GT4", "GT4"})
        Try
            Assert.False(New CategoryProjectItem(NewManager()).Load(myFile))
        Finally
            File.Delete(myFile)
        End Try
    End Sub

    <Fact>
    Public Sub TyreManufacturerSavedToItsFileLoadsBackWithWhatTheUserSet()
        Dim myManager As UIUpdateMessageManager = NewManager()
        Dim myTyre As New TyreManufacturerItem("Michelin", Color.Yellow, myManager)
        Dim myFile As String = TempFile()
        Try
            myTyre.Save(myFile)

            Dim myLoaded As New TyreManufacturerItem(myManager)
            Assert.True(myLoaded.Load(myFile))
            ' The loaded item must carry the saved item's ID rather than whatever it held before
            ' Load.
            Assert.Equal(myTyre.ID, myLoaded.ID)
            Assert.Equal("Michelin", myLoaded.TyreManufacturerName)
            Assert.Equal(Color.Yellow.ToArgb(), myLoaded.TyreManufacturerColor.ToArgb())
        Finally
            File.Delete(myFile)
        End Try
    End Sub

    <Fact>
    Public Sub TrackSavedToItsFileLoadsBackWithWhatTheUserSet()
        Dim myFile As String = TempFile()
        Try
            ' Both instances get the same three names, so the loaded track starts out like the
            ' saved one; Using disposes the first before the second reads the file.
            Using myTrack As New TrackProjectItem(New List(Of String) From {"SF", "PitIn", "PitOut"})
                myTrack.TyreChangePitTimeThreshold = 42.5
                myTrack.TyreChangePitTimeThresholdEnabled = True
                myTrack.MaxTotalDrivingTime = 9000
                myTrack.PitStopThresholdTimesEnabled = True
                myTrack.Save(myFile)
            End Using

            Using myLoaded As New TrackProjectItem(New List(Of String) From {"SF", "PitIn", "PitOut"})
                Assert.True(myLoaded.Load(myFile))
                Assert.Equal(42.5, myLoaded.TyreChangePitTimeThreshold)
                Assert.True(myLoaded.TyreChangePitTimeThresholdEnabled)
                Assert.Equal(9000.0, myLoaded.MaxTotalDrivingTime)
                Assert.True(myLoaded.PitStopThresholdTimesEnabled)
            End Using
        Finally
            File.Delete(myFile)
        End Try
    End Sub

    <Fact>
    Public Sub ChampionshipSavedToItsFileLoadsBackWithWhatTheUserSet()
        ' No filter strings: under Mono, adding rows to the filter grid's bound list (a grid that lets
        ' the user add rows) while loading makes Mono's DataGridView add a row of its own and throw.
        Dim myProtocol As Guid = Guid.NewGuid()
        Dim myFile As String = TempFile()
        Try
            ' ChampionshipFilterEnabled is never set in this test yet must load back as True, so
            ' the value Save writes comes from this constructor call or the item's default; the
            ' protocol Guid must round-trip as well.
            Using myChampionship As New ChampionshipProjectItem(myProtocol, New List(Of WinFormsControls.KeyValuePair(Of String)), True, Nothing, Nothing)
                myChampionship.CanChangeTyresAndRefuelInParallel = True
                myChampionship.Save(myFile)
            End Using

            Using myLoaded As New ChampionshipProjectItem()
                Assert.True(myLoaded.Load(myFile))
                Assert.True(myLoaded.ChampionshipFilterEnabled)
                Assert.True(myLoaded.CanChangeTyresAndRefuelInParallel)
                Assert.Equal(myProtocol, myLoaded.ConnectionProtocolID)
            End Using
        Finally
            File.Delete(myFile)
        End Try
    End Sub

End Class
