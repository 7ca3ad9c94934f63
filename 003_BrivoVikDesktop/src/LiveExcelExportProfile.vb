Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports Excel = Microsoft.Office.Interop.Excel
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.WinFormsControls.Workbook
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.Worksheet

''' <summary>
''' Opt-in JSON serialization means only members marked JsonProperty are saved by Save and read back
''' by Load: the workbook path, template sheet name, both VBA function names, the parameter list and
''' the auto-worksheet flag; the control name and all runtime caches are never persisted.
''' </summary>
<JsonObject(MemberSerialization:=MemberSerialization.OptIn)>
Public Class LiveExcelExportProfile
    Inherits UserControl
    Implements INotifyPropertyChanged
    Implements IWorksheetControlInternal
    Implements IProjectObject
    Implements IUIUpdateControl
    Implements IExcelWriterClient
#Region "Fields"

    ''' <summary>
    ''' Binding source over myListOfExportParameters that feeds the parameter grid; its Current item
    ''' is the selected parameter, which drives ParameterSelected and the rule grid.
    ''' </summary>
    Private myMainBS As BindingSource

    ''' <summary>
    ''' Child binding source built on myMainBS with the "ListOfRules" member, so the rule grid
    ''' always shows the rules of whichever parameter is current in the parameter grid.
    ''' </summary>
    Private myRulesBS As BindingSource

    ''' <summary>
    ''' Defines the list of all parameters that the user is trying to export in live.  This includes the lap number and the lap time.
    ''' </summary>
    ''' <remarks></remarks>
    Private myListOfExportParameters As New BindingList(Of ExcelExportProfileParameter)

    ''' <summary>
    ''' Defines the workbook that this profile is live exporting to.
    ''' </summary>
    ''' <remarks></remarks>
    Private myWorkbookPath As String = ""

    ''' <summary>
    ''' Defines a unique identifier used as an Internal Id
    ''' </summary>
    ''' <remarks></remarks>
    Private myID As Guid = Guid.NewGuid

    ''' <summary>
    ''' Name of the worksheet that is copied to create a per-session sheet when auto-worksheet mode
    ''' is on; Start refuses to run in that mode while this is blank after trimming.
    ''' </summary>
    Private myTemplateWorksheetName As String = ""
    ''' <summary>
    ''' Name of a VBA function handed to the copy-worksheet element so it can run after a new
    ''' session sheet is made from the template.
    ''' </summary>
    Private myVBAFunctionToCallAfterNewWorksheetIsCreated As String = ""
    ''' <summary>
    ''' Name of a VBA function handed to every parameter write so it can run after a cell value is
    ''' written.
    ''' </summary>
    Private myVBAFunctionToCallAfterACellHasBeenWrittenTo As String = ""
    ''' <summary>
    ''' When true, each new session name (from a session status message) causes the template sheet
    ''' to be copied under that name while exporting.
    ''' </summary>
    Private myAutoWorksheetEnabled As Boolean = False

    ' These variables are specifically used when exporting lap numbers, out / in lap times, pit stop numbers, and pit stop times.
    ' This information is all related, but is discovered when handling the lap message, not the out lap / pit out / pit in messages.
    ' But, it must be exported against particular lap and pit stop numbers.
    ' To handle this, the above information is caches until the pit out / in / lap numbers are known and handled.
    ' Note that only one variable is required for x after lap y.

    ''' <summary>
    ''' Provides a cached value for the lap numeric tags so that they can be recorded when the lap number is known.
    ''' </summary>
    ''' <remarks></remarks>
    Private myListOfLapNumericTagItemDefinitions As List(Of PlugInFramework.LapNumericTagItemDefinition)

    ''' <summary>
    ''' Stores the leader's out lap time after the car has started their out lap.
    ''' </summary>
    ''' <remarks></remarks>
    Private myDictOfLeaderLapTime As New Dictionary(Of Integer, Double)

    ''' <summary>
    ''' Per-category lap times of the class leader: outer key is the category string stored in
    ''' myEntryList, inner key is the lap number, value is the lap time in seconds. Inner
    ''' dictionaries are created by HandleCarUIUpdateMessage when a car's category is recorded.
    ''' </summary>
    Private myDictOfDictOfLeaderLapTime As New Dictionary(Of String, Dictionary(Of Integer, Double))

    ''' <summary>
    ''' Maps a lap's Guid to its lap, stint and stint-lap numbers, filled by lap and sector
    ''' messages, so numeric tag messages that only carry a lap ID can still be written against the
    ''' right lap.
    ''' </summary>
    Private myDictOfLapIds As New Dictionary(Of Guid, LapNumberInfo)

    ''' <summary>
    ''' Keeps track of what lap number a lap id is for
    ''' <para>Key = CarID | LapNumber, Value = LapId</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private myDictOfLapStintInfo As New Dictionary(Of String, LapNumberInfo)

    ''' <summary>
    ''' Provides a dictionary which is used to switch out a cars classification letter for the overall leader classification 
    ''' So that if the entry list format for a dict position is "GT 1", then it will be replaced with the letter "A"
    ''' </summary>
    ''' <remarks></remarks>
    Private myEntryList As New Dictionary(Of String, String)

    ''' <summary>
    ''' Provides the overall leader ID
    ''' </summary>
    ''' <remarks></remarks>
    Private myOverallLeader As String = ""

    ''' <summary>
    ''' Provides the id for the class leader, by class letter
    ''' </summary>
    ''' <remarks></remarks>
    Private myDictOfCategoryLeader As New Dictionary(Of String, String)

    ''' <summary>
    ''' Stores the length of the session.
    ''' </summary>
    ''' <remarks></remarks>
    Private mySessionLength As Double = -1

    ''' <summary>
    ''' Stores the UTC offset for the session
    ''' </summary>
    ''' <remarks></remarks>
    Private myUTCOffset As Double = 0

    ''' <summary>
    ''' Provides a list of the default parameters that can be imported, including NTS's
    ''' </summary>
    ''' <remarks></remarks>
    Private myDefaultExportParameters As New List(Of String) From {"LapNumber", "LapTime", "Lap Time [mm:ss.ddd]", "ElapsedTime", "Elapsed Time [hh:mm:ss.ddd]", "Time Of Day [hh:mm:ss.ddd]", "Driver", "S1", "S2", "S3", "S4", "S5", "S6", "S7", "S8", "S9", "S10", "S11", "S12", "S13", "Sp1", "Sp2", "Position", "Position In Class", "Track Status", "Track Zones Status", "Track Limits", "Driving time (current driver)", "Pit Stop Number", "[Lap]Pit Stop Number", "In Driver", "Out Driver", "Pit Stop Lap Number", "Pit Stop Time", "[Lap]Pit Stop Time", "[Lap]Pit Stop Time [mm:ss.ddd]", "Time of Pit In", "[Lap]Time of Pit In", "[Lap]Time of Pit In [hh:mm:ss.ddd]", "Time of Pit Out", "[Lap]Time of Pit Out", "[Lap]Time of Pit Out [hh:mm:ss.ddd]", "[Lap]Time of Pit Out Remaining", "[Lap]Time of Pit Out Remaining [hh:mm:ss.ddd]", "[Lap]Pit Bit", "In Lap Time [mm:ss.ddd]", "Out Lap Time [mm:ss.ddd]", "Fuel Only", "Stint Lap Number", "Stint Length", "Stint Number", "Number Of Cars Passed", "Number Of Cars Passed By", "Gap To Car Ahead", "Gap To Car Behind", "Gap To Class Leader", "Gap To Class Leader [mm:ss.ddd]", "Gap To Overall Leader", "Gap To Overall Leader [mm:ss.ddd]", "Moving Average Lap Time", "Moving Average Lap Time [mm:ss.ddd]", "Safety Car Lap Time [mm:ss.ddd]", "Estimated Total # of Laps In Race", "Leader Lap Time", "Class Leader Lap Time", "Track Gap To Leader Behind", "Track Gap To Leader Ahead", "Track Gap To Cat. Leader Behind", "Track Gap To Cat. Leader Ahead", "Joker Lap", "Air Temperature", "Track Temperature", "Air Pressure", "Humidity", "Wind Direction", "Wind Speed", "Session Time Remaining", "Session Time Remaining [hh:mm:ss.ddd]"}
#End Region

    ''' <summary>
    ''' Raised by the property setters and by the selection handlers; the control bindings created
    ''' in CommonConstructor listen to it to refresh text boxes, the check box and the rule buttons'
    ''' Enabled state.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region "Properties"

    ''' <summary>
    ''' Provides the path of the workbook this profile has been configured to export to.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <JsonProperty()> Public Property WorkbookPath() As String
        Get
            Return myWorkbookPath
        End Get
        Set(_Value As String)
            ' Equal values return early so no PropertyChanged is raised and the bound text box
            ' does not loop back into the setter.
            If _Value = myWorkbookPath Then Exit Property

            If myWorkbookPath = _Value Then Exit Property

            myWorkbookPath = _Value

            ' Notifying under the exact property name lets the binding on tb_WorkbookPath pick up
            ' the new path, for example after the file dialog or Load sets it.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WorkbookPath"))
        End Set
    End Property

    <JsonProperty()> Public Property TemplateWorksheetName As String
        Get
            Return myTemplateWorksheetName
        End Get
        Set(_Value As String)
            ' Same early-exit and notify pattern as WorkbookPath; the bound tb_TemplateName
            ' updates from the PropertyChanged event.
            If _Value = myTemplateWorksheetName Then Exit Property

            myTemplateWorksheetName = _Value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TemplateWorksheetName"))
        End Set
    End Property

    <JsonProperty()> Public Property VBAFunctionToCallAfterNewWorksheetIsCreated As String
        Get
            Return myVBAFunctionToCallAfterNewWorksheetIsCreated
        End Get
        Set(_Value As String)
            ' Early exit on an unchanged name keeps the two-way text box binding from raising
            ' redundant change events.
            If _Value = myVBAFunctionToCallAfterNewWorksheetIsCreated Then Exit Property

            myVBAFunctionToCallAfterNewWorksheetIsCreated = _Value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("VBAFunctionToCallAfterNewWorksheetIsCreated"))
        End Set
    End Property

    <JsonProperty()> Public Property VBAFunctionToCallAfterACellHasBeenWrittenTo As String
        Get
            Return myVBAFunctionToCallAfterACellHasBeenWrittenTo
        End Get
        Set(_Value As String)
            ' Early exit on an unchanged name keeps the two-way text box binding from raising
            ' redundant change events.
            If _Value = myVBAFunctionToCallAfterACellHasBeenWrittenTo Then Exit Property

            myVBAFunctionToCallAfterACellHasBeenWrittenTo = _Value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("VBAFunctionToCallAfterACellHasBeenWrittenTo"))
        End Set
    End Property

    ''' <summary>
    ''' Provides a list of all parameters which are to be exported.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <JsonProperty()> Public Property ListOfExportParameters As BindingList(Of ExcelExportProfileParameter)
        Get
            Return myListOfExportParameters
        End Get
        Set(_Value As BindingList(Of ExcelExportProfileParameter))
            ' Assigning a different list here raises no PropertyChanged and myMainBS keeps the
            ' list it was given in CommonConstructor; Load therefore appends into the existing
            ' list instead of assigning a new one.
            If _Value Is myListOfExportParameters Then Exit Property

            myListOfExportParameters = _Value
        End Set
    End Property

    <JsonProperty()> Public Property AutoWorksheetEnabled() As Boolean
        Get
            Return myAutoWorksheetEnabled
        End Get
        Set(_Value As Boolean)
            ' Bound two-way to chb_AutoSheetEnabled, so the early exit stops the check box and
            ' property from re-triggering each other.
            If myAutoWorksheetEnabled = _Value Then Exit Property

            myAutoWorksheetEnabled = _Value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AutoWorksheetEnabled"))

        End Set
    End Property

    ''' <summary>
    ''' Shadows Control.Name so that a rename through IProjectObject raises WorksheetNameChanged;
    ''' WorksheetName also routes through here.
    ''' </summary>
    Public Overloads Property Name() As String Implements IProjectObject.Name
        Get
            Return MyBase.Name
        End Get
        Set(_Value As String)
            If _Value = Name Then Exit Property

            ' The event fires only when the underlying control name really changes, after
            ' MyBase.Name has been updated, so handlers read the new name.
            If MyBase.Name <> _Value Then
                MyBase.Name = _Value

                RaiseEvent WorksheetNameChanged(Me, MyBase.Name)
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when the parameter grid has a current row; bound to btn_AddRule.Enabled and refreshed
    ''' through HandleCurrentParameterChanged.
    ''' </summary>
    Public ReadOnly Property ParameterSelected As Boolean
        Get
            Return myMainBS.Current IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' True when the rule grid has a current row; bound to btn_RemoveSelectedRule.Enabled and
    ''' refreshed through HandleCurrentRuleChanged.
    ''' </summary>
    Public ReadOnly Property RuleSelected As Boolean
        Get
            Return myRulesBS.Current IsNot Nothing
        End Get
    End Property

#End Region

#Region "Private Methods"


    ''' <summary>
    ''' The supplied lap numeric tag definitions become extra parameter names in the grid's
    ''' drop-down and are looked up by tag type ID when numeric tag messages arrive.
    ''' </summary>
    Public Sub New(ByVal aListOfLapNumericTagItemDefinitions As List(Of PlugInFramework.LapNumericTagItemDefinition))

        InitializeComponent()

        ' A null list is replaced by an empty one, so AddColumns and HandleLapNumericTagMessage
        ' can use Count and FirstOrDefault without null checks.
        If aListOfLapNumericTagItemDefinitions Is Nothing Then
            myListOfLapNumericTagItemDefinitions = New List(Of PlugInFramework.LapNumericTagItemDefinition)
        Else
            myListOfLapNumericTagItemDefinitions = aListOfLapNumericTagItemDefinitions
        End If

        ' Runs after the tag list is set because CommonConstructor binds the grids, which triggers
        ' AddColumns, and AddColumns reads that list.
        CommonConstructor()

        ' Fills the hosting worksheet area.
        Me.Dock = DockStyle.Fill

    End Sub

    ''' <summary>
    ''' Provides the constructor logic that is always shared by all of the methods.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CommonConstructor()

        ' Configure the user interface.
        AddHandler dgv_ParameterList.DataSourceChanged, AddressOf AddColumns

        ' Columns are added when each grid receives its data source, so these handlers must be
        ' attached before DataSource is assigned below or the grids would stay without columns.
        AddHandler dgv_ParameterRules.DataSourceChanged, AddressOf AddRulesColumns

        ' Auto-generation is off so only the hand-built columns from AddColumns appear; user row
        ' adding is off because new parameters are created with btn_AddParameter.
        dgv_ParameterList.AutoGenerateColumns = False
        dgv_ParameterList.RowHeadersVisible = False
        dgv_ParameterList.AllowUserToAddRows = False
        dgv_ParameterList.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        dgv_ParameterRules.AutoGenerateColumns = False
        dgv_ParameterRules.RowHeadersVisible = False
        dgv_ParameterRules.AllowUserToAddRows = False
        dgv_ParameterRules.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' The binding source wraps the same BindingList instance that WriteValueToWorkbook
        ' iterates, so rows added or removed in the grid change what gets exported.
        myMainBS = New BindingSource
        myMainBS.DataSource = Me.myListOfExportParameters

        Me.dgv_ParameterList.DataSource = myMainBS


        ' Selection changes in the parameter grid re-raise ParameterSelected so the add-rule
        ' button enables or disables itself.
        AddHandler myMainBS.CurrentChanged, AddressOf HandleCurrentParameterChanged


        ' Because this source is chained to myMainBS with a data member, changing the current
        ' parameter automatically swaps the rule list shown in dgv_ParameterRules.
        myRulesBS = New BindingSource(myMainBS, "ListOfRules")

        Me.dgv_ParameterRules.DataSource = myRulesBS

        AddHandler myRulesBS.CurrentChanged, AddressOf HandleCurrentRuleChanged


        ' OnPropertyChanged makes every keystroke in the text box write straight into
        ' WorkbookPath; the PropertyChanged events raised by the setters carry changes the other
        ' way.
        tb_WorkbookPath.DataBindings.Add(New Binding("Text", Me, "WorkbookPath", False, DataSourceUpdateMode.OnPropertyChanged))
        ' Enabled is bound to the read-only selection properties, so these buttons follow
        ' selection without explicit Enabled assignments outside of start and stop.
        btn_AddRule.DataBindings.Add(New Binding("Enabled", Me, "ParameterSelected", False, DataSourceUpdateMode.OnPropertyChanged))
        btn_RemoveSelectedRule.DataBindings.Add(New Binding("Enabled", Me, "RuleSelected", False, DataSourceUpdateMode.OnPropertyChanged))


        ' Two-way bindings for the auto-worksheet settings; each uses the same OnPropertyChanged
        ' mode so the properties hold the latest UI values when Start is pressed.
        chb_AutoSheetEnabled.DataBindings.Add(New Binding("Checked", Me, "AutoWorksheetEnabled", False, DataSourceUpdateMode.OnPropertyChanged))
        tb_TemplateName.DataBindings.Add(New Binding("Text", Me, "TemplateWorksheetName", False, DataSourceUpdateMode.OnPropertyChanged))
        tb_VBANewWorksheetFunction.DataBindings.Add(New Binding("Text", Me, "VBAFunctionToCallAfterNewWorksheetIsCreated", False, DataSourceUpdateMode.OnPropertyChanged))
        tb_VBAValueWrittenFunction.DataBindings.Add(New Binding("Text", Me, "VBAFunctionToCallAfterACellHasBeenWrittenTo", False, DataSourceUpdateMode.OnPropertyChanged))

        ' A new profile is not exporting, so only Start is usable until RegisterClient succeeds.
        Me.btn_StopExport.Enabled = False
        Me.btn_RefreshAllData.Enabled = False


        ' Appends "NTS1" to "NTSn" for the configured option count, matching the names
        ' HandleSectorUIMessage builds for NTS sector times; a count of zero or less adds none.
        For i = 1 To UserOptions.GetInstance.LiveExcelExportAddNTSOptions
            myDefaultExportParameters.Add("NTS" & i.ToString)
        Next

    End Sub

    ''' <summary>
    ''' Builds the three rule grid columns (direction, increment mode, increment scale) when the
    ''' rule grid gets its data source.
    ''' </summary>
    Private Sub AddRulesColumns()
        Dim col_DataDirection As New DevComponents.DotNetBar.Controls.DataGridViewComboBoxExColumn
        col_DataDirection.DataPropertyName = "DataEntryDirection"
        col_DataDirection.HeaderText = "Direction"
        col_DataDirection.DropDownStyle = ComboBoxStyle.DropDownList

        ' The enum's ToList extension supplies items with Key and Value members; Key is stored in
        ' the rule's property and Value is what the user sees in the drop-down.
        col_DataDirection.DataSource = GetType(ExcelExportParameter.eDataEntryDirection).ToList
        col_DataDirection.DisplayMember = "Value"
        col_DataDirection.ValueMember = "Key"

        Dim col_IncrementMode As New DevComponents.DotNetBar.Controls.DataGridViewComboBoxExColumn
        col_IncrementMode.DataPropertyName = "IncrementMode"
        col_IncrementMode.HeaderText = "Increment Mode"
        col_IncrementMode.DropDownStyle = ComboBoxStyle.DropDownList

        col_IncrementMode.DataSource = GetType(ExcelExportParameter.eIncrementMode).ToList
        col_IncrementMode.DisplayMember = "Value"
        col_IncrementMode.ValueMember = "Key"

        ' Integer input without spin buttons; the typed number is written to the rule's
        ' IncrementScale.
        Dim col_IncrementScale As New DevComponents.DotNetBar.Controls.DataGridViewIntegerInputColumn
        col_IncrementScale.DataPropertyName = "IncrementScale"
        col_IncrementScale.HeaderText = "Increment Scale"
        col_IncrementScale.ShowUpDown = False


        dgv_ParameterRules.Columns.Add(col_DataDirection)
        dgv_ParameterRules.Columns.Add(col_IncrementMode)

        dgv_ParameterRules.Columns.Add(col_IncrementScale)


    End Sub

    ''' <summary>
    ''' Builds the parameter grid columns when its data source is set. The parameter-name drop-down
    ''' offers the built-in names plus NTS names and the lap numeric tag display names, and the
    ''' chosen text must equal a message ID string for values to be exported.
    ''' </summary>
    Private Sub AddColumns()

        Dim col_ItemID As New DevComponents.DotNetBar.Controls.DataGridViewMaskedTextBoxAdvColumn
        col_ItemID.DataPropertyName = "ItemID"
        col_ItemID.HeaderText = "Car #"

        Dim col_ParameterName As New DevComponents.DotNetBar.Controls.DataGridViewComboBoxExColumn
        col_ParameterName.DataPropertyName = "ParameterName"
        col_ParameterName.HeaderText = "Parameter Name"
        ' Tag display names are appended to the shared default list, so a tag's DisplayName
        ' becomes a selectable parameter name and the same string is later used as the message ID
        ' in HandleLapNumericTagMessage.
        If myListOfLapNumericTagItemDefinitions.Count > 0 Then
            myDefaultExportParameters.AddRange(myListOfLapNumericTagItemDefinitions.Select(Function(x) x.DisplayName))
        End If
        col_ParameterName.DataSource = myDefaultExportParameters

        Dim col_WorksheetName As New DevComponents.DotNetBar.Controls.DataGridViewMaskedTextBoxAdvColumn
        col_WorksheetName.DataPropertyName = "WorksheetName"
        col_WorksheetName.HeaderText = "Worksheet Name"

        ' Built with its data property and header but only the columns passed to Columns.Add below
        ' appear in the grid.
        Dim col_ColumnOffset As New DevComponents.DotNetBar.Controls.DataGridViewIntegerInputColumn
        col_ColumnOffset.DataPropertyName = "InitialOffsetColumn"
        col_ColumnOffset.HeaderText = "Initial Offset (Column)"
        col_ColumnOffset.ShowUpDown = False

        Dim col_ColumnIncrement As New DevComponents.DotNetBar.Controls.DataGridViewIntegerInputColumn
        col_ColumnIncrement.DataPropertyName = "ColumnIncrement"
        col_ColumnIncrement.HeaderText = "Column Increment"
        col_ColumnIncrement.ShowUpDown = False

        Dim col_ColumnIncrementMode As New DevComponents.DotNetBar.Controls.DataGridViewComboBoxExColumn
        col_ColumnIncrementMode.DataPropertyName = "ColumnIncrementMode"
        col_ColumnIncrementMode.HeaderText = "Column Increment Mode"
        col_ColumnIncrementMode.DropDownStyle = ComboBoxStyle.DropDownList

        col_ColumnIncrementMode.DataSource = GetType(ExcelExportParameter.eIncrementMode).ToList
        col_ColumnIncrementMode.DisplayMember = "Value"
        col_ColumnIncrementMode.ValueMember = "Key"

        Dim col_RowOffset As New DevComponents.DotNetBar.Controls.DataGridViewIntegerInputColumn
        col_RowOffset.DataPropertyName = "InitialOffsetRow"
        col_RowOffset.HeaderText = "Initial Offset (Row)"
        col_RowOffset.ShowUpDown = False

        Dim col_RowIncrement As New DevComponents.DotNetBar.Controls.DataGridViewIntegerInputColumn
        col_RowIncrement.DataPropertyName = "RowIncrement"
        col_RowIncrement.HeaderText = "Row Increment"
        col_RowIncrement.ShowUpDown = False

        Dim col_RowIncrementMode As New DevComponents.DotNetBar.Controls.DataGridViewComboBoxExColumn
        col_RowIncrementMode.DataPropertyName = "RowIncrementMode"
        col_RowIncrementMode.HeaderText = "Row Increment Mode"
        col_RowIncrementMode.DropDownStyle = ComboBoxStyle.DropDownList

        col_RowIncrementMode.DataSource = GetType(ExcelExportParameter.eIncrementMode).ToList
        col_RowIncrementMode.DisplayMember = "Value"
        col_RowIncrementMode.ValueMember = "Key"

        ' The Enabled column maps to the parameter's Enabled flag, which WriteValueToWorkbook
        ' checks before forwarding any value.
        Dim col_CheckBox As New DevComponents.DotNetBar.Controls.DataGridViewCheckBoxXColumn
        col_CheckBox.DataPropertyName = "Enabled"
        col_CheckBox.Name = "Enabled"
        col_CheckBox.HeaderText = "Enabled"

        ' Custom painting replaces the plain check box text with a coloured Enabled or Disabled
        ' label per cell.
        AddHandler col_CheckBox.BeforeCellPaint, AddressOf HandleBeforeCellPaint_CheckBox

        ' Column order in the grid is the order of these Add calls: car, parameter name,
        ' worksheet, column offset, row offset, enabled.
        dgv_ParameterList.Columns.Add(col_ItemID)
        dgv_ParameterList.Columns.Add(col_ParameterName)

        dgv_ParameterList.Columns.Add(col_WorksheetName)

        dgv_ParameterList.Columns.Add(col_ColumnOffset)

        dgv_ParameterList.Columns.Add(col_RowOffset)
        dgv_ParameterList.Columns.Add(col_CheckBox)


    End Sub

    ''' <summary>
    ''' Runs before each check box cell is painted and sets the column's text and colour from its
    ''' current check state; the sender must be the check box column or nothing changes.
    ''' </summary>
    Private Sub HandleBeforeCellPaint_CheckBox(sender As Object, e As DevComponents.DotNetBar.Controls.BeforeCellPaintEventArgs)
        Dim aColumn As DevComponents.DotNetBar.Controls.DataGridViewCheckBoxXColumn

        aColumn = TryCast(sender, DevComponents.DotNetBar.Controls.DataGridViewCheckBoxXColumn)

        If aColumn Is Nothing Then Exit Sub
        ' Unchecked shows red "Disabled", checked shows green "Enabled", and any other state, such
        ' as indeterminate, shows a grey dash.
        Select Case aColumn.CheckState
            Case CheckState.Unchecked
                aColumn.Text = "Disabled"
                aColumn.TextColor = Color.Red

            Case CheckState.Checked
                aColumn.Text = "Enabled"
                aColumn.TextColor = Color.Green

            Case Else
                aColumn.Text = "----"
                aColumn.TextColor = Color.DarkGray
        End Select
    End Sub

    ''' <summary>
    ''' Attached to myMainBS.CurrentChanged; raising PropertyChanged makes the binding re-read
    ''' ParameterSelected and update btn_AddRule.
    ''' </summary>
    Private Sub HandleCurrentParameterChanged()

        ' Handles updating everything that depends upon a parameter having been selected or not.

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ParameterSelected"))

    End Sub

    ''' <summary>
    ''' Attached to myRulesBS.CurrentChanged; raising PropertyChanged makes the binding re-read
    ''' RuleSelected and update btn_RemoveSelectedRule.
    ''' </summary>
    Private Sub HandleCurrentRuleChanged()

        ' Handles updating everything that depends upon a rule having been selected or not.

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RuleSelected"))

    End Sub

    ''' <summary>
    ''' Validates the settings, registers with the shared writer, optionally creates the current
    ''' session sheet, then sets myIsExporting and locks the configuration controls; nothing changes
    ''' if validation or registration fails.
    ''' </summary>
    Private Sub btn_StartExport_Click(sender As Object, e As EventArgs) Handles btn_StartExport.Click
        ' Note: it is not possible to start an export if the template worksheet name hasn't yet been set in the code. Specifically, if AutoWorksheetEnabled = True and the myTemplateWorksheetName has not been set.

        ' Validate that the workbook path has been specified prior to starting the export.
        If WorkbookPath = "" Or Not System.IO.File.Exists(WorkbookPath) Then
            ' Reached when the path is empty or no file exists at that path; the export is not
            ' started.
            MessageBox.Show("Please select a valid Excel workbook before starting the export", "Specify Workbook", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Auto-worksheet mode needs a template to copy, so a blank or whitespace-only template
        ' name stops the start here.
        If AutoWorksheetEnabled AndAlso myTemplateWorksheetName.Trim = "" Then
            MessageBox.Show("Template worksheet name was not specified. Please ensure that the Template Name matches a worksheet in the target workbook or disable Auto Worksheet mode if not using Auto Worksheet mode.", "Specify Template Name", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Registration passes the profile's own myID, the same ID every write and copy element
        ' carries, and the trimmed template name; a False result leaves the profile stopped and
        ' the controls unlocked.
        If LiveExcelExportWriter.Instance.RegisterClient(Me, myID, WorkbookPath, True, AutoWorksheetEnabled, myTemplateWorksheetName.Trim) Then
            ' If Auto worksheets are turned on, check to see if the current worksheet name has been set.  If it has, then create a new worksheet and rename it to be the current name.
            If AutoWorksheetEnabled AndAlso myCurrentSessionName <> "" AndAlso myTemplateWorksheetName <> "" Then
                ' A session name already received before Start would otherwise never get its
                ' sheet, because the session handler only copies on a name change while exporting.
                CopyWorksheet(myCurrentSessionName, myTemplateWorksheetName)
            End If

            ' Set only after registration succeeds; every message handler checks this flag before
            ' writing, while cache updates continue regardless.
            myIsExporting = True

            ' Disable the configuration options.
            dgv_ParameterList.Enabled = False
            ' Parameters, rules, workbook and auto-sheet settings are locked while exporting so
            ' the configuration cannot change under running writes; StopLiveExport reverses each
            ' of these.
            btn_StartExport.Enabled = False
            btn_StopExport.Enabled = True
            btn_RefreshAllData.Enabled = True
            btn_AddParameter.Enabled = False
            btn_RemoveParameter.Enabled = False
            btn_DunplicateSelected.Enabled = False
            tb_WorkbookPath.Enabled = False
            btn_SelectWorkbook.Enabled = False
            dgv_ParameterRules.Enabled = False
            btn_AddRule.Enabled = False
            btn_RemoveSelectedRule.Enabled = False

            chb_AutoSheetEnabled.Enabled = False
            tb_TemplateName.Enabled = False
            tb_VBANewWorksheetFunction.Enabled = False

        End If


    End Sub

    ''' <summary>
    ''' Delegates to StopLiveExport so the button, worksheet close and workbook-closed callback
    ''' share one stop path.
    ''' </summary>
    Private Sub btn_StopExport_Click(sender As Object, e As EventArgs) Handles btn_StopExport.Click

        StopLiveExport()

    End Sub

    ''' <summary>
    ''' Clears the exporting flag first so any handler running afterwards writes nothing, re-enables
    ''' the configuration controls, then tells the writer to drop this profile's ID.
    ''' </summary>
    Public Sub StopLiveExport()


        ' From here on, handlers keep updating caches but skip all workbook writes.
        myIsExporting = False

        dgv_ParameterList.Enabled = True
        btn_StartExport.Enabled = True
        btn_StopExport.Enabled = False
        btn_RefreshAllData.Enabled = False
        btn_AddParameter.Enabled = True
        btn_DunplicateSelected.Enabled = True
        btn_RemoveParameter.Enabled = True
        tb_WorkbookPath.Enabled = True
        btn_SelectWorkbook.Enabled = True
        dgv_ParameterRules.Enabled = True
        btn_AddRule.Enabled = True
        btn_RemoveSelectedRule.Enabled = True

        chb_AutoSheetEnabled.Enabled = True
        tb_TemplateName.Enabled = True
        tb_VBANewWorksheetFunction.Enabled = True

        ' Uses the same myID given to RegisterClient at start.
        LiveExcelExportWriter.Instance.AddControlToQuit(myID)
    End Sub

    ''' <summary>
    ''' Writes a value to the worksheet.
    ''' </summary>
    ''' <param name="anItemID">X if the parameter is for X, else 0</param>
    ''' <param name="aLapNumber">Provides the lap number that needs to be written</param>
    ''' <param name="aStintNumber">Provides the stint number that needs to be written</param>
    ''' <param name="aStintLapNumber">Provides the stint lap number that needs to be written</param>
    ''' <param name="aMessageValue">Provides the value that needs to be written.</param>
    ''' <param name="aMessageID">Provides the message id that the value is expected against.</param>
    ''' <remarks></remarks>
    Public Sub WriteValueToWorkbook(ByVal anItemID As String, ByVal aLapNumber As Integer, ByVal aStintNumber As Integer, ByVal aStintLapNumber As Integer, ByVal aMessageValue As String, ByVal aMessageID As String)
        ' Forwards one formatted value to every enabled parameter whose ItemID equals anItemID and
        ' whose ParameterName equals aMessageID exactly. For example, a parameter with ItemID "7"
        ' and name "LapTime" receives the lap time from each lap message for car "7"; two matching
        ' parameters both get the value, and no match writes nothing.
        Dim aParameter As ExcelExportProfileParameter
        ' Iterate through all of the parameters.
        For Each aParameter In myListOfExportParameters
            ' If you find a parameter that matches the CarID;MessageID pair, then write out the value.
            If (aParameter.ItemID = anItemID AndAlso aParameter.ParameterName = aMessageID AndAlso aParameter.Enabled) Then
                ' Lap, stint and stint-lap numbers are all handed on along with the session name
                ' and auto-worksheet flag, so the parameter and its rules can choose the target
                ' sheet and cell; the VBA hook name rides along with each write.
                aParameter.WriteValueToWorksheet(aLapNumber, aStintNumber, aStintLapNumber, aMessageValue, WorkbookPath, myID, myCurrentSessionName, myAutoWorksheetEnabled, myVBAFunctionToCallAfterACellHasBeenWrittenTo, aMessageID)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Doubles are formatted with three decimals in the invariant culture, so 95.12345 becomes
    ''' "95.123" with a period as separator whatever the Windows locale.
    ''' </summary>
    Public Sub WriteValueToWorkbook(ByVal anItemID As String, ByVal aLapNumber As Integer, ByVal aStintNumber As Integer, ByVal aStintLapNumber As Integer, ByVal aMessageValue As Double, ByVal aMessageID As String)

        WriteValueToWorkbook(anItemID, aLapNumber, aStintNumber, aStintLapNumber, aMessageValue.ToString("0.000", System.Globalization.CultureInfo.InvariantCulture), aMessageID)

    End Sub

    Public Sub WriteValueToWorkbook(ByVal anItemID As String, ByVal aLapNumber As Integer, ByVal aStintNumber As Integer, ByVal aStintLapNumber As Integer, ByVal aMessageValue As Double?, ByVal aMessageID As String)

        ' A nullable double with no value is written as an empty string rather than being skipped,
        ' which lets the target cell be cleared.
        WriteValueToWorkbook(anItemID, aLapNumber, aStintNumber, aStintLapNumber, If(aMessageValue.HasValue, aMessageValue.Value.ToString("0.000", System.Globalization.CultureInfo.InvariantCulture), ""), aMessageID)

    End Sub

    ''' <summary>
    ''' Integers use their default string form, for example position 3 becomes "3".
    ''' </summary>
    Public Sub WriteValueToWorkbook(ByVal anItemID As String, ByVal aLapNumber As Integer, ByVal aStintNumber As Integer, ByVal aStintLapNumber As Integer, ByVal aMessageValue As Integer, ByVal aMessageID As String)

        WriteValueToWorkbook(anItemID, aLapNumber, aStintNumber, aStintLapNumber, aMessageValue.ToString, aMessageID)


    End Sub

    Public Sub WriteValueToWorkbook(ByVal anItemID As String, ByVal aLapNumber As Integer, ByVal aStintNumber As Integer, ByVal aStintLapNumber As Integer, ByVal aMessageValue As Boolean, ByVal aMessageID As String)

        ' Booleans are written as "True" or "False".
        WriteValueToWorkbook(anItemID, aLapNumber, aStintNumber, aStintLapNumber, aMessageValue.ToString, aMessageID)


    End Sub

