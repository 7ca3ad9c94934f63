' Implements a dockable session clock worksheet for the timing desktop. It shows elapsed time,
' time remaining, laps completed or laps to go, over a background gradient coloured by track
' status. The update framework calls PaintControl on the UI thread, which runs UpdateSessionTime
' and then UpdateSessionStatus. ReceiveUIUpdateMessage feeds lap counts, user-defined session
' length and estimated race-end data into fields that those two methods read. Session-length edits
' made here are queued in a list that the framework collects through BroadcastUIUpdateMessages.
' The clock mode, the user-supplied length and the option flags round-trip through the project
' XML.
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Desktop.Definitions.UIUpdate
Imports System.ComponentModel.DataAnnotations
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Workbook
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BeldeVel.ProjectFramework.Definitions
Imports BeldeVel.Core.NETStandard.Extensions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports System.Xml
Public Class SessionClock
    Implements INotifyPropertyChanged
    Implements IWorksheetControlInternal
    Implements IUIUpdateControl

#Region "Member Variables"
    Public Property AudibleWarningEnabled As Boolean = False

    ''' <summary>
    ''' Built once per control from the embedded beep resource and replayed on each audible
    ''' track-status change.
    ''' </summary>
    Private mySimpleSound As New Media.SoundPlayer(My.Resources.BlueFlagBeep)

    ''' <summary>
    ''' Assumed total laps until a UserDefinedSessionLengthUIUpdateMessage supplies the real figure;
    ''' it is used to derive laps to go when the incoming value is unknown.
    ''' </summary>
    Private myNumberOfLapsInSession As Integer = 50
    Private myNumberOfLapsCompletedByLeader As Integer = 0
    ''' <summary>
    ''' -1 means no laps-to-go figure is known yet; ResetUIUpdateMessage sets it back to this.
    ''' </summary>
    Private myNumberOfLapsRemaining As Integer = -1
    Private _clockModeAuto As Boolean = False
    Private myUserRequestedRaceLengthMode As eRaceLengthMode = Nothing
    Private myMostRecentRaceEndMode As eRaceEndMode = Nothing
    Private myClockMode As ClockModeEnum = ClockModeEnum.TimeElapsed
    ''' <summary>
    ''' One entry of the clock-mode combo box: Name is the displayed text (the enum's Display name)
    ''' and Value is the enum member bound to ClockMode.
    ''' </summary>
    Public Class ClockModeComboBoxItem
        Public Property Name As String
        Public Property Value As [Enum]
    End Class
    ''' <summary>
    ''' Display names here become the combo-box captions built in the constructor, so renaming a
    ''' caption changes only the UI, not the saved value, which is stored as the integer.
    ''' </summary>
    Enum ClockModeEnum
        <Display(Name:="Count Up")> TimeElapsed
        <Display(Name:="Count Down")> TimeRemaining
        <Display(Name:="Lap #")> LapNumber
        <Display(Name:="Lap # Rem")> LapNumberRemaining
    End Enum
    Event ControlClosing(sender As SessionClock)
    ''' <summary>
    ''' Elapsed session seconds, rounded from the value PaintControl supplies.
    ''' </summary>
    Private mySessionTime As Integer
    ''' <summary>
    ''' Seconds left, either copied from the framework or derived from a session length in hours
    ''' times 3600.
    ''' </summary>
    Private mySessionTimeRemaining As Integer
    Public Property UserSuppliedTimeRemainingEnabled As Boolean = False
    Private myUserSuppliedSessionLengthHours As Double = 1
    Private myStatus As eTrackStatus = eTrackStatus.TimingOnly
    ''' <summary>
    ''' color1 and color2 are the start and end colours of the 45-degree gradient drawn by OnPaint.
    ''' </summary>
    Private color1 As Color
    Private color2 As Color
    ''' <summary>
    ''' False after a flash frame drew the inverted look, which forces UpdateSessionStatus to redraw
    ''' on the next pulse even with no status change.
    ''' </summary>
    Private myIsCorrectBackColour As Boolean = True
    ''' <summary>
    ''' Set by any click on the control or its label to stop the current flash; cleared when no
    ''' flash is requested or the status changes.
    ''' </summary>
    Private myBlockFlash As Boolean = False

    ''' <summary>
    ''' Unique per instance; it serves as ControlID and as the sender ID on the session-length
    ''' messages this control broadcasts.
    ''' </summary>
    Private myID As Guid = Guid.NewGuid
    Property ReinitializationFlag As Boolean = False Implements IUIUpdateControl.ReinitializationFlag

#End Region

#Region "Constructors and Initialization"
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()


        Me.Dock = Windows.Forms.DockStyle.Fill


        ' User painting with double buffering keeps the frequent Refresh calls during flashing
        ' from flickering.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)

        ' The backing field already holds 1, so this assignment exits early and queues no
        ' broadcast message.
        UserSuppliedTimeRemaining = 1


        chb_AudibleWarningForStatusChange.DataBindings.Add("CheckedBindable", Me, "AudibleWarningEnabled", True, DataSourceUpdateMode.OnPropertyChanged)


        ' The session-length inputs are enabled only while the user-supplied time checkbox is
        ' ticked.
        ItemContainer25.DataBindings.Add(New Binding("Enabled", chb_UserSuppliedTimeRemaining, "CheckedBindable", False, DataSourceUpdateMode.OnPropertyChanged))

        tb_RaceDurationHours.DataBindings.Add(New Binding("Enabled", chb_UserSuppliedTimeRemaining, "CheckedBindable", False, DataSourceUpdateMode.OnPropertyChanged))
        tb_RaceDurationMinutes.DataBindings.Add(New Binding("Enabled", chb_UserSuppliedTimeRemaining, "CheckedBindable", False, DataSourceUpdateMode.OnPropertyChanged))
        lbl_SessionLength.DataBindings.Add(New Binding("Enabled", chb_UserSuppliedTimeRemaining, "CheckedBindable", False, DataSourceUpdateMode.OnPropertyChanged))


        tb_RaceDurationHours.DataBindings.Add(New Binding("Text", Me, "RaceDurationHours", True, DataSourceUpdateMode.OnPropertyChanged))

        cmb_ClockModes.DisplayMember = "Name"
        cmb_ClockModes.ComboBoxEx.ValueMember = "Value"

        ' Each ClockModeEnum member becomes a combo item captioned with its Display attribute, so
        ' every member needs that attribute or display.Name fails.
        Dim enumValues As IEnumerable(Of [Enum]) = [Enum].GetValues(GetType(ClockModeEnum)).Cast(Of [Enum])()
        cmb_ClockModes.ComboBoxEx.DataSource = enumValues.[Select](Function(x)
                                                                       Dim display = x.GetAttribute(Of DisplayAttribute)
                                                                       Return New ClockModeComboBoxItem() With {.Name = display.Name, .Value = x}
                                                                   End Function).ToList()

        ' Binding SelectedValue to ClockMode lets a combo pick go through the ClockMode setter,
        ' which refreshes the label.
        cmb_ClockModes.ComboBoxEx.DataBindings.Add("SelectedValue", Me, "ClockMode", False, DataSourceUpdateMode.OnPropertyChanged)


        Dim tbrdmbind As New Binding("Text", Me, "RaceDurationMinutes", True, DataSourceUpdateMode.OnPropertyChanged)

        tb_RaceDurationMinutes.DataBindings.Add(tbrdmbind)
        ' The Format handler pads the minutes box to two digits when the value is shown.
        AddHandler tbrdmbind.Format, AddressOf HandleMinutesBindingFormat


        chb_UserSuppliedTimeRemaining.DataBindings.Add(New Binding("CheckedBindable", Me, "UserSuppliedTimeRemainingEnabled", False, DataSourceUpdateMode.OnPropertyChanged))
        chb_AutoClockMode.DataBindings.Add(New Binding("CheckedBindable", Me, "ClockModeAuto", False, DataSourceUpdateMode.OnPropertyChanged))


        MyBase.Name = "Session Clock"

        AddHandler Me.SizeChanged, AddressOf HandleSizeChanged
    End Sub

    Property ClockMode As ClockModeEnum
        Get
            Return myClockMode
        End Get
        Set(ByVal value As ClockModeEnum)
            ' Returning on an unchanged value avoids a redundant PropertyChanged that would bounce
            ' back through the combo-box binding.
            If myClockMode = value Then Exit Property
            myClockMode = value
            OnPropertyChanged("ClockMode")
            UpdateSessionLabel()
        End Set
    End Property

    Private Sub HandleMinutesBindingFormat(sender As Object, e As ConvertEventArgs)
        ' Left-pads the formatted minutes to two characters, e.g. 5 becomes "05"; values of two or
        ' more digits pass through unchanged.
        Dim lstr As String = e.Value.ToString
        Do While lstr.Length < 2
            lstr = Convert.toString("0") & lstr
        Loop
        e.Value = lstr
    End Sub

#End Region

#Region "IWorksheetControl Implementation"

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl
        Return Nothing
    End Function

    Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject
        Get
            ' The getter always returns False, so the setter below raises PropertyChanged only
            ' when True is assigned and stores nothing.
            Return False
        End Get
        Set(ByVal value As Boolean)
            If Me.IsAddedToProject = value Then Exit Property
            OnPropertyChanged("IsAddedToProject")
        End Set
    End Property

    Public Property WorksheetName As String Implements IWorksheetControl.WorksheetName
        Get
            ' The worksheet name is the control's own Name, which the constructor initialises to
            ' "Session Clock".
            Return Name
        End Get
        Set(value As String)
            If WorksheetName = value Then Exit Property
            ' WorksheetNameChanged is raised before the PropertyChanged notification.
            If value <> Name Then
                Name = value
                RaiseEvent WorksheetNameChanged(Me, value)
            End If
            OnPropertyChanged(NameOf(WorksheetName))
        End Set
    End Property

#End Region

#Region "Presentation and Paint"
    ''' <summary>
    ''' Runs alongside HandleSizeChanged on every resize; this one only refreshes the label text,
    ''' while the other stretches the label.
    ''' </summary>
    Private Sub SessionClock_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        UpdateSessionLabel()
    End Sub

    ''' <summary>
    ''' Session length in hours as a fraction, e.g. 1.5 for 1 h 30 min; the hour and minute views
    ''' below are derived from it.
    ''' </summary>
    Property UserSuppliedTimeRemaining As Double
        Get
            Return myUserSuppliedSessionLengthHours
        End Get
        Set(ByVal value As Double)
            If myUserSuppliedSessionLengthHours = value Then Exit Property
            myUserSuppliedSessionLengthHours = value
            ' Both derived views are notified so the two bound text boxes refresh along with this
            ' property.
            OnPropertyChanged("RaceDurationHours")
            OnPropertyChanged("RaceDurationMinutes")
            OnPropertyChanged("UserSuppliedTimeRemaining")
            ' Each real change queues a message carrying the new length together with the user
            ' options' extra time and lap count, for the framework to collect through
            ' BroadcastUIUpdateMessages.
            myListOfMessagesForBroadcast.Add(New UserDefinedSessionLengthUIUpdateMessage(Guid.Empty, myID, myUserSuppliedSessionLengthHours, UserOptions.GetInstance.ExtraTime, UserOptions.GetInstance.NumberOfLapsInSession))
        End Set
    End Property


    Property RaceDurationHours As Integer
        Get
            ' Whole hours by truncation: 2.75 gives 2.
            Return Convert.ToInt32(Int(myUserSuppliedSessionLengthHours))
        End Get
        Set(ByVal value As Integer)
            If RaceDurationHours = value Then Exit Property

            ' Negative hours are ignored; the existing minutes fraction is kept, e.g. 1.5 set to 3
            ' gives 0.5 + 3 = 3.5.
            If value >= 0 AndAlso CInt(Math.Floor(myUserSuppliedSessionLengthHours)) <> value Then
                Dim newTime As Double = (myUserSuppliedSessionLengthHours - Math.Floor(myUserSuppliedSessionLengthHours)) + value
                UserSuppliedTimeRemaining = newTime
            End If

            OnPropertyChanged("RaceDurationHours")
        End Set
    End Property


    Property RaceDurationMinutes As Integer
        Get
            ' The fractional hour times 60, converted to Integer with rounding: 1.25 gives 15, and
            ' 2.6667 gives 40.
            Dim lvalue As Double = (myUserSuppliedSessionLengthHours - Math.Floor(myUserSuppliedSessionLengthHours)) * 60
            Return lvalue
        End Get
        Set(ByVal value As Integer)
            If RaceDurationMinutes = value Then Exit Property

            ' Only 0 to 59 is accepted; the whole hours are kept and the new minutes replace the
            ' fraction, e.g. 2.25 set to 40 gives 2 + 40/60 ≈ 2.667.
            If value >= 0 AndAlso value <= 59 AndAlso CInt((myUserSuppliedSessionLengthHours - Math.Floor(myUserSuppliedSessionLengthHours)) * 60) <> value Then
                Dim lnewMinutes As Double = myUserSuppliedSessionLengthHours - (myUserSuppliedSessionLengthHours - Math.Floor(myUserSuppliedSessionLengthHours))
                lnewMinutes = lnewMinutes + (value / 60)

                UserSuppliedTimeRemaining = lnewMinutes
            End If

            OnPropertyChanged("RaceDurationMinutes")
        End Set
    End Property

    Private Sub UpdateSessionLabel()
        ' Chooses the label text from the current mode; the time modes format seconds through the
        ' shared helper, and the lap modes use the cached lap counters.
        Select Case myClockMode
            Case ClockModeEnum.TimeElapsed
                Label1.Text = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.GetTimeString(mySessionTime)
            Case ClockModeEnum.TimeRemaining
                Label1.Text = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.GetTimeString(mySessionTimeRemaining)
            Case ClockModeEnum.LapNumber
                Label1.Text = String.Format("{0} / {1}", myNumberOfLapsCompletedByLeader, myNumberOfLapsInSession)
            Case ClockModeEnum.LapNumberRemaining
                Label1.Text = String.Format("{0} To Go", myNumberOfLapsRemaining)
        End Select
    End Sub

    ''' <summary>
    ''' Merges the framework's session figures with this control's own data and redraws the label
    ''' only when a shown value actually changed.
    ''' </summary>
    Public Sub UpdateSessionTime(aSessionTime As Double, aTimeRemaining As Double, aNumberOfLapsRemaining As Integer)
        Dim lTimeUpdated As Boolean = False


        ' CInt rounds to the nearest whole second, so sub-second jitter in aSessionTime causes no
        ' redraw.
        If mySessionTime <> CInt(aSessionTime) Then
            mySessionTime = CInt(aSessionTime)
            lTimeUpdated = True
        End If

        ' -1 and 9999 both mean laps to go are unknown; with a positive lap total it is derived
        ' instead, e.g. 50 laps less 12 completed by the leader gives 38.
        If aNumberOfLapsRemaining = -1 OrElse aNumberOfLapsRemaining = 9999 Then
            If myNumberOfLapsInSession > 0 Then
                aNumberOfLapsRemaining = myNumberOfLapsInSession - myNumberOfLapsCompletedByLeader
            End If
        End If

        ' The laps-to-go counter only follows incoming values while that mode is shown, and only
        ' positive values are stored; a change still flags a label refresh.
        If aNumberOfLapsRemaining <> myNumberOfLapsRemaining AndAlso myClockMode = ClockModeEnum.LapNumberRemaining Then
            If aNumberOfLapsRemaining > 0 AndAlso aNumberOfLapsRemaining <> 9999 Then myNumberOfLapsRemaining = aNumberOfLapsRemaining
            lTimeUpdated = True
        End If

        'Note: This functionality shoudl really be part of the message class 
        '      This class should only deal with messages, although all classes that
        '      have an 'aTimeRemaining' variable will have to change too...
        If UserSuppliedTimeRemainingEnabled Then
            'Get the time remaining from our suerSuppliedHours
            Dim newSessionTimeRemaining As Integer
            ' User-supplied hours times 3600 less elapsed seconds, e.g. 1.5 h = 5400 s less 1200 s
            ' gives 4200 s remaining.
            newSessionTimeRemaining = (UserSuppliedTimeRemaining * 3600 - mySessionTime)
            If newSessionTimeRemaining <> mySessionTimeRemaining Then mySessionTimeRemaining = newSessionTimeRemaining : lTimeUpdated = True
        Else
            ' Double.MaxValue and negatives act as "no value" markers, so the framework's time
            ' remaining is used only when it is a real figure.
            If aTimeRemaining >= 0 AndAlso aTimeRemaining <> Double.MaxValue Then
                If mySessionTimeRemaining <> CInt(aTimeRemaining) Then mySessionTimeRemaining = CInt(aTimeRemaining) : lTimeUpdated = True
            Else
                ' With no usable time remaining from the framework, it is derived from the
                ' configured session length in hours, if both that length and the elapsed time are
                ' real values.
                If aSessionTime >= 0 AndAlso aSessionTime <> Double.MaxValue Then
                    If UserOptions.GetInstance.SessionLength >= 0 AndAlso UserOptions.GetInstance.SessionLength <> Double.MaxValue Then
                        Dim newSessionTimeRemaining As Integer
                        newSessionTimeRemaining = (UserOptions.GetInstance.SessionLength * 3600 - aSessionTime)
                        If mySessionTimeRemaining <> newSessionTimeRemaining Then mySessionTimeRemaining = newSessionTimeRemaining : lTimeUpdated = True
                    End If
                End If
            End If
        End If

        If lTimeUpdated Then UpdateSessionLabel()
    End Sub


    ''' <summary>
    ''' Clicking the control, pressing on it, or clicking its label each block flashing for the
    ''' current status.
    ''' </summary>
    Private Sub SessionClock_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        myBlockFlash = True
    End Sub

    Private Sub SessionClock_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        myBlockFlash = True
    End Sub

    Private Sub Label1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Label1.MouseClick
        myBlockFlash = True
    End Sub

    ''' <summary>
    ''' Picks the gradient and text colours from the track status; aShouldFlash marks a recent
    ''' change, and aFlag chooses between the solid and the inverted look of each flash frame.
    ''' </summary>
    Public Sub UpdateSessionStatus(aStatus As eTrackStatus, aFlag As Boolean, aShouldFlash As Boolean)
        ' Once the flash window has passed, the click block is lifted so the next status change
        ' can flash again.
        If myBlockFlash And Not aShouldFlash Then
            myBlockFlash = False
        End If

        If aStatus <> myStatus Then
            myBlockFlash = False
        End If

        ' The beep sounds on any status change while audible warnings are enabled, except a change
        ' to FinishGreen or one leaving TimingOnly.
        If aStatus <> eTrackStatus.FinishGreen AndAlso myStatus <> eTrackStatus.TimingOnly AndAlso aStatus <> myStatus AndAlso AudibleWarningEnabled Then mySimpleSound.Play()

        ' Redraws on a change to a status at or above Green in the enum's order, on every flash
        ' pulse, or to restore the solid look after an inverted frame; myStatus is updated only
        ' here.
        If (aStatus <> myStatus AndAlso aStatus >= eTrackStatus.Green) OrElse aShouldFlash OrElse myIsCorrectBackColour = False Then


            myStatus = aStatus

            Select Case myStatus
                Case eTrackStatus.Green

                    ' The solid look is drawn when the flash flag is set, when no flash is wanted,
                    ' or when a click blocked flashing; otherwise the inverted look uses a black
                    ' background with coloured text.
                    If aFlag Or aShouldFlash = False Or myBlockFlash = True Then

                        color2 = Color.Lime
                        color1 = Color.Green
                        Label1.ForeColor = Color.Black
                        myIsCorrectBackColour = True
                    Else
                        color2 = Color.Black
                        color1 = Color.Black
                        Label1.ForeColor = Color.Green
                        myIsCorrectBackColour = False
                    End If

                Case eTrackStatus.Red

                    If aFlag Or aShouldFlash = False Or myBlockFlash = True Then

                        color1 = Color.Red
                        color2 = Color.Maroon
                        Label1.ForeColor = Color.Black
                        myIsCorrectBackColour = True

                    Else
                        color2 = Color.Black
                        color1 = Color.Black
                        Label1.ForeColor = Color.Red
                        myIsCorrectBackColour = False
                    End If

                Case eTrackStatus.Warning

                    If aFlag Or aShouldFlash = False Or myBlockFlash = True Then

                        color1 = Color.Green
                        color2 = Color.Yellow
                        Label1.ForeColor = Color.Black
                        myIsCorrectBackColour = True
                    Else
                        ' Warning inverts by swapping green and yellow rather than going to black,
                        ' and it keeps black text.
                        color2 = Color.Green
                        color1 = Color.Yellow
                        Label1.ForeColor = Color.Black
                        myIsCorrectBackColour = False
                    End If

                ' TimingOnly has a single silver-to-dark-grey look and leaves the text colour and
                ' myIsCorrectBackColour unchanged.
                Case eTrackStatus.TimingOnly
                    color1 = Color.Silver
                    color2 = Color.FromArgb(64, 64, 64)

                Case eTrackStatus.Finish

                    If aFlag Or aShouldFlash = False Or myBlockFlash = True Then
                        color1 = Color.White
                        color2 = Color.White
                        Label1.ForeColor = Color.Black
                        myIsCorrectBackColour = True
                    Else
                        color1 = Color.Black
                        color2 = Color.Black
                        Label1.ForeColor = Color.White
                        myIsCorrectBackColour = False
                    End If

                Case Else
                    Dim rc As Color
                    ' Other statuses take their colour from the shared options; the second
                    ' gradient stop is that colour at 75 % brightness, e.g. (200, 100, 40) gives
                    ' (150, 75, 30).
                    rc = WinFormsControlsUserOptions.GetTrackStatusColour(myStatus)

                    If aFlag Or aShouldFlash = False Or myBlockFlash = True Then
                        color1 = rc

                        color2 = Color.FromArgb(rc.R * 0.75, rc.G * 0.75, rc.B * 0.75)
                        Label1.ForeColor = Color.Black
                        myIsCorrectBackColour = True
                    Else
                        color1 = Color.Black
                        color2 = Color.Black
                        Label1.ForeColor = rc
                        myIsCorrectBackColour = False
                    End If
            End Select
            ' Refresh repaints at once, so the new colours show within this paint pulse.
            Me.Refresh()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = e.Graphics
        ' With no width or height (e.g. docked in a collapsed panel) there is nothing to paint, and
        ' the gradient brush refuses an empty rectangle.
        If Me.Width <= 0 OrElse Me.Height <= 0 Then Exit Sub
        ' The brush spans the whole control at 45 degrees from color1 to color2, so the status
        ' colour shades diagonally across the clock.
        Using gradientBrush As New Drawing2D.LinearGradientBrush(New Rectangle(New Point(0, 0), New Size(Me.Width, Me.Height)), color1, color2, 45)
            g.FillRectangle(gradientBrush, Me.ClientRectangle)
        End Using
    End Sub

#End Region

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControl.GetRibbonBar
        Return New DevComponents.DotNetBar.RibbonBar() {RibbonBar2}
    End Function

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Saves the control to the projject file
    ''' </summary>
    Public Sub SaveToXML(ParentXMLElement As System.Xml.XmlElement) Implements IWorksheetControl.SaveToXML
        Dim lDoc As System.Xml.XmlDocument = ParentXMLElement.OwnerDocument
        Dim lChildElement As System.Xml.XmlElement
        ' The clock mode is stored as its integer value, so reordering ClockModeEnum members would
        ' change what saved projects load.
        lChildElement = lDoc.CreateElement("ClockMode")
        lChildElement.InnerText = CStr(CInt(myClockMode))
        ParentXMLElement.AppendChild(lChildElement)

        lChildElement = lDoc.CreateElement("UserSuppliedTimeRemainingEnabled")
        lChildElement.InnerText = CStr(UserSuppliedTimeRemainingEnabled)
        ParentXMLElement.AppendChild(lChildElement)

        lChildElement = lDoc.CreateElement("UserSuppliedTimeRemaining")
        ' CStr formats with the current culture, which the CType in LoadFromXML also uses to read
        ' the value back.
        lChildElement.InnerText = CStr(UserSuppliedTimeRemaining)
        ParentXMLElement.AppendChild(lChildElement)

        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("AudibleWarningEnabled", AudibleWarningEnabled, ParentXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("ClockModeAuto", ClockModeAuto, ParentXMLElement)

    End Sub

    ''' <summary>
    ''' Loads the control from the projject file
    ''' </summary>
    Public Sub LoadFromXML(ParentXMLElement As XmlElement) Implements IWorksheetControl.LoadFromXML

        ' Elements are matched by name in any order, and unknown names are skipped, so projects
        ' missing some elements keep the defaults.
        For i As Integer = 0 To ParentXMLElement.ChildNodes.Count - 1
            Select Case ParentXMLElement.ChildNodes(i).Name
                Case "ClockMode"
                    ' Writing the field skips the ClockMode setter, so no PropertyChanged is
                    ' raised and the label keeps its old text until the next update redraws it.
                    myClockMode = CType(ParentXMLElement.ChildNodes(i).InnerText, ClockModeEnum)
                Case "UserSuppliedTimeRemainingEnabled"
                    UserSuppliedTimeRemainingEnabled = CType(ParentXMLElement.ChildNodes(i).InnerText, Boolean)
                Case "UserSuppliedTimeRemaining"
                    ' Going through the property setter queues a session-length broadcast for the
                    ' loaded value when it differs from the current one.
                    UserSuppliedTimeRemaining = CType(ParentXMLElement.ChildNodes(i).InnerText, Double)
                Case "AudibleWarningEnabled"
                    AudibleWarningEnabled = CType(ParentXMLElement.ChildNodes(i).InnerText, Boolean)
                Case "ClockModeAuto"
                    ClockModeAuto = CBool(ParentXMLElement.ChildNodes(i).InnerText)
            End Select
        Next
    End Sub

    Public ReadOnly Property ControlID As System.Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID
        Get
            Return myID
        End Get
    End Property

    Public Function GetDatabaseRequests() As Implementations.DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        Return Nothing
    End Function

    ''' <summary>
    ''' Sorts incoming framework messages by type; only the five types tested here are used and all
    ''' others are ignored.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage

        If TypeOf (anUpdateMessage) Is UserDefinedSessionLengthUIUpdateMessage Then
            Dim lUserMessage As UserDefinedSessionLengthUIUpdateMessage = DirectCast(anUpdateMessage, UserDefinedSessionLengthUIUpdateMessage)
            ' Writing the field rather than the property applies a length received from another
            ' control without queuing a new broadcast, while the notifications still refresh the
            ' bound inputs.
            myUserSuppliedSessionLengthHours = lUserMessage.SessionLengthHours
            myNumberOfLapsInSession = lUserMessage.SessionLengthLaps
            OnPropertyChanged("UserSuppliedTimeRemaining")
            OnPropertyChanged("RaceDurationHours")
            OnPropertyChanged("RaceDurationMinutes")
        ElseIf TypeOf (anUpdateMessage) Is LapUIUpdateMessage Then
            Dim lNewMessage As LapUIUpdateMessage = DirectCast(anUpdateMessage, LapUIUpdateMessage)
            ' Only the race leader's lap messages move the laps-completed counter.
            If lNewMessage.Position = 1 Then
                myNumberOfLapsCompletedByLeader = lNewMessage.LapNumber

            End If
        ElseIf TypeOf (anUpdateMessage) Is FullFieldEstimatedTimeRemainingUIUpdateMessage Then
            HandleFullFieldEstimatedTimeRemainingUIUpdateMessage(DirectCast(anUpdateMessage, FullFieldEstimatedTimeRemainingUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is EstimatedTimeRemainingUIUpdateMessage Then
            HandleEstimatedTimeRemainingUIUpdateMessage(DirectCast(anUpdateMessage, EstimatedTimeRemainingUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is ResetUIUpdateMessage Then

            ' A reset clears lap progress and the last known race-end mode but leaves the time
            ' fields and clock mode unchanged.
            myNumberOfLapsCompletedByLeader = 0
            myNumberOfLapsRemaining = -1
            myMostRecentRaceEndMode = Nothing
        End If
        Return
    End Sub


    ''' <summary>
    ''' Each car's estimate in the bundle goes through the single-estimate handler, so only the car
    ''' estimated to finish first changes the clock.
    ''' </summary>
    Private Sub HandleFullFieldEstimatedTimeRemainingUIUpdateMessage(anUpdateMessage As FullFieldEstimatedTimeRemainingUIUpdateMessage)

        'Note: Trial 254: This is the only way to consistently get a clock 
        'that matches with the estimated number of laps.
        For Each lNewEstimatimateTimeRemaningMessage As EstimatedTimeRemainingUIUpdateMessage In anUpdateMessage.CarEstimatedTimingRemainingMessages
            HandleEstimatedTimeRemainingUIUpdateMessage(lNewEstimatimateTimeRemaningMessage)
        Next

    End Sub

    Private Sub HandleEstimatedTimeRemainingUIUpdateMessage(anUpdateMessage As EstimatedTimeRemainingUIUpdateMessage)

        ' Estimates without a current race are ignored, as are those for any car not estimated to
        ' finish first.
        If anUpdateMessage.CurrentEstimatedRace IsNot Nothing Then

            If Not anUpdateMessage.EstimatedFinishingPosition = 1 Then Exit Sub

            myNumberOfLapsRemaining = anUpdateMessage.CurrentEstimatedRace.EstimatedNumberOfLapsRemaining

            myUserRequestedRaceLengthMode = anUpdateMessage.UserRequestedRaceLengthMode
            myMostRecentRaceEndMode = anUpdateMessage.CurrentEstimatedRace.RaceEndMode

            ' The new race-end mode may switch the display mode at once when automatic mode is on.
            UpdateAutoClockMode()

        End If
    End Sub

#Region "IUpdateControl Implementation"

    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The update framework's paint pulse: the session's time, time remaining and laps remaining
    ''' go to the label, its track status to the colours, flashing for ten seconds after a change.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
        ' The time is refreshed before the status; a status change within the last ten seconds
        ' turns flashing on.
        UpdateSessionTime(aSessionUIUpdateMessage.SessionTime, aSessionUIUpdateMessage.TimeRemaining, aSessionUIUpdateMessage.NumberOfLapsRemaining)
        UpdateSessionStatus(aSessionUIUpdateMessage.TrackStatus, aFlashFlag, aSessionUIUpdateMessage.SecondsSinceLastStatusChange < 10)
    End Sub

    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages

    End Function
#End Region

#Region "Not Implemented"
    Private Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet
        Return True
    End Function

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars

    End Function

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Declared for the worksheet interface; this class never raises it.
    ''' </summary>
    Public Event RequestCloseWorksheet(obj As IWorksheetControl) Implements IWorksheetControl.RequestCloseWorksheet

    Public Event WorksheetNameChanged(obj As IWorksheetControl, aNewString As String) Implements IWorksheetControl.WorksheetNameChanged

    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged


    Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControl.WorksheetIcon
        Get
            ' Uses the embedded countdown-clock icon for the worksheet tab.
            Return My.Resources.CountdownClock
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Turning automatic mode on applies the last known race-end mode straight away through
    ''' UpdateAutoClockMode.
    ''' </summary>
    Public Property ClockModeAuto As Boolean
        Get
            Return _clockModeAuto
        End Get
        Set(value As Boolean)
            If _clockModeAuto = value Then Exit Property
            _clockModeAuto = value
            OnPropertyChanged("ClockModeAuto")
            UpdateAutoClockMode()
        End Set
    End Property

    ''' <summary>
    ''' Outgoing messages queued by the UserSuppliedTimeRemaining setter and collected by the
    ''' framework.
    ''' </summary>
    Private myListOfMessagesForBroadcast As New List(Of IUIUpdateMessage)

    Public Function BroadcastUIUpdateMessages() As List(Of Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        ' Returns the list object itself, not a copy, so anything the caller does to it is seen on
        ' later calls.
        Return myListOfMessagesForBroadcast
    End Function

    Public Function GetDatabaseMessages() As List(Of BrivoVik.Core.Definitions.UIUpdate.Database.IUIDbMessage) Implements UIUpdate.Interfaces.IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' The single raising point for PropertyChanged, used by every bound property of this control.
    ''' </summary>
    Protected Sub OnPropertyChanged(aPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(aPropertyName))
    End Sub

    Private Sub HandleSizeChanged(sender As Object, e As EventArgs)
        ' Keeps the label covering the whole control so its text stays centred on the painted
        ' gradient.
        Label1.Location = New Point(0, 0)
        Label1.Size = Me.Size
    End Sub

    ''' <summary>
    ''' Maps the leader's race-end mode to a display: laps-and-time races show elapsed time, lap
    ''' races show the lap count, and any other mode leaves the current choice.
    ''' </summary>
    Private Sub UpdateAutoClockMode()
        If _clockModeAuto Then
            If myMostRecentRaceEndMode = eRaceEndMode.LapsAndTime Then
                ' Going through the ClockMode setter updates the bound combo box and the label
                ' together.
                ClockMode = ClockModeEnum.TimeElapsed
            ElseIf myMostRecentRaceEndMode = eRaceEndMode.Laps Then
                ClockMode = ClockModeEnum.LapNumber
            End If
        End If
    End Sub

End Class
