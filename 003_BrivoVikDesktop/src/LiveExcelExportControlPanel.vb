' Hosts a user control that lets the user define which live timing values go to which worksheet
' positions, pick a workbook, and then write those values into it while a session runs. The
' parameter grid is bound through a master BindingSource, and the rules grid is bound through a
' child BindingSource on "ListOfRules", so the rules shown always belong to the selected
' parameter. Starting an export registers the control with the LiveExcelExportWriter singleton
' under a per-instance Guid. After that, the lap, sector, speed-trap and pit-stop handlers pass
' each value through WriteValueToWorkbook to every enabled parameter whose name matches the
' value's id. Stopping, whether from the button or from the writer's workbook-closed callback,
' unlocks editing and hands the id back to the writer. Parameter lists can be saved to and loaded
' from XML through the nested SaveList wrapper.
Imports System.ComponentModel
Imports DevComponents.DotNetBar.Controls
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.WinForms.Helpers
Imports Microsoft.Office.Interop

Public Class LiveExcelExportControlPanel
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IExcelWriterClient

    ''' <summary>
    ''' Holds the caller's own list, not a copy, so grid edits, imports and removals change the
    ''' caller's list in place, and WriteValueToWorkbook reads that same list.
    ''' </summary>
    Private myListOfExportParameters As BindingList(Of ExcelExportParameter)
    ''' <summary>
    ''' Kept equal to myCarProjectItem.ExcelWorkbookName by the WorkbookPath setter, so a chosen
    ''' path is stored with the project item.
    ''' </summary>
    Private myWorkbookPath As String = ""
    Private myCarProjectItem As CarProjectItem

    ''' <summary>
    ''' Assigned once per instance and used for RegisterClient, AddControlToQuit and every parameter
    ''' write, so the writer can tell this panel's exports apart from any other client's.
    ''' </summary>
    Private myID As Guid = Guid.NewGuid

    ''' <summary>
    ''' Raised only for ParameterSelected and RuleSelected, which makes the Enabled bindings on the
    ''' two rule buttons re-read those properties.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Master source over the parameter list; its Current row decides which parameter's rules are
    ''' shown.
    ''' </summary>
    Private myMainBS As BindingSource
    ''' <summary>
    ''' Child source created from myMainBS with data member "ListOfRules", so it switches lists
    ''' whenever the current parameter changes.
    ''' </summary>
    Private myRulesBS As BindingSource

    ''' <summary>
    ''' Checked at the start of every message handler; it becomes True only after RegisterClient
    ''' succeeds, so messages that arrive earlier are ignored.
    ''' </summary>
    Private myIsExporting As Boolean = False
    Private myExcelApp As Excel.Application

    ''' <summary>
    ''' Bound to tb_WorkbookPath.Text with OnPropertyChanged, so typing in the box calls this setter
    ''' on each change.
    ''' </summary>
    Public Property WorkbookPath As String
        Get
            Return myWorkbookPath
        End Get
        Set(value As String)
            myWorkbookPath = value
            ' The setter uses myCarProjectItem, so it needs the constructor to have assigned that
            ' field first.
            myCarProjectItem.ExcelWorkbookName = value
        End Set
    End Property

    ''' <summary>
    ''' True when the master grid has a current row; bound to btn_AddRule.Enabled.
    ''' </summary>
    Public ReadOnly Property ParameterSelected As Boolean
        Get
            Return myMainBS.Current IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' True when the rules grid has a current row; bound to btn_RemoveSelectedRule.Enabled.
    ''' </summary>
    Public ReadOnly Property RuleSelected As Boolean
        Get
            Return myRulesBS.Current IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Both fields must be set before CommonConstructor runs, because it makes
    ''' myListOfExportParameters the grid data source and binds to WorkbookPath.
    ''' </summary>
    Public Sub New(aList As BindingList(Of ExcelExportParameter), aCarProjectItem As CarProjectItem)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        myCarProjectItem = aCarProjectItem
        ' Writes the field directly instead of using the property, so loading the path does not
        ' write it back into the project item.
        myWorkbookPath = aCarProjectItem.ExcelWorkbookName

        myListOfExportParameters = aList
        CommonConstructor()
    End Sub

    Private Sub CommonConstructor()

        ' These handlers are attached before the data sources are assigned below, because the
        ' columns are built only when DataSourceChanged fires.
        AddHandler dgv_ParameterList.DataSourceChanged, Sub() Me.AddColumns()
        AddHandler dgv_ParameterRules.DataSourceChanged, Sub() Me.AddRulesColumns()

        ' With automatic columns off, the grid shows only the columns built in AddColumns.
        dgv_ParameterList.AutoGenerateColumns = False
        dgv_ParameterList.RowHeadersVisible = False
        ' New rows come only from the add buttons, so the grid never shows a blank placeholder
        ' row.
        dgv_ParameterList.AllowUserToAddRows = False
        dgv_ParameterList.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        dgv_ParameterRules.AutoGenerateColumns = False
        dgv_ParameterRules.RowHeadersVisible = False
        dgv_ParameterRules.AllowUserToAddRows = False
        dgv_ParameterRules.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        myMainBS = New BindingSource
        myMainBS.DataSource = myListOfExportParameters

        dgv_ParameterList.DataSource = myMainBS

        AddHandler myMainBS.CurrentChanged, Sub() Me.HandleCurrentParameterChanged()

        ' Because this source is built on myMainBS and not on a fixed list, the rules grid follows
        ' the master selection without any extra code.
        myRulesBS = New BindingSource(myMainBS, "ListOfRules")
        dgv_ParameterRules.DataSource = myRulesBS
        AddHandler myRulesBS.CurrentChanged, Sub() Me.HandleCurrentRuleChanged()

        ' The binding writes from the text box to the property. This class raises no
        ' PropertyChanged for WorkbookPath, so code that sets the path must refresh the box
        ' itself, as the browse handler does.
        tb_WorkbookPath.DataBindings.Add(New Binding("Text", Me, "WorkbookPath", False, DataSourceUpdateMode.OnPropertyChanged))

        ' The button states refresh only when HandleCurrentParameterChanged or
        ' HandleCurrentRuleChanged raises PropertyChanged.
        btn_AddRule.DataBindings.Add(New Binding("Enabled", Me, "ParameterSelected", False, DataSourceUpdateMode.OnPropertyChanged))
        btn_RemoveSelectedRule.DataBindings.Add(New Binding("Enabled", Me, "RuleSelected", False, DataSourceUpdateMode.OnPropertyChanged))

        ' No export is running yet, so only Start is usable.
        btn_StopExport.Enabled = False
    End Sub

    ''' <summary>
    ''' Builds the rules grid columns each time its data source changes. Each combo column lists the
    ''' items returned by ToList for the enum type, shows their Value and stores their Key in the
    ''' bound property.
    ''' </summary>
    Private Sub AddRulesColumns()
        Dim lColDirection As New DataGridViewComboBoxExColumn()
        lColDirection.DataPropertyName = "DataEntryDirection"
        lColDirection.HeaderText = "Direction"
        lColDirection.DropDownStyle = ComboBoxStyle.DropDownList
        lColDirection.DataSource = GetType(ExcelExportParameter.eDataEntryDirection).ToList
        lColDirection.DisplayMember = "Value"
        lColDirection.ValueMember = "Key"

        Dim lColIncrementMode As New DataGridViewComboBoxExColumn()
        lColIncrementMode.DataPropertyName = "IncrementMode"
        lColIncrementMode.HeaderText = "Increment Mode"
        lColIncrementMode.DropDownStyle = ComboBoxStyle.DropDownList
        lColIncrementMode.DataSource = GetType(ExcelExportParameter.eIncrementMode).ToList
        lColIncrementMode.DisplayMember = "Value"
        lColIncrementMode.ValueMember = "Key"

        Dim lColIncrementScale As New DataGridViewIntegerInputColumn
        lColIncrementScale.DataPropertyName = "IncrementScale"
        lColIncrementScale.HeaderText = "Increment Scale"
        lColIncrementScale.ShowUpDown = False

        dgv_ParameterRules.Columns.Add(lColDirection)
        dgv_ParameterRules.Columns.Add(lColIncrementMode)
        dgv_ParameterRules.Columns.Add(lColIncrementScale)

    End Sub

    ''' <summary>
    ''' Builds the parameter grid columns. The ParameterName choices must match, character for
    ''' character, the ids the message handlers pass to WriteValueToWorkbook, because matching there
    ''' is by plain string equality.
    ''' </summary>
    Private Sub AddColumns()
        Dim lParameterName As New DataGridViewComboBoxExColumn()
        lParameterName.DataPropertyName = "ParameterName"
        lParameterName.HeaderText = "Parameter Name"
        lParameterName.DataSource = {
            "LapNumber",
            "LapTime",
            "ElapsedTime",
            "Driver",
            "S1", "S2", "S3", "S4", "S5", "S6", "S7", "S8", "S9", "S10", "S11", "S12",
            "Sp1", "Sp2", "Position", "Position In Class", "Track Status",
            "Driving time (current driver)", "Pit Stop Number",
            "In Driver", "Out Driver", "Pit Stop Lap Number", "Pit Stop Time", "[Lap]Pit Stop Time",
            "Time of Pit In", "[Lap]Time of Pit In", "Time of Pit Out", "[Lap]Time of Pit Out",
            "Fuel Only", "Stint Lap Number"}

        ' Free-text cell bound to the worksheet that receives this parameter's values.
        Dim lSheetName As New DataGridViewMaskedTextBoxAdvColumn
        lSheetName.DataPropertyName = "WorksheetName"
        lSheetName.HeaderText = "Worksheet Name"

        Dim lOffsetColumn As New DataGridViewIntegerInputColumn
        lOffsetColumn.DataPropertyName = "InitialOffsetColumn"
        lOffsetColumn.HeaderText = "Initial Offset (Column)"
        lOffsetColumn.ShowUpDown = False

        Dim lIncrementColumn As New DataGridViewIntegerInputColumn
        lIncrementColumn.DataPropertyName = "ColumnIncrement"
        lIncrementColumn.HeaderText = "Column Increment"
        lIncrementColumn.ShowUpDown = False

        Dim lIncrementModeColumn As New DataGridViewComboBoxExColumn()
        lIncrementModeColumn.DataPropertyName = "ColumnIncrementMode"
        lIncrementModeColumn.HeaderText = "Column Increment Mode"
        lIncrementModeColumn.DropDownStyle = ComboBoxStyle.DropDownList
        lIncrementModeColumn.DataSource = GetType(ExcelExportParameter.eIncrementMode).ToList
        lIncrementModeColumn.DisplayMember = "Value"
        lIncrementModeColumn.ValueMember = "Key"

        Dim lOffsetRow As New DataGridViewIntegerInputColumn
        lOffsetRow.DataPropertyName = "InitialOffsetRow"
        lOffsetRow.HeaderText = "Initial Offset (Row)"
        lOffsetRow.ShowUpDown = False

        Dim lIncrementRow As New DataGridViewIntegerInputColumn
        lIncrementRow.DataPropertyName = "RowIncrement"
        lIncrementRow.HeaderText = "Row Increment"
        lIncrementRow.ShowUpDown = False

        Dim lIncrementModeRow As New DataGridViewComboBoxExColumn()
        lIncrementModeRow.DataPropertyName = "RowIncrementMode"
        lIncrementModeRow.HeaderText = "Row Increment Mode"
        lIncrementModeRow.DropDownStyle = ComboBoxStyle.DropDownList
        lIncrementModeRow.DataSource = GetType(ExcelExportParameter.eIncrementMode).ToList
        lIncrementModeRow.DisplayMember = "Value"
        lIncrementModeRow.ValueMember = "Key"

        ' The column is given a Name as well as a DataPropertyName, and its paint handler shows a
        ' coloured state label in place of a bare tick.
        Dim lEnableCheckColumn As New DataGridViewCheckBoxXColumn
        lEnableCheckColumn.DataPropertyName = "Enabled"
        lEnableCheckColumn.Name = "Enabled"
        lEnableCheckColumn.HeaderText = "Enabled"
        AddHandler lEnableCheckColumn.BeforeCellPaint, AddressOf Me.HandleBeforeCellPaint_CheckBox

        ' The order of these Add calls sets the left-to-right column order in the grid.
        dgv_ParameterList.Columns.Add(lParameterName)
        dgv_ParameterList.Columns.Add(lSheetName)
        dgv_ParameterList.Columns.Add(lOffsetColumn)

        dgv_ParameterList.Columns.Add(lOffsetRow)

        dgv_ParameterList.Columns.Add(lEnableCheckColumn)

    End Sub

    ''' <summary>
    ''' Sets the column's label and colour from its current CheckState just before each cell is
    ''' painted: red "Disabled" when unchecked, green "Enabled" when checked, grey dashes for any
    ''' other state.
    ''' </summary>
    Private Sub HandleBeforeCellPaint_CheckBox(sender As Object, e As BeforeCellPaintEventArgs)
        Dim lChkColumn As DataGridViewCheckBoxXColumn = TryCast(sender, DataGridViewCheckBoxXColumn)
        If lChkColumn IsNot Nothing Then
            Select Case lChkColumn.CheckState
                Case CheckState.Unchecked
                    lChkColumn.Text = "Disabled"
                    lChkColumn.TextColor = Drawing.Color.Red
                Case CheckState.Checked
                    lChkColumn.Text = "Enabled"
                    lChkColumn.TextColor = Drawing.Color.Green
                Case Else
                    lChkColumn.Text = "----"
                    lChkColumn.TextColor = Color.DarkGray

            End Select
        End If

    End Sub

    ''' <summary>
    ''' Fired by myMainBS.CurrentChanged; raising the event makes btn_AddRule re-read
    ''' ParameterSelected.
    ''' </summary>
    Private Sub HandleCurrentParameterChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ParameterSelected"))
    End Sub

    ''' <summary>
    ''' Fired by myRulesBS.CurrentChanged, so btn_RemoveSelectedRule tracks whether a rule is
    ''' current.
    ''' </summary>
    Private Sub HandleCurrentRuleChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RuleSelected"))
    End Sub

    ''' <summary>
    ''' Sets the path through the property so the project item is updated too. It then calls
    ''' ReadValue on the text box's only binding, because nothing else pushes the new value into the
    ''' box.
    ''' </summary>
    Private Sub btn_SelectWorkbook_Click(sender As Object, e As EventArgs) Handles btn_SelectWorkbook.Click

        Dim lDialog As New OpenFileDialog

        If lDialog.ShowDialog = DialogResult.OK Then
            WorkbookPath = lDialog.FileName
            tb_WorkbookPath.DataBindings.Item(0).ReadValue()
        End If

    End Sub

    Private Sub btn_StartExport_Click(sender As Object, e As EventArgs) Handles btn_StartExport.Click

        ' Rejects an empty path or a file that is not on disk before anything is registered with
        ' the writer.
        If WorkbookPath = "" Or Not IO.File.Exists(WorkbookPath) Then
            MessageBox.Show("Please select a valid Excel workbook before starting the export")
            Exit Sub
        End If

        ' The UI is locked and myIsExporting set only when registration returns True. On False the
        ' panel stays editable and incoming messages keep being ignored.
        If LiveExcelExportWriter.Instance.RegisterClient(Me, myID, WorkbookPath, True, False, String.Empty) Then
            myIsExporting = True
            dgv_ParameterList.Enabled = False
            btn_StartExport.Enabled = False
            btn_StopExport.Enabled = True
            btn_AddParameter.Enabled = False
            btn_RemoveParameter.Enabled = False
            tb_WorkbookPath.Enabled = False
            btn_SelectWorkbook.Enabled = False
            dgv_ParameterRules.Enabled = False
            btn_AddRule.Enabled = False
            btn_RemoveSelectedRule.Enabled = False
        End If

    End Sub

    Private Sub btn_StopExport_Click(sender As Object, e As EventArgs) Handles btn_StopExport.Click
        StopLiveExport()
    End Sub

    ''' <summary>
    ''' Public so the workbook-closed callback and outside callers can stop the export. It unlocks
    ''' every control and then passes this panel's id to the writer's AddControlToQuit.
    ''' </summary>
    Public Sub StopLiveExport()

        myIsExporting = False
        dgv_ParameterList.Enabled = True
        btn_StartExport.Enabled = True
        btn_StopExport.Enabled = False
        btn_AddParameter.Enabled = True
        btn_RemoveParameter.Enabled = True
        tb_WorkbookPath.Enabled = True
        btn_SelectWorkbook.Enabled = True
        dgv_ParameterRules.Enabled = True
        ' The rule buttons are restored from the current selection rather than set to True, which
        ' matches what their bindings would show.
        btn_AddRule.Enabled = ParameterSelected
        btn_RemoveSelectedRule.Enabled = RuleSelected


        LiveExcelExportWriter.Instance.AddControlToQuit(myID)

    End Sub

    ''' <summary>
    ''' Detaches both sources from the parameter list, so the grids no longer display or edit it.
    ''' </summary>
    Public Sub CloseControlPanel()
        myMainBS.DataSource = Nothing
        myRulesBS.DataSource = Nothing
    End Sub

    ''' <summary>
    ''' Signature used to re-enter HandleWorkbookClosedError on the UI thread.
    ''' </summary>
    Private Delegate Sub HandleWorkbookClosedErrorDelegate(aUserAlreadyWarned As Boolean)

    ''' <summary>
    ''' Passes one value to every enabled parameter whose ParameterName equals aMessageID. No match
    ''' means nothing is written, and two matching parameters both write. Callers pass numbers as
    ''' aMessageValue, and VB converts them to String implicitly. The path and id are passed so each
    ''' parameter can reach the right workbook through the writer.
    ''' </summary>
    Public Sub WriteValueToWorkbook(aLapNumber As Integer, aStintNumber As Integer,
                                    aStintLapNumber As Integer, aMessageValue As String,
                                    aMessageID As String)
        For Each lParam In myListOfExportParameters
            If lParam.ParameterName = aMessageID AndAlso lParam.Enabled Then
                lParam.WriteValueToWorksheet(aLapNumber, aStintNumber, aStintLapNumber, aMessageValue,
                                             WorkbookPath, myID)
            End If
        Next
    End Sub

    ''' <summary>
    ''' May run on a thread other than the UI thread. In that case it calls itself synchronously
    ''' through Invoke, and the second call takes the Else branch. aUserAlreadyWarned suppresses the
    ''' message box but not the stop.
    ''' </summary>
    Public Sub HandleWorkbookClosedError(aUserAlreadyWarned As Boolean) Implements IExcelWriterClient.HandleWorkbookClosedError
        If Me.InvokeRequired Then
            Dim d As New HandleWorkbookClosedErrorDelegate(AddressOf HandleWorkbookClosedError)
            Me.Invoke(d, aUserAlreadyWarned)
        Else
            If Not aUserAlreadyWarned Then
                MessageBox.Show("The workbook " & WorkbookPath &
                                " is no longer open.  The export to this workbook has been stopped.")
            End If
            StopLiveExport()
        End If
    End Sub

    ''' <summary>
    ''' Each call passes the lap, stint and stint-lap numbers as the position arguments and pairs
    ''' one field of the message with its grid id.
    ''' </summary>
    Public Sub HandleLapUIMessage(aMessage As Core.Definitions.UIUpdate.Implementations.Messages.LapUIUpdateMessage)
        If myIsExporting Then
            WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                 aMessage.LapNumber, "LapNumber")
            WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                 aMessage.ElapsedTime, "ElapsedTime")
            WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                 aMessage.Laptime, "LapTime")

            WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                 aMessage.DriverName, "Driver")
            WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                 BrivoVik.Core.Definitions.TrackStatusHelpers.GetTrackStatusAsString(aMessage.TrackStatus), "Track Status")

            WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                 aMessage.Position, "Position")
            WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                 aMessage.PositionInClass, "Position In Class")
            ' Negative values and Double.MaxValue are skipped, so no placeholder driving time is
            ' written.
            If aMessage.DrivingTimeforCurrentDriverAtEndOfLap >= 0 AndAlso
                    Not aMessage.DrivingTimeforCurrentDriverAtEndOfLap = Double.MaxValue Then
                WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                     aMessage.DrivingTimeforCurrentDriverAtEndOfLap, "Driving time (current driver)")
            End If
            ' A negative stint lap number is not written, although it is still passed as a
            ' position argument in the calls above.
            If aMessage.StintLapNumber >= 0 Then
                WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                     aMessage.StintLapNumber, "Stint Lap Number")
            End If
        End If
    End Sub

    ''' <summary>
    ''' SectorIndex counts from zero. Because + binds tighter than &amp;, index 2 gives "S" &amp; 3
    ''' = "S3", which matches the grid choices S1 to S12.
    ''' </summary>
    Public Sub HandleSectorUIMessage(aMessage As Core.Definitions.UIUpdate.Implementations.Messages.SectorUIUpdateMessage)
        If myIsExporting Then
            ' The lap number is written again when the first sector of a lap arrives, so it is
            ' available before the lap message for that lap.
            If aMessage.SectorIndex = 0 Then
                WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                     aMessage.LapNumber, "LapNumber")
            End If
            WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                 aMessage.SectorTime, "S" & aMessage.SectorIndex + 1)
            WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                 BrivoVik.Core.Definitions.TrackStatusHelpers.GetTrackStatusAsString(aMessage.TrackStatus), "Track Status")
        End If
    End Sub

    ''' <summary>
    ''' Same zero-based mapping as sectors: TrapIndex 1 gives "Sp2".
    ''' </summary>
    Public Sub HandleSpeedTrapUIMessage(aMessage As Core.Definitions.UIUpdate.Implementations.Messages.SpeedTrapUIUpdateMessage)
        If myIsExporting Then
            WriteValueToWorkbook(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber,
                                 aMessage.TrapSpeed, "Sp" & aMessage.TrapIndex + 1)
        End If
    End Sub

    ''' <summary>
    ''' myIsExporting is checked inside each case, so every message type is ignored while no export
    ''' is running.
    ''' </summary>
    Public Sub HandlePitStopUIMessage(aMessage As Core.Definitions.UIUpdate.Implementations.Messages.PitstopUIUpdateMessage)

        Select Case aMessage.MessageType
            ' Most writes here use PitStopIndex as the first position argument in place of a lap
            ' number, so they are indexed by stop. The "[Lap]" ids instead pass a real lap number:
            ' PitOutLapNumber for stop time and pit-out time, and LapNumber for pit-in time.
            Case Core.Definitions.UIUpdate.Implementations.Messages.PitstopUIUpdateMessage.PitStopMessageType.NewStop
                If myIsExporting Then
                    WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.PitStopIndex, "Pit Stop Number")
                    WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.InDriverName, "In Driver")
                    WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.OutDriverName, "Out Driver")
                    WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.LapNumber, "Pit Stop Lap Number")

                    'write into correct lap number in current stint/total race and in new format to fetch values as [Lap]{column name} in worksheets
                    WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.StopTime, "Pit Stop Time")
                    WriteValueToWorkbook(aMessage.PitOutLapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.StopTime, "[Lap]Pit Stop Time")

                    WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.PitInSessionTime, "Time of Pit In")
                    WriteValueToWorkbook(aMessage.LapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.PitInSessionTime, "[Lap]Time of Pit In")
                    WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.PitOutSessionTime, "Time of Pit Out")
                    WriteValueToWorkbook(aMessage.PitOutLapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.PitOutSessionTime, "[Lap]Time of Pit Out")
                    ' The "Fuel Only" parameter receives a text label, either "Fuel Only" or "Fuel
                    ' & Tyres", not a flag.
                    If aMessage.IsFuelOnly Then
                        WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex,
                                             aMessage.StintLapNumberOfPitIn, "Fuel Only", "Fuel Only")
                    Else
                        WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex,
                                             aMessage.StintLapNumberOfPitIn, "Fuel & Tyres", "Fuel Only")
                    End If
                End If
            ' Repeats only the fuel-only write with the same position arguments as NewStop, so it
            ' addresses the same stop again with the new label.
            Case Core.Definitions.UIUpdate.Implementations.Messages.PitstopUIUpdateMessage.PitStopMessageType.UpdateFuelOnly
                If myIsExporting Then
                    If aMessage.IsFuelOnly Then
                        WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex,
                                             aMessage.StintLapNumberOfPitIn, "Fuel Only", "Fuel Only")
                    Else
                        WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex,
                                             aMessage.StintLapNumberOfPitIn, "Fuel & Tyres", "Fuel Only")
                    End If
                End If
            ' Rewrites just the out-driver value for the stop identified by PitStopIndex.
            Case Core.Definitions.UIUpdate.Implementations.Messages.PitstopUIUpdateMessage.PitStopMessageType.UpdateOutDriver
                If myIsExporting Then
                    WriteValueToWorkbook(aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn,
                                         aMessage.OutDriverName, "Out Driver")
                End If
        End Select

    End Sub

    ''' <summary>
    ''' The BindingList raises its change event, so the new parameter appears in the grid without a
    ''' refresh.
    ''' </summary>
    Private Sub btn_AddParameter_Click(sender As Object, e As EventArgs) Handles btn_AddParameter.Click
        myListOfExportParameters.Add(New ExcelExportParameter(True))
    End Sub

    Private Sub btn_RemoveParameter_Click(sender As Object, e As EventArgs) Handles btn_RemoveParameter.Click
        If dgv_ParameterList.SelectedRows IsNot Nothing AndAlso dgv_ParameterList.SelectedRows.Count > 0 Then
            ' Removes the rows by their grid index, working from the last entry of the selection
            ' back to the first.
            For i As Integer = dgv_ParameterList.SelectedRows.Count - 1 To 0 Step -1
                myListOfExportParameters.RemoveAt(dgv_ParameterList.SelectedRows(i).Index)
            Next
        ElseIf dgv_ParameterList.SelectedCells IsNot Nothing AndAlso dgv_ParameterList.SelectedCells.Count > 0 Then
            ' When only cells are selected, each distinct row is collected once. The rows are
            ' removed from the highest index down, so earlier removals do not shift rows still
            ' waiting to be removed. For example, cells in rows 3, 1 and 3 give [1, 3], which
            ' removes row 3 and then row 1.
            Dim lSelectedRowIndexes As New List(Of Integer)
            For i As Integer = 0 To dgv_ParameterList.SelectedCells.Count - 1
                Dim lRow As Integer = dgv_ParameterList.SelectedCells(i).RowIndex
                If Not lSelectedRowIndexes.Contains(lRow) Then lSelectedRowIndexes.Add(lRow)
            Next
            lSelectedRowIndexes.Sort()
            For i = lSelectedRowIndexes.Count - 1 To 0 Step -1
                myListOfExportParameters.RemoveAt(lSelectedRowIndexes(i))
            Next
        End If
    End Sub

    Private Sub btn_ImportSettings_Click(sender As Object, e As EventArgs) Handles btn_ImportSettings.Click
        Dim lPath As String = FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest(
                "HH Live Excel Export Config (*.lec)|*.lec", "")
        ' An empty path from the dialog helper skips the import entirely.
        If lPath <> "" Then
            Try
                Dim lSaveList As SaveList = XMLHelperFunctions.Deserialize(Of SaveList)(lPath)
                If lSaveList IsNot Nothing Then
                    ' Clears and refills the existing list rather than replacing it, so the grids
                    ' and the caller keep working with the same list object.
                    myListOfExportParameters.Clear()
                    For Each lParam In lSaveList.ListOfParameters
                        myListOfExportParameters.Add(lParam)
                    Next
                    MessageBox.Show("Configuration successfully imported")
                End If
            Catch lEX As Exception
                'ignore error and do not update the list
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Root object written to and read from the .lec file; the parameter list is its only content.
    ''' </summary>
    Public Class SaveList
        Public Sub New()

        End Sub

        Public Property ListOfParameters As New BindingList(Of ExcelExportParameter)

    End Class

    Private Sub btn_ExportSettings_Click(sender As Object, e As EventArgs) Handles btn_ExportSettings.Click
        Dim lPath As String = FileHelperFunctionsWinForms.GetSaveFilePath(
                "HH Live Excel Export Config (*.lec)|*.lec", ".lec", "")
        If lPath <> "" Then
            ' Copies the current parameters into a fresh wrapper; only the wrapper is new, not the
            ' parameters themselves.
            Dim lSaveList As New SaveList
            For Each lParam In myListOfExportParameters
                lSaveList.ListOfParameters.Add(lParam)
            Next
            Try
                XMLHelperFunctions.Serialize(Of SaveList)(lSaveList, lPath)
                MessageBox.Show("Configuration successfully exported")
            Catch lEX As Exception
                MessageBox.Show("Error saving the live Excel export configuration")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds a rule to the current parameter's ListOfRules. Because myRulesBS is bound to that list,
    ''' the new rule appears in the rules grid.
    ''' </summary>
    Private Sub btn_AddRule_Click(sender As Object, e As EventArgs) Handles btn_AddRule.Click
        If myMainBS.Current IsNot Nothing Then
            Dim lCurrentParameyer As ExcelExportParameter = TryCast(myMainBS.Current, ExcelExportParameter)
            If lCurrentParameyer IsNot Nothing Then
                lCurrentParameyer.ListOfRules.AddNew()
            End If
        End If
    End Sub

    ''' <summary>
    ''' RemoveCurrent on the child source removes the rule from the selected parameter's
    ''' ListOfRules.
    ''' </summary>
    Private Sub btn_RemoveSelectedRule_Click(sender As Object, e As EventArgs) Handles btn_RemoveSelectedRule.Click
        If myRulesBS.Current IsNot Nothing Then
            myRulesBS.RemoveCurrent()
        End If
    End Sub

End Class
