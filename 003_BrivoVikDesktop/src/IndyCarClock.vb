' Shows one of four race clocks as large text over a colour gradient: green-flag time, yellow-flag
' time, red-flag time, or a delta between a user-entered race duration and the session length plus
' red time. The UI update framework calls PaintControl with session status messages. PaintControl
' records the track status, then passes the feed's green, yellow and red times to the three update
' methods. Each method stores the official value and counts it up locally while its flag status
' holds. Whenever the shown value changes, UpdateSessionLabel is called. The race duration and
' clock mode come from bound editors and are kept in worksheet layouts through SaveToXML and
' LoadFromXML. Because myTrackStatus is shared state, it must be set before the time updates run.
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.WinForms.Controls
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Workbook

Imports DevComponents.DotNetBar
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports DevComponents.DotNetBar.Controls

Public Class IndyCarClock
    Implements IUIUpdateControl
    Implements IWorksheetControlInternal

    ''' <summary>
    ''' One combo-box row: the constructor binds DisplayMember to Name and ValueMember to Value.
    ''' </summary>
    Public Class ClockModeComboBoxItem
        Public Property Name As String
        Public Property Value As [Enum]
    End Class

    ''' <summary>
    ''' The constructor reads each member's Display attribute to build the combo list, so every
    ''' member needs one.
    ''' </summary>
    Public Enum IndyCarClockModeEnum
        <Display(Name:="Green Time")>
        GreenTime
        <Display(Name:="Yellow Time")>
        YellowTime
        <Display(Name:="Red Time")>
        RedTime
        <Display(Name:="Delta")>
        TimeDiff
    End Enum
    ''' <summary>
    ''' Added to the session time in UpdateSessionTime before the result wraps at 24 hours.
    ''' </summary>
    Public Property TimeOfDayOffsetHours As Integer = 0
    Private myClockMode As IndyCarClockModeEnum = IndyCarClockModeEnum.GreenTime
    Public Event ControlClosing(sender As SessionClock)


    ''' <summary>
    ''' Session length in hours, taken from UserDefinedSessionLengthUIUpdateMessage and used only in
    ''' the delta calculation.
    ''' </summary>
    Private mySessionLength As Double
    Private mySessionTime As Integer
    ''' <summary>
    ''' Session elapsed time at which the last official value arrived. The displayed value is the
    ''' official value plus (elapsed minus this baseline).
    ''' </summary>
    Private myElapsedTimeLastGreenUpdate As Double
    Private myElapsedTimeLastYellowUpdate As Double
    Private myElapsedTimeLastRedUpdate As Double
    Private myElapsedTimeLastDeltaUpdate As Double
    ''' <summary>
    ''' Displayed times in whole seconds, which may run ahead of the official values through local
    ''' extrapolation.
    ''' </summary>
    Private myGreenTime As Integer
    Private myYellowTime As Integer
    Private myRedTime As Integer
    ''' <summary>
    ''' Seconds equal to user time × 3600 − session length × 3600 − red time. With 2.5 h, 2 h and
    ''' 600 s this gives 9000 − 7200 − 600 = 1200.
    ''' </summary>
    Private myTimeDiff As Integer

    ''' <summary>
    ''' Last values received from the feed. An incoming time counts as new only if it differs from
    ''' these.
    ''' </summary>
    Private myOfficialGreenTime As Integer
    Private myOfficialYellowTime As Integer
    Private myOfficialRedTime As Integer

    ''' <summary>
    ''' MaxValue means no red period is being timed: DateTime.Now is never later than it, so red
    ''' extrapolation stays off.
    ''' </summary>
    Private myRedFlagStartOrUpdatedTime As DateTime = DateTime.MaxValue
    Private myUserSuppliedTime As Double


