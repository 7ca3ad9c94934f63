Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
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

    ''' <summary>
    ''' A warning at 01:00 UTC under a feed offset of minus two hours shows 23:00 of the evening before.
    ''' </summary>
    <Fact>
    Public Sub ATrackLimitsWarningAfterMidnightUnderANegativeOffsetShowsThePreviousEvening()
        Dim lDisplay As New TLWsDisplay()
        Dim lCar As New CarUIUpdateMessage("7", Guid.Empty, "GT3", Drawing.Color.Red, CarUIUpdateMessage.MessageType.Add, "Team A", "", "", False, Guid.Empty, "#7", BeldeVel.Core.NETStandard.Enums.eDashStyle.Solid, 1)
        ' The filter hears of the car first, as when both are registered with DataDistribution.
        lDisplay.FilterObject.ReceiveUIUpdateMessage(lCar)
        lDisplay.ReceiveUIUpdateMessage(lCar)
        lDisplay.ReceiveUIUpdateMessage(New TrackLimitsWarningUIUpdateMessage("7", 3, Guid.Empty, 600.0, 3600.0, 1, "T1", "Warning", "", False))

        lDisplay.DeltaTimeFromFeed = -2

        Dim lGrid = lDisplay.Controls.OfType(Of DataGridView)().Single()
        Dim lRow = DirectCast(lGrid.DataSource, IEnumerable).Cast(Of TLWsDisplayDataContainer)().Single()
        Assert.Equal(82800.0, lRow.TLWDayTime.Value)
    End Sub

    ''' <summary>
    ''' A clock whose offset the user typed in keeps that offset through the saved layout.
    ''' </summary>
    <Fact>
    Public Sub TheTimeOfDayClocksOwnOffsetComesBackFromTheSavedLayout()
        Dim lSaved As New TimeOfDayClock With {.ClockOffsetFromFeed = False, .TimeOfDayOffsetHours = -3}
        Dim lDocument As New Xml.XmlDocument()
        Dim lParent = lDocument.CreateElement("Worksheet")
        lDocument.AppendChild(lParent)
        lSaved.SaveToXML(lParent)

        Dim lLoaded As New TimeOfDayClock()
        lLoaded.LoadFromXML(lParent)

        Assert.False(lLoaded.ClockOffsetFromFeed)
        Assert.Equal(-3.0, lLoaded.TimeOfDayOffsetHours)
    End Sub

    ''' <summary>
    ''' A clock docked in a panel that is collapsed to no height still paints.
    ''' </summary>
    <Fact>
    Public Sub TheClocksPaintInACollapsedPanel()
        For Each lClock As Control In New Control() {New TimeOfDayClock, New SessionClock, New IndyCarClock, New BasicInfoControl, New BrivoVik.WinFormsControls.Counters.GreenTimeCounter}
            Dim lPanel As New Panel With {.Dock = DockStyle.Top, .Height = 0}
            lClock.Dock = DockStyle.Fill
            lPanel.Controls.Add(lClock)
            myForm.Controls.Add(lPanel)
            Using lPicture As New Drawing.Bitmap(1, 1), lGraphics As Drawing.Graphics = Drawing.Graphics.FromImage(lPicture)
                GetType(Control).GetMethod("OnPaint", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lClock, {New PaintEventArgs(lGraphics, lClock.ClientRectangle)})
            End Using
        Next
    End Sub

    <Fact>
    Public Sub TheBasicInfoControlFlashesAtTheChequeredFlagAndTellsOfEachChange()
        Dim lControl As New BasicInfoControl
        Dim lStatuses As New List(Of Integer)
        AddHandler lControl.TrackStatusChanged, Sub(x) lStatuses.Add(x)
        Dim lTimer = DirectCast(GetType(BasicInfoControl).GetField("myCheckersTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lControl), Windows.Forms.Timer)

        lControl.SetTrackStatus(eTrackStatus.Chequered)
        Assert.True(lTimer.Enabled)
        lControl.SetTrackStatus(eTrackStatus.Green)

        Assert.False(lTimer.Enabled)
        Assert.Equal({CInt(eTrackStatus.Chequered), CInt(eTrackStatus.Green)}, lStatuses)
    End Sub

End Class