#End Region

#Region "Messages"

    ''' <summary>
    ''' Queues a create-worksheet element on the shared writer for this workbook and profile ID; the
    ''' actual Excel work happens in the writer, not here.
    ''' </summary>
    Private Sub CreateNewWorksheet(ByVal aName As String)
        ' Try to create the new worksheet.
        LiveExcelExportWriter.Instance.AddElementToWrite(New CreateWorksheetExcelExportElement(myWorkbookPath, aName, myID, True))
        ' Do nothing more.


    End Sub

    Private Sub CopyWorksheet(ByVal aNewName As String, ByVal aTemplateworksheetName As String)

        ' Queues a copy of the template sheet under the new name, together with the VBA function
        ' to run once the new sheet exists; the copy happens asynchronously in the writer.
        LiveExcelExportWriter.Instance.AddElementToWrite(New CopyWorksheetExcelExportElement(myWorkbookPath, aNewName, myID, True, myTemplateWorksheetName, myVBAFunctionToCallAfterNewWorksheetIsCreated))

    End Sub

    Private Sub HandleEstimatedTimeRemainingUIUpdateMessage(aMessage As EstimatedTimeRemainingUIUpdateMessage)
        ' Zero, negative and Integer.MaxValue estimates are treated as no estimate and are not
        ' written.
        If myIsExporting AndAlso aMessage.EstimatedNumberOfTotalLaps > 0 AndAlso aMessage.EstimatedNumberOfTotalLaps <> Integer.MaxValue Then
            Dim aCarID As String
            aCarID = aMessage.ItemID
            ' The estimate message has no lap numbers, so the car's last known lap, stint and
            ' stint lap from myCarStatuses are used; cars with no lap message yet are skipped.
            If myCarStatuses.ContainsKey(aCarID) Then WriteValueToWorkbook(aMessage.ItemID, myCarStatuses(aCarID).LapNumber, myCarStatuses(aCarID).StintNumber, myCarStatuses(aCarID).StintLapNumber, aMessage.EstimatedNumberOfTotalLaps, "Estimated Total # of Laps In Race")
        End If
    End Sub

    ''' <summary>
    ''' Writes a lap numeric tag value under its definition's display name, using the lap numbers
    ''' cached for the message's lap ID.
    ''' </summary>
    Private Sub HandleLapNumericTagMessage(ByVal aMessage As LapNumericTagUIUpdateMessage)
        If myIsExporting Then
            Dim aLapInformation As LapNumberInfo
            Dim aCarID As String
            Dim aNumericTagItem As PlugInFramework.LapNumericTagItemDefinition
            aCarID = aMessage.ItemID

            ' Tags whose lap ID has not been seen in a lap or sector message are dropped, since
            ' without the lap numbers the target row cannot be determined.
            If myDictOfLapIds.TryGetValue(aMessage.LapID, aLapInformation) Then
                ' Only tag types listed in the constructor's definitions are exported; unknown tag
                ' IDs are ignored.
                aNumericTagItem = myListOfLapNumericTagItemDefinitions.FirstOrDefault(Function(x) x.ID = aMessage.TagTypeID)
                If aNumericTagItem IsNot Nothing Then WriteValueToWorkbook(aMessage.ItemID, aLapInformation.LapNumber, aLapInformation.StintNumber, aLapInformation.StintLapNumber, aMessage.TagValue, aNumericTagItem.DisplayName)
            End If

        End If
    End Sub
