' Shows race control messages in a worksheet grid, newest first, and lets the user search,
' recolour, re-time and export them. Update messages arrive through ReceiveUIUpdateMessage. Race
' control messages become RaceControlMessage objects inserted at the front of a filterable binding
' list, which feeds the grid through a BindingSource. Car, category and reset messages go to a car
' manager that the messages use for colouring. PaintControl copies the feed's clock offset into
' DeltaTime and advances each message's flash ticker. Settings are bound two-way to the ribbon
' inputs, pushed into every stored message when they change, re-filtered when a search is active,
' and round-trip through SaveToXML and LoadFromXML.
Imports DevComponents.DotNetBar.Controls
Imports System.Globalization
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Workbook
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework

Partial Public Class RaceControlMessagesDisplay
    Implements IWorksheetControlInternal
    Implements IUIUpdateControl
    Implements INotifyPropertyChanged
    
    ''' <summary>
    ''' Shared by all instances; in this class it only logs font conversion failures in LoadFromXML.
    ''' </summary>
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)


    ''' <summary>
    ''' Determines whether black background is used in the data grid view control.
    ''' Uses the BindingSource CurrencyManager to regularly update the control from the underlying source
    ''' Note that the DataBinding on the Check Box sets BlackBackground equal to the value'd checkbox. If the
    ''' BlackBackground property needs to be changed outside of this control, the checkbox value also needs to be
    ''' updated. INPC handles this.
    ''' </summary>
    Public Property BlackBackground() As Boolean
        Get
            ' No flag is stored: the value is read back from the grid's colour, so any background
            ' other than black, such as the white set below, reads as False.
            Return Me.DataGridViewX1.BackgroundColor = Color.Black
        End Get
        Set(value As Boolean)
            ' Checks that setting is not called accidentally
            If value <> Me.BlackBackground Then
                ' Set the black background
                If value Then
                    Me.DataGridViewX1.BackgroundColor = Color.Black
                Else
                    Me.DataGridViewX1.BackgroundColor = Color.White
                End If

                ' Need to also update the current message colours
                For Each aMessage As RaceControlMessage In Me.myBindingList.OriginalList
                    ' By this point the grid colour has already been changed, so the getter
                    ' returns the new value and every stored message, filtered out or not, gets
                    ' it.
                    aMessage.BlackBackground = Me.BlackBackground
                Next

                ' Update messages
                If Me.mySearch <> "" Then Me.FilterMessages()
                ' Recolours every message against the current reference cars and refreshes the
                ' grid, so the new background shows at once.
                Me.UpdateMessageReferenceCars()
            End If

            ' Notify property changed
            Me.OnPropertyChanged(New PropertyChangedEventArgs("BlackBackground"))
        End Set
    End Property

    ''' <summary>
    ''' One car manager is passed to every message for colour lookups and is kept current by the
    ''' car, category and reset messages handled in ReceiveUIUpdateMessage.
    ''' </summary>
    Private myUICarManager As BasicUICarManager = New BasicUICarManager(Color.White)

    ''' <summary>
    ''' OriginalList holds every message, while the list's own items are the subset that passes the
    ''' current filter; index 0 is the newest message because new ones are inserted at the front.
    ''' </summary>
    Dim myBindingList As HHBindingList(Of RaceControlMessage) = New HHBindingList(Of RaceControlMessage)
    ''' <summary>
    ''' Starts from the same user option that myReferenceCars is parsed from, so the text and the
    ''' parsed list begin in step.
    ''' </summary>
    Private myReferenceCar As String = UserOptions.GetInstance.GapMapReferenceCar
    Private myDeltaTime As Double = 0
    Private myUseDayTime As Boolean = False
    ''' <summary>
    ''' Chooses which of the two time columns is visible; the message text column is always shown.
    ''' </summary>
    Public Property UseDayTime As Boolean
        Get
            Return Me.myUseDayTime
        End Get
        Set(value As Boolean)
            If value <> myUseDayTime Then
                myUseDayTime = value

                Me.OnPropertyChanged(New PropertyChangedEventArgs("UseDayTime"))

                ' Toggle Visibility 
                Dim aColum As DataGridViewLabelXColumn
                For Each aColum In Me.DataGridViewX1.Columns
                    ' Every column except MessageText has its visibility inverted.
                    ' HandleDataSourceChangedEvent creates MessageTime and MessageDayTime with
                    ' opposite visibility, so after each toggle exactly one of them is shown. The
                    ' loop variable is typed as DataGridViewLabelXColumn, so every column in the
                    ' grid must be of that type.
                    If aColum.DataPropertyName <> "MessageText" Then
                        aColum.Visible = Not aColum.Visible
                    End If
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' The text may name several cars separated by commas; the setter parses it into
    ''' myReferenceCars.
    ''' </summary>
    Public Property ReferenceCar As String
        Get
            Return Me.myReferenceCar
        End Get
        Set(ByVal Value As String)
            ' An unchanged value returns early, so no notification and no recolouring happen.
            If String.Equals(Me.myReferenceCar, Value, System.StringComparison.Ordinal) Then Return

            If myReferenceCar <> Value Then
                ' Parsing example: "#12, 7a" has every character other than digits and commas
                ' removed, giving "12,7", which splits into {"12","7"}. An empty value gives one
                ' empty entry.
                Me.myReferenceCar = Value


                Me.OnPropertyChanged(New PropertyChangedEventArgs("ReferenceCar"))

                ' Updates all cars for differences to the new reference car
                myReferenceCars = Regex.Replace(Value, "[^0-9\,]", "").Split(",")

                ' Need to update colours
                Me.UpdateMessageReferenceCars()
            End If

        End Set
    End Property
    ''' <summary>
    ''' Set from tb_DeltaTime through its binding, and by PaintControl when ClockOffsetFromFeed is
    ''' True.
    ''' </summary>
    Public Property DeltaTime As Double
        Get
            Return Me.myDeltaTime
        End Get
        Set(value As Double)
            If Me.myDeltaTime <> value Then
                Me.myDeltaTime = value

                Me.OnPropertyChanged(New PropertyChangedEventArgs("DeltaTime"))

                ' Need to update time strings
                For Each oMessage As RaceControlMessage In Me.myBindingList.OriginalList
                    ' Each message recomputes its day time from its stored original day time and
                    ' the new delta. Earlier deltas are not built on, so changing the value twice
                    ' does not add the offsets together.
                    oMessage.UpdateMessageDayTimeWithDelta(oMessage.MessageOriginalDayTime, value)
                Next

                ' Update messages
                If Me.mySearch <> "" Then Me.FilterMessages()

                ' Notify property changed
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DeltaTime"))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Parsed copy of the reference car text, kept as digit-and-comma tokens. New messages are
    ''' coloured against it, and double-click highlighting tries its entries in order.
    ''' </summary>
    Dim myReferenceCars As String() = Regex.Replace(UserOptions.GetInstance.GapMapReferenceCar, "[^0-9\,]", "").Split(",")

    ''' <summary>
    ''' Sits between myBindingList and the grid; the constructor assigns it as the grid's data
    ''' source.
    ''' </summary>
    Dim myBindingSource As BindingSource = New BindingSource()


    Private myClockOffsetFromFeed As Boolean = True
    ''' <summary>
    ''' When True, PaintControl overwrites DeltaTime with the feed's UTC offset. The delta text box
    ''' is therefore disabled, so manual entries are not replaced on the next paint.
    ''' </summary>
    Public Property ClockOffsetFromFeed As Boolean
        Get
            Return Me.myClockOffsetFromFeed
        End Get
        Set(value As Boolean)
            If Me.myClockOffsetFromFeed <> value Then
                Me.myClockOffsetFromFeed = value
                Me.OnPropertyChanged(New PropertyChangedEventArgs("ClockOffsetFromFeed"))

                ' update whether the delta time needs to be inputted
                Me.tb_DeltaTime.Enabled = Not Me.myClockOffsetFromFeed
            End If
        End Set
    End Property
    Private myNumberOfDecimalsForTime As Integer = 0
    ''' <summary>
    ''' Passed to every stored message and to each new message so that all time strings use the same
    ''' precision.
    ''' </summary>
    Public Property NumberOfDecimalsForTime As Integer
        Get
            Return Me.myNumberOfDecimalsForTime
        End Get
        Set(value As Integer)
            If Me.myNumberOfDecimalsForTime <> value Then
                Me.myNumberOfDecimalsForTime = value
                Me.OnPropertyChanged(New PropertyChangedEventArgs("NumberOfDecimalsForTime"))

                For Each oMessage As RaceControlMessage In Me.myBindingList.OriginalList
                    oMessage.UpdateNumberOfDecimals(Me.myNumberOfDecimalsForTime)
                Next

                ' Update messages
                If Me.mySearch <> "" Then Me.FilterMessages()
            End If
        End Set
    End Property
    ''' <summary>
    ''' An empty string means no active search; the other setters only re-run FilterMessages when
    ''' this is non-empty.
    ''' </summary>
    Dim mySearch As String = ""
    ''' <summary>
    ''' Changing the text refilters straight away, whether the new text is empty or not.
    ''' </summary>
    Public Property Search As String
        Get
            Return Me.mySearch
        End Get
        Set(ByVal Value As String)
            If String.Equals(Me.mySearch, Value, System.StringComparison.Ordinal) Then Return

            If mySearch <> Value Then
                mySearch = Value
                Me.OnPropertyChanged(New PropertyChangedEventArgs("Search"))

                ' Runs even when the new value is empty. IndexOf("") returns 0 for any text, so
                ' every message passes and the full list comes back.
                Me.FilterMessages()
            End If

        End Set
    End Property
    ''' <summary>
    ''' Created once per instance; returned as ControlID and attached to the database request.
    ''' </summary>
    Private myID As Guid = Guid.NewGuid

    Public Sub New()

        ' Initialise flag variables
        Me.ReinitializationFlag = False

        ' This call is required by the designer.
        InitializeComponent()

        ' Docks the control in the window
        Me.Dock = DockStyle.Fill
        ' The worksheet name is read from this same Name property, so this is the default sheet
        ' title.
        Me.Name = "Race Control Messages"

        'Add any initialization after the InitializeComponent() call.
        AddHandler Me.DataGridViewX1.CellFormatting, AddressOf CellFormatHandler
        ' DataSourceChanged is hooked before the data source is assigned further down, so that
        ' assignment builds the grid columns.
        AddHandler Me.DataGridViewX1.DataSourceChanged, AddressOf HandleDataSourceChangedEvent
        AddHandler Me.DataGridViewX1.SelectionChanged, AddressOf HandleSelectionChanged
        AddHandler Me.DataGridViewX1.CellClick, AddressOf HandleCellClick
        AddHandler Me.DataGridViewX1.CellDoubleClick, AddressOf Me.HandleCellDoubleClick
        ' New messages are inserted at index 0, so scrolling to the top after rows are added keeps
        ' the newest message in view.
        AddHandler Me.DataGridViewX1.RowsAdded, AddressOf MoveToTop
        ' This is a shared event, so its delegate keeps this control reachable until
        ' RemoveHandlers detaches it on Disposed.
        AddHandler WinFormsControlsUserOptions.TrackStatusColoursChanged, AddressOf HandleTrackStatusColoursChanged
        AddHandler Me.Disposed, AddressOf RemoveHandlers


        ' Don't allow change of column widths or row heights
        Me.DataGridViewX1.AllowUserToResizeRows = False
        Me.DataGridViewX1.AllowUserToResizeColumns = False
        ' Columns are not generated from the message properties; only the three built in
        ' HandleDataSourceChangedEvent appear.
        Me.DataGridViewX1.AutoGenerateColumns = False

        ' Initialise bindings
        Me.DataGridViewX1.ColumnHeadersVisible = False
        ' - Sets the underlying data source
        Me.myBindingSource.DataSource = myBindingList
        ' This assignment raises DataSourceChanged, which runs HandleDataSourceChangedEvent to add
        ' the columns.
        Me.DataGridViewX1.DataSource = Me.myBindingSource

        ' Removes the row headers
        Me.DataGridViewX1.RowHeadersVisible = False
        ' Focuses the grid inside the control.
        Me.DataGridViewX1.Select()

        ' Set Default Cell Style
        Me.DataGridViewX1.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' Cells use a 9.75-point bold font by default; btn_font_Click and LoadFromXML can replace
        ' it, and SaveToXML stores it.
        Me.DataGridViewX1.DefaultCellStyle.Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))

        Me.DataGridViewX1.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        Me.DataGridViewX1.ColumnHeadersDefaultCellStyle.Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))

        ' Sets the default background colouring
        Me.DataGridViewX1.BackgroundColor = If(UserOptions.GetInstance.DefaultScoreboardBlackBackground, Color.Black, Color.White)

        ' Add bindings
        Me.tb_ReferenceCar.DataBindings.Add("Text", Me, "ReferenceCar", False, DataSourceUpdateMode.OnPropertyChanged)
        ' Each binding writes into its property as soon as the input changes. Each setter raises
        ' PropertyChanged under its own name, so changes made in code, such as those from
        ' LoadFromXML or PaintControl, flow back to the inputs.
        Me.tb_DeltaTime.DataBindings.Add("Text", Me, "DeltaTime", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.tb_TimeNDecimals.DataBindings.Add("Text", Me, "NumberOfDecimalsForTime", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.tb_Search.DataBindings.Add("Text", Me, "Search", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.cb_UseDayTime.DataBindings.Add("CheckedBindable", Me, "UseDayTime", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.chb_BlackBackground.DataBindings.Add("CheckedBindable", Me, "BlackBackground", False, DataSourceUpdateMode.OnPropertyChanged)
        Me.chb_ClockOffsetFromFeed.DataBindings.Add("CheckedBindable", Me, "ClockOffsetFromFeed", True, DataSourceUpdateMode.OnPropertyChanged)
    End Sub

    ''' <summary>
    ''' The colouring depends on track status colours, so a global colour change recolours every
    ''' message.
    ''' </summary>
    Private Sub HandleTrackStatusColoursChanged(sender As Object, e As EventArgs)
        Me.UpdateMessageReferenceCars()
    End Sub

    ''' <summary>
    ''' Recolours the whole OriginalList, including hidden messages, so they are correct when a
    ''' filter change reveals them. It then refilters if a search is active and repaints.
    ''' </summary>
    Private Sub UpdateMessageReferenceCars()
        ' Need to update messages
        For Each aMessage As RaceControlMessage In Me.myBindingList.OriginalList
            aMessage.UpdateColouring(myReferenceCars, myUICarManager)
        Next

        If Me.mySearch <> "" Then Me.FilterMessages()

        Me.DataGridViewX1.Refresh()
    End Sub

    ''' <summary>
    ''' Row 0 holds the newest message. Setting the first displayed index to 0 is only valid when at
    ''' least one row exists, hence the count check.
    ''' </summary>
    Private Sub MoveToTop()
        ' Use first displayed scrolling row index to move the top of the screen to the top
        ' - Changes there is a certain number of rows
        If Me.DataGridViewX1.Rows.Count > 0 Then
            Me.DataGridViewX1.FirstDisplayedScrollingRowIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Selection is cleared at once, so the per-row colours from CellFormatHandler are never
    ''' covered by the selection highlight.
    ''' </summary>
    Private Sub HandleSelectionChanged()
        ' Need to clear the selection so that colours don't change
        Me.DataGridViewX1.ClearSelection()
    End Sub

    ''' <summary>
    ''' Grid rows follow the filtered list order, so e.RowIndex indexes the message shown in that
    ''' row.
    ''' </summary>
    Private Sub HandleCellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Removes the new tick bar on the particular message
        myBindingList(e.RowIndex).CancelNewItemTick()

    End Sub
    ''' <summary>
    ''' Works as a toggle. A highlighted message is recoloured against an empty reference set, which
    ''' clears the highlight. Otherwise the reference cars are tried in order and the first one for
    ''' which UpdateColouringManually returns True wins. Example: with {"12","7"}, if 12 returns
    ''' False and 7 returns True, car 7 is used and the loop stops.
    ''' </summary>
    Private Sub HandleCellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Resets the Car Colouring on double-click, or set the car to a certain colour
        Dim aMessage As RaceControlMessage = myBindingList(e.RowIndex)

        If aMessage.IsCarHighlighted Then
            aMessage.UpdateColouring(New String() {}, myUICarManager)
        Else
            For Each aCarNo In myReferenceCars
                If aMessage.UpdateColouringManually(aCarNo, myUICarManager) Then
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the grid columns when the data source is assigned. The two time columns get opposite
    ''' visibility based on UseDayTime, which is what the toggle in the UseDayTime setter relies on,
    ''' and the message text column fills the remaining width.
    ''' </summary>
    Private Sub HandleDataSourceChangedEvent()

        ' Creates the 3 columns in DataGridView 1
        Dim BuildColum As DataGridViewLabelXColumn

        BuildColum = New DataGridViewLabelXColumn
        BuildColum.DataPropertyName = "MessageTime"
        BuildColum.HeaderText = "Time Received"
        BuildColum.Width = 100
        BuildColum.Visible = Not Me.UseDayTime
        Me.DataGridViewX1.Columns.Add(BuildColum)

        BuildColum = New DataGridViewLabelXColumn
        BuildColum.DataPropertyName = "MessageDayTime"
        BuildColum.HeaderText = "Time2 Received"
        BuildColum.Width = 100
        BuildColum.Visible = Me.UseDayTime
        Me.DataGridViewX1.Columns.Add(BuildColum)

        BuildColum = New DataGridViewLabelXColumn
        BuildColum.DataPropertyName = "MessageText"
        BuildColum.HeaderText = "Message Text"
        BuildColum.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewX1.Columns.Add(BuildColum)
    End Sub

    Public Sub UpdateControl(updateFlashTicker As Boolean, aFlag As Boolean)
    End Sub


    ''' <summary>
    ''' Colours each cell from its row's message. The index check skips rows outside the filtered
    ''' list. Column 0 is MessageTime and keeps the centred default alignment; the day time and text
    ''' columns are left-aligned.
    ''' </summary>
    Private Sub CellFormatHandler(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Sets the Background colouring of the time/messages columns to cover the standard grey grid view control has
        ' for every other 
        If e.RowIndex >= 0 AndAlso e.RowIndex < Me.myBindingList.Count Then
            ' Left-align every column after the first one
            If e.ColumnIndex > 0 Then
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            End If

            e.CellStyle.BackColor = Me.myBindingList(e.RowIndex).GetBackgroundColour
            e.CellStyle.ForeColor = Me.myBindingList(e.RowIndex).GetForegroundColour
        End If

    End Sub

    ''' <summary>
    ''' The chosen font applies to cells and headers. Rows and columns are resized only when the
    ''' font really differs from the current one.
    ''' </summary>
    Private Sub btn_font_Click(sender As Object, e As EventArgs) Handles btn_font.Click

        Using fd As New FontDialog
        fd.Font = Me.DataGridViewX1.DefaultCellStyle.Font


        'If a different font is chosen autoresize the rows
        If fd.ShowDialog = DialogResult.OK Then

            If Not Me.DataGridViewX1.DefaultCellStyle.Font.Equals(fd.Font) Then
                Me.DataGridViewX1.DefaultCellStyle.Font = fd.Font
                Me.DataGridViewX1.ColumnHeadersDefaultCellStyle.Font = fd.Font
                Me.DataGridViewX1.AutoResizeRows()
                Me.DataGridViewX1.AutoResizeColumns()
            End If

        End If
        End Using

    End Sub

    Public Shadows Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControlInternal.RequestCloseWorksheet
    Public Shadows Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControlInternal.WorksheetNameChanged
    Public Shadows Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControlInternal.AddNewWorksheet
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' One GUID answers both interface members, and the same ID tags the database request.
    ''' </summary>
    ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID
        Get
            Return Me.myID
        End Get
    End Property
    ''' <summary>
    ''' Returns a single request for race control messages, tagged with this control's ID.
    ''' </summary>
    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        Dim requests(0) As DatabaseRequest
        requests(0) = New DatabaseRequest(Core.Definitions.Enums.eDatabaseRequestType.GetRaceControlMessages, {}, Me.ControlID)
        Return requests
    End Function

    ''' <summary>
    ''' A UTCOffset of Double.MaxValue is treated as not yet known and leaves DeltaTime alone. When
    ''' the value is unchanged, the DeltaTime setter does nothing, so repeated paints do not re-time
    ''' the messages.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
        ' Sets the UTC offset of the track (i.e. the time difference between the server clock time, and actual time) if the clock offset from feed colour is true
        ' Set the UTC Offset if it has been set
        If Me.myClockOffsetFromFeed Then
            If aSessionUIUpdateMessage.UTCOffset <> Double.MaxValue Then
                Me.DeltaTime = aSessionUIUpdateMessage.UTCOffset
            End If
        End If
        
        ' Count is the filtered count, so only the messages currently passing the filter get the
        ' flash flag.
        For iloop As Integer = 0 To Me.myBindingList.Count - 1 Step 1
            Me.myBindingList(iloop).UpdateFlashTicker(aFlashFlag)
        Next

        Me.DataGridViewX1.Refresh()
    End Sub

    ''' <summary>
    ''' Race control messages are inserted at the front. Each new message captures the current
    ''' reference cars, car manager, background, delta and decimals, so it matches the existing
    ''' rows. Resets clear the list and the car manager. Car and category updates only refresh the
    ''' car manager's state.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        If TypeOf anUpdateMessage Is RaceControlUIUpdateMessage Then
            Dim aTrackUIUpdateMessage As RaceControlUIUpdateMessage = CType(anUpdateMessage, RaceControlUIUpdateMessage)

            ' Adds a new messages in the list box
            Dim newMessage As New RaceControlMessage(aTrackUIUpdateMessage.MessageString, aTrackUIUpdateMessage.MessageTime, aTrackUIUpdateMessage.MessageDayTime, aTrackUIUpdateMessage.FlashForNew, myReferenceCars, Me.myUICarManager, Me.BlackBackground, Me.DeltaTime, Me.myNumberOfDecimalsForTime)
            myBindingList.Insert(0, newMessage)

            ' Update messages
            If Me.mySearch <> "" Then Me.FilterMessages()

        ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            ' The grid is repainted right away so cleared rows vanish before the next paint.
            Me.myBindingList.Clear()
            Me.DataGridViewX1.Refresh()

            myUICarManager.HandleResetUIUpdateMessage()
        ElseIf TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            myUICarManager.HandleCarUIUpdateMessage(CType(anUpdateMessage, CarUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is CategoryUIUpdateMessage Then
            myUICarManager.HandleCategoryUIUpdateMessage(CType(anUpdateMessage, CategoryUIUpdateMessage))
        End If
    End Sub

    ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return True
        End Get
    End Property
    ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property
    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages

    End Function
    ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property
    Private myReinitializationFlag As Boolean
    ''' <summary>
    ''' Raises PropertyChanged only when the value actually changes; the constructor sets it to
    ''' False.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean Implements IUIUpdateControl.ReinitializationFlag
        Get
            Return Me.myReinitializationFlag
        End Get
        Set(value As Boolean)
            If Me.myReinitializationFlag = value Then Return
            Me.myReinitializationFlag = value
            Me.OnPropertyChanged(New PropertyChangedEventArgs("ReinitializationFlag"))
        End Set
    End Property

    ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed
        Get
            Return True
        End Get
    End Property
    ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property
    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar
        Return {Me.RibbonBar1}
    End Function
    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl
        Return Nothing
    End Function
    Property IsAddedToProject As Boolean Implements IWorksheetControlInternal.IsAddedToProject
        Get
            Return False
        End Get
        Set(value As Boolean)
            If Me.IsAddedToProject = value Then Return
            Me.OnPropertyChanged(New PropertyChangedEventArgs("IsAddedToProject"))
        End Set
    End Property
    ''' <summary>
    ''' Settings are applied in the order the child elements appear, through the property setters,
    ''' so each one has the same effects as a user edit. Any parse failure is caught per element, so
    ''' one bad value does not stop the others from loading.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControlInternal.LoadFromXML
        ' Loops through the nodes child nodes of the worksheet and loads what information it can
        Dim iLoop As Integer
        For iLoop = 0 To parentXMLElement.ChildNodes.Count - 1 Step 1
            Try
                Select Case parentXMLElement.ChildNodes(iLoop).Name
                    Case "ReferenceCar"
                        Me.ReferenceCar = parentXMLElement.ChildNodes(iLoop).InnerText
                    Case "UseDayTime"
                        Me.UseDayTime = CType(parentXMLElement.ChildNodes(iLoop).InnerText, Boolean)
                    Case "DeltaTime"
                        ' Parsed with the invariant culture to match the ToStringInvariant output
                        ' written by SaveToXML.
                        Me.DeltaTime = Double.Parse(parentXMLElement.ChildNodes(iLoop).InnerText, CultureInfo.InvariantCulture)
                    Case "BlackBackground"
                        ' SaveToXML writes Booleans through CType to String, which CType back to
                        ' Boolean reads again.
                        Me.BlackBackground = CType(parentXMLElement.ChildNodes(iLoop).InnerText, Boolean)
                    Case "ClockOffsetFromFeed"
                        Me.ClockOffsetFromFeed = CType(parentXMLElement.ChildNodes(iLoop).InnerText, Boolean)
                    Case "NumberOfDecimalsForTime"
                        Me.NumberOfDecimalsForTime = Integer.Parse(parentXMLElement.ChildNodes(iLoop).InnerText)
                    Case "Font"
                        ' Tries to read the font setting from the XML file
                        Dim fontConfigDeserializer As TypeConverter = TypeDescriptor.GetConverter(GetType(Font))
                        Try
                            ' The text is read through the Font type converter, the reverse of the
                            ' conversion used in SaveToXML.
                            Me.DataGridViewX1.DefaultCellStyle.Font = CType(fontConfigDeserializer.ConvertFromInvariantString(parentXMLElement.ChildNodes(iLoop).InnerText), Font)
                        Catch ex As Exception
                            ' Font errors are logged with the failing text. Other settings fail
                            ' silently in the outer Catch.
                            logger.Error(ex, "{9041DD5B-A81D-4528-A8EF-1B759B9BE066}", "Error loading font from XML file: " & parentXMLElement.ChildNodes(iLoop).InnerText)
                        End Try
                End Select
            Catch ex As Exception
                ' Not worried if setting the data fails..
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Backed by the control's Name, so the name set in the constructor is the initial worksheet
    ''' name.
    ''' </summary>
    Public Property WorksheetName As String Implements IWorksheetControlInternal.WorksheetName
        Get
            Return MyBase.Name
        End Get

        Set(Value As String)
            If String.Equals(Me.WorksheetName, Value, System.StringComparison.Ordinal) Then Return

            ' WorksheetNameChanged and the DisplayName notification are raised only after an
            ' actual change, because equal values return early.
            If Value <> MyBase.Name Then
                MyBase.Name = Value
                RaiseEvent WorksheetNameChanged(Me, Value)
            End If

            Me.OnPropertyChanged(New PropertyChangedEventArgs("DisplayName"))
        End Set
    End Property
    Public Sub SaveToXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControlInternal.SaveToXML
        ' Element names match the cases in LoadFromXML, so a saved layout reloads every setting
        ' written here.
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ReferenceCar", Me.ReferenceCar, parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "DeltaTime", PropertyHelper.ToStringInvariant(Me.DeltaTime), parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "UseDayTime", CType(Me.UseDayTime, String), parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "BlackBackground", CType(Me.BlackBackground, String), parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "ClockOffsetFromFeed", CType(Me.ClockOffsetFromFeed, String), parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "NumberOfDecimalsForTime", CType(Me.NumberOfDecimalsForTime, String), parentXMLElement)

        ' Writes the Font to the XML file
        Dim fontConfigDeserializer As TypeConverter = TypeDescriptor.GetConverter(GetType(Font))
        ' The font is stored as an invariant-culture converter string, so the saved text can be
        ' read back on any culture.
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "Font", fontConfigDeserializer.ConvertToInvariantString(Me.DataGridViewX1.DefaultCellStyle.Font), parentXMLElement)
    End Sub

    ''' <summary>
    ''' Iterates the filtered list, so only the messages currently shown lose their new-item tick.
    ''' </summary>
    Private Sub btn_ConfirmAll_Click(sender As Object, e As EventArgs) Handles btn_ConfirmAll.Click
        For Each oMessage As RaceControlMessage In myBindingList
            oMessage.CancelNewItemTick()
        Next

        ' Update messages
        If Me.mySearch <> "" Then Me.FilterMessages()
    End Sub
    Public Function CloseWorksheet() As Boolean Implements IWorksheetControlInternal.CloseWorksheet
        Return True
    End Function

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars

    End Function

    ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControlInternal.WorksheetIcon
        Get
            Return My.Resources.Manager
        End Get
    End Property
    ReadOnly Property WorksheetControl As Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property
    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function
    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function

    Private Sub btn_ExportAll_Click(sender As Object, e As EventArgs) Handles btn_ExportAll.Click
        ' An empty path means no file was chosen, and nothing is written.
        Dim aPath As String = FileHelperFunctionsWinForms.GetSaveFilePath("Comma Separated Value File (*.csv)|*.csv", ".csv", "", True, "RaceControlMessages.csv")

        If Not String.IsNullOrEmpty(aPath) Then
            Dim content As String = ""
            ' Exports OriginalList, so messages hidden by the search are included. Quotes inside
            ' the text are doubled: He said "go" is written as "He said ""go""".
            For Each message As RaceControlMessage In myBindingList.OriginalList
                ' Each line holds the received time and the quoted message text, joined by the
                ' shared CSV separator.
                content &= message.MessageTime.ToString & Globals.CSVSeparator & """" & message.MessageText.Replace("""", """""") & """" & vbNewLine
            Next
            Try
                System.IO.File.WriteAllText(aPath, content)
            Catch
                ' A write failure is shown to the user instead of being thrown.
                MessageBox.Show("There was an error exporting the race control messages")
            End Try
        End If
    End Sub

    Private Sub FilterMessages()
        ' Keeps messages whose text contains the trimmed search, ignoring case. Example: a search
        ' of " Flag " matches "YELLOW FLAG IN SECTOR 2".
        Me.myBindingList.ApplyFilter(Function(x)
                                         Return x.MessageText.IndexOf(Me.mySearch.Trim, StringComparison.OrdinalIgnoreCase) >= 0
                                     End Function)


        ' The filtered list is re-sorted with RaceControlMessageComparer after each filter pass.
        Me.myBindingList.Sort(New RaceControlMessageComparer)

        Me.UpdateNumberOfMessagesDisplayed()
    End Sub

    ''' <summary>
    ''' With no messages hidden, row 0 of tlp collapses to zero height, which hides the status
    ''' label. Otherwise it shows, for example, "3 of 10 messages displayed" in a row 20 high.
    ''' </summary>
    Private Sub UpdateNumberOfMessagesDisplayed()
        If Me.myBindingList.Count = Me.myBindingList.OriginalList.Count Then
            Me.tlp.RowStyles(0).Height = 0
        Else
            Me.LabelFilterStatus.Text = Me.myBindingList.Count & " of " & Me.myBindingList.OriginalList.Count & " messages displayed"

            Me.tlp.RowStyles(0).Height = 20
        End If
    End Sub

#Region "Dispose Methods"
    ''' <summary>
    ''' Detaches the shared colour event subscribed in the constructor; runs on Disposed.
    ''' </summary>
    Private Sub RemoveHandlers()
        RemoveHandler WinFormsControlsUserOptions.TrackStatusColoursChanged, AddressOf HandleTrackStatusColoursChanged
    End Sub
#End Region

    ''' <summary>
    ''' Every property setter in this class raises PropertyChanged through here, which keeps the
    ''' bound ribbon inputs updated.
    ''' </summary>
    Protected Sub OnPropertyChanged(eventArgs As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, eventArgs)
    End Sub
End Class
