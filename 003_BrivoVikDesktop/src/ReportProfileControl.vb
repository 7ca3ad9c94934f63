' Edits a report profile inside a workbook worksheet and starts report generation from it. The
' grid lists profile items with buttons to move rows up and down, an include checkbox, a display
' index and an orientation. Text boxes, image boxes and format checkboxes are bound to the
' ReportProfile object and write back on every property change. Load replaces that object with a
' deserialized one, so it rebuilds the bindings, the chapter list, the comment images and the grid
' source against the new instance. Save and GenerateReport both first copy the comment images from
' the images control into the profile. GenerateReport then validates the profile, asks before
' overwriting existing output, and hands the work to Main.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar.Metro.ColorTables
Imports BeldeVel.Core.WinForms.Helpers
Imports BeldeVel.ProjectFramework.Definitions
Imports BeldeVel.ReportGeneration.Globals
Imports BrivoVik.Core
Imports BrivoVik.Core.ReportingGlobals
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.WinFormsControls.Workbook

Public Class ReportProfileControl
    Implements IProjectObject, IWorksheetControlInternal, System.ComponentModel.INotifyPropertyChanged
#Region "Declares"
    ''' <summary>
    ''' Receives the request to add open controls to the profile, and runs automatic or custom
    ''' report generation.
    ''' </summary>
    Private myMain As Main
    ''' <summary>
    ''' Binds ReportProfile.ListOfProfileItems to the grid; RefreshDataSource disposes it and
    ''' replaces it with a new one whenever items are added or cleared.
    ''' </summary>
    Private myBs As BindingSource
    ''' <summary>
    ''' Kept from the constructor; the same manager and category list are also passed to the chapter
    ''' list control.
    ''' </summary>
    Private myCarProfileManager As BaseCarProfileManager
    Private myListOfCategrories As BindingList(Of CategoryCorrelationItem)
#End Region

