' Shows the current time of day as large text over a gradient background coloured by track status,
' as a worksheet control driven by the UI update framework. On each PaintControl pulse it may
' adopt the feed's UTC offset, turns UTC now plus that offset into seconds since midnight for the
' label, and passes the track status to UpdateSessionStatus. UpdateSessionStatus chooses the two
' gradient colours and the text colour, and OnPaint draws them. The offset settings reach a
' textbox and a checkbox through data binding that depends on PropertyChanged carrying each
' property's name. The same settings are written to and read from the layout XML.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports BeldeVel.Core.WinForms.Controls
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Workbook

''' <summary>
''' Displays the time of day.
''' </summary>
Public Class TimeOfDayClock
    Implements IWorksheetControlInternal, IUIUpdateControl, INotifyPropertyChanged

    ''' <summary>
    ''' Hours added to UTC before display, so a value of 0 shows UTC itself.
    ''' </summary>
    Private myTimeOfDayOffsetHours = 0 '0 means not set
    ''' <summary>
    ''' Starts True, so the offset follows the feed until the user clears the checkbox.
    ''' </summary>
    Private myClockOffsetFromFeed As Boolean = True

    Public Enum ClockModeEnum
        TimeElapsed
        TimeRemaining
    End Enum

    ''' <summary>
    ''' The bound textbox reads and writes this value, and PaintControl overwrites it on every pulse
    ''' while ClockOffsetFromFeed is True.
    ''' </summary>
    Public Property TimeOfDayOffsetHours As Double
        Get
            Return myTimeOfDayOffsetHours
        End Get
        Set(value As Double)
            If TimeOfDayOffsetHours = value Then Exit Property

            If myTimeOfDayOffsetHours <> value Then
                myTimeOfDayOffsetHours = value
                NotifyPropertyChanged()
            End If
            NotifyPropertyChanged()
        End Set
    End Property
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' The three styles below let OnPaint draw the whole surface itself, double buffered, which
        ' keeps flicker down because UpdateSessionStatus calls Refresh whenever the colours
        ' change.
        Me.Dock = DockStyle.Fill

        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)

        'Add any initialization after the InitializeComponent() call.
        TimeOfDayOffsetHours = 0

        ' With formatting on, typed text is converted to Double and written back on every change;
        ' this binding and the two below only refresh when PropertyChanged is raised with the
        ' matching property name.
        tb_ClockOffset.DataBindings.Add("Text", Me, "TimeOfDayOffsetHours", True, DataSourceUpdateMode.OnPropertyChanged)

        'Controls
        tb_ClockOffset.DataBindings.Add("Enabled", Me, "NotClockOffsetFromFeed", True, DataSourceUpdateMode.OnPropertyChanged)
        ' Together with the Enabled binding above, the offset textbox can only be edited while the
        ' checkbox is cleared.
        chb_ClockOffsetFromFeed.DataBindings.Add("CheckedBindable", Me, "ClockOffsetFromFeed", True, DataSourceUpdateMode.OnPropertyChanged)

        ' The control's Name also serves as WorksheetName.
        Me.Name = "Time of Day"
    End Sub

    Public Property ClockOffsetFromFeed As Boolean
        Get
            Return myClockOffsetFromFeed
        End Get
        Set(value As Boolean)
            ' Both names are raised because NotClockOffsetFromFeed has no setter of its own, and
            ' the textbox's Enabled binding would otherwise never refresh.
            If myClockOffsetFromFeed <> value Then
                myClockOffsetFromFeed = value

                'raise the change.
                NotifyPropertyChanged(NameOf(NotClockOffsetFromFeed))
                NotifyPropertyChanged(NameOf(ClockOffsetFromFeed))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exists only so the textbox's Enabled binding has a property that is True when the offset is
    ''' entered by hand.
    ''' </summary>
    Public ReadOnly Property NotClockOffsetFromFeed
        Get
            Return Not myClockOffsetFromFeed
        End Get
    End Property

    Public Event ControlClosing(ByVal sender As SessionClock)

    Private mySessionTime As Integer
    Private mySessionTimeRemaining As Integer
    ''' <summary>
    ''' Starts at NotStarted, so the first status that differs from it triggers a recolour.
    ''' </summary>
    Private myStatus As Core.Definitions.Enums.eTrackStatus = Core.Definitions.Enums.eTrackStatus.NotStarted
    ''' <summary>
    ''' Gradient end colours that OnPaint reads, from top-left to bottom-right; they hold their
    ''' default values until UpdateSessionStatus first sets them.
    ''' </summary>
    Private color1 As System.Drawing.Color
    Private color2 As System.Drawing.Color
    ''' <summary>
    ''' False while the background is in the dark flash phase, which forces the next
    ''' UpdateSessionStatus call to recolour even if nothing else changed.
    ''' </summary>
    Private myIsCorrectBackColour As Boolean = True
    ''' <summary>
    ''' Set by mouse clicks to hold the normal colours while a flash is requested; cleared once
    ''' flashing ends or the status changes.
    ''' </summary>
    Private myBlockFlash As Boolean = False


    Private Sub SessionClock_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged

        ' The -1 sentinel keeps the current text and only refits the font to the new size.
        UpdateSessionLabel(-1)

    End Sub


    Private Sub SetFontSize()

        ' An empty label has nothing to fit.
        If Label1.Text.Length = 0 Then
            Exit Sub
        End If

        'Create a Graphics control to find out how much of each font
        'will fit into the label using the label's width and height.
        Dim gr As Graphics = Label1.CreateGraphics()
        'Measure the string for each font to see if it fits.
        Dim max_font_size As Double
        Dim old_font As Font
        Dim text_size As SizeF

        'Get the size with the default font.
        text_size = gr.MeasureString(Label1.Text, Label1.Font)

        'See how big we can make everything and still fit.

        gr.Dispose()

        ' The font is scaled by whichever ratio is smaller, width or height, so the text fits both
        ' ways. For example, a 400x100 label with text measuring 200x25 at 10 pt gives ratios 2
        ' and 4, so 10*2-2 = 18 pt.
        max_font_size = Label1.Width / text_size.Width
        Dim max_height As Double = Label1.Height / text_size.Height

        max_font_size = Math.Min(max_font_size, max_height)

        old_font = Label1.Font

        ' Measured size grows roughly in proportion to font size, so the result depends mainly on
        ' the label's size and repeated calls do not drift; the 2-point margin keeps the text just
        ' inside the label.
        Dim mySize As Single = old_font.SizeInPoints * max_font_size - 2

        ' A very small label can give a zero or negative size, which the Font constructor rejects.
        If mySize <= 0 Then
            Exit Sub
        End If

        Label1.Font = New Font(old_font.Name, mySize)
        ' The replaced font is disposed, except when it is the control's own Font, which other
        ' controls may still use.
        If Not Object.ReferenceEquals(old_font, Me.Font) Then old_font.Dispose()

        Using measureGraphics As Graphics = Label1.CreateGraphics()
            text_size = measureGraphics.MeasureString(Label1.Text, Label1.Font)
        End Using
    End Sub

    ''' <summary>
    ''' PaintControl passes seconds since midnight, which is always between 0 and 86400, so -1 only
    ''' ever arrives from the resize handler.
    ''' </summary>
    Private Sub UpdateSessionLabel(sessionTime As Double)
        If sessionTime <> -1 Then
            Label1.Text = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.GetTimeString(sessionTime)
        End If
        SetFontSize()
    End Sub

    Private Sub SessionClock_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        ' Any click on the control or its label holds the normal colours; see myBlockFlash.
        myBlockFlash = True
    End Sub

    Private Sub SessionClock_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        myBlockFlash = True
    End Sub

    Private Sub Label1_MouseClick(sender As Object, e As MouseEventArgs) Handles Label1.MouseClick
        myBlockFlash = True
    End Sub

    Public Sub UpdateSessionStatus(ByVal aStatus As Core.Definitions.Enums.eTrackStatus, ByVal aFlag As Boolean, ByVal aShouldFlash As Boolean)
        ' The click hold ends as soon as no flash is requested or the status moves on.
        If (myBlockFlash And aShouldFlash = False) Or aStatus <> myStatus Then
            myBlockFlash = False
        End If

        ' A recolour happens only for a new non-negative status, while a flash is requested, or to
        ' leave the dark phase. Otherwise the call repaints nothing.
        If (aStatus <> myStatus AndAlso aStatus >= 0) Or aShouldFlash Or myIsCorrectBackColour = False Then
            myStatus = aStatus

            Select Case myStatus
                ' NotStarted always shows the bright text colour and clears the dark-phase flag.
                Case Core.Definitions.Enums.eTrackStatus.NotStarted
                    color1 = System.Drawing.Color.Silver
                    color2 = System.Drawing.Color.FromArgb(64, 64, 64)
                    Label1.ForeColor = System.Drawing.Color.Black
                    myIsCorrectBackColour = True
                ' aFlag chooses the flash phase: when it is True, when no flash is requested, or
                ' when a click hold is active, the normal white background is shown; otherwise the
                ' colours invert.
                Case Core.Definitions.Enums.eTrackStatus.Green
                    If aFlag = True Or aShouldFlash = False Or myBlockFlash = True Then
                        color1 = System.Drawing.Color.White
                        color2 = System.Drawing.Color.White
                        Label1.ForeColor = System.Drawing.Color.Black
                        myIsCorrectBackColour = True
                    Else
                        color1 = System.Drawing.Color.Black
                        color2 = System.Drawing.Color.Black
                        Label1.ForeColor = System.Drawing.Color.White
                        myIsCorrectBackColour = False
                    End If

                Case Else
                    ' The status colour comes from the user options, and its darker end is 75% of
                    ' each channel, so (200, 40, 0) fades to (150, 30, 0).
                    Dim coloura As System.Drawing.Color = WinFormsControlsUserOptions.GetTrackStatusColour(myStatus)
                    If aFlag = True Or aShouldFlash = False Or myBlockFlash Then
                        color1 = coloura
                        color2 = System.Drawing.Color.FromArgb(CInt(coloura.R * 0.75), CInt(coloura.G * 0.75), CInt(coloura.B * 0.75))
                        Label1.ForeColor = System.Drawing.Color.Black
                        myIsCorrectBackColour = True
                    Else
                        color1 = System.Drawing.Color.Black
                        color2 = System.Drawing.Color.Black
                        ' In the dark phase the text keeps the status colour, so the status can
                        ' still be read while the background is black.
                        Label1.ForeColor = coloura
                        myIsCorrectBackColour = False
                    End If

            End Select

            ' Refresh paints right away, so OnPaint picks up the new colour pair at once.
            Me.Refresh()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Draw the rectangles.
        Dim gr As System.Drawing.Graphics = e.Graphics
        ' With no width or height (e.g. docked in a collapsed panel) there is nothing to paint, and
        ' the gradient brush refuses an empty rectangle.
        If Me.Width <= 0 OrElse Me.Height <= 0 Then Exit Sub

        ' A 45-degree gradient runs from color1 at the top-left corner to color2 at the
        ' bottom-right.
        Using lg1 As New System.Drawing.Drawing2D.LinearGradientBrush( _
            New System.Drawing.Rectangle(New System.Drawing.Point(0, 0), New System.Drawing.Size(Me.Width, Me.Height)),
            color1,
            color2,
            45.0F)

            gr.FillRectangle(lg1, Me.ClientRectangle)
        End Using
    End Sub