#Region "delete these "

    ''' <summary>
    ''' Gradient end colours that OnPaint reads; UpdateSessionLabel sets them for each mode.
    ''' </summary>
    Private color1 As System.Drawing.Color
    Private color2 As System.Drawing.Color
    Dim myIsCorrectBackColour As Boolean = True


    ''' <summary>
    ''' Set to True by the mouse handlers below.
    ''' </summary>
    Dim myBlockFlash As Boolean = False

#End Region

#Region "Constructor"
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Dock = DockStyle.Fill
        ' The control paints its whole surface itself in OnPaint, and double buffering keeps
        ' gradient repaints from flickering.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)

        ' OnPropertyChanged pushes each keystroke straight into the property. The setters ignore
        ' out-of-range values.
        tb_RaceDurationHours.DataBindings.Add(New Binding("Text", Me, "RaceDurationHours", True, DataSourceUpdateMode.OnPropertyChanged))
        Dim MinutesBinding As New Binding("Text", Me, "RaceDurationMinutes", True, DataSourceUpdateMode.OnPropertyChanged)
        tb_RaceDurationMinutes.DataBindings.Add(MinutesBinding)
        ' The Format handler shows minutes with two digits.
        AddHandler MinutesBinding.Format, AddressOf HandleMinutesBindingFormat

        ' Starts at 1:00. The hours setter turns UserSuppliedTime 0 into 0 − 0 + 1 = 1.0. The
        ' minutes setter then finds 0 already in place and does nothing.
        RaceDurationHours = 1
        RaceDurationMinutes = 0


        cmb_ClockModes.DisplayMember = "Name"
        cmb_ClockModes.ComboBoxEx.ValueMember = "Value"
        ' One list item per enum member, in declaration order, each labelled with its Display
        ' name.
        cmb_ClockModes.ComboBoxEx.DataSource = [Enum].GetValues(GetType(IndyCarClockModeEnum)).Cast(Of [Enum]).Select(Function(x)
                                                                                                                          Dim displayAttribute As DisplayAttribute = x.GetAttribute(Of DisplayAttribute)
                                                                                                                          Return New ClockModeComboBoxItem With {.Name = displayAttribute.Name, .Value = x}
                                                                                                                      End Function).ToList
        ' A two-way binding: choosing an item sets ClockMode, which redraws the label.
        cmb_ClockModes.ComboBoxEx.DataBindings.Add("SelectedValue", Me, "ClockMode", False, DataSourceUpdateMode.OnPropertyChanged)


        ' Name also serves as WorksheetName.
        Me.Name = "IndyCar Clock"

        ' Keeps Label1 covering the whole control whenever its size changes.
        AddHandler Me.SizeChanged, AddressOf HandleSizeChanged
    End Sub

    ''' <summary>
    ''' Adds leading zeros until the text has two characters, so 5 becomes "05" and 30 stays "30".
    ''' </summary>
    Private Sub HandleMinutesBindingFormat(sender As Object, e As ConvertEventArgs)
        Dim s As String = e.Value.ToString
        Do While s.Length < 2
            s = Convert.ToString("0") & s
        Loop
        e.Value = s
    End Sub

    ''' <summary>
    ''' The whole-hour part of UserSuppliedTime. The setter replaces only that part and keeps the
    ''' fraction, so 2.5 with hours set to 3 becomes 2.5 − 2 + 3 = 3.5. Negative values and
    ''' unchanged values are ignored.
    ''' </summary>
    Public Property RaceDurationHours As Integer
        Get
            Return Convert.ToInt32(Int(UserSuppliedTime))
        End Get
        Set(value As Integer)
            If (value >= 0) AndAlso CInt(Math.Floor(UserSuppliedTime)) <> value Then
                Dim toUserSuppliedTime As Double = UserSuppliedTime - Math.Floor(UserSuppliedTime) + value
                UserSuppliedTime = toUserSuppliedTime
            End If
        End Set
    End Property

    ''' <summary>
    ''' The fraction of an hour × 60, rounded by CInt. The setter accepts 0–59 and replaces the
    ''' fraction with value/60, so 3.5 with minutes set to 15 becomes 3.5 − 0.5 + 0.25 = 3.25, which
    ''' reads back as 15.
    ''' </summary>
    Public Property RaceDurationMinutes As Integer
        Get
            Return CInt(((UserSuppliedTime - Math.Floor(UserSuppliedTime)) * 60))
        End Get
        Set(value As Integer)
            If (value >= 0) AndAlso value <= 59 AndAlso (CInt((UserSuppliedTime - Math.Floor(UserSuppliedTime)) * 60) <> value) Then
                Dim toUserSuppliedTime As Double = UserSuppliedTime - (UserSuppliedTime - Math.Floor(UserSuppliedTime)) + (value / 60)
                UserSuppliedTime = toUserSuppliedTime
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter redraws the label even when the value is unchanged, so colours and text always
    ''' match the mode.
    ''' </summary>
    Public Property ClockMode As IndyCarClockModeEnum
        Get
            Return myClockMode
        End Get
        Set(value As IndyCarClockModeEnum)
            myClockMode = value
            UpdateSessionLabel()
        End Set
    End Property

#End Region

#Region "Implementation of IworksheetControl"
    ''' <summary>
    ''' No project object stands behind this worksheet: IsAddedToProject always reports False and
    ''' discards writes.
    ''' </summary>
    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl
        Return Nothing
    End Function

    Public Property IsAddedToProject As Boolean Implements IWorksheetControlInternal.IsAddedToProject
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Aliases the control's Name. The rename event fires only when the name actually changes.
    ''' </summary>
    Public Property WorksheetName As String Implements IWorksheetControlInternal.WorksheetName
        Get
            Return Name
        End Get
        Set(value As String)
            If Not Name = value Then
                Name = value
                RaiseEvent WorksheetNameChanged(Me, value)
            End If
        End Set
    End Property