#Region "Properties"
    ''' <summary>
    ''' Main component containing the configuration
    '''   of which elements will participate in the report
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ReportProfile As ReportProfile = New ReportProfile(My.Settings.DefaultCustomReportLogoPath)

    ''' <summary>
    ''' Maps a checkbox onto the HTML bit of the ReportFormat flags, so HTML and PDF can be selected
    ''' independently.
    ''' </summary>
    Public Property IsFormatHTML As Boolean
        Get
            ' Masks out every bit except HTML; with ReportFormat = HTML Or PDF, the mask gives
            ' HTML and the property returns True.
            Return (ReportProfile.ReportFormat And eReportFormat.HTML) = eReportFormat.HTML
        End Get
        Set(value As Boolean)
            ' Returns early so an unchanged value leaves ReportFormat untouched.
            If IsFormatHTML = value Then
                Return
            End If
            If value Then
                ReportProfile.ReportFormat = ReportProfile.ReportFormat Or eReportFormat.HTML

            Else
                ' Clears only the HTML bit; starting from HTML Or PDF, the result is PDF alone.
                ReportProfile.ReportFormat = (ReportProfile.ReportFormat And Not eReportFormat.HTML)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same bit-flag mapping as IsFormatHTML, applied to the PDF bit.
    ''' </summary>
    Public Property IsFormatPDF As Boolean
        Get
            Return (ReportProfile.ReportFormat And eReportFormat.PDF) = eReportFormat.PDF
        End Get
        Set(value As Boolean)
            If IsFormatPDF = value Then
                Return
            End If
            If value Then
                ReportProfile.ReportFormat = ReportProfile.ReportFormat Or eReportFormat.PDF

            Else
                ReportProfile.ReportFormat = (ReportProfile.ReportFormat And Not eReportFormat.PDF)
            End If
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Builds the grid, binds every editor to the initial ReportProfile, and embeds the default
    ''' logo file when one exists.
    ''' </summary>
    Sub New(ByVal aMain As Main, ByVal aListOfSessions As BindingList(Of SessionProjectItem), ByVal aListOfCategories As BindingList(Of CategoryCorrelationItem), ByVal aCarProfileManager As BaseCarProfileManager,
            ByVal aListOfReportStructures As BindingList(Of ReportStructure))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        myMain = aMain
        myCarProfileManager = aCarProfileManager
        myListOfCategrories = aListOfCategories
        ' The chapter list control gets the same sessions, categories, car profile manager and
        ' report structures this control receives.
        ReportChapterListControl1.InitializeLists(aListOfSessions, aListOfCategories, aCarProfileManager, aListOfReportStructures)
        Me.Dock = DockStyle.Fill

        ' Attached before the DataSource is assigned below, so the assignment itself runs
        ' AddColumns and the grid gets its columns.
        AddHandler DataGridViewX1.DataSourceChanged, AddressOf AddColumns

        AddHandler DataGridViewX1.CellContentClick, AddressOf HandleCellContentClicked
        AddHandler DataGridViewX1.CellValueChanged, AddressOf HandleCellValueChanged

        DataGridViewX1.AllowUserToResizeRows = False
        ' With auto-generation off, the grid shows only the columns built by AddColumns.
        DataGridViewX1.AutoGenerateColumns = False
        DataGridViewX1.RowHeadersVisible = False
        DataGridViewX1.AllowUserToAddRows = False

        myBs = New BindingSource
        ' The binding source wraps the profile's own list, so grid edits such as IncludeInReport,
        ' DisplayIndex and Orientation go directly into ReportProfile.
        myBs.DataSource = ReportProfile.ListOfProfileItems
        DataGridViewX1.DataSource = myBs

        ' Each binding writes back on every property change, so the profile is current without the
        ' editor losing focus; Load repeats this exact set against a new profile.
        chb_IncludeTitlePage.DataBindings.Add(New Binding("Checked", ReportProfile, "IncludeTitlePage", False, DataSourceUpdateMode.OnPropertyChanged))
        tb_ReportTitle.DataBindings.Add(New Binding("Text", ReportProfile, "ReportTitle", True, DataSourceUpdateMode.OnPropertyChanged))
        tb_Championship.DataBindings.Add(New Binding("Text", ReportProfile, "Championship", True, DataSourceUpdateMode.OnPropertyChanged))
        tb_EventName.DataBindings.Add(New Binding("Text", ReportProfile, "EventName", True, DataSourceUpdateMode.OnPropertyChanged))
        tb_SessionName.DataBindings.Add(New Binding("Text", ReportProfile, "SessionName", True, DataSourceUpdateMode.OnPropertyChanged))
        tb_Date.DataBindings.Add(New Binding("Text", ReportProfile, "DateP", True, DataSourceUpdateMode.OnPropertyChanged))
        tb_Cars.DataBindings.Add(New Binding("Text", ReportProfile, "Cars", True, DataSourceUpdateMode.OnPropertyChanged))
        tb_ExecutiveSummary.DataBindings.Add(New Binding("Text", ReportProfile, "ExecSummary", True, DataSourceUpdateMode.OnPropertyChanged))
        tb_Comments.DataBindings.Add(New Binding("Text", ReportProfile, "Comments", True, DataSourceUpdateMode.OnPropertyChanged))

        ' Base64ImageBinding connects a picture box's Image to a Base64 string property of the
        ' profile, in both directions.
        pic_CustomImage.DataBindings.Add(New BeldeVel.Core.WinForms.Helpers.Base64ImageBinding("Image", ReportProfile, "CustomLogo"))
        pic_TrackMap.DataBindings.Add(New BeldeVel.Core.WinForms.Helpers.Base64ImageBinding("Image", ReportProfile, "TrackMapImage"))

        ' These checkboxes bind to this control, not to the profile, and the IsFormat properties
        ' convert their values to and from the ReportFormat flags.
        chb_HTMLFormat.DataBindings.Add("Checked", Me, NameOf(IsFormatHTML), False, DataSourceUpdateMode.OnPropertyChanged)
        chb_PDFFormat.DataBindings.Add("Checked", Me, NameOf(IsFormatPDF), False, DataSourceUpdateMode.OnPropertyChanged)

        ReportChapterListControl1.InitializeListOfChapters(ReportProfile.ListOfChapters)

        ' The default logo path comes from settings through the ReportProfile initializer; the
        ' file is embedded as a Base64 PNG. Any read or decode error is caught and the profile
        ' keeps its existing logo.
        Try
            If IO.File.Exists(ReportProfile.CustomLogoPath) Then

                Dim miImageString As String
                ' Using disposes the image once it is converted, which releases the file lock that
                ' Image.FromFile holds.
                Using miImage As Image = Image.FromFile(ReportProfile.CustomLogoPath)
                    miImageString = ImageHelpers.ImageToBase64(miImage, System.Drawing.Imaging.ImageFormat.Png)
                End Using
                ReportProfile.CustomLogo = miImageString
            End If
        Catch ex As Exception

        End Try


    End Sub

#End Region