#Region "IWorksheetControl"
    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControl.GetRibbonBar
        ' RibbonBar2 is created by the designer.
        Return {RibbonBar2}
    End Function
    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Saves the clock settings to the layout XML.
    ''' </summary>
    Public Sub SaveToXML(ByVal parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControl.SaveToXML
        Dim clockOffsetElement As System.Xml.XmlElement = parentXMLElement.OwnerDocument.CreateElement("ClockOffsetFromFeed")
        ' The Boolean becomes "True" or "False", which Boolean.Parse in LoadFromXML reads back.
        clockOffsetElement.InnerText = Me.ClockOffsetFromFeed
        parentXMLElement.AppendChild(clockOffsetElement)
        Dim offsetHoursElement As System.Xml.XmlElement = parentXMLElement.OwnerDocument.CreateElement("TimeOfDayOffsetHours")
        ' The "R" format with the invariant culture lets Double.Parse in LoadFromXML restore the
        ' exact value on any locale.
        offsetHoursElement.InnerText = Me.TimeOfDayOffsetHours.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
        parentXMLElement.AppendChild(offsetHoursElement)
    End Sub
    Public Sub LoadFromXML(ByVal parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControl.LoadFromXML

        ' Unknown elements are skipped and missing ones leave the current values; malformed text
        ' throws from Parse. Setting ClockOffsetFromFeed this way also refreshes the bound
        ' controls.
        For loopa As Integer = 0 To parentXMLElement.ChildNodes.Count - 1
            Select Case parentXMLElement.ChildNodes(loopa).Name
                Case "ClockOffsetFromFeed"
                    Me.ClockOffsetFromFeed = Boolean.Parse(parentXMLElement.ChildNodes(loopa).InnerText)
                Case "TimeOfDayOffsetHours"
                    Me.TimeOfDayOffsetHours = Double.Parse(parentXMLElement.ChildNodes(loopa).InnerText, System.Globalization.CultureInfo.InvariantCulture)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' A new ID for each instance; it is not saved in the layout, so a reloaded clock gets a
    ''' different one.
    ''' </summary>
    Private myID As Guid = Guid.NewGuid

    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID
        Get
            Return myID
        End Get
    End Property

    Public Function GetDatabaseRequests() As Core.Definitions.UIUpdate.Implementations.DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        Return Nothing
    End Function

    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        'Do nothing.
    End Sub

    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' PaintControl sets label text and calls Refresh, and WinForms controls must be changed on the
    ''' UI thread.
    ''' </summary>
    Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The update framework's paint pulse: the time of day (UTC now plus the offset, taken from the
    ''' feed while ClockOffsetFromFeed is set) goes to the label, the track status to the colours.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As Core.Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
        ' Double.MaxValue marks a message with no offset; in that case the last offset is kept.
        If ClockOffsetFromFeed AndAlso aSessionUIUpdateMessage.UTCOffset <> Double.MaxValue Then
            TimeOfDayOffsetHours = aSessionUIUpdateMessage.UTCOffset
        End If
        ' AddHours wraps past midnight: at 23:30 UTC with +2 hours the result is 01:30 the next
        ' day, so the label receives 5400 seconds.
        UpdateSessionLabel(DateTime.UtcNow.AddHours(TimeOfDayOffsetHours).TimeOfDay.TotalSeconds)
        ' A flash is requested for the first 10 seconds after a status change, and aFlashFlag sets
        ' the phase within it.
        UpdateSessionStatus(aSessionUIUpdateMessage.TrackStatus, aFlashFlag, aSessionUIUpdateMessage.SecondsSinceLastStatusChange < 10)
    End Sub

    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages

    End Function
    Private Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet
        ' Closing is never refused.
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

    Private myReinitializationFlag As Boolean = False
    Public Property ReinitializationFlag As Boolean Implements IUIUpdateControl.ReinitializationFlag
        Get
            Return myReinitializationFlag
        End Get
        Set(value As Boolean)
            ' PropertyChanged is raised only on a real change.
            If myReinitializationFlag = value Then Exit Property

            myReinitializationFlag = value
            NotifyPropertyChanged()
        End Set
    End Property
    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged
    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Flag to indicate that it has been added to a project already.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            If IsAddedToProject = value Then Exit Property

            NotifyPropertyChanged()
        End Set
    End Property
    Public Function BroadcastUIUpdateMessages() As List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function
    ''' <summary>
    ''' Gets or sets the name of the clock control.
    ''' </summary>
    Public Property WorksheetName As String Implements IWorksheetControl.WorksheetName
        Get
            Return Name
        End Get
        Set(ByVal value As String)
            ' WorksheetNameChanged is raised only for a name that differs from the current one by
            ' ordinal comparison.
            If String.Equals(WorksheetName, value, StringComparison.Ordinal) Then Exit Property

            If value <> Me.Name Then
                Me.Name = value
                RaiseEvent WorksheetNameChanged(Me, value)
            End If
            NotifyPropertyChanged(NameOf(WorksheetName))
        End Set
    End Property
    Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControl.WorksheetIcon
        Get
            Return My.Resources.CountdownClock
        End Get
    End Property
    Public ReadOnly Property WorksheetControl As Windows.Forms.Control Implements IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property
    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl
        Return Nothing
    End Function
    Public Function GetDatabaseMessages() As List(Of Core.Definitions.UIUpdate.Database.IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' With CallerMemberName, a call with no argument from inside a setter sends that property's
    ''' name, for example "TimeOfDayOffsetHours", which the bindings in the constructor match on.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