#End Region

#Region "sizing Code"
    ''' <summary>
    ''' Label1 is resized first so that the refit below measures against the new label size.
    ''' </summary>
    Private Sub IndyCarClock_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        HandleSizeChanged(sender, e)
        UpdateSessionLabel()
    End Sub

    Private myFittedFont As Font

    ''' <summary>
    ''' Measures the text at the current font and scales the point size by the smaller of the width
    ''' and height ratios, so the text fits both ways, then subtracts 2 points as margin. A 400×100
    ''' label with text measuring 200×50 at 20 pt gives min(2, 2) = 2, then 40 − 2 = 38 pt. Empty
    ''' text or a result of zero or below leaves the font alone.
    ''' </summary>
    Private Sub SetFontSize()
        If Label1.Text.Length Then
            Const minFontPoints As Double = -2
            'get string size
            Dim oGraphics As Graphics = Label1.CreateGraphics
            Dim labelsize As SizeF = oGraphics.MeasureString(Label1.Text, Label1.Font)
            oGraphics.Dispose()
            Dim runScale As Double = Math.Min(Label1.Width / labelsize.Width, Label1.Height / labelsize.Height)
            Dim myFont As Font = Label1.Font
            Dim newFontPoints As Single = CSng((myFont.SizeInPoints * runScale) + minFontPoints)
            If newFontPoints > 0 Then
                Label1.Font = New Font(myFont.Name, newFontPoints)
                ' The previous fitted font is disposed only after Label1 has switched to the new
                ' one.
                If myFittedFont IsNot Nothing Then myFittedFont.Dispose()
                myFittedFont = Label1.Font
            End If
            Using oLabelGraphics As Graphics = Label1.CreateGraphics
                labelsize = oLabelGraphics.MeasureString(Label1.Text, Label1.Font)
            End Using
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Race duration in hours. Any change recomputes the delta, and the label is redrawn only when
    ''' it is showing the delta.
    ''' </summary>
    Public Property UserSuppliedTime As Double
        Get
            Return myUserSuppliedTime
        End Get
        Set(value As Double)

            If myUserSuppliedTime <> value Then
                myUserSuppliedTime = value
                myTimeDiff = CInt(Math.Round(myUserSuppliedTime * 3600 - mySessionLength * 3600 - myRedTime))
                If myClockMode = IndyCarClockModeEnum.TimeDiff Then UpdateSessionLabel()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Picks the gradient colours and the seconds value for the current mode, writes the text, then
    ''' refits the font to the label.
    ''' </summary>
    Private Sub UpdateSessionLabel()
        Select Case myClockMode

            Case IndyCarClockModeEnum.GreenTime
                color2 = Color.Lime
                color1 = Color.Green
                Label1.ForeColor = Color.Black
                myIsCorrectBackColour = True
                Label1.Text = LapTimeStrings.GetTimeString(myGreenTime)

            Case IndyCarClockModeEnum.YellowTime
                color1 = Color.Yellow
                color2 = Color.FromArgb(192, 192, 0)
                Label1.ForeColor = Color.Black
                myIsCorrectBackColour = True
                Label1.Text = LapTimeStrings.GetTimeString(myYellowTime)

            Case IndyCarClockModeEnum.RedTime
                color1 = Color.Red
                color2 = Color.Maroon
                Label1.ForeColor = Color.Black
                myIsCorrectBackColour = True
                Label1.Text = LapTimeStrings.GetTimeString(myRedTime)

            Case IndyCarClockModeEnum.TimeDiff
                color1 = Color.Gray
                color2 = Color.Gray
                Label1.ForeColor = Color.Black
                myIsCorrectBackColour = True
                ' A negative delta means the session length plus red time already exceeds the
                ' user's duration. For example, 1 h, 1 h and 30 s give −30, shown as "-".
                If myTimeDiff < 0 Then
                    Label1.Text = "-"
                Else
                    Label1.Text = LapTimeStrings.GetTimeString(myTimeDiff)
                End If

        End Select

        SetFontSize()
    End Sub


#Region "Accept IMeasurementTargetCodeProject Updates"

#Region "Session Time"

    ''' <summary>
    ''' Turns session seconds into time of day. For example, 82800 with a 2-hour offset gives 90000
    ''' mod 86400 = 3600.
    ''' </summary>
    Public Sub UpdateSessionTime(aSessionTime As Double)

        If aSessionTime.IsValid Then
            If mySessionTime <> CInt(aSessionTime) Then
                mySessionTime = (CInt(aSessionTime) + TimeOfDayOffsetHours * 3600) Mod (24 * 3600)
            End If
        End If
    End Sub

#End Region

#Region "Green Time"
    ''' <summary>
    ''' First, an official value that is new and not negative resets the baseline to the current
    ''' elapsed time. Then, while the status is Green, the displayed time is extrapolated from that
    ''' baseline.
    ''' </summary>
    Public Sub UpdatGreenTime(aGreenTime As Double, anElapsedTime As Double)
        Dim aNewDataFlag = False

        If aGreenTime.IsValid Then
            If myOfficialGreenTime <> CInt(aGreenTime) AndAlso
                aGreenTime >= 0 Then
                myElapsedTimeLastGreenUpdate = anElapsedTime
                myGreenTime = CInt(aGreenTime)
                myOfficialGreenTime = myGreenTime
                aNewDataFlag = True
            End If

            ' If official 100 arrives at elapsed 50, a call at elapsed 57 under Green shows 100 +
            ' 7 = 107.
            If anElapsedTime > myElapsedTimeLastGreenUpdate AndAlso
                myTrackStatus = eTrackStatus.Green Then
                myGreenTime = myOfficialGreenTime + CInt(anElapsedTime - myElapsedTimeLastGreenUpdate)
                aNewDataFlag = True
            ElseIf myTrackStatus <> eTrackStatus.Green Then
                ' While not green, the baseline follows the elapsed time so counting resumes from
                ' the held green time.
                myElapsedTimeLastGreenUpdate = anElapsedTime - (myGreenTime - myOfficialGreenTime)
            End If

            ' Redraws only when a value changed and green time is the mode on display.
            If aNewDataFlag AndAlso
                myClockMode = IndyCarClockModeEnum.GreenTime Then UpdateSessionLabel()
        End If
    End Sub
