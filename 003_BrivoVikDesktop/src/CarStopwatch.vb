' A WinForms worksheet control that shows one car's running timer, which is either the lap time
' since the last start/finish crossing, the time since pit-in, or a countdown to reaching the pit
' stall. ReceiveUIUpdateMessage keeps only messages whose ItemID matches the car number, except
' the reset message. From them it stores the crossing time, sector entry times, pit-in and stop
' times, status and color. PaintControl reads that stored state together with the session time on
' each paint, writes the timer label and flashes the status label. The car number, the per-sector
' pit stall times and the countdown switch are bound to ribbon inputs and saved to and loaded from
' layout XML. The size handler switches the table between a portrait and a landscape arrangement.
Imports DevComponents.DotNetBar
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.WinForms.Controls
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.SessionData.SessionStatus.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Workbook

Public Class CarStopwatch
    Implements IWorksheetControlInternal
    Implements IUIUpdateControl

    Public Event ControlClosing(sender As CarStopwatch)

#Region "Variables"
    ''' <summary>
    ''' Undefined is only the starting value, so the first SizeChanged always applies one of the two
    ''' arrangements.
    ''' </summary>
    Private Enum eViewMode
        Undefined
        Portrait
        Landscape
    End Enum

    ''' <summary>
    ''' Holds the arrangement last applied, so the table is rebuilt only when the orientation flips
    ''' and not on every resize.
    ''' </summary>
    Private myViewMode As eViewMode = eViewMode.Undefined
    Private myCarNumber As String = 1 'This is the actual car number
    ''' <summary>
    ''' Session time of the last start/finish crossing, taken from LapUIUpdateMessage. The lap timer
    ''' is session time minus this value, and a reset sets it back to 0.
    ''' </summary>
    Private myLastTimeOfSFCrossing As Double
    ''' <summary>
    ''' Indexed by sector index. Each slot holds the SectorExitTime recorded when the car entered
    ''' that sector. Slots that were never filled hold -1, and the countdown checks treat them as
    ''' missing because they require a value above 0.
    ''' </summary>
    Private myCurrentSectorStartTime As New List(Of Double)
    ''' <summary>
    ''' Sector the car is currently in. It selects the matching entry in both this list and
    ''' myTimeToPitStallSector.
    ''' </summary>
    Private myCurrentSectorIndex As Integer
    ''' <summary>
    ''' Double.MaxValue means no pit-in has been received since start or the last reset.
    ''' PaintControl shows time since pit-in only once this holds a real value.
    ''' </summary>
    Private myLastTimeOfPitIn As Double = Double.MaxValue
    ''' <summary>
    ''' Uses the same Double.MaxValue sentinel. RefreshCarStatusLabel appends the stop time only
    ''' when a real value is stored.
    ''' </summary>
    Private myLastStopTime As Double = Double.MaxValue
    Private myCarColor As Color = Color.White 'Current Car color

    'Pitstop info
    Private myTimeToPitStallSector As New List(Of Double)
    ''' <summary>
    ''' Travel time from each sector to the pit stall. It lines up by index with
    ''' myCurrentSectorStartTime and is filled from the TimeToPitStall text.
    ''' </summary>
    Private myShowPitCountdown As Boolean

#End Region

#Region "Control Properties"
    ''' <summary>
    ''' Incoming messages are matched against this value, so changing it switches which car's
    ''' messages are accepted. Earlier timing state is not cleared. A real change relabels the
    ''' display and sets ReinitializationFlag.
    ''' </summary>
    Public Property CarNumber As String
        Get
            Return myCarNumber
        End Get
        Set(value As String)
            If myCarNumber <> value Then
                myCarNumber = value
                lbl_CarNumber.Text = CarNumber
                ReinitializationFlag = True
            End If

        End Set
    End Property

    ''' <summary>
    ''' Semicolon-separated time strings, one per sector index. Three entries give a three-element
    ''' list whose positions correspond to sectors 0, 1 and 2. The getter joins the parsed values
    ''' back with ';'.
    ''' </summary>
    Public Property TimeToPitStall As String
        Get
            Return StringFunctions.ConvertListToString(myTimeToPitStallSector, ";"c)
        End Get
        Set(value As String)
            myTimeToPitStallSector.Clear()
            ' StringSplitOptions.None keeps empty entries, so each entry's position still matches
            ' its sector index.
            Dim lEntries = value.Split({";"}, StringSplitOptions.None)
            myTimeToPitStallSector.AddRange(lEntries.Select(Function(x) LapTimeStrings.ConvertTimeStringToDouble(x)))
        End Set
    End Property

    Public Property ShowPitCountdown As Boolean
        Get
            Return myShowPitCountdown
        End Get
        Set(value As Boolean)
            If value <> myShowPitCountdown Then
                myShowPitCountdown = value
            End If
        End Set
    End Property
#End Region

#Region "Constructor"
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        'Set up the look
        Dock = DockStyle.Fill

        'Wire up the change events for the car number
        tb_CarNumber.DataBindings.Add(New Binding("Text", Me, "CarNumber", True, DataSourceUpdateMode.OnPropertyChanged))
        ' OnPropertyChanged pushes the text into the property as the control's text changes, so
        ' the list is cleared and reparsed on every edit.
        tb_TimeToPitStall.DataBindings.Add(New Binding("Text", Me, "TimeToPitStall", True, DataSourceUpdateMode.OnPropertyChanged))
        chb_PitCountdown.DataBindings.Add("CheckedBindable", Me, "ShowPitCountdown", False, DataSourceUpdateMode.OnPropertyChanged)

        RibbonBar2.Visible = True
        ' These three styles turn on double-buffered user painting, which limits flicker from the
        ' frequent timer repaints.
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)

        ' Shows the default car number at startup, before the binding has pushed any value.
        lbl_CarNumber.Text = CarNumber
        lbl_LapTime.Text = "00:00"

        Name = "Car Stopwatch"
    End Sub

#End Region

    ''' <summary>
    ''' Width greater than Height selects landscape, and a square size counts as portrait. In
    ''' landscape the number/time panel takes the right column across both rows, with status and
    ''' sector stacked on the left at 35/65. In portrait the panel spans both columns in the top 75%
    ''' row, with status and sector side by side below it.
    ''' </summary>
    Private Sub CarStopwatch_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        If Width > Height Then
            If myViewMode <> eViewMode.Landscape Then
                myViewMode = eViewMode.Landscape

                ' Suspending layout applies all cell moves and style changes together.
                ' ResumeLayout(False) followed by PerformLayout then runs one layout pass.
                TableLayoutPanel1.SuspendLayout()

                TableLayoutPanel1.SetColumn(pnl_CarNumberAndTime, 1)
                TableLayoutPanel1.SetColumnSpan(pnl_CarNumberAndTime, 1)
                TableLayoutPanel1.SetRowSpan(pnl_CarNumberAndTime, 2)

                TableLayoutPanel1.SetColumn(lbl_Status, 0)
                TableLayoutPanel1.SetRow(lbl_Status, 0)

                TableLayoutPanel1.SetColumn(lbl_SectorLocation, 0)
                TableLayoutPanel1.SetRow(lbl_SectorLocation, 1)

                TableLayoutPanel1.ColumnStyles.Clear()
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35))
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 65))

                TableLayoutPanel1.RowStyles.Clear()
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
                TableLayoutPanel1.ResumeLayout(False)
                TableLayoutPanel1.PerformLayout()
            End If
        Else
            If myViewMode <> eViewMode.Portrait Then
                myViewMode = eViewMode.Portrait

                TableLayoutPanel1.SuspendLayout()

                TableLayoutPanel1.SetColumn(pnl_CarNumberAndTime, 0)
                TableLayoutPanel1.SetColumnSpan(pnl_CarNumberAndTime, 2)
                TableLayoutPanel1.SetRowSpan(pnl_CarNumberAndTime, 1)

                TableLayoutPanel1.SetColumn(lbl_Status, 0)
                TableLayoutPanel1.SetRow(lbl_Status, 1)

                TableLayoutPanel1.SetColumn(lbl_SectorLocation, 1)
                TableLayoutPanel1.SetRow(lbl_SectorLocation, 1)

                TableLayoutPanel1.ColumnStyles.Clear()
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
                TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))

                TableLayoutPanel1.RowStyles.Clear()
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 75))
                TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, 25))
                TableLayoutPanel1.ResumeLayout(False)
                TableLayoutPanel1.PerformLayout()
            End If
        End If
    End Sub

#Region "IWorksheetControl Implementation"
    ''' <summary>
    ''' Always agrees to close.
    ''' </summary>
    Public Function CloseWorksheet() As Boolean Implements IWorksheetControlInternal.CloseWorksheet
        Return True
    End Function

    ''' <summary>
    ''' Applies the car color to the table, the panel and every label, and picks each text color
    ''' with GetTextColor. It is called from car messages, layout load and reset. PaintControl then
    ''' overwrites lbl_Status's colors on every paint.
    ''' </summary>
    Public Sub SetBackgroundColor(aColor As Color)
        TableLayoutPanel1.BackColor = aColor
        pnl_CarNumberAndTime.BackColor = aColor
        pnl_CarNumberAndTime.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor)

        lbl_CarNumber.BackColor = aColor
        lbl_CarNumber.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor)
        lbl_LapTime.BackColor = aColor
        lbl_LapTime.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor)
        lbl_SectorLocation.BackColor = aColor
        lbl_SectorLocation.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor)
        lbl_Status.BackColor = aColor
        lbl_Status.ForeColor = ColorFunctionsWinForms.GetTextColor(aColor)

    End Sub

    Public Function GetRibbonBars() As Definitions.PlugInFramework.HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars
        Return Nothing
    End Function

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged

    ''' <summary>
    ''' Backed by Control.Name. The event fires only on a real change, and the constructor's initial
    ''' name is set before anyone could subscribe.
    ''' </summary>
    Public Property WorksheetName As String Implements IWorksheetControl.WorksheetName
        Get
            Return Name
        End Get
        Set(value As String)
            If value <> Name Then
                Name = value
                RaiseEvent WorksheetNameChanged(Me, value)
            End If
        End Set
    End Property

    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl
        Return Nothing
    End Function

    ''' <summary>
    ''' Always reports False and ignores assignments.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements IWorksheetControlInternal.IsAddedToProject
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' The timer label is written only through this method, by PaintControl and by reset.
    ''' </summary>
    Public Sub UpdateStopwatchTime(aTimeString As String)
        lbl_LapTime.Text = aTimeString
    End Sub

    Public Function GetRibbonBar() As RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar
        Return {RibbonBar2}
    End Function

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Writes four child elements. TimeToPitStall comes from its ';'-joined getter.
    ''' ShowPitCountdown is converted implicitly to "True" or "False", which Boolean.Parse in
    ''' LoadFromXML reads back. The color is stored as a signed ARGB integer.
    ''' </summary>
    Public Sub SaveToXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControlInternal.SaveToXML
        ''CarNumber
        Dim myDoc = parentXMLElement.OwnerDocument
        Dim myNewNode = myDoc.CreateElement("CarNumber")
        myNewNode.InnerText = CarNumber
        parentXMLElement.AppendChild(myNewNode)

        ''Time To Pit stall
        myNewNode = myDoc.CreateElement("TimeToPitStall")
        myNewNode.InnerText = TimeToPitStall
        parentXMLElement.AppendChild(myNewNode)

        ''Show pit countdown
        myNewNode = myDoc.CreateElement("ShowPitCountdown")
        myNewNode.InnerText = ShowPitCountdown
        parentXMLElement.AppendChild(myNewNode)

        ''Background color
        myNewNode = myDoc.CreateElement("CarColor")
        myNewNode.InnerText = myCarColor.ToArgb
        parentXMLElement.AppendChild(myNewNode)

    End Sub

    ''' <summary>
    ''' Matches children by element name, so their order does not matter. Unknown elements are
    ''' skipped, and missing ones leave the current values in place. CarNumber goes through its
    ''' property setter and so can set ReinitializationFlag. Boolean.Parse and CInt throw on text
    ''' they cannot convert.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControlInternal.LoadFromXML
        For i As Integer = 0 To parentXMLElement.ChildNodes.Count - 1
            Select Case parentXMLElement.ChildNodes(i).Name
                Case "CarNumber"
                    CarNumber = parentXMLElement.ChildNodes(i).InnerText
                Case "TimeToPitStall"
                    TimeToPitStall = parentXMLElement.ChildNodes(i).InnerText
                Case "ShowPitCountdown"
                    ShowPitCountdown = Boolean.Parse(parentXMLElement.ChildNodes(i).InnerText)
                Case "CarColor"
                    ' ToArgb and FromArgb keep the alpha channel, so the color is restored
                    ' exactly.
                    myCarColor = Color.FromArgb(CInt(parentXMLElement.ChildNodes(i).InnerText))
                    'I need to set the background color
                    SetBackgroundColor(myCarColor)
            End Select
        Next
    End Sub

