' A Windows Forms control that stores session timing, lap count and track status pushed in by
' callers, and writes them as one summary line into a label passed to UpdateTimes. Its background
' is painted as a diagonal gradient between two colours. SetTrackStatus switches a one-second
' timer on for the chequered status, whose ticks swap those colours to make the background flash.
' Setting TimeOfDay stamps the local clock so GetCorrectedTimeOfDay can advance the value between
' updates.
Imports System.Drawing.Drawing2D

Public Class BasicInfoControl

    Public Property NumberOfLapsCompleted As Integer
        Get
            Return myNumberOfLapsCompleted
        End Get
        Set(value As Integer)
            myNumberOfLapsCompleted = value
        End Set
    End Property

    Public Property TimeOfDay As Double
        Set(value As Double)
            myLastTimeSinceTimeOfDayUpdate = DateTime.Now
            myTimeOfDay = value
        End Set
        Get
            Return myTimeOfDay
        End Get
    End Property


    Public Property SessionStartTime As Double

    Public Property SessionTime As Double

    Private myLastTimeSinceTimeOfDayUpdate As DateTime

    Private myTimeOfDay As Double

    ''' <summary>
    ''' Because the field starts at 3, a first SetTrackStatus(3) call returns early and raises no
    ''' TrackStatusChanged event.
    ''' </summary>
    Private myTrackStatus As Integer = 3

    Private myTimeRemaining As Double

    Private mySessionName As String = ""

    ''' <summary>
    ''' A value of -1 means the lap count is unknown, and UpdateTimes then leaves it out of the
    ''' label text.
    ''' </summary>
    Private myNumberOfLapsCompleted As Integer = -1


    Public Event TrackStatusChanged(ByVal aTrackStatus As Integer)

    Public Event SessionNameChanged(ByVal aSessionName As String)

    ''' <summary>
    ''' These are the gradient end colours that OnPaint reads; SetTrackStatus and
    ''' HandleCheckersTimer replace them.
    ''' </summary>
    Private color1 As Color
    Private color2 As Color

    Private myCheckersTimer As Timer

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.DoubleBuffer Or ControlStyles.ResizeRedraw, True)
        color1 = Color.Silver
        color2 = Color.FromArgb(64, 64, 64)

        NumberOfLapsCompleted = -1

        ' The timer is created stopped and is started only by SetTrackStatus for the chequered
        ' status.
        myCheckersTimer = New Timer
        myCheckersTimer.Stop()
        myCheckersTimer.Interval = 1000
        AddHandler myCheckersTimer.Tick, AddressOf HandleCheckersTimer

    End Sub

    Public Function GetCorrectedTimeOfDay() As Double
        Dim timeSpan = (DateTime.Now - myLastTimeSinceTimeOfDayUpdate)
        ' The whole elapsed span in seconds is added. For example, 3600
        ' set 2.5 s ago returns 3602.5.
        Return myTimeOfDay + timeSpan.TotalSeconds
    End Function

    Public Sub SetTimeRemaining(ByVal time As Double)

        myTimeRemaining = time

    End Sub

    Private Function GetTimeRemainingString() As String

        Dim myTimeHours As Integer
        Dim myTimeMinutes As Integer
        Dim myTimeSeconds As Integer

        ' The size of the time is rounded to whole seconds, then Int floors hours and minutes. For example, 3725.6 gives 1,
        ' 2 and 6, shown as "1:02:06".
        Dim myTimeAbs As Double = Math.Round(Math.Abs(myTimeRemaining))
        myTimeHours = Int(myTimeAbs / 3600)
        myTimeMinutes = Int(((myTimeAbs - (myTimeHours * 3600))) / 60)
        ' The time was already rounded, so this remainder is a whole number from 0 to 59.
        myTimeSeconds = CInt((myTimeAbs - (myTimeHours * 3600)) - (myTimeMinutes * 60))

        ' The Integer is converted to its decimal text so that its length can decide the zero
        ' padding.
        Dim myTimeMinutesString As String = myTimeMinutes
        Dim myTimeSecondsString As String = myTimeSeconds

        If myTimeMinutesString.Length = 1 Then
            myTimeMinutesString = "0" & myTimeMinutesString
        End If

        If myTimeSecondsString.Length = 1 Then
            myTimeSecondsString = "0" & myTimeSecondsString
        End If

        ' The minus sign is added only when the rounded size is not zero, so -0.3 shows "0:00:00".
        ' Hours are never padded, so 36000 shows "10:00:00".
        Return If(myTimeRemaining < 0 AndAlso myTimeAbs > 0, "-", "") & myTimeHours & ":" & myTimeMinutesString & ":" & myTimeSecondsString

    End Function

    Public Sub SetSessionTime(ByVal time As Double)

        SessionTime = time

    End Sub

    Private Function GetSessionTimeString()

        Dim mySessionTimeHours As Integer
        Dim mySessionTimeMinutes As Integer
        Dim mySessionTimeSeconds As Integer

        ' This uses the same rounding and split as the remaining time but adds no sign; 59.6
        ' rounds to 60 and shows "0:01:00".
        Dim mySessionTimeRounded As Double = Math.Round(SessionTime)
        mySessionTimeHours = Int(mySessionTimeRounded / 3600)
        mySessionTimeMinutes = Int(((mySessionTimeRounded - (mySessionTimeHours * 3600))) / 60)
        mySessionTimeSeconds = CInt((mySessionTimeRounded - (mySessionTimeHours * 3600)) - (mySessionTimeMinutes * 60))

        Dim mySessionTimeMinutesString As String = mySessionTimeMinutes
        Dim mySessionTimeSecondsString As String = mySessionTimeSeconds

        If mySessionTimeMinutesString.Length = 1 Then
            mySessionTimeMinutesString = "0" & mySessionTimeMinutesString
        End If

        If mySessionTimeSecondsString.Length = 1 Then
            mySessionTimeSecondsString = "0" & mySessionTimeSecondsString
        End If

        Return mySessionTimeHours & ":" & mySessionTimeMinutesString & ":" & mySessionTimeSecondsString

    End Function

    Public ReadOnly Property TrackStatus As Integer
        Get
            Return myTrackStatus
        End Get
    End Property

    Public Sub SetTrackStatus(ByVal aStatus As Integer)

        ' Repeating the current status changes nothing, so the timer is not restarted and no event
        ' is raised.
        If myTrackStatus = aStatus Then
            Exit Sub
        End If

        myTrackStatus = aStatus

        ' The chequered flag flashes the background each second; any other status stops the
        ' flashing and brings back the plain colours.
        If aStatus = BrivoVik.Core.Definitions.Enums.eTrackStatus.Chequered Then
            myCheckersTimer.Start()
        Else
            myCheckersTimer.Stop()
            color1 = Color.Silver
            color2 = Color.FromArgb(64, 64, 64)
            ' Invalidate queues a repaint so that the restored colours appear.
            Me.Invalidate()
        End If

        RaiseEvent TrackStatusChanged(aStatus)
    End Sub

    Private checkersWhite As Boolean

    ''' <summary>
    ''' Each tick alternates between a light and a dark gradient. checkersWhite starts False, so the
    ''' first tick paints the dark pair.
    ''' </summary>
    Private Sub HandleCheckersTimer()
        If checkersWhite Then
            color1 = Color.White
            color2 = Color.FromArgb(220, 220, 220)
        Else
            color1 = Color.Black
            color2 = Color.FromArgb(20, 20, 20)
        End If
        checkersWhite = Not checkersWhite

        ' Refresh repaints at once, so each flash shows on its own tick.
        Me.Refresh()
    End Sub

    Public Sub SetSessionName(ByVal sessionName As String)

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        ' With no width or height (e.g. docked in a collapsed panel) there is nothing to paint, and
        ' the gradient brush refuses an empty rectangle.
        If Me.Width <= 0 OrElse Me.Height <= 0 Then Exit Sub

        ' The brush spans the whole control at 45 degrees, running from color1 at the top left to
        ' color2 at the bottom right.
        Using gradientBrush As New LinearGradientBrush(New Rectangle(New Point(0, 0), New Size(Me.Width, Me.Height)), color1, color2, 45)

            g.FillRectangle(gradientBrush, Me.ClientRectangle)
        End Using
    End Sub

    ''' <summary>
    ''' The text is built only from the values last set. Nothing here advances them, so the label
    ''' changes only when callers push new times.
    ''' </summary>
    Public Sub UpdateTimes(ByVal aLabel As DevComponents.DotNetBar.LabelItem)

        If NumberOfLapsCompleted = -1 Then
            aLabel.Text = "Session Time: " & GetSessionTimeString() & "; Time Remaining: " & GetTimeRemainingString()
        Else
            aLabel.Text = "Laps Completed: " & NumberOfLapsCompleted & "; Session Time: " & GetSessionTimeString() & "; Time Remaining: " & GetTimeRemainingString()
        End If
    End Sub

End Class
