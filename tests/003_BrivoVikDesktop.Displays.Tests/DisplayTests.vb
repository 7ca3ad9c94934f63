Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The displays as the program joins them to DataDistribution: registered as update controls,
''' fed by timing messages through the feed queue, and painted by the UI update tick.
''' </summary>
Public Class DisplayTests
    Implements IDisposable

    Private ReadOnly myDataDistribution As New DataDistribution()
    Private ReadOnly myDirectory As String
    Private ReadOnly myForm As New Form()

    Public Sub New()
        ' The program's start sets the options up before any display is made.
        UserOptions.Initialize(UserOptions.UserOptionsMode.Server)
        myDirectory = myDataDistribution.ConnectNewSessionDatabase()
        myDataDistribution.StartScoreboardMessageProcessingThread()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopScoreboardMessageProcessingThread()
        myDataDistribution.DisconnectSessionDatabase(myDirectory)
        myForm.Dispose()
    End Sub

    Private Shared Function Find(Of T As Control)(aParent As Control, aName As String) As T
        Return DirectCast(aParent.Controls.Find(aName, True).Single(), T)
    End Function

    <Fact>
    Public Sub TheSessionClockShowsTheTimeRemainingOfATimedSession()
        Dim lClock As New SessionClock With {.ClockMode = SessionClock.ClockModeEnum.TimeRemaining, .Dock = DockStyle.Fill}
        myDataDistribution.ShowRegistered(myForm, lClock)
        Dim lLabel As Control = Find(Of Control)(lClock, "Label1")

        ' 50 minutes to go, 10 minutes into the session.
        myDataDistribution.Feed(RaceSession(), New HeartbeatMessage(eTrackStatus.Green, -1, 3000, 600))

        myDataDistribution.TickUntil(Function() lLabel.Text = "50:00.000")
        Assert.Equal("50:00.000", lLabel.Text)
    End Sub

    <Fact>
    Public Sub TheSessionClockKeepsItsSessionLengthThroughTheProjectFile()
        Dim lDoc As New Xml.XmlDocument()
        Dim lElement As Xml.XmlElement = lDoc.AppendChild(lDoc.CreateElement("SessionClock"))
        Using lSaved As New SessionClock With {.UserSuppliedTimeRemaining = 2.5}
            lSaved.SaveToXML(lElement)
        End Using

        Using lLoaded As New SessionClock()
            lLoaded.LoadFromXML(lElement)
            Assert.Equal(2.5, lLoaded.UserSuppliedTimeRemaining)
        End Using
    End Sub

End Class