#End Region

#Region "IUIUpdateControl"
    ''' <summary>
    ''' A new GUID is created for each instance and is not written to XML, so a reloaded layout gets
    ''' a fresh ID.
    ''' </summary>
    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID
        Get
            Return myID
        End Get
    End Property

    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        Return Nothing
    End Function
    Private myID As Guid = Guid.NewGuid
    Private myCarStatus As eCarStatus = eCarStatus.Run

    ''' <summary>
    ''' The timer is left untouched while SessionTime is 0 or below, or is Double.MaxValue. The
    ''' status colors are still updated. If the car is pitted with a known pit-in time, it shows a
    ''' countdown from the last sector, otherwise time since pit-in. If the car is running, it shows
    ''' a countdown from the current sector, otherwise lap time.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
        If aSessionUIUpdateMessage.SessionTime > 0 AndAlso
            aSessionUIUpdateMessage.SessionTime <> Double.MaxValue Then
            ' A Pitted status with no pit-in time received yet falls through to the running branch
            ' and keeps showing lap or countdown time.
            If myCarStatus = eCarStatus.Pitted And myLastTimeOfPitIn <> Double.MaxValue Then
                'If I have Pitted, the current laptime is the time since I pitted in.
                Dim currentCountdownEndTime As Double = -1
                Dim currentCountdownDuration As Double = -1
                ' While pitted, the last entry of each list is used. Both lists must have equal
                ' length so that Last refers to the same sector in each, and both values must be
                ' positive.
                If ShowPitCountdown AndAlso myCurrentSectorStartTime.Count > 0 AndAlso myCurrentSectorStartTime.Count = myTimeToPitStallSector.Count AndAlso myCurrentSectorStartTime.Last > 0 AndAlso myTimeToPitStallSector.Last > 0 Then
                    currentCountdownEndTime = myCurrentSectorStartTime.Last 'Ostensibly the time at which the car crosses sector 1
                    currentCountdownDuration = myTimeToPitStallSector.Last 'Ostensibly the amount of time is takes the car to get to the pit stall.
                End If

                If ShowPitCountdown AndAlso currentCountdownDuration > 0 Then
                    'Show count down
                    Dim myValue = currentCountdownDuration - (aSessionUIUpdateMessage.SessionTime - currentCountdownEndTime)
                    If myValue < 0 Then
                        UpdateStopwatchTime("LATE")
                    Else
                        UpdateStopwatchTime(LapTimeStrings.GetTimeStringTruncated(myValue))
                    End If
                Else
                    'Car is currently pitted.  I should display the time of the pitstop
                    UpdateStopwatchTime(LapTimeStrings.GetTimeStringTruncated(aSessionUIUpdateMessage.SessionTime - myLastTimeOfPitIn))
                End If
            Else
                'Car has not Pitted yet. I can show the time of the lap
                Dim currentCountdownEndTime As Double = -1
                Dim currentCountdownDuration As Double = -1
                ' Both lists are bounds-checked before indexing. A -1 placeholder or a zero pit
                ' stall time disables the countdown for that sector, and the lap time is shown
                ' instead.
                If ShowPitCountdown AndAlso myCurrentSectorIndex < myCurrentSectorStartTime.Count AndAlso myCurrentSectorIndex < myTimeToPitStallSector.Count AndAlso myCurrentSectorStartTime(myCurrentSectorIndex) > 0 AndAlso myTimeToPitStallSector(myCurrentSectorIndex) > 0 Then
                    currentCountdownEndTime = myCurrentSectorStartTime(myCurrentSectorIndex) 'Ostensibly the time at which the car crosses sector 1
                    currentCountdownDuration = myTimeToPitStallSector(myCurrentSectorIndex) 'Ostensibly the amount of time is takes the car to get to the pit stall.
                End If


                If ShowPitCountdown AndAlso currentCountdownDuration > 0 Then
                    'Show count down
                    Dim myValue = currentCountdownDuration - (aSessionUIUpdateMessage.SessionTime - currentCountdownEndTime)
                    If myValue < 0 Then
                        UpdateStopwatchTime("LATE")
                    Else
                        UpdateStopwatchTime(LapTimeStrings.GetTimeStringTruncated(myValue))
                    End If
                Else
                    'Show laptime
                    UpdateStopwatchTime(LapTimeStrings.GetTimeStringTruncated(aSessionUIUpdateMessage.SessionTime - myLastTimeOfSFCrossing))
                End If
            End If
        End If

        'Flash between the flag colors and the color of the car.
        If myCarStatus = eCarStatus.Pitted Then
            ' aFlashFlag alternates between paints, so the pitted status label swaps red-on-black
            ' and black-on-red.
            If aFlashFlag Then
                lbl_Status.BackColor = Color.Red
                lbl_Status.ForeColor = Color.Black
            Else
                lbl_Status.BackColor = Color.Black
                lbl_Status.ForeColor = Color.Red
            End If
        Else
            ' Outside the pitted state, the status label takes the car color with a contrasting
            ' text color.
            lbl_Status.BackColor = myCarColor
            lbl_Status.ForeColor = ColorFunctionsWinForms.GetTextColor(myCarColor)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on message type and only updates stored state. The timer label changes on the
    ''' next PaintControl. ItemID is compared with the car number as a string.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        If TypeOf (anUpdateMessage) Is CarUIUpdateMessage Then
            Dim CarMessage = DirectCast(anUpdateMessage, CarUIUpdateMessage)
            If CarMessage.ItemID = myCarNumber Then
                myCarColor = CarMessage.CarColor
                SetBackgroundColor(myCarColor)
            End If
        ElseIf TypeOf (anUpdateMessage) Is LapUIUpdateMessage Then
            Dim LapMessage = DirectCast(anUpdateMessage, LapUIUpdateMessage)
            If LapMessage.ItemID = myCarNumber Then
                myLastTimeOfSFCrossing = LapMessage.ElapsedTime
            End If
        ElseIf TypeOf (anUpdateMessage) Is CarStatusUIUpdateMessage Then
            Dim StatusMessage = DirectCast(anUpdateMessage, CarStatusUIUpdateMessage)
            If StatusMessage.ItemID = myCarNumber Then
                myCarStatus = StatusMessage.CarStatus
                RefreshCarStatusLabel()
            End If
        ElseIf TypeOf (anUpdateMessage) Is SectorUIUpdateMessage Then
            Dim SectorMessage = DirectCast(anUpdateMessage, SectorUIUpdateMessage)
            ' Only Split sector messages are used. Sector messages of any other mode are ignored.
            If SectorMessage.SectorMode = eSectorTypes.Split Then
                If SectorMessage.ItemID = myCarNumber Then
                    If SectorMessage.SectorMode = eSectorTypes.Split Then
                        lbl_SectorLocation.Text = SectorMessage.NextSectorName
                    End If

                    ' Pads the list with -1 up to NextSectorIndex so the slot can be assigned by
                    ' index. Example: an empty list with index 2 becomes [-1, -1, -1], and then
                    ' slot 2 is set. Values from earlier laps remain until their sector is entered
                    ' again.
                    While (myCurrentSectorStartTime.Count <= SectorMessage.NextSectorIndex)
                        myCurrentSectorStartTime.Add(-1)
                    End While
                    myCurrentSectorStartTime(SectorMessage.NextSectorIndex) = SectorMessage.SectorExitTime
                    ' The sector just entered becomes the current one for the running countdown.
                    myCurrentSectorIndex = SectorMessage.NextSectorIndex
                End If
            End If
        ElseIf TypeOf (anUpdateMessage) Is PitstopUIUpdateMessage Then
            Dim PitstopMessage = DirectCast(anUpdateMessage, PitstopUIUpdateMessage)
            If PitstopMessage.ItemID = myCarNumber Then
                ' PitIn records the pit-in time and NewStop records the stop time. Every matching
                ' pitstop message refreshes the status label.
                If PitstopMessage.MessageType = PitstopUIUpdateMessage.PitStopMessageType.PitIn Then
                    myLastTimeOfPitIn = PitstopMessage.PitInSessionTime
                End If
                If PitstopMessage.MessageType = PitstopUIUpdateMessage.PitStopMessageType.NewStop Then
                    myLastStopTime = PitstopMessage.StopTime
                End If
                RefreshCarStatusLabel()
            End If
        ElseIf TypeOf (anUpdateMessage) Is ResetUIUpdateMessage Then
            ' Reset ignores ItemID, so it clears every stopwatch. Timing state returns to its
            ' defaults, while the car number, color, pit stall times and countdown switch are
            ' kept.
            myLastTimeOfSFCrossing = 0
            myCurrentSectorStartTime.Clear()
            myCurrentSectorIndex = 0
            myLastTimeOfPitIn = Double.MaxValue
            myLastStopTime = Double.MaxValue
            myCarStatus = eCarStatus.Run

            lbl_SectorLocation.Text = String.Empty
            UpdateStopwatchTime("00:00")

            RefreshCarStatusLabel()
            SetBackgroundColor(myCarColor)
        End If
    End Sub

    ''' <summary>
    ''' The status label shows the car's status in capitals ("RUN" as the designer starts it), and
    ''' the last stop time while the car is pitted and a stop has been timed.
    ''' </summary>
    Private Sub RefreshCarStatusLabel()
        Dim lText As String = myCarStatus.GetFirstName().ToUpperInvariant()
        ' The stop time is appended only while pitted and only after a NewStop message has set a
        ' real value.
        If myCarStatus = eCarStatus.Pitted AndAlso myLastStopTime <> Double.MaxValue Then
            lText &= " " & LapTimeStrings.GetTimeStringTruncated(myLastStopTime)
        End If
        lbl_Status.Text = lText
    End Sub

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

    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages

    End Function

#End Region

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
    ''' Set by the CarNumber setter when the number changes. Nothing in this class sets it back to
    ''' False.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean = False Implements IUIUpdateControl.ReinitializationFlag

    Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControl.WorksheetIcon
        Get
            Return My.Resources.CarStopwatchIcon
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

#Region "Method Placeholders"
    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function
    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function

#End Region
End Class