#Region "Event handlers"

    ''' <summary>
    ''' Runs on every DataSourceChanged, so RefreshDataSource also rebuilds the columns. This keeps
    ''' the DisplayIndex maximum equal to the current item count.
    ''' </summary>
    Private Sub AddColumns()
        Dim DataGridViewColumn1 As New DataGridViewLabelXColumn
        DataGridViewColumn1.DataPropertyName = "ItemName"
        DataGridViewColumn1.Name = "ItemName"
        DataGridViewColumn1.HeaderText = "Name"
        DataGridViewColumn1.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        Dim DataGridViewButtonXColumn1 As New DataGridViewButtonXColumn
        ' The column named IncreaseColumnOrder is labelled Up, and it lowers the row's
        ' DisplayIndex so the row moves earlier; HandleCellContentClicked tells the buttons apart
        ' by these names.
        DataGridViewButtonXColumn1.Text = "Up"
        DataGridViewButtonXColumn1.HeaderText = ""
        DataGridViewButtonXColumn1.UseColumnTextForButtonValue = True
        DataGridViewButtonXColumn1.Width = 20
        DataGridViewButtonXColumn1.Name = "IncreaseColumnOrder"

        Dim DataGridViewButtonXColumn2 As New DataGridViewButtonXColumn
        DataGridViewButtonXColumn2.Text = "Dn"
        DataGridViewButtonXColumn2.HeaderText = ""
        DataGridViewButtonXColumn2.UseColumnTextForButtonValue = True
        DataGridViewButtonXColumn2.Width = 20
        DataGridViewButtonXColumn2.Name = "DecreaseColumnOrder"

        Dim DataGridViewCheckBox As New DataGridViewCheckBoxXColumn
        DataGridViewCheckBox.DataPropertyName = "IncludeInReport"
        DataGridViewCheckBox.HeaderText = "Include"
        DataGridViewCheckBox.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewCheckBox.Width = 62
        ' Redraws the include cell's text and colour before each paint, so the value appears as a
        ' coloured word.
        AddHandler DataGridViewCheckBox.BeforeCellPaint, AddressOf ColumnIncludeInReport_BeforeCellPaint

        Dim DataGridViewIntegerInputColumn As New DataGridViewIntegerInputColumn
        DataGridViewIntegerInputColumn.DataPropertyName = "DisplayIndex"
        DataGridViewIntegerInputColumn.Name = "DisplayIndex"
        DataGridViewIntegerInputColumn.HeaderText = "Display Index"
        DataGridViewIntegerInputColumn.ShowUpDown = True
        DataGridViewIntegerInputColumn.Increment = 1
        DataGridViewIntegerInputColumn.MinValue = 0
        ' Limits typed indices to the valid range; with 5 items, input runs from 0 to 4.
        DataGridViewIntegerInputColumn.MaxValue = ReportProfile.ListOfProfileItems.Count - 1
        DataGridViewIntegerInputColumn.Width = 60
        DataGridViewIntegerInputColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewIntegerInputColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        Dim DataGridViewComboBoxColumn As New DataGridViewComboBoxExColumn
        DataGridViewComboBoxColumn.DataPropertyName = "Orientation"
        DataGridViewComboBoxColumn.Name = "Orientation"
        DataGridViewComboBoxColumn.HeaderText = "Orientation"
        ' Offers every PageOrientation enum value, and the bound Orientation property receives the
        ' one selected.
        DataGridViewComboBoxColumn.DataSource = System.Enum.GetValues(GetType(ReportingGlobals.PageOrientation))

        ' Clears the old columns first, because this method runs each time the data source
        ' changes.
        DataGridViewX1.Columns.Clear()
        DataGridViewX1.Columns.Add(DataGridViewButtonXColumn1)
        DataGridViewX1.Columns.Add(DataGridViewButtonXColumn2)
        DataGridViewX1.Columns.Add(DataGridViewColumn1)
        DataGridViewX1.Columns.Add(DataGridViewCheckBox)
        DataGridViewX1.Columns.Add(DataGridViewIntegerInputColumn)
        DataGridViewX1.Columns.Add(DataGridViewComboBoxColumn)
    End Sub


    ''' <summary>
    ''' The sender is the column, and its Text and TextColor are set for the cell about to be
    ''' painted: red False, green True, and grey dashes for the indeterminate state.
    ''' </summary>
    Private Sub ColumnIncludeInReport_BeforeCellPaint(sender As Object, e As BeforeCellPaintEventArgs)
        Dim LocalCheckBox As DataGridViewCheckBoxXColumn = TryCast(sender, DataGridViewCheckBoxXColumn)
        If LocalCheckBox IsNot Nothing Then
            Select Case LocalCheckBox.CheckState
                Case CheckState.Unchecked
                    LocalCheckBox.Text = "False"
                    LocalCheckBox.TextColor = Color.Red

                Case CheckState.Checked
                    LocalCheckBox.Text = "True"
                    LocalCheckBox.TextColor = Color.Green

                Case Else
                    LocalCheckBox.Text = "----"
                    LocalCheckBox.TextColor = Color.DarkGray

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Handles only clicks on button cells, and tells the Up and Dn columns apart by the names set
    ''' in AddColumns.
    ''' </summary>
    Private Sub HandleCellContentClicked(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs)
        If TypeOf Me.DataGridViewX1.CurrentCell Is DevComponents.DotNetBar.Controls.DataGridViewButtonXCell Then
            Dim DataGridViewButtonXColumn1 As DataGridViewButtonXColumn = TryCast(Me.DataGridViewX1.Columns(e.ColumnIndex), DataGridViewButtonXColumn)
            If DataGridViewButtonXColumn1 IsNot Nothing Then
                Select Case DataGridViewButtonXColumn1.Name
                    Case "IncreaseColumnOrder"
                        ' Row 0 cannot move up; the guard keeps DisplayIndex from going below 0.
                        If ReportProfile.ListOfProfileItems(e.RowIndex).DisplayIndex <= 0 Then Return
                        ReportProfile.ListOfProfileItems(e.RowIndex).DisplayIndex -= 1
                        ' Renumbers the other rows around the moved row's new index, then sorts
                        ' the list so the row positions match DisplayIndex.
                        RefreshColumnOrderValues(ReportProfile.ListOfProfileItems(e.RowIndex).DisplayIndex, e.RowIndex)
                        ReportProfile.ListOfProfileItems.Sort(Function(x, y) x.DisplayIndex.CompareTo(y.DisplayIndex))
                        DataGridViewX1.Refresh()

                    Case "DecreaseColumnOrder"
                        ' The last row cannot move down; with 4 items, a row at index 3 stays put.
                        If ReportProfile.ListOfProfileItems(e.RowIndex).DisplayIndex >= ReportProfile.ListOfProfileItems.Count - 1 Then Return
                        ReportProfile.ListOfProfileItems(e.RowIndex).DisplayIndex += 1
                        RefreshColumnOrderValues(ReportProfile.ListOfProfileItems(e.RowIndex).DisplayIndex, e.RowIndex)
                        ReportProfile.ListOfProfileItems.Sort(Function(x, y) x.DisplayIndex.CompareTo(y.DisplayIndex))
                        DataGridViewX1.Refresh()
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes DisplayIndex a gap-free sequence 0..Count-1 in which row anIndex keeps value aValue.
    ''' The other rows take the remaining values in order of their current DisplayIndex, with ties
    ''' resolved toward the earlier list position.
    ''' </summary>
    Private Sub RefreshColumnOrderValues(ByVal aValue As Integer, ByVal anIndex As Integer)
        Dim ListOfOriginalRowIndices As New List(Of Integer)
        ' Example with four rows at 0,1,2,3 when row 1 moves down to 2 (aValue 2, anIndex 1): i=0
        ' picks row 0 and gives it 0, i=1 picks row 2 (value 2) and gives it 1, i=2 is skipped,
        ' and i=3 gives row 3 the value 3. The result is 0,2,1,3, so the sort puts row 1 after row
        ' 2.
        For i As Integer = 0 To ReportProfile.ListOfProfileItems.Count - 1
            Dim miLowestValue As Integer = Integer.MaxValue
            Dim miNewValueIndex As Integer = 0
            ' The value aValue is reserved for the moved row, so no other row is assigned it.
            If i <> aValue Then
                For j As Integer = 0 To ReportProfile.ListOfProfileItems.Count - 1
                    ' Skips the moved row and any row already renumbered in this pass. The
                    ' smallest remaining DisplayIndex wins, and strict less-than keeps the first
                    ' row found when values tie.
                    If j <> anIndex AndAlso (Not ListOfOriginalRowIndices.Contains(j) And ReportProfile.ListOfProfileItems(j).DisplayIndex < miLowestValue) Then
                        miLowestValue = ReportProfile.ListOfProfileItems(j).DisplayIndex
                        miNewValueIndex = j
                    End If
                Next
                ' Records the row as done, so a later i cannot pick it again after its value
                ' changes.
                ListOfOriginalRowIndices.Add(miNewValueIndex)
                ReportProfile.ListOfProfileItems(miNewValueIndex).DisplayIndex = i
            End If
        Next
        DataGridViewX1.Refresh()
    End Sub

    ''' <summary>
    ''' Reacts only to edits in the DisplayIndex column, and treats a typed value like an Up or Dn
    ''' move.
    ''' </summary>
    Private Sub HandleCellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        If e.ColumnIndex = DataGridViewX1.Columns("DisplayIndex").Index Then
            ' Reads the value from the grid cell and passes it with the row index, so the edited
            ' row keeps the typed index and the other rows shift around it.
            Dim miChangedIndex As Integer = DataGridViewX1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
            Dim miRowIndexChanged As Integer = e.RowIndex

            RefreshColumnOrderValues(miChangedIndex, miRowIndexChanged)
            ' Sorting makes the list order follow the renumbered values, and the grid redraws in
            ' that order.
            ReportProfile.ListOfProfileItems.Sort(Function(x, y) x.DisplayIndex.CompareTo(y.DisplayIndex))

            DataGridViewX1.Refresh()

        End If
    End Sub

    ''' <summary>
    ''' Adds a profile item at the end of the list, and ignores it when an item with the same
    ''' ItemName already exists.
    ''' </summary>
    Public Sub AddNewItem(ByVal aReportProfileItem As ReportProfileItem)

        For Each ReportProfileItem1 As ReportProfileItem In ReportProfile.ListOfProfileItems
            If ReportProfileItem1.ItemName = aReportProfileItem.ItemName Then
                Return
            End If
        Next
        ' The new item's index is the old count; with 3 items it gets DisplayIndex 3, which keeps
        ' the sequence continuous.
        aReportProfileItem.DisplayIndex = ReportProfile.ListOfProfileItems.Count
        ReportProfile.ListOfProfileItems.Add(aReportProfileItem)
        ' Rebuilding the source makes the grid show the new row, and also raises the DisplayIndex
        ' maximum.
        RefreshDataSource()

    End Sub

    Public Sub ClearList()
        ReportProfile.ListOfProfileItems.Clear()
        RefreshDataSource()
    End Sub

    ''' <summary>
    ''' Detaches and reattaches the grid so it re-reads the list. Each DataSource assignment raises
    ''' DataSourceChanged, which rebuilds the columns through AddColumns.
    ''' </summary>
    Private Sub RefreshDataSource()
        DataGridViewX1.DataSource = Nothing
        myBs.Dispose()
        myBs = New BindingSource
        myBs.DataSource = ReportProfile.ListOfProfileItems
        DataGridViewX1.DataSource = myBs
    End Sub

#End Region

#Region "Save/Load"


    ''' <summary>
    ''' Copies the comment images into the profile, then serializes the whole ReportProfile to XML,
    ''' overwriting the file.
    ''' </summary>
    Public Sub Save(ByVal aFilePath As String) Implements IProjectObject.Save
        PopulateReportProfileImages()

        Using myStreamWriter As New IO.StreamWriter(aFilePath, False)
            ' The serializer uses the profile's runtime type, so any derived profile type is
            ' written with all its members.
            Dim x As New System.Xml.Serialization.XmlSerializer(ReportProfile.GetType)
            x.Serialize(myStreamWriter, ReportProfile)
        End Using
    End Sub

    ''' <summary>
    ''' Returns False if reading or rebinding throws and True otherwise. ReportProfile is replaced
    ''' as soon as deserialization succeeds, so a later failure leaves the new profile in place
    ''' while returning False.
    ''' </summary>
    Public Function Load(ByVal aFilePath As String) As Boolean Implements IProjectObject.Load
        Try
            Using myStreamReader As New IO.StreamReader(aFilePath)
                Dim x As New System.Xml.Serialization.XmlSerializer(ReportProfile.GetType)
                ReportProfile = DirectCast(x.Deserialize(myStreamReader), ReportProfile)

            End Using

            ' If the profile stores a logo as a file path, the file is embedded as a Base64 PNG
            ' and the path is cleared, so later saves store the image itself. If the file is
            ' missing or unreadable, the error is ignored and the path is kept.
            If ReportProfile.CustomLogoPath <> "" Then
                Try

                    Dim miImageString As String
                    Using miImage As Image = Image.FromFile(ReportProfile.CustomLogoPath)
                        miImageString = ImageHelpers.ImageToBase64(miImage, System.Drawing.Imaging.ImageFormat.Png)
                    End Using
                    ReportProfile.CustomLogo = miImageString
                    ReportProfile.CustomLogoPath = ""

                Catch ex As Exception

                End Try


            End If

            ' Same conversion for the track map: embed the file, then clear the path.
            If ReportProfile.TrackMapPath <> "" Then
                Try

                    Dim miImageString As String
                    Using miImage As Image = Image.FromFile(ReportProfile.TrackMapPath)
                        miImageString = ImageHelpers.ImageToBase64(miImage, System.Drawing.Imaging.ImageFormat.Png)
                    End Using
                    ReportProfile.TrackMapImage = miImageString
                    ReportProfile.TrackMapPath = ""
                Catch ex As Exception

                End Try
            End If
            ' The existing bindings still point at the profile object that was replaced, so they
            ' are removed before new ones are added against the loaded instance.
            chb_IncludeTitlePage.DataBindings.Clear()
            tb_ReportTitle.DataBindings.Clear()
            tb_Championship.DataBindings.Clear()
            tb_EventName.DataBindings.Clear()
            tb_SessionName.DataBindings.Clear()
            tb_Date.DataBindings.Clear()
            tb_Cars.DataBindings.Clear()
            tb_ExecutiveSummary.DataBindings.Clear()
            tb_Comments.DataBindings.Clear()

            pic_CustomImage.DataBindings.Clear()
            pic_TrackMap.DataBindings.Clear()
            pan_Custom.DataBindings.Clear()
            chb_HTMLFormat.DataBindings.Clear()
            chb_PDFFormat.DataBindings.Clear()
            ' Also clears bindings on the control itself, before the format checkboxes are bound
            ' back to it.
            Me.DataBindings.Clear()

            chb_IncludeTitlePage.DataBindings.Add(New Binding("Checked", ReportProfile, "IncludeTitlePage", False, DataSourceUpdateMode.OnPropertyChanged))
            tb_ReportTitle.DataBindings.Add(New Binding("Text", ReportProfile, "ReportTitle", True, DataSourceUpdateMode.OnPropertyChanged))
            tb_Championship.DataBindings.Add(New Binding("Text", ReportProfile, "Championship", True, DataSourceUpdateMode.OnPropertyChanged))
            tb_EventName.DataBindings.Add(New Binding("Text", ReportProfile, "EventName", True, DataSourceUpdateMode.OnPropertyChanged))
            tb_SessionName.DataBindings.Add(New Binding("Text", ReportProfile, "SessionName", True, DataSourceUpdateMode.OnPropertyChanged))
            tb_Date.DataBindings.Add(New Binding("Text", ReportProfile, "DateP", True, DataSourceUpdateMode.OnPropertyChanged))
            tb_Cars.DataBindings.Add(New Binding("Text", ReportProfile, "Cars", True, DataSourceUpdateMode.OnPropertyChanged))
            tb_ExecutiveSummary.DataBindings.Add(New Binding("Text", ReportProfile, "ExecSummary", True, DataSourceUpdateMode.OnPropertyChanged))
            tb_Comments.DataBindings.Add(New Binding("Text", ReportProfile, "Comments", True, DataSourceUpdateMode.OnPropertyChanged))

            pic_CustomImage.DataBindings.Add(New BeldeVel.Core.WinForms.Helpers.Base64ImageBinding("Image", ReportProfile, "CustomLogo"))
            pic_TrackMap.DataBindings.Add(New BeldeVel.Core.WinForms.Helpers.Base64ImageBinding("Image", ReportProfile, "TrackMapImage"))

            chb_HTMLFormat.DataBindings.Add("Checked", Me, NameOf(IsFormatHTML), False, DataSourceUpdateMode.OnPropertyChanged)
            chb_PDFFormat.DataBindings.Add("Checked", Me, NameOf(IsFormatPDF), False, DataSourceUpdateMode.OnPropertyChanged)

            ' Points the chapter list at the loaded profile's chapters, replacing the ones from
            ' the old profile.
            ReportChapterListControl1.InitializeListOfChapters(ReportProfile.ListOfChapters)

            ' Puts the loaded comment images back into the images control; this is the reverse of
            ' PopulateReportProfileImages.
            PopulateUIImagesFromReportProfile()
            RefreshDataSource()

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "IProjectObject implemented elements"

    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject
    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged

    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        ' MemberwiseClone makes a shallow copy, so the clone shares this control's ReportProfile,
        ' child controls and binding source.
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        ' Passes the current Name with the event, so the project entry is labelled the same as
        ' this worksheet.
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub


    ''' <summary>
    ''' One name serves the control, the project object and the worksheet. Renaming also fills in an
    ''' empty report title; naming a new sheet Monza while the title is empty makes the title Monza.
    ''' </summary>
    Public Overloads Property Name As String Implements IProjectObject.Name, IProjectObject.WorksheetName, IWorksheetControlInternal.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            ' An identical name, or the class name itself, changes nothing and raises no rename
            ' event.
            If String.Equals(MyBase.Name, value, StringComparison.Ordinal) Then Return
            If value = Me.GetType.Name OrElse value = MyBase.Name Then Return
            If ReportProfile Is Nothing = False Then
                If ReportProfile.ReportTitle = "" Then
                    ReportProfile.ReportTitle = value
                End If
            End If

            MyBase.Name = value
            ' Raised only after MyBase.Name is updated, so handlers read the new name.
            RaiseEvent WorksheetNameChanged(Me, MyBase.Name)
        End Set
    End Property

    ''' <summary>
    ''' Always reports True, and the setter does not store a value.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(value As Boolean)
            If UpdatedSinceOpen = value Then Return

        End Set
    End Property

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IProjectObject.CanBeSavedInLayout, IWorksheetControlInternal.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property

    Public Function GetRibbonBar() As RibbonBar() Implements IProjectObject.GetRibbonBar, IWorksheetControlInternal.GetRibbonBar
        Return New DevComponents.DotNetBar.RibbonBar() {rbn_Auto, rbn_CustomReport}
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IProjectObject.GetWorksheetProjectControl, IWorksheetControlInternal.GetWorksheetProjectControl
        Return Me
    End Function

    ''' <summary>
    ''' Always reports True, and the setter does not store a value.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject, IWorksheetControlInternal.IsAddedToProject
        Get
            Return True
        End Get
        Set(value As Boolean)
            If IsAddedToProject = value Then Return

        End Set
    End Property

    Public Sub LoadFromXML(parentXMLElement As Xml.XmlElement) Implements IProjectObject.LoadFromXML, IWorksheetControlInternal.LoadFromXML

    End Sub

    Public Sub SaveToXML(parentXMLElement As Xml.XmlElement) Implements IProjectObject.SaveToXML, IWorksheetControlInternal.SaveToXML

    End Sub

    Private Sub btn_PopulateProfile_Click(sender As Object, e As EventArgs) Handles btn_PopulateProfile.Click
        ' Main decides which open controls become profile items, and adds them back through
        ' AddNewItem on this control.
        myMain.AddOpenControlsToReportProfile(Me)
    End Sub

    ''' <summary>
    ''' Clears both the profile list and the grid rows, but keeps the existing binding source.
    ''' </summary>
    Private Sub btn_RemoveAll_Click(sender As Object, e As EventArgs) Handles btn_RemoveAll.Click
        ReportProfile.ListOfProfileItems.Clear()
        DataGridViewX1.Rows.Clear()
        DataGridViewX1.Refresh()
    End Sub

#End Region

    ''' <summary>
    ''' Validation runs in this order: title not empty, no # in the title, and at least one format.
    ''' Next, existing output files are checked and deleted only after the user confirms. After
    ''' that, the work goes to Main as an automatic or a custom report.
    ''' </summary>
    Private Sub GenerateReport(ByVal anIsAutoReport As Boolean)
        ' AutoReport is set and the images are copied before validation, so they are in the
        ' profile even if validation stops the run.
        ReportProfile.AutoReport = anIsAutoReport
        PopulateReportProfileImages()
        If ReportProfile.ReportTitle = "" Then
            MessageBox.Show("Please enter a valid title for the report.")
            Return
        End If

        If ReportProfile.ReportTitle.Contains("#") Then
            MessageBox.Show("The title of your report cannot contain the symbol ""#""")
            Return
        End If

        ' With both checkboxes cleared the flags equal None; any other combination passes.
        If ReportProfile.ReportFormat = eReportFormat.None Then
            MessageBox.Show("Please select at least one format for your report - either HTML or PDF", "No format selected", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim miReportName As String = ReportProfile.ReportTitle

        ' The output base path has no extension; each chosen format adds .html or .pdf to it.
        Dim miPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BrivoVik\Reporting\" & Report.CleanupFileName(miReportName)

        ' With both formats, one prompt covers whichever files exist. When both exist, both are
        ' deleted; otherwise only the one found. Declining or any failed delete stops generation.
        If IsFormatHTML AndAlso IsFormatPDF Then
            If IO.File.Exists(miPath & ".html") AndAlso IO.File.Exists(miPath & ".pdf") Then
                If MessageBox.Show("A report of this name already exists, would you like to overwrite it?", "Overwrite report", MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then
                    Try
                        IO.File.Delete(miPath & ".html")
                    Catch ex As Exception
                        MessageBox.Show("Unable to delete file.  Report generation stopped.")
                        Return
                    End Try

                    Try
                        IO.File.Delete(miPath & ".pdf")
                    Catch ex As Exception
                        MessageBox.Show("Unable to delete file.  Report generation stopped.")
                        Return
                    End Try

                Else
                    Return
                End If
            ElseIf IO.File.Exists(miPath & ".html") Then

                If MessageBox.Show("A report of this name already exists, would you like to overwrite it?", "Overwrite report", MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then
                    Try
                        IO.File.Delete(miPath & ".html")
                    Catch ex As Exception
                        MessageBox.Show("Unable to delete file.  Report generation stopped.")
                        Return
                    End Try

                Else
                    Return
                End If

            ElseIf IO.File.Exists(miPath & ".pdf") Then
                If MessageBox.Show("A report of this name already exists, would you like to overwrite it?", "Overwrite report", MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then
                    Try
                        IO.File.Delete(miPath & ".pdf")
                    Catch ex As Exception
                        MessageBox.Show("Unable to delete file.  Report generation stopped.")
                        Return
                    End Try

                Else
                    Return
                End If
            End If

        ElseIf IsFormatHTML Then
            ' With a single format, only that format's file is checked and deleted.
            If IO.File.Exists(miPath & ".html") Then
                If MessageBox.Show("A report of this name already exists, would you like to overwrite it?", "Overwrite report", MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then
                    Try
                        IO.File.Delete(miPath & ".html")
                    Catch ex As Exception
                        MessageBox.Show("Unable to delete file.  Report generation stopped.")
                        Return
                    End Try

                Else
                    Return
                End If
            End If
        ElseIf IsFormatPDF Then
            If IO.File.Exists(miPath & ".pdf") Then
                If MessageBox.Show("A report of this name already exists, would you like to overwrite it?", "Overwrite report", MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then
                    Try
                        IO.File.Delete(miPath & ".pdf")
                    Catch ex As Exception
                        MessageBox.Show("Unable to delete file.  Report generation stopped.")
                        Return
                    End Try

                Else
                    Return
                End If
            End If
        End If

        ' An automatic report needs the template library file from the user options; a missing
        ' file stops generation before Main is called.
        If anIsAutoReport Then
            If IO.File.Exists(UserOptions.GetInstance.ReportTemplateLibraryPath) = False Then
                MessageBox.Show("The selected template library doesn't exist.  Please go into the options and choose a valid report template library.")
                Return
            End If
            ' Main builds the automatic report from the profile; a failed result shows its message
            ' to the user and ends here.
            Dim miReturnMessage As ReportCreationReturnMessage = myMain.CreateAutoReport_Stints(ReportProfile)

            If miReturnMessage.Successful = False Then
                MessageBox.Show(miReturnMessage.MessageToUser, "Error creating report", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
        Else
            ' A custom report gets this whole control, not just the profile.
            myMain.GenerateReportFromProfile(Me)
        End If

    End Sub

#Region "IWorksheetControlInternal implemented elements"


    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed, IProjectObject.RenameAllowed
        Get
            Return True
        End Get
    End Property

#Region "Image handling"

    Private Sub btn_SelectCustomLogoFile_Click(sender As Object, e As EventArgs) Handles btn_SelectCustomLogoFile.Click
        ' An empty path means no file was chosen, and the logo stays as it is.
        Dim miFilePath As String = FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("Images (*.jpeg, *.jpg, *.png)|*.jpeg;*.jpg;*.png", "")
        If miFilePath = "" = False Then

            Dim miImageString As String
            ' Loads, converts to Base64 PNG, then disposes the image, so the chosen file is not
            ' left locked; the binding updates the picture box from CustomLogo.
            Using miImage As Image = Image.FromFile(miFilePath)
                miImageString = ImageHelpers.ImageToBase64(miImage, System.Drawing.Imaging.ImageFormat.Png)
            End Using

            ReportProfile.CustomLogo = miImageString
        End If
    End Sub

    ''' <summary>
    ''' Implements INotifyPropertyChanged for this control; here it is raised only by the two radio
    ''' button handlers below.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Event RequestCloseWorksheet As Definitions.Worksheet.RequestCloseWorksheetEventHandler Implements IWorksheetControlInternal.RequestCloseWorksheet

    Public Event WorksheetNameChanged As Definitions.Worksheet.WorksheetNameChangedEventHandler Implements IWorksheetControlInternal.WorksheetNameChanged

    Public Event AddNewWorksheet As Definitions.Worksheet.AddNewWorksheetEventHandler Implements IWorksheetControlInternal.AddNewWorksheet

#End Region

#End Region


    ''' <summary>
    ''' Raises PropertyChanged using ReportProfile's AutoReport property name; both radio button
    ''' handlers send the same notification.
    ''' </summary>
    Private Sub rb_AutoReport_CheckedChanged(sender As Object, e As EventArgs)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(ReportProfile.AutoReport)))
    End Sub

    Private Sub rb_CustomReport_CheckedChanged(sender As Object, e As EventArgs)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(ReportProfile.AutoReport)))
    End Sub

#Region "Image buttonts"

    Private Sub btn_SelectTrackImage_Click(sender As Object, e As EventArgs) Handles btn_SelectTrackImage.Click

        ' Same flow as the logo picker, but the Base64 PNG is stored in TrackMapImage.
        Dim miFilePath As String = FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("Images (*.jpeg, *.jpg, *.png)|*.jpeg;*.jpg;*.png", "")
        If miFilePath = "" = False Then

            Dim miImageString As String
            Using miImage As Image = Image.FromFile(miFilePath)
                miImageString = ImageHelpers.ImageToBase64(miImage, System.Drawing.Imaging.ImageFormat.Png)
            End Using

            ReportProfile.TrackMapImage = miImageString
        End If
    End Sub

    Private Sub btn_ClearCustomLogoSelection_Click(sender As Object, e As EventArgs) Handles btn_ClearCustomLogoSelection.Click
        ' Clears the stored logo by setting an empty string; the picture box binding reads it.
        ReportProfile.CustomLogo = ""
    End Sub

    Private Sub btn_ClearTrackImageSelection_Click(sender As Object, e As EventArgs) Handles btn_ClearTrackImageSelection.Click
        ReportProfile.TrackMapImage = ""
    End Sub

#End Region

    ''' <summary>
    ''' Always allows the worksheet to close, with no save prompt.
    ''' </summary>
    Public Function CloseWorksheet() As Boolean Implements IWorksheetControlInternal.CloseWorksheet, IProjectObject.CloseWorksheet
        Return True
    End Function

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControlInternal.GetRibbonBars

    End Function

    Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControlInternal.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            Return My.Resources.ReportProfile
        End Get
    End Property

    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ControlID As Guid Implements IWorksheetControlInternal.ControlID
        Get
            Return myControlID
        End Get
    End Property

    ''' <summary>
    ''' A new Guid is created for each instance, so ControlID tells apart two open controls even
    ''' when they have the same name.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid

#Region "ReportImages"

    ''' <summary>
    ''' Rebuilds the profile's comment image list from the images control. Clearing it first means
    ''' repeated saves or generations do not add duplicates.
    ''' </summary>
    Private Sub PopulateReportProfileImages()

        ReportProfile.ListOfCommentsImages.Clear()
        For Each ImageRawData In ReportCommentsImagesControl1.GetImages
            ReportProfile.ListOfCommentsImages.Add(New SizedEmbeddedImage(ImageRawData.ImageName, ImageRawData.ImageString, ImageRawData.ImageWidth, ImageRawData.ImageHeight))
        Next

    End Sub

    ''' <summary>
    ''' Replaces the control's images with the profile's, and wires each item to the images
    ''' control's own HandleAddComment handler.
    ''' </summary>
    Private Sub PopulateUIImagesFromReportProfile()

        ReportCommentsImagesControl1.ClearImages()
        For Each Image In ReportProfile.ListOfCommentsImages
            ReportCommentsImagesControl1.AddImage(New ReportCommentImageItem(Image.name, Image.imageData, Image.width, Image.height, AddressOf ReportCommentsImagesControl1.HandleAddComment))
        Next
    End Sub


#End Region

    Private Sub btn_GenerateAutoReport_Click(sender As Object, e As EventArgs) Handles btn_GenerateAutoReport.Click
        GenerateReport(True)
    End Sub

    Private Sub btn_GenerateCustomReport_Click(sender As Object, e As EventArgs) Handles btn_GenerateCustomReport.Click
        GenerateReport(False)
    End Sub

    Private Sub btn_AddChapter_Click(sender As Object, e As EventArgs) Handles btn_AddChapter.Click
        ReportChapterListControl1.AddNewChapter()
    End Sub


    ''' <summary>
    ''' Inserts the tag [[imageName]] at the caret in the comments box. Setting Text resets the
    ''' selection, so the caret is moved past the tag afterwards. Example: caret 5 in "Hello world"
    ''' with img1 gives "Hello[[img1]] world" and a caret of 13. The OnPropertyChanged binding then
    ''' copies the new text to the profile's Comments.
    ''' </summary>
    Private Sub addImageToComment(imageName As String) Handles ReportCommentsImagesControl1.InsertComment
        '--- Create the  tag that will be added ---
        Dim imageTag As String = "[[" & imageName & "]]"

        '--- Get the current cursor position ---
        Dim cursorPosition As Integer = tb_Comments.SelectionStart

        '--- Insert the tag at the cursor position ---
        tb_Comments.Text = tb_Comments.Text.Insert(cursorPosition, imageTag)

        '--- Move the cursor after the inserted tag ---
        tb_Comments.SelectionStart = cursorPosition + imageTag.Length
        ' Returns focus to the comments box after the click in the images control, so typing
        ' continues at the caret.
        tb_Comments.Focus()
    End Sub

End Class