#End Region

#Region "Yellow Time"
    ''' <summary>
    ''' Follows the same pattern as green time, except that the baseline is not moved while another
    ''' status holds. It moves only when a new official value arrives.
    ''' </summary>
    Public Sub UpdateYellowTime(aYellowTime As Double, anElapsedTime As Double)
        Dim aNewDataFlag = False
        If aYellowTime.IsValid Then
            If myOfficialYellowTime <> CInt(aYellowTime) AndAlso
                aYellowTime >= 0 Then
                myElapsedTimeLastYellowUpdate = anElapsedTime
                myYellowTime = CInt(aYellowTime)
                myOfficialYellowTime = myYellowTime
                aNewDataFlag = True
            End If

            If anElapsedTime > myElapsedTimeLastYellowUpdate AndAlso
               myTrackStatus = eTrackStatus.Yellow Then
                myYellowTime = myOfficialYellowTime + CInt(anElapsedTime - myElapsedTimeLastYellowUpdate)
                aNewDataFlag = True
            End If


            If aNewDataFlag AndAlso
                myClockMode = IndyCarClockModeEnum.YellowTime Then UpdateSessionLabel()
        End If
    End Sub
#End Region

#Region "Red Time"
    ''' <summary>
    ''' Unlike green and yellow, extrapolation counts wall-clock seconds since
    ''' myRedFlagStartOrUpdatedTime, and anElapsedTime is only stored. Each red change also
    ''' recomputes the delta, because the delta subtracts red time.
    ''' </summary>
    Public Sub UpdateRedTime(aRedTime As Double, anElapsedTime As Double)
        If aRedTime.IsValid Then
            Dim aNewDataFlag = False
            If myOfficialRedTime <> CInt(aRedTime) AndAlso
                aRedTime >= 0 Then
                myElapsedTimeLastRedUpdate = anElapsedTime
                myRedTime = CInt(aRedTime)
                myOfficialRedTime = myRedTime
                myTimeDiff = CInt(Math.Round(myUserSuppliedTime * 3600 - mySessionLength * 3600 - myRedTime))
                myRedFlagStartOrUpdatedTime = DateTime.Now
                aNewDataFlag = True
            End If

            ' If official 300 arrived and 20 wall-clock seconds have passed under Red, this shows
            ' 320 and lowers the delta by 20.
            If DateTime.Now > myRedFlagStartOrUpdatedTime AndAlso
                myTrackStatus = eTrackStatus.Red Then
                myRedTime = myOfficialRedTime + CInt((DateTime.Now - myRedFlagStartOrUpdatedTime).TotalSeconds)
                myTimeDiff = CInt(Math.Round(myUserSuppliedTime * 3600 - mySessionLength * 3600 - myRedTime))
                aNewDataFlag = True
            End If


            ' The delta depends on red time, so both modes need a redraw.
            If aNewDataFlag AndAlso
                (myClockMode = IndyCarClockModeEnum.RedTime OrElse
                 myClockMode = IndyCarClockModeEnum.TimeDiff) Then
                UpdateSessionLabel()
            End If
        End If
    End Sub
#End Region


#End Region
#Region "Accept User Interface Response"

    ''' <summary>
    ''' Clicks and presses on the control or its label only set myBlockFlash.
    ''' </summary>
    Private Sub SessionClock_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseClick
        myBlockFlash = True
    End Sub

    Private Sub SessionClock_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        myBlockFlash = True
    End Sub

    Private Sub Label1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Label1.MouseClick
        myBlockFlash = True
    End Sub