#End Region

#Region "Caches"

#Region "Weather Caches"

    ''' <summary>
    ''' Most recent weather message; its values are stamped onto every subsequent lap until a newer
    ''' message replaces it.
    ''' </summary>
    Private _lastWeatherUIUpdateMessage As WeatherUIUpdateMessage

    ''' <summary>
    ''' Only caches; the weather values are written from HandleLapUIMessage against the car's
    ''' current lap.
    ''' </summary>
    Private Sub HandleWeatherUIUpdateMessage(message As WeatherUIUpdateMessage)
        _lastWeatherUIUpdateMessage = message

    End Sub

#End Region

#Region "Track Status Caches"

    ''' <summary>
    ''' Most recent track status message, used by HandleLapUIMessage to write the zone status for
    ''' each lap.
    ''' </summary>
    Private _lastTrackStatusMessage As TrackStatusUIUpdateMessage

    ''' <summary>
    ''' Only caches; nothing is written when this message arrives.
    ''' </summary>
    Private Sub HandleTrackStatusUIUpdateMessage(message As TrackStatusUIUpdateMessage)
        _lastTrackStatusMessage = message
    End Sub


#End Region

#End Region

#Region "Message Methods"
    ''' <summary>
    ''' Caches a lap id and what lap number it represents.
    ''' </summary>
    ''' <remarks></remarks>
    Private Structure LapNumberInfo
        ''' <summary>
        ''' Read-only snapshot of a lap's numbering, stored by value in myDictOfLapIds and
        ''' myDictOfLapStintInfo.
        ''' </summary>
        Public ReadOnly Property LapNumber As Integer
        Public ReadOnly Property StintNumber As Integer
        Public ReadOnly Property StintLapNumber As Integer

        Public Sub New(ByVal aLapNumber As Integer, ByVal aStintNumber As Integer, ByVal aStintLapNumber As Integer)
            ' Assigns the auto-property backing fields directly, which is how read-only auto
            ' properties are set in a constructor.
            _LapNumber = aLapNumber
            _StintNumber = aStintNumber
            _StintLapNumber = aStintLapNumber
        End Sub

    End Structure

    ''' <summary>
    ''' Handles processing a <see cref="BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.LapUIUpdateMessage">LapUIUpdateMessage</see>
    ''' <para>Note any update has to come from the database from a <see cref="PostSectorFinishDBMessage">PostSectorFinishDBMessage</see></para>
    ''' </summary>
    ''' <param name="aMessage">The message to handle</param>
    ''' <remarks></remarks>
    Private Sub HandleLapUIMessage(ByVal aMessage As LapUIUpdateMessage, ByVal isFromBulkMessage As Boolean)

        ' Negative lap numbers are ignored entirely: no cache update and no write.
        If aMessage.LapNumber >= 0 Then

            ' Both caches are overwritten on each lap message, so a later message for the same lap
            ' ID or car and lap replaces earlier numbering.
            myDictOfLapIds(aMessage.LapID) = New LapNumberInfo(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber)
            ' Key is the car ID and lap number joined by a pipe, for example car "12" on lap 35
            ' gives "12|35"; HandleLapValidationUIUpdateMessage rebuilds the same key.
            myDictOfLapStintInfo(aMessage.ItemID & "|" & aMessage.LapNumber) = New LapNumberInfo(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber)

            ' Record the leader's lap time in case we also need to record pit stop lock times according to the user's demand.
            If aMessage.Position = 1 AndAlso aMessage.Laptime.IsValid AndAlso aMessage.Laptime > 0 Then
                ' Only the overall leader's valid positive lap time is stored per lap number, so
                ' every car finishing lap 35 can later be given the leader's lap-35 time.
                myDictOfLeaderLapTime(aMessage.LapNumber) = aMessage.Laptime
            End If

            ' Class-leader times are stored only for cars whose category is already known from a
            ' car message.
            If aMessage.PositionInClass = 1 AndAlso aMessage.Laptime.IsValid AndAlso aMessage.Laptime > 0 AndAlso myEntryList.ContainsKey(aMessage.ItemID) Then

                ' Use the entry list, which would be the category letter, to direct you to a Dictionary(Of Integer, Double) which converts lap numbers to lap times for a particular entry-list group.  That dictionary is used to get the lap times for the overall leader of that class.

                If Not myDictOfDictOfLeaderLapTime(myEntryList(aMessage.ItemID)).ContainsKey(aMessage.LapNumber) Then
                    ' This indexing relies on HandleCarUIUpdateMessage having created the inner
                    ' dictionary whenever it stored the category; a reset clears both together.
                    myDictOfDictOfLeaderLapTime(myEntryList(aMessage.ItemID)).Add(aMessage.LapNumber, aMessage.Laptime)
                Else
                    myDictOfDictOfLeaderLapTime(myEntryList(aMessage.ItemID))(aMessage.LapNumber) = aMessage.Laptime
                End If

            End If

            ' A status record is created the first time a car completes a lap, so handlers that
            ' lack lap numbers can use the car's latest lap, stint and stint-lap counters.
            If Not myCarStatuses.ContainsKey(aMessage.ItemID) Then
                myCarStatuses.Add(aMessage.ItemID, New LiveExportCarStatusRecord(aMessage.ItemID))
            End If


            ' The status is updated before any write so later messages without lap data, such as
            ' track gaps, use this lap's numbers.
            myCarStatuses(aMessage.ItemID).LapNumber = aMessage.LapNumber
            myCarStatuses(aMessage.ItemID).StintNumber = aMessage.StintNumber
            myCarStatuses(aMessage.ItemID).StintLapNumber = aMessage.StintLapNumber

            ' All writes below happen only while exporting; the caches above are updated either
            ' way so they are current when an export starts or a refresh replays data.
            If myIsExporting Then

                ' The lap number is written under the "LapNumber" name, with the same numbers used
                ' to position the value.
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.LapNumber, "LapNumber")

                ' Elapsed time is written both as raw seconds and as hh:mm:ss.ddd, only when valid
                ' and positive.
                If aMessage.ElapsedTime.IsValid AndAlso aMessage.ElapsedTime > 0 Then
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.ElapsedTime, "ElapsedTime")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aMessage.ElapsedTime, True), "Elapsed Time [hh:mm:ss.ddd]")
                End If

                If aMessage.TimeOfDay.IsValid AndAlso aMessage.TimeOfDay > 0 Then
                    ' Converts session seconds to local clock time and wraps into one day. With
                    ' TimeOfDay 3600 and offset -5 hours: 3600 - 18000 = -14400, Mod keeps the
                    ' sign, +86400 gives 72000, Mod 86400 gives 72000, shown as 20:00:00.000.
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(((aMessage.TimeOfDay + myUTCOffset * 3600) Mod 86400 + 86400) Mod 86400, True), "Time Of Day [hh:mm:ss.ddd]")
                End If

                ' Session length of -1 (not yet known), zero or Double.MaxValue skips the
                ' remaining-time columns. With a 21600 s session and 5400.5 s elapsed, 16199.5 is
                ' written.
                If mySessionLength > 0 AndAlso mySessionLength <> Double.MaxValue Then
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, mySessionLength - aMessage.ElapsedTime, "Session Time Remaining")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(mySessionLength - aMessage.ElapsedTime, True), "Session Time Remaining [hh:mm:ss.ddd]")
                End If


                ' Lap time and the lap times of the overall and class leaders for the same lap are
                ' written only when the car's own lap time is valid and positive.
                If aMessage.Laptime.IsValid AndAlso aMessage.Laptime > 0 Then
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.Laptime, "LapTime")

                    ' Uses the leader's time for this lap number, cached earlier by this same
                    ' handler when the leader's lap message arrived; if the leader has not
                    ' finished the lap yet, nothing is written.
                    If myDictOfLeaderLapTime.ContainsKey(aMessage.LapNumber) Then WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, myDictOfLeaderLapTime(aMessage.LapNumber), "Leader Lap Time")

                    ' All three lookups must succeed: the car's category is known, that category
                    ' has a lap-time table, and the class leader's time for this lap is recorded.
                    If myEntryList.ContainsKey(aMessage.ItemID) AndAlso myDictOfDictOfLeaderLapTime.ContainsKey(myEntryList(aMessage.ItemID)) AndAlso myDictOfDictOfLeaderLapTime(myEntryList(aMessage.ItemID)).ContainsKey(aMessage.LapNumber) Then
                        WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, myDictOfDictOfLeaderLapTime(myEntryList(aMessage.ItemID)).Item(aMessage.LapNumber), "Class Leader Lap Time")
                    End If

                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aMessage.Laptime, True), "Lap Time [mm:ss.ddd]")


                End If
                ' These values are written on every lap regardless of validity; the track status
                ' is converted to its text form first.
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.DriverName, "Driver")
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, BrivoVik.Core.Definitions.TrackStatusHelpers.GetTrackStatusAsString(aMessage.TrackStatus), "Track Status")
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.Position, "Position")
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.PositionInClass, "Position In Class")
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.IsJokerLap, "Joker Lap")
                ' The stint number is written plus one, so a message stint number of 0 appears as
                ' 1 in the workbook.
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.StintNumber + 1, "Stint Number")
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.NumberOfCarsPassed, "Number Of Cars Passed")
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.NumberOfCarsPassedBy, "Number Of Cars Passed By")
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.IsTrackLimits, "Track Limits")
                ' Double.MaxValue means no moving average yet; otherwise it is written raw and as
                ' mm:ss.ddd.
                If aMessage.MovingAverageForCalculation <> Double.MaxValue Then
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.MovingAverageForCalculation, "Moving Average Lap Time")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aMessage.MovingAverageForCalculation, True), "Moving Average Lap Time [mm:ss.ddd]")

                End If

                ' Driving time is skipped when the lap comes from a bulk refresh replay, and also
                ' when negative or Double.MaxValue.
                If Not (isFromBulkMessage) Then If aMessage.DrivingTimeforCurrentDriverAtEndOfLap >= 0 AndAlso aMessage.DrivingTimeforCurrentDriverAtEndOfLap <> Double.MaxValue Then WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.DrivingTimeforCurrentDriverAtEndOfLap, "Driving time (current driver)")
                ' Negative stint lap numbers are not written.
                If aMessage.StintLapNumber >= 0 Then WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.StintLapNumber, "Stint Lap Number")

                ' The zone and its status are concatenated into one string, and the value is
                ' written only after at least one track status message has been cached.
                If _lastTrackStatusMessage IsNot Nothing Then WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, _lastTrackStatusMessage.ZoneToUpdate & _lastTrackStatusMessage.ZoneStatus.ToString, "Track Zones Status")

                ' Weather is written only after a weather message has been cached; the same cached
                ' values are repeated on each lap until a newer message arrives.
                If _lastWeatherUIUpdateMessage IsNot Nothing Then

                    ' In metric mode the cached values are written unconverted; nullable values
                    ' without a value become empty cells through the nullable overload.
                    If UserOptions.GetInstance.UnitsScheme = Core.Definitions.Enums.eUnitsScheme.METRIC Then

                        WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, _lastWeatherUIUpdateMessage.AirTemperature, "Air Temperature")

                        WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, _lastWeatherUIUpdateMessage.TrackTemperature, "Track Temperature")

                        WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, _lastWeatherUIUpdateMessage.AirPressure, "Air Pressure")

                        WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, _lastWeatherUIUpdateMessage.Humidity, "Humidity")

                        WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, _lastWeatherUIUpdateMessage.WindDirection, "Wind Direction")

                        WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, _lastWeatherUIUpdateMessage.WindSpeed, "Wind Speed")


                    Else

                        ' In the non-metric branch temperatures are converted from Celsius to
                        ' Fahrenheit and pressure from kPa to inHg, and missing nullable values
                        ' are skipped rather than written empty.
                        If _lastWeatherUIUpdateMessage.AirTemperature.HasValue Then
                            WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, WeatherDisplay.GetDegFFromDegC(_lastWeatherUIUpdateMessage.AirTemperature.Value), "Air Temperature")
                        End If

                        If _lastWeatherUIUpdateMessage.TrackTemperature.HasValue Then
                            WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, WeatherDisplay.GetDegFFromDegC(_lastWeatherUIUpdateMessage.TrackTemperature.Value), "Track Temperature")
                        End If

                        If _lastWeatherUIUpdateMessage.AirPressure.HasValue Then
                            WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, WeatherDisplay.GetInHgFromkPascal(_lastWeatherUIUpdateMessage.AirPressure.Value), "Air Pressure")
                        End If


                        WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, _lastWeatherUIUpdateMessage.Humidity, "Humidity")

                        WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, _lastWeatherUIUpdateMessage.WindDirection, "Wind Direction")

                        ' Wind speed is converted from km/h to mph; humidity and wind direction
                        ' above are written unchanged in both branches.
                        WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, WeatherDisplay.GetMphFromKmh(_lastWeatherUIUpdateMessage.WindSpeed), "Wind Speed")

                    End If

                End If

            End If
        End If

    End Sub

    Private Sub HandleIntervalUIUpdateMessage(ByVal aMessage As IntervalUIUpdateMessage)

        ' Only category-type intervals are exported, and Double.MaxValue is treated as no
        ' interval; the message supplies its own lap numbers.
        If aMessage.Interval <> Double.MaxValue AndAlso myIsExporting AndAlso aMessage.GapType = GapUIUpdateMessage.PositionType.Category Then

            ' The interval type decides the target name; any other type is ignored.
            If aMessage.IntervalType = IntervalUIUpdateMessage.eIntervalType.ToCarAhead Then
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.Interval, "Gap To Car Ahead")

            ElseIf aMessage.IntervalType = IntervalUIUpdateMessage.eIntervalType.ToCarBehind Then

                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.Interval, "Gap To Car Behind")

            End If

        End If

    End Sub

    Private Sub HandleSectorUIMessage(ByVal aMessage As SectorUIUpdateMessage)

        ' Sector messages with invalid times change neither the cache nor the workbook.
        If Not IsInvalidTime(aMessage.SectorTime) Then

            ' Caching the lap ID here lets numeric tags for a lap be placed even before that lap's
            ' lap message arrives.
            myDictOfLapIds(aMessage.LapID) = New LapNumberInfo(aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber)

            If myIsExporting Then
                ' The first sector (index 0) also writes the lap number, so a row can get its lap
                ' number as soon as the lap starts producing sectors.
                If aMessage.SectorIndex = 0 Then WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.LapNumber, "LapNumber")

                If aMessage.SectorMode = Core.Definitions.Enums.eSectorTypes.SPLIT_TIME Then
                    ' String concatenation binds looser than addition, so index 0 becomes "S1" and
                    ' index 12 becomes "S13", matching the default names.
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.SectorTime, "S" & aMessage.SectorIndex + 1)
                ElseIf aMessage.SectorMode = Core.Definitions.Enums.eSectorTypes.NTSTiming Then
                    ' NTS sectors use the same numbering, producing "NTS1" and up to match the
                    ' names added from the NTS option count.
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.SectorTime, "NTS" & aMessage.SectorIndex + 1)

                End If

            End If
        End If
    End Sub

    Private Sub HandleSpeedTrapUIMessage(ByVal aMessage As SpeedTrapUIUpdateMessage)

        If myIsExporting Then
            ' Trap index 0 becomes "Sp1" and index 1 becomes "Sp2"; the speed is written whenever
            ' exporting, without validity checks.
            WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.TrapSpeed, "Sp" & aMessage.TrapIndex + 1)
        End If

    End Sub

    Private Sub HandleStintUIMessage(ByVal aMessage As StintUIUpdateMessage)
        If myIsExporting AndAlso aMessage.StintMessageType = StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint Then
            ' Only end-of-stint messages are written, and the stint number is passed as the lap,
            ' stint and stint-lap positions so the value is placed by stint.
            WriteValueToWorkbook(aMessage.ItemID, aMessage.StintNumber, aMessage.StintNumber, aMessage.StintNumber, aMessage.TotalNumberOfLaps, "Stint Length")
        End If
    End Sub

    Private Sub HandleCarUIUpdateMessage(ByVal aMessage As CarUIUpdateMessage)

        ' A car's category is stored when the car is new, or when it changes to anything other
        ' than the literal in this condition; for a car not yet listed, that literal is stored
        ' too.
        If Not (myEntryList.ContainsKey(aMessage.ItemID)) OrElse (myEntryList(aMessage.ItemID) <> aMessage.CategoryString AndAlso aMessage.CategoryString <> "%^&*&^%") Then
            ' This map from car ID to category string is what class-leader lap times, category
            ' leaders and class track gaps are grouped by.
            myEntryList(aMessage.ItemID) = aMessage.CategoryString
            ' Creates the per-category lap-time table at the same time as the category is
            ' recorded, which HandleLapUIMessage depends on.
            If Not (myDictOfDictOfLeaderLapTime.ContainsKey(aMessage.CategoryString)) Then
                myDictOfDictOfLeaderLapTime(aMessage.CategoryString) = New Dictionary(Of Integer, Double)
            End If
        End If


    End Sub

    Private Sub HandlePitStopUIMessage(ByVal aMessage As PitstopUIUpdateMessage)


        ' Each pit stop message type writes a different subset; names without the [Lap] prefix are
        ' placed by pit stop index, while [Lap] names are placed by a lap number.
        Select Case aMessage.MessageType
            Case PitstopUIUpdateMessage.PitStopMessageType.NewStop
                If myIsExporting Then

                    ' The pit stop index is passed as the lap position, so for stop 2 on lap 35
                    ' with pit-out lap 36, "Pit Stop Number" is placed at 2.
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.PitStopIndex, "Pit Stop Number")
                    ' The [Lap] variant of the same value is placed at the pit-in lap, 35 in the
                    ' example, so it lines up with lap rows.
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.PitStopIndex, "[Lap]Pit Stop Number")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.InDriverName, "In Driver")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.OutDriverName, "Out Driver")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.LapNumber, "Pit Stop Lap Number")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.StopTime, "Pit Stop Time")
                    ' [Lap] pit stop time goes to the pit-out lap, 36 in the example, not the
                    ' pit-in lap.
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitOutLapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.StopTime, "[Lap]Pit Stop Time")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitOutLapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aMessage.StopTime, True), "[Lap]Pit Stop Time [mm:ss.ddd]")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.PitInSessionTime, "Time of Pit In")
                    ' The pit bit string "1" marks the pit-in lap row.
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, "1", "[Lap]Pit Bit")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.PitInSessionTime, "[Lap]Time of Pit In")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aMessage.PitInSessionTime, True), "[Lap]Time of Pit In [hh:mm:ss.ddd]")

                    ' Pit-out time is written by stop index, then again at the pit-out lap as raw
                    ' seconds and hh:mm:ss.ddd.
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.PitOutSessionTime, "Time of Pit Out")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitOutLapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.PitOutSessionTime, "[Lap]Time of Pit Out")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitOutLapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aMessage.PitOutSessionTime, True), "[Lap]Time of Pit Out [hh:mm:ss.ddd]")

                    ' Remaining session time at pit out is written only when the session length is
                    ' known and not Double.MaxValue.
                    If mySessionLength > 0 AndAlso mySessionLength <> Double.MaxValue Then
                        WriteValueToWorkbook(aMessage.ItemID, aMessage.PitOutLapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, mySessionLength - aMessage.PitOutSessionTime, "[Lap]Time of Pit Out Remaining")
                        WriteValueToWorkbook(aMessage.ItemID, aMessage.PitOutLapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(mySessionLength - aMessage.PitOutSessionTime, True), "[Lap]Time of Pit Out Remaining [hh:mm:ss.ddd]")
                    End If


                    ' Both branches write under the same "Fuel Only" name; the value text
                    ' distinguishes fuel only from fuel and tyres.
                    If aMessage.IsFuelOnly Then
                        WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, "Fuel Only", "Fuel Only")
                    Else
                        WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, "Fuel & Tyres", "Fuel Only")
                    End If
                End If
            ' A pit-in message only refreshes the fuel-only column for the stop index.
            Case PitstopUIUpdateMessage.PitStopMessageType.PitIn
                If myIsExporting Then
                    If aMessage.IsFuelOnly Then
                        WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, "Fuel Only", "Fuel Only")
                    Else
                        WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, "Fuel & Tyres", "Fuel Only")
                    End If
                End If

            ' Overwrites the out driver for the stop index, for example when the driver changes
            ' after the new-stop message.
            Case PitstopUIUpdateMessage.PitStopMessageType.UpdateOutDriver
                If myIsExporting Then
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.OutDriverName, "Out Driver")
                End If

            ' A car still in the garage gets its pit-in times and pit bit written again; the
            ' pit-out columns are left untouched.
            Case PitstopUIUpdateMessage.PitStopMessageType.StillGarage
                If myIsExporting Then
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.PitStopIndex, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.PitInSessionTime, "Time of Pit In")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, aMessage.PitInSessionTime, "[Lap]Time of Pit In")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aMessage.PitInSessionTime, True), "[Lap]Time of Pit In [hh:mm:ss.ddd]")
                    WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.PitStopIndex, aMessage.StintLapNumberOfPitIn, "1", "[Lap]Pit Bit")
                End If

        End Select

    End Sub

    Private Sub HandleInOutLapUIUpdateMessage(ByVal aMessage As InOutLapUIUpdateMessage)
        If myIsExporting Then
            ' In laps use the pit stop index minus one as the stint number, so an in lap before
            ' stop 2 is placed in stint 1.
            If aMessage.InOutLapType = eInOutLapType.InLap Then WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.PitStopIndex - 1, aMessage.StintLapNumber, aMessage.LapTime, "In Lap Time [mm:ss.ddd]")
            ' Out laps use the pit stop index as the stint number and a fixed stint lap of 1, the
            ' first lap of the new stint.
            If aMessage.InOutLapType = eInOutLapType.OutLap Then WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.PitStopIndex, 1, aMessage.LapTime, "Out Lap Time [mm:ss.ddd]")
        End If
    End Sub

    Private Sub HandleGapUIUpdateMessage(ByVal aMessage As GapUIUpdateMessage)

        ' Double.MaxValue means no gap; category gaps go to the class-leader names and overall
        ' gaps to the overall-leader names, each raw and as mm:ss.ddd.
        If aMessage.Gap <> Double.MaxValue Then
            If myIsExporting AndAlso aMessage.GapType = GapUIUpdateMessage.PositionType.Category Then

                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.Gap, "Gap To Class Leader")
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aMessage.Gap, True), "Gap To Class Leader [mm:ss.ddd]")
            End If


            If myIsExporting AndAlso aMessage.GapType = GapUIUpdateMessage.PositionType.Overall Then

                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, aMessage.Gap, "Gap To Overall Leader")
                WriteValueToWorkbook(aMessage.ItemID, aMessage.LapNumber, aMessage.StintNumber, aMessage.StintLapNumber, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aMessage.Gap, True), "Gap To Overall Leader [mm:ss.ddd]")

            End If
        End If
    End Sub

    Private Sub HandleTrackGapUIUpdateMessage(ByVal aMessage As TrackGapUIUpdateMessage)
        ' Needs a list of gaps behind the reporting car; the lap numbers come from myCarStatuses
        ' because the message carries none.
        If myIsExporting AndAlso aMessage.ListOfGapsBehind IsNot Nothing Then


            ' When the reporting car is the overall leader, its own gap to the leader ahead is 0
            ' and each car behind with a known status gets its gap from this list.
            If aMessage.ItemID = myOverallLeader Then
                ' Provide the gap to car ahead information as well.
                If myCarStatuses.ContainsKey(aMessage.ItemID) Then WriteValueToWorkbook(aMessage.ItemID, myCarStatuses(aMessage.ItemID).LapNumber, myCarStatuses(aMessage.ItemID).StintNumber, myCarStatuses(aMessage.ItemID).StintLapNumber, 0.0, "Track Gap To Leader Ahead")


                For Each aTrackGap In aMessage.ListOfGapsBehind
                    If myCarStatuses.ContainsKey(aTrackGap.CarID) Then WriteValueToWorkbook(aTrackGap.CarID, myCarStatuses(aTrackGap.CarID).LapNumber, myCarStatuses(aTrackGap.CarID).StintNumber, myCarStatuses(aTrackGap.CarID).StintLapNumber, aTrackGap.Gap, "Track Gap To Leader Behind")
                Next
            Else
                ' For a non-leader, the overall leader must appear in its list of cars behind for
                ' a gap to be written; a car with no status record is skipped entirely.
                If Not myCarStatuses.ContainsKey(aMessage.ItemID) Then Exit Sub

                ' Provide the gap to leader to our observed car.

                For Each aTrackGap In aMessage.ListOfGapsBehind
                    ' Only the entry for the overall leader is used; its gap becomes this car's
                    ' gap to the leader ahead.
                    If aTrackGap.CarID = myOverallLeader Then
                        ' We have found the gap of interest.
                        WriteValueToWorkbook(aMessage.ItemID, myCarStatuses(aMessage.ItemID).LapNumber, myCarStatuses(aMessage.ItemID).StintNumber, myCarStatuses(aMessage.ItemID).StintLapNumber, aTrackGap.Gap, "Track Gap To Leader Ahead")
                    End If

                Next
            End If


            ' We will need category leader information for this.
            Dim aCategoryLetter As String = ""
            ' The class pass uses the reporting car's category and the leader recorded for it by
            ' HandlePositionUIUPdateMessage; cars with unknown category or categories with no
            ' leader write nothing.
            If myEntryList.ContainsKey(aMessage.ItemID) Then
                aCategoryLetter = myEntryList(aMessage.ItemID)
                If myDictOfCategoryLeader.ContainsKey(aCategoryLetter) Then
                    ' We can do something useful as we know who the leader is.
                    If myDictOfCategoryLeader(aCategoryLetter) = aMessage.ItemID Then
                        ' We are the leader.  First off, we need to set the gap we already know.
                        If myCarStatuses.ContainsKey(aMessage.ItemID) Then WriteValueToWorkbook(aMessage.ItemID, myCarStatuses(aMessage.ItemID).LapNumber, myCarStatuses(aMessage.ItemID).StintNumber, myCarStatuses(aMessage.ItemID).StintLapNumber, 0.0, "Track Gap To Cat. Leader Ahead")


                        ' Only cars behind that are in the same category and have a status record
                        ' get a gap to the category leader.
                        For Each aTrackGap In aMessage.ListOfGapsBehind
                            If myCarStatuses.ContainsKey(aTrackGap.CarID) AndAlso myEntryList.ContainsKey(aTrackGap.CarID) AndAlso myEntryList(aTrackGap.CarID) = aCategoryLetter Then
                                WriteValueToWorkbook(aTrackGap.CarID, myCarStatuses(aTrackGap.CarID).LapNumber, myCarStatuses(aTrackGap.CarID).StintNumber, myCarStatuses(aTrackGap.CarID).StintLapNumber, aTrackGap.Gap, "Track Gap To Cat. Leader Behind")
                            End If
                        Next
                    Else
                        ' We are in the same category, but not the leader.
                        If myCarStatuses.ContainsKey(aMessage.ItemID) Then

                            For Each aTrackGap In aMessage.ListOfGapsBehind
                                ' For a non-leader, the gap is taken from the entry in its list
                                ' behind that is its class leader, if present.
                                Dim aClassLeader As String = myDictOfCategoryLeader(aCategoryLetter)
                                If aTrackGap.CarID = aClassLeader Then
                                    WriteValueToWorkbook(aMessage.ItemID, myCarStatuses(aMessage.ItemID).LapNumber, myCarStatuses(aMessage.ItemID).StintNumber, myCarStatuses(aMessage.ItemID).StintLapNumber, aTrackGap.Gap, "Track Gap To Cat. Leader Ahead")
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub HandlePositionUIUPdateMessage(ByVal aMessage As PositionUIUpdateMessage)
        ' If we receive a message of overall leader, then update the id reference.
        If aMessage.Position = 1 AndAlso aMessage.PosType = PositionUIUpdateMessage.PositionType.Overall Then
            ' The overall leader ID is replaced on each P1 overall position message and is read by
            ' the track gap handler.
            myOverallLeader = aMessage.ItemID
        End If

        ' If the car is the class leader, update the id reference.
        If aMessage.Position = 1 AndAlso aMessage.PosType = PositionUIUpdateMessage.PositionType.Category Then
            ' The class leader is recorded under the car's category only when that category is
            ' already known; otherwise the message has no effect.
            If myEntryList.ContainsKey(aMessage.ItemID) Then myDictOfCategoryLeader(myEntryList(aMessage.ItemID)) = aMessage.ItemID
        End If
    End Sub

#End Region


    Public Sub HandleBulkRefreshDataUIUpdateMessage(message As BulkRefreshDataUIUpdateMessage)
        For Each aMessage As BaseUIUpdateMessage In message.ListOfUIUpdateMessages
            ' Each contained message is dispatched with isFromBulkMessage True, which only changes
            ' how lap messages treat driving time.
            Me.ReceiveUIUpdateMessage(aMessage, True)
        Next
    End Sub

    Private Sub btn_AddParameter_Click(sender As Object, e As EventArgs) Handles btn_AddParameter.Click
        ' New parameters start from the parameter's constructor with True; the grid shows them
        ' through the binding source.
        Me.myListOfExportParameters.Add(New ExcelExportProfileParameter(True))
    End Sub

    Private Sub btn_RemoveParameter_Click(sender As Object, e As EventArgs) Handles btn_RemoveParameter.Click
        Dim result As DialogResult
        Dim indices As List(Of Integer)
        Dim lastRowToRemove As Integer
        ' Whole-row selection is handled first; otherwise the rows touched by selected cells are
        ' removed. Only a Yes answer deletes.
        If dgv_ParameterList.SelectedRows IsNot Nothing AndAlso dgv_ParameterList.SelectedRows.Count > 0 Then

            result = MessageBox.Show("Are you sure you want to delete the selected parameters?", "Confirm delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If result <> DialogResult.Cancel AndAlso result <> DialogResult.No Then
                ' Rows are removed from the last selected entry to the first, each by its grid row
                ' index into the bound list.
                For i = dgv_ParameterList.SelectedRows.Count - 1 To 0 Step -1
                    Me.myListOfExportParameters.RemoveAt(dgv_ParameterList.SelectedRows(i).Index)
                Next
            End If


        ElseIf dgv_ParameterList.SelectedCells IsNot Nothing AndAlso dgv_ParameterList.SelectedCells.Count > 0 Then
            result = MessageBox.Show("Are you sure you want to delete the selected parameters?", "Confirm delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If result <> DialogResult.Cancel AndAlso result <> DialogResult.No Then
                indices = New List(Of Integer)
                For z = 0 To dgv_ParameterList.SelectedCells.Count - 1
                    lastRowToRemove = dgv_ParameterList.SelectedCells(z).RowIndex
                    If Not indices.Contains(lastRowToRemove) Then
                        indices.Add(lastRowToRemove)
                    End If
                Next
                ' Row indices are de-duplicated and sorted, then removed from the highest down so
                ' earlier indices do not shift. With rows 1 and 3 selected, 3 is removed first,
                ' then 1.
                indices.Sort()
                For r = indices.Count - 1 To 0 Step -1
                    Me.myListOfExportParameters.RemoveAt(indices(r))
                Next
            End If
        End If
    End Sub

    Private Sub btn_DunplicateSelected_Click(sender As Object, e As EventArgs) Handles btn_DunplicateSelected.Click
        Dim listToClone As List(Of ExcelExportProfileParameter)
        Dim indices As List(Of Integer)

        ' Duplicates the selected rows, or the rows under the selected cells, by cloning their
        ' bound parameters and appending the copies at the end of the list.
        If dgv_ParameterList.SelectedRows IsNot Nothing AndAlso dgv_ParameterList.SelectedRows.Count > 0 Then

            listToClone = New List(Of ExcelExportProfileParameter)
            For i = 0 To dgv_ParameterList.SelectedRows.Count - 1
                ' Clones are collected before any are added so that adding rows does not alter the
                ' selection being read.
                listToClone.Add(dgv_ParameterList.SelectedRows(i).DataBoundItem.Clone)
            Next

            For Each aParameter In listToClone
                Me.ListOfExportParameters.Add(aParameter)
            Next

        ElseIf dgv_ParameterList.SelectedCells IsNot Nothing AndAlso dgv_ParameterList.SelectedCells.Count > 0 Then
            indices = New List(Of Integer)
            For i = 0 To dgv_ParameterList.SelectedCells.Count - 1
                Dim aRow = dgv_ParameterList.SelectedCells(i).RowIndex
                If Not indices.Contains(aRow) Then
                    indices.Add(aRow)
                End If
            Next
            ' Sorting keeps the copies in grid order; each row is cloned once even when several of
            ' its cells are selected.
            indices.Sort()

            listToClone = New List(Of ExcelExportProfileParameter)
            For y = 0 To indices.Count - 1
                listToClone.Add(dgv_ParameterList.Rows(indices(y)).DataBoundItem.Clone)
            Next
            For Each aParameter In listToClone
                Me.ListOfExportParameters.Add(aParameter)
            Next


        End If
    End Sub

    Private Sub btn_SelectWorkbook_Click(sender As Object, e As EventArgs) Handles btn_SelectWorkbook.Click
        Dim aDlg As OpenFileDialog

        aDlg = New OpenFileDialog

        If aDlg.ShowDialog() = DialogResult.OK Then
            Me.WorkbookPath = aDlg.FileName

            ' Forces the bound text box to re-read WorkbookPath right away so it shows the chosen
            ' file.
            If tb_WorkbookPath.DataBindings.Count > 0 Then
                tb_WorkbookPath.DataBindings(0).ReadValue()
            End If

        End If
    End Sub

    Private Sub btn_AddRule_Click(sender As Object, e As EventArgs) Handles btn_AddRule.Click
        Dim anExportParameter As ExcelExportProfileParameter

        If myMainBS.Current IsNot Nothing Then
            anExportParameter = TryCast(myMainBS.Current, ExcelExportProfileParameter)
            ' Adds a new rule to the current parameter's rule list; the rule grid shows it because
            ' myRulesBS follows that list.
            If anExportParameter IsNot Nothing Then anExportParameter.ListOfRules.AddNew()
        End If


    End Sub

    Private Sub btn_RemoveSelectedRule_Click(sender As Object, e As EventArgs) Handles btn_RemoveSelectedRule.Click
        Dim result As DialogResult

        result = MessageBox.Show("Are you sure you want to delete the selected rule?", "Confirm delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        ' Only a Yes answer removes the rule that is current in the rule grid.
        If result <> DialogResult.Cancel AndAlso result <> DialogResult.No Then
            If myRulesBS.Current IsNot Nothing Then myRulesBS.RemoveCurrent()
        End If


    End Sub

#Region "IWorksheetControl"

    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControlInternal.WorksheetNameChanged
    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControlInternal.AddNewWorksheet

    ''' <summary>
    ''' Both interfaces share the same Excel icon resource.
    ''' </summary>
    ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControlInternal.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            Return My.Resources.Excel
        End Get
    End Property

    ''' <summary>
    ''' The profile is not stored in layouts; it is saved and loaded through the JSON Save and Load
    ''' methods instead.
    ''' </summary>
    ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout, IProjectObject.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the three ribbon bars defined on the control's designer surface.
    ''' </summary>
    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar, IProjectObject.GetRibbonBar
        Return New DevComponents.DotNetBar.RibbonBar() {rbn_1, rbn_2, rbn_3}
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl, IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function

#End Region

#Region "IProjectItem Implementation"

    Property IsAddedToProject As Boolean = True Implements IProjectObject.IsAddedToProject, IWorksheetControl.IsAddedToProject

    ''' <summary>
    ''' XML load and save are empty; persistence for this profile goes through Load and Save.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As Xml.XmlElement) Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.LoadFromXML, IWorksheetControl.LoadFromXML

    End Sub

    ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed, IProjectObject.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public Sub SaveToXML(parentXMLElement As Xml.XmlElement) Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.SaveToXML, IWorksheetControl.SaveToXML

    End Sub

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet

    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

#End Region

#Region "UI Update Contract"

    ''' <summary>
    ''' Project-level in-memory ID, separate from myID used with the writer and myUIControlID used
    ''' for UI updates.
    ''' </summary>
    Property InMemoryID As Guid Implements IProjectObject.InMemoryId

    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged

    ''' <summary>
    ''' Reads and writes go through Name, so renaming via WorksheetName also raises
    ''' WorksheetNameChanged.
    ''' </summary>
    Public Property WorksheetName As String Implements IProjectObject.WorksheetName, IWorksheetControl.WorksheetName
        Get
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property

    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        ' MemberwiseClone makes a shallow copy: the clone shares the same parameter list, caches
        ' and child controls as the original.
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        ' Uses the current control name as the project object name.
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub

    ''' <summary>
    ''' Deserializes a profile from JSON, copies its serialized settings onto this control through
    ''' the setters so bound controls refresh, and appends its parameters; any exception returns
    ''' False.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        Try
            Dim deserializedProfile As LiveExcelExportProfile

            deserializedProfile = JsonConvert.DeserializeObject(Of LiveExcelExportProfile)(System.IO.File.ReadAllText(filePath))

            WorkbookPath = deserializedProfile.WorkbookPath
            AutoWorksheetEnabled = deserializedProfile.AutoWorksheetEnabled
            TemplateWorksheetName = deserializedProfile.TemplateWorksheetName
            VBAFunctionToCallAfterNewWorksheetIsCreated = deserializedProfile.VBAFunctionToCallAfterNewWorksheetIsCreated
            VBAFunctionToCallAfterACellHasBeenWrittenTo = deserializedProfile.VBAFunctionToCallAfterACellHasBeenWrittenTo

            ' Parameters are appended to the existing list rather than replacing it, so loading
            ' into a profile that already has rows keeps them.
            For Each aParam In deserializedProfile.ListOfExportParameters
                myListOfExportParameters.Add(aParam)
            Next

            Return True
        Catch ex As Exception
            ' Any read or parse failure returns False, and settings copied before the failure stay
            ' applied.
            Return False
        End Try
    End Function

    Public Sub Save(filePath As String) Implements IProjectObject.Save
        Dim aJSONfile As String

        ' Serializes this control with indentation; opt-in serialization restricts the output to
        ' the JsonProperty members.
        aJSONfile = JsonConvert.SerializeObject(Me, Formatting.Indented)

        System.IO.File.WriteAllText(filePath, aJSONfile)
    End Sub

    Public Property UpdatedSinceOpen As Boolean = True Implements IProjectObject.UpdatedSinceOpen

    ''' <summary>
    ''' Identifies this control to the UI update system and is stamped on every database request it
    ''' queues.
    ''' </summary>
    ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID
        Get
            Return myUIControlID
        End Get
    End Property

    ''' <summary>
    ''' The list of outstanding database operations
    ''' </summary>
    ''' <remarks></remarks>
    Private myDatabaseRequests As List(Of DatabaseRequest)

    ''' <summary>
    ''' Non automatic properties for the IUIUpdateControl which do not need the extra property definision of each controls
    ''' </summary>
    ''' <remarks></remarks>
    Private myUIControlID As Guid = Guid.NewGuid

    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        If myDatabaseRequests Is Nothing Then
            GetDatabaseRequests = Nothing
        Else
            GetDatabaseRequests = myDatabaseRequests.ToArray
            ' The pending list is handed out once and then cleared, so each batch from a refresh
            ' is returned a single time and later calls return Nothing until the next refresh.
            myDatabaseRequests = Nothing
        End If
    End Function


    ''' <summary>
    ''' No initialization messages are supplied; data arrives through pushed messages and bulk
    ''' refreshes.
    ''' </summary>
    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages

        Return Nothing

    End Function

    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl

    End Sub

    ''' <summary>
    ''' Dispatches by runtime type; the first matching branch wins, so a message type derived from a
    ''' listed type goes to whichever test comes first. Unlisted types are ignored.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage, isFromBulkMessage As Boolean)
        If TypeOf (anUpdateMessage) Is LapUIUpdateMessage Then
            HandleLapUIMessage(CType(anUpdateMessage, LapUIUpdateMessage), isFromBulkMessage)
        ElseIf TypeOf (anUpdateMessage) Is SectorUIUpdateMessage Then
            HandleSectorUIMessage(CType(anUpdateMessage, SectorUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is SpeedTrapUIUpdateMessage Then
            HandleSpeedTrapUIMessage(CType(anUpdateMessage, SpeedTrapUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is PitstopUIUpdateMessage Then
            HandlePitStopUIMessage(CType(anUpdateMessage, PitstopUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is InOutLapUIUpdateMessage Then
            HandleInOutLapUIUpdateMessage(CType(anUpdateMessage, InOutLapUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is StintUIUpdateMessage Then
            HandleStintUIMessage(CType(anUpdateMessage, StintUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is CarUIUpdateMessage Then
            HandleCarUIUpdateMessage(CType(anUpdateMessage, CarUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is SessionStatusUIUpdateMessage Then
            Dim aSessionUIUpdateMessage As SessionStatusUIUpdateMessage
            aSessionUIUpdateMessage = CType(anUpdateMessage, SessionStatusUIUpdateMessage)
            ' Session length is taken as sent, including values the lap and pit handlers treat as
            ' unknown, such as zero or Double.MaxValue.
            mySessionLength = aSessionUIUpdateMessage.SessionLength
            ' Double.MaxValue means no offset in this message, so the previous offset is kept.
            If aSessionUIUpdateMessage.UTCOffset <> Double.MaxValue Then myUTCOffset = aSessionUIUpdateMessage.UTCOffset
            ' Characters that Excel does not allow in worksheet names (\ / * [ ] : ?) become
            ' spaces. For example, "FP1: Run?" becomes "FP1  Run ". The cleaned name is the one
            ' compared and stored.
            Dim lSessionName As String = System.Text.RegularExpressions.Regex.Replace(If(aSessionUIUpdateMessage.UserAppliedSessionName, ""), "[\\/*\[\]:?]", " ")
            ' A sheet copy is considered only when the cleaned session name changes, so repeated
            ' session status messages do not create duplicate sheets.
            If myCurrentSessionName <> lSessionName Then
                myCurrentSessionName = lSessionName
                ' While exporting in auto-worksheet mode with a template name, the new session
                ' gets its own sheet copied from the template.
                If AutoWorksheetEnabled AndAlso myIsExporting AndAlso myTemplateWorksheetName <> "" Then CopyWorksheet(myCurrentSessionName, myTemplateWorksheetName)
            End If
        ElseIf TypeOf (anUpdateMessage) Is IntervalUIUpdateMessage Then
            HandleIntervalUIUpdateMessage(CType(anUpdateMessage, IntervalUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is SafetyCarUIUpdateMessage Then
            Dim aSafetyCarMessage As SafetyCarUIUpdateMessage
            aSafetyCarMessage = CType(anUpdateMessage, SafetyCarUIUpdateMessage)
            ' Safety car lap time is written under the item ID "SC" with all lap numbers 0, so
            ' only parameters whose car field is "SC" receive it.
            If myIsExporting AndAlso aSafetyCarMessage.AverageLapTime <> Double.MaxValue Then WriteValueToWorkbook("SC", 0, 0, 0, Helpers.LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(aSafetyCarMessage.AverageLapTime, True), "Safety Car Lap Time [mm:ss.ddd]")
        ElseIf TypeOf (anUpdateMessage) Is ResetUIUpdateMessage Then
            ' A reset clears every per-session cache, including categories and leaders, but keeps
            ' the cached weather and track status messages, session length, UTC offset and session
            ' name.
            myEntryList.Clear()
            myCarStatuses.Clear()
            myDictOfLapIds.Clear()
            myDictOfLapStintInfo.Clear()
            myDictOfCategoryLeader.Clear()
            myDictOfDictOfLeaderLapTime.Clear()
            myDictOfLeaderLapTime.Clear()
        ElseIf TypeOf (anUpdateMessage) Is LapNumericTagUIUpdateMessage Then
            HandleLapNumericTagMessage(CType(anUpdateMessage, LapNumericTagUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is EstimatedTimeRemainingUIUpdateMessage Then
            HandleEstimatedTimeRemainingUIUpdateMessage(CType(anUpdateMessage, EstimatedTimeRemainingUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is GapUIUpdateMessage Then
            HandleGapUIUpdateMessage(CType(anUpdateMessage, GapUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is TrackGapUIUpdateMessage Then
            HandleTrackGapUIUpdateMessage(CType(anUpdateMessage, TrackGapUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is PositionUIUpdateMessage Then
            HandlePositionUIUPdateMessage(CType(anUpdateMessage, PositionUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is TrackStatusUIUpdateMessage Then
            HandleTrackStatusUIUpdateMessage(CType(anUpdateMessage, TrackStatusUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is WeatherUIUpdateMessage Then
            HandleWeatherUIUpdateMessage(CType(anUpdateMessage, WeatherUIUpdateMessage))
        ElseIf TypeOf (anUpdateMessage) Is LapValidationUIUpdateMessage Then
            HandleLapValidationUIUpdateMessage(CType(anUpdateMessage, LapValidationUIUpdateMessage))

        End If

    End Sub

    ''' <summary>
    ''' Writes lap validity to the "Track Limits" name using the stint numbers cached for that car
    ''' and lap; if the lap was never seen, stint and stint lap 0 are used.
    ''' </summary>
    Private Sub HandleLapValidationUIUpdateMessage(aMessage As LapValidationUIUpdateMessage)
        Dim aStintNumber As Integer
        Dim aLapNumber As Integer
        Dim aKey As String

        If myIsExporting Then

            aStintNumber = 0
            aLapNumber = 0

            ' Rebuilds the same car-pipe-lap key used when caching in HandleLapUIMessage, for
            ' example "12|35".
            aKey = aMessage.CarID & "|" & aMessage.LapNumber

            If myDictOfLapStintInfo.ContainsKey(aKey) Then
                aStintNumber = myDictOfLapStintInfo(aKey).StintNumber
                aLapNumber = myDictOfLapStintInfo(aKey).StintLapNumber
            End If

            ' True is written when the status is Valid and False otherwise.
            WriteValueToWorkbook(aMessage.CarID, aMessage.LapNumber, aStintNumber, aLapNumber, aMessage.ValidationStatus = LapValidationStatus.Valid, "Track Limits")
        End If

    End Sub

    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage

        ' Bulk refresh messages are unpacked and replayed with the bulk flag set; everything else
        ' goes through the normal dispatcher with it cleared.
        If TypeOf (anUpdateMessage) Is BulkRefreshDataUIUpdateMessage Then
            Me.HandleBulkRefreshDataUIUpdateMessage(CType(anUpdateMessage, BulkRefreshDataUIUpdateMessage))
        Else
            Me.ReceiveUIUpdateMessage(anUpdateMessage, False)
        End If

    End Sub

    ''' <summary>
    ''' Raised by btn_RefreshAllData after the request list is filled.
    ''' </summary>
    Property ReinitializationFlag() As Boolean = False Implements IUIUpdateControl.ReinitializationFlag

    ReadOnly Property RequiresPaint() As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Messages are handled on the UI thread, which lets handlers and the grid touch controls and
    ''' the parameter list directly.
    ''' </summary>
    ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Refresh results arrive as BulkRefreshDataUIUpdateMessage batches, which
    ''' ReceiveUIUpdateMessage unpacks.
    ''' </summary>
    ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Live Export Methods"
    Private Delegate Sub HandleWorkbookClosedErrorDelegate(aUserAlreadyWarned As Boolean)
    ''' <summary>
    ''' Called by the writer when the workbook is no longer open; the message box is skipped if the
    ''' user was already warned, and the export is stopped either way.
    ''' </summary>
    Public Sub HandleWorkbookClosedError(aUserAlreadyWarned As Boolean) Implements IExcelWriterClient.HandleWorkbookClosedError

        If Me.InvokeRequired Then
            ' The callback may come from a non-UI thread, so it re-invokes itself on the control's
            ' thread and the original call exits.
            Me.Invoke(New HandleWorkbookClosedErrorDelegate(AddressOf HandleWorkbookClosedError), New Object() {aUserAlreadyWarned})
            Exit Sub
        End If

        If Not (aUserAlreadyWarned) Then

            MessageBox.Show("The workbook " & WorkbookPath & " is no longer open.  The export to this workbook has been stopped.")

        End If

        ' Stopping unlocks the configuration and notifies the writer through the shared stop path.
        StopLiveExport()


    End Sub


#End Region

    Private Sub ButtonItem1_Click(sender As Object, e As EventArgs)
        ' Gets the COM object for the workbook file through its file moniker.
        Runtime.InteropServices.Marshal.BindToMoniker(WorkbookPath)

    End Sub

    Private Sub ButtonItem2_Click(sender As Object, e As EventArgs)

    End Sub

    Public Function CloseWorksheet() As Boolean Implements IWorksheetControlInternal.CloseWorksheet, IProjectObject.CloseWorksheet
        If myIsExporting Then
            ' An active export asks for confirmation; No returns False so the caller keeps the
            ' worksheet open, and Yes stops the export before closing.
            If MessageBox.Show("An Excel Live Export is still active. Are you sure you want to close this worksheet?", "Confirm close worksheet", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                StopLiveExport()
            Else
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns no plug-in ribbon bars; GetRibbonBar supplies the bars instead.
    ''' </summary>
    Public Function GetRibbonBars() As PlugInFramework.HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars
        Return Nothing
    End Function

    ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property


    Private Sub btn_RefreshAllData_Click(sender As Object, e As EventArgs) Handles btn_RefreshAllData.Click

        ' Grab the Item IDs for all of the export parameters.
        Dim allListOfTheItemIDs As New List(Of String)
        ' Collects each distinct car ID from the parameters, so a car used by several parameters
        ' is requested once.
        For Each aParam In myListOfExportParameters
            If Not allListOfTheItemIDs.Contains(aParam.ItemID) Then
                allListOfTheItemIDs.Add(aParam.ItemID)
            End If
        Next

        ' Replaces any request list not yet collected by GetDatabaseRequests.
        myDatabaseRequests = New List(Of DatabaseRequest)

        ' Add a request for all Item IDs that we know about.
        For Each anItemID In allListOfTheItemIDs
            ' One lap information request per car. With parameters for cars "7", "7" and "12" this
            ' adds two requests, and with the three below the list holds five.
            myDatabaseRequests.Add(New DatabaseRequest(Core.Definitions.Enums.eDatabaseRequestType.ReturnLapInformationForCar, {anItemID}, Me.ControlID))
        Next

        ' Add a request to get other known information.
        myDatabaseRequests.Add(New DatabaseRequest(Core.Definitions.Enums.eDatabaseRequestType.ReturnSessionData, {}, Me.ControlID))
        myDatabaseRequests.Add(New DatabaseRequest(Core.Definitions.Enums.eDatabaseRequestType.ReturnCarData, {}, Me.ControlID))
        ' Numeric tag data is requested for every globally known lap numeric tag ID; the
        ' reinitialization flag is raised once all requests are in the list.
        myDatabaseRequests.Add(New DatabaseRequest(Core.Definitions.Enums.eDatabaseRequestType.ReturnNumericTags, Core.Globals.LAP_NUMERIC_TAG_INFOS.Select(Function(x) x.IDString).ToArray, Me.ControlID))

        ' Set the re-initialization flag to true.
        Me.ReinitializationFlag = True


    End Sub

#Region "IUIUpdateControl"
    ReadOnly Property WorksheetControl As Windows.Forms.Control Implements IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    Public Function BroadcastUIUpdateMessages() As System.Collections.Generic.List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

    Public Function GetDatabaseMessages() As System.Collections.Generic.List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Copies the value of each selected cell into the same column of every other row, so one
    ''' setting, such as a worksheet name, can be applied to all parameters.
    ''' </summary>
    Private Sub btn_DuplicateValue_Click(sender As Object, e As EventArgs) Handles btn_DuplicateValue.Click
        Dim aCell As DataGridViewCell
        If dgv_ParameterList.SelectedCells IsNot Nothing Then
            For Each aCell In dgv_ParameterList.SelectedCells
                For y = 0 To dgv_ParameterList.Rows.Count - 1
                    ' The source row is skipped; with several cells selected in one column, the
                    ' last one processed wins.
                    If y <> aCell.RowIndex Then
                        dgv_ParameterList.Rows(y).Cells(aCell.ColumnIndex).Value = aCell.Value
                    End If
                Next
            Next
        End If
    End Sub

#Region "IExcelWriterClient Implementation"

    ' Specifically handles relationships to pit stops.
    Private Class LiveExportCarStatusRecord

        ''' <summary>
        ''' Per-car latest lap, stint and stint-lap counters, updated only by lap messages and read
        ''' by handlers whose messages carry no lap numbers.
        ''' </summary>
        Public Property CarID As String

        Public Property LapNumber As Integer

        Public Property StintLapNumber As Integer

        Public Property StintNumber As Integer


        ''' <summary>
        ''' Counters start at zero until the first lap message for the car sets them.
        ''' </summary>
        Public Sub New(ByVal aCarID As String)
            MyBase.New()
            Me.CarID = aCarID

        End Sub

    End Class

    ''' <summary>
    ''' Gates every workbook write; set by a successful Start and cleared by StopLiveExport.
    ''' </summary>
    Private myIsExporting As Boolean = False


    Private myExcelApp As Excel.Application = Nothing

    ' Specifically provides caches that can be used by exporters.


    ''' <summary>
    ''' Keeps track of what everyone's current lap number is before an action is taken.
    ''' <para>After a message is received, the information is brought up to date.</para>
    ''' <para>Key = CarID</para>
    ''' </summary>
    ''' <remarks></remarks>
    Private myCarStatuses As New Dictionary(Of String, LiveExportCarStatusRecord)

    ''' <summary>
    '''  Provides the current session name.
    ''' </summary>
    ''' <remarks></remarks>
    Private myCurrentSessionName As String

#End Region

End Class
