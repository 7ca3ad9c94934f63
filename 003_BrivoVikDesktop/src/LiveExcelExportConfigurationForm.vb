' Holds the settings for a live export to an Excel workbook: the workbook path, the worksheet
' name, and a 1-based starting column and row. The constructor seeds these values, and four text
' boxes are bound two-way to the properties. Each setter raises PropertyChanged only when the
' value actually changes, which keeps the bound boxes in step when the path is picked from the
' file dialog. The caller reads the properties after the dialog closes and should use them only
' when DialogResult is OK.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Public Class LiveExcelExportConfigurationForm
    Implements INotifyPropertyChanged

    Private myStartingColumn As Integer = 1
    Private myStartingRow As Integer = 1
    Private _WorkbookPath As String
    Private _WorksheetName As String = "Sheet1"

    Public Property WorkbookPath As String
        Get
            Return _WorkbookPath
        End Get
        Set(ByVal aValue As String)
            ' The comparison is ordinal, so a change in letter case alone counts as a change and
            ' raises the event.
            If String.Equals(_WorkbookPath, aValue, StringComparison.Ordinal) Then
                Return
            End If
            _WorkbookPath = aValue
            OnPropertyChanged(New PropertyChangedEventArgs("WorkbookPath"))
        End Set
    End Property
    Public Property WorksheetName As String
        Get
            Return _WorksheetName
        End Get
        Set(ByVal aValue As String)
            If String.Equals(_WorksheetName, aValue, StringComparison.Ordinal) Then
                Return
            End If
            _WorksheetName = aValue
            OnPropertyChanged(New PropertyChangedEventArgs("WorksheetName"))
        End Set
    End Property
    Public Property StartingColumn As Integer
        Get
            Return Me.myStartingColumn
        End Get
        Set(ByVal aValue As Integer)
            If (Me.myStartingColumn = aValue) Then
                Return
            End If
            ' Values below 1 are dropped without an event, so the previous value stays; for
            ' example, with StartingColumn at 1, setting 0 or -3 leaves it at 1.
            If (aValue >= 1) Then
                Me.myStartingColumn = aValue
                OnPropertyChanged(New PropertyChangedEventArgs("StartingColumn"))
            End If
        End Set
    End Property
    Public Property StartingRow As Integer
        Get
            Return Me.myStartingRow
        End Get
        Set(ByVal aValue As Integer)
            If (Me.myStartingRow = aValue) Then
                Return
            End If
            ' Rows follow the same rule as StartingColumn and start at 1.
            If (aValue >= 1) Then
                Me.myStartingRow = aValue
                OnPropertyChanged(New PropertyChangedEventArgs("StartingRow"))
            End If
        End Set
    End Property

    Public Sub New(ByVal aWBPath As String, ByVal aWSName As String, ByVal aStartCol As Integer, ByVal aStartRow As Integer)
        InitializeComponent()

        Me.WorkbookPath = aWBPath
        ' Each of \ / * [ ] : ? becomes a space, so "Q1/Q2" becomes "Q1 Q2", because Excel rejects
        ' these characters in sheet names. Only the constructor cleans the name; later edits in
        ' the text box reach the setter unchanged.
        Me.WorksheetName = Regex.Replace(aWSName, "[\\/*\[\]:?]", " ")
        Me.StartingColumn = aStartCol
        Me.StartingRow = aStartRow
        ' Cancel is the default so that closing the window or pressing Cancel reports Cancel; only
        ' the OK button changes it.
        Me.DialogResult = DialogResult.Cancel

        ' The bindings are added after the properties are set, so the boxes open showing the
        ' starting values. OnPropertyChanged mode pushes each keystroke to the property.
        Me.tb_WorkbookName.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me, "WorkbookPath", False, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.tb_WorksheetName.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me, "WorksheetName", False, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.tb_StartingColumn.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me, "StartingColumn", False, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.tb_StartingRow.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me, "StartingRow", False, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
    End Sub

    Private Sub btn_SelectWorkbook_Click(sender As System.Object, e As System.EventArgs) Handles btn_SelectWorkbook.Click
        Dim aPath As String = BeldeVel.Core.WinForms.Helpers.FileHelperFunctionsWinForms.GetLoadFilePath("Excel Workbook (*.xlsx;*.xlsm)|*.xlsx;*.xlsm", Me.WorkbookPath)
        ' An empty string means the file dialog was closed without a choice, so the current path
        ' is kept.
        If aPath <> "" Then
            ' A missing file is reported and the current path is kept.
            If Not System.IO.File.Exists(aPath) Then
                MessageBox.Show("The specified Excel Workbook does not exist.")
                Return
            End If
            Me.WorkbookPath = aPath
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WorkbookPath"))
        End If
    End Sub

    Private Sub btn_Ok_Click(sender As System.Object, e As System.EventArgs) Handles btn_Ok.Click
        ' DialogResult is set before Close so the caller sees OK once ShowDialog returns.
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btn_Cancel_Click(sender As System.Object, e As System.EventArgs) Handles btn_Cancel.Click
        Me.Close()

    End Sub

    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Single raise point used by all four setters.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal eventArgs As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, eventArgs)
    End Sub

End Class