#End Region

    ''' <summary>
    ''' Fills the client area with a 45° gradient from color1 to color2, then disposes the brush.
    ''' </summary>
    Protected Overloads Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = e.Graphics
        ' With no width or height (e.g. docked in a collapsed panel) there is nothing to paint, and
        ' the gradient brush refuses an empty rectangle.
        If Me.Width <= 0 OrElse Me.Height <= 0 Then Exit Sub
        ' Checks for zero or negative width and height have already been made, so the brush
        ' rectangle here is never empty.
        Dim lg As New System.Drawing.Drawing2D.LinearGradientBrush(New System.Drawing.Rectangle(New System.Drawing.Point(0, 0), _
                New System.Drawing.Size(Me.Width, Me.Height)), color1, color2, 45.0F)
        g.FillRectangle(lg, Me.ClientRectangle)
        lg.Dispose()
    End Sub

    ''' <summary>
    ''' The ribbon for this worksheet is the single designer bar RibbonBar2.
    ''' </summary>
    Public Function GetRibbonBar() As RibbonBar() Implements IWorksheetControl.GetRibbonBar
        Return {RibbonBar2}
    End Function

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The mode is written as its numeric text (for example, TimeDiff becomes "3"), which
    ''' LoadFromXML reads back with CInt. The duration uses invariant formatting, so the decimal
    ''' separator does not depend on the machine's culture.
    ''' </summary>
    Public Sub SaveToXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControl.SaveToXML
        Dim xmlDoc As Xml.XmlDocument = parentXMLElement.OwnerDocument
        Dim childElement = xmlDoc.CreateElement("ClockMode")
        childElement.InnerText = myClockMode
        parentXMLElement.AppendChild(childElement)

        childElement = xmlDoc.CreateElement("UserSuppliedTime")
        childElement.InnerText = PropertyHelper.ToStringInvariant(UserSuppliedTime)
        parentXMLElement.AppendChild(childElement)
    End Sub

    ''' <summary>
    ''' Reads child elements in any order and skips names it does not recognise. UserSuppliedTime
    ''' goes through its property, so the delta is recomputed.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControl.LoadFromXML
        For i = 0 To parentXMLElement.ChildNodes.Count - 1
            Select Case parentXMLElement.ChildNodes(i).Name
                Case "ClockMode"
                    myClockMode = CInt(parentXMLElement.ChildNodes(i).InnerText)
                Case "UserSuppliedTime"
                    UserSuppliedTime = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, Globalization.CultureInfo.InvariantCulture)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Created once per instance and reported as ControlID to both interfaces.
    ''' </summary>
    Private myID As Guid = Guid.NewGuid
#Region "Implement IUIUpdateControl"
    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID
        Get
            Return myID
        End Get
    End Property

    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts as Undefined, so none of the three extrapolations run until a real status arrives.
    ''' </summary>
    Private myTrackStatus As eTrackStatus = eTrackStatus.Undefined
    ''' <summary>
    ''' SessionOver and Undefined are ignored, so the clocks keep the last real status. Entering Red
    ''' starts the wall-clock baseline, and any other status sets it back to MaxValue. The status is
    ''' updated before the three time updates so that each one sees the current flag.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
        If Not aSessionUIUpdateMessage.TrackStatus = eTrackStatus.SessionOver AndAlso
       Not aSessionUIUpdateMessage.TrackStatus = eTrackStatus.Undefined AndAlso
       Not aSessionUIUpdateMessage.TrackStatus = myTrackStatus Then
            myTrackStatus = aSessionUIUpdateMessage.TrackStatus

            If myTrackStatus = eTrackStatus.Red Then
                myRedFlagStartOrUpdatedTime = DateTime.Now
            Else
                myRedFlagStartOrUpdatedTime = DateTime.MaxValue
            End If
        End If

        UpdatGreenTime(aSessionUIUpdateMessage.GreenTime, aSessionUIUpdateMessage.SessionTime)
        UpdateYellowTime(aSessionUIUpdateMessage.YellowTime, aSessionUIUpdateMessage.SessionTime)
        UpdateRedTime(aSessionUIUpdateMessage.RedTime, aSessionUIUpdateMessage.SessionTime)
    End Sub


    ''' <summary>
    ''' A session-length message updates the delta. A reset zeroes every time, official value and
    ''' baseline but keeps the user duration and session length, so with 2.5 h and 2 h the delta
    ''' becomes 1800.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        If TypeOf anUpdateMessage Is UserDefinedSessionLengthUIUpdateMessage Then
            Dim aSessionLengthUIUpdateMessage As UserDefinedSessionLengthUIUpdateMessage = anUpdateMessage
            mySessionLength = aSessionLengthUIUpdateMessage.SessionLengthHours
            myTimeDiff = CInt(Math.Round(myUserSuppliedTime * 3600 - mySessionLength * 3600 - myRedTime))
            If myClockMode = IndyCarClockModeEnum.TimeDiff Then UpdateSessionLabel()
        ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            mySessionTime = 0
            myElapsedTimeLastGreenUpdate = 0
            myElapsedTimeLastYellowUpdate = 0
            myElapsedTimeLastRedUpdate = 0
            myElapsedTimeLastDeltaUpdate = 0
            myGreenTime = 0
            myYellowTime = 0
            myRedTime = 0
            myTimeDiff = CInt(Math.Round(myUserSuppliedTime * 3600 - mySessionLength * 3600 - myRedTime))
            myOfficialGreenTime = 0
            myOfficialYellowTime = 0
            myOfficialRedTime = 0
            ' Stops red extrapolation until PaintControl sees Red again or a new official red time
            ' arrives.
            myRedFlagStartOrUpdatedTime = DateTime.MaxValue
            UpdateSessionLabel()
        End If
    End Sub


    Public ReadOnly Property RequiresPaint As Boolean Implements UIUpdate.Interfaces.IUIUpdateControl.RequiresPaint
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property RunsInUIThread As Boolean Implements UIUpdate.Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements UIUpdate.Interfaces.IUIUpdateControl.GetInitializationMessages

    End Function

    Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet
        Return True
    End Function


    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars
    End Function

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property UseBulkInitialization As Boolean Implements UIUpdate.Interfaces.IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    Public Property ReinitializationFlag As Boolean = False Implements UIUpdate.Interfaces.IUIUpdateControl.ReinitializationFlag

    Event RequestCloseWorksheet(obj As IWorksheetControl) Implements IWorksheetControl.RequestCloseWorksheet
    Event WorksheetNameChanged(obj As IWorksheetControl, NewName As String) Implements IWorksheetControl.WorksheetNameChanged
    Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet
    ''' <summary>
    ''' Shown as the worksheet icon, taken from the project resources.
    ''' </summary>
    Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControl.WorksheetIcon
        Get
            Return My.Resources.CountdownClock
        End Get
    End Property

    ''' <summary>
    ''' The worksheet host places this control itself.
    ''' </summary>
    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    Function BroadcastUIUpdateMessages() As System.Collections.Generic.List(Of UIUpdate.Interfaces.IUIUpdateMessage) Implements UIUpdate.Interfaces.IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

    Public Function GetDatabaseMessages() As System.Collections.Generic.List(Of UIUpdate.Database.IUIDbMessage) Implements UIUpdate.Interfaces.IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Pins Label1 to the top-left corner at the control's full size, so SetFontSize fits the text
    ''' to the whole clock.
    ''' </summary>
    Private Sub HandleSizeChanged(sender As Object, e As EventArgs)
        Label1.Location = New Point(0, 0)
        Label1.Size = Me.Size
    End Sub
End Class
