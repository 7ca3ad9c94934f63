' Provides a minimal worksheet control that fills its host, shows an image in a picture box and
' binds a text box to a session-time number. Most worksheet interface members return fixed
' answers: no ribbon bars, project object or icon, renaming not allowed, excluded from saved
' layouts, and closing always allowed. XML load and save do nothing, so no state survives a layout
' reload. Each instance gets its own Guid when it is created.
Imports BrivoVik.WinFormsControls.Workbook

Public Class BlankWorksheetControl
    Implements IWorksheetControlInternal
    Private _CurrentSessionTime As Double
    ''' <summary>
    ''' Backing value for the session-time text box; the setter raises no change notification, so a
    ''' value set from code is not pushed to the text box by the binding.
    ''' </summary>
    Property CurrentSessionTime As Double
        Get
            Return _CurrentSessionTime
        End Get
        Set(ByVal value As Double)
            _CurrentSessionTime = value
        End Set
    End Property
    Public Sub New()
        Me.InitializeComponent()
        ' Docking to Fill makes the control take the whole area its host gives it.
        Me.Dock = DockStyle.Fill

        ' Binds the text box Text to CurrentSessionTime on this control; with OnPropertyChanged,
        ' each edit is written back as the text changes rather than when focus leaves.
        tb_SessionTime.DataBindings.Add(New Binding("Text", Me, "CurrentSessionTime", False, DataSourceUpdateMode.OnPropertyChanged))
    End Sub

    Public Sub SetImage(ByVal anImage As Image)
        PictureBox1.Image = anImage
        ' Refresh repaints the picture box at once instead of waiting for the next paint cycle.
        PictureBox1.Refresh()
    End Sub

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.CanBeSavedInLayout
        Get
            ' False tells the host to leave this worksheet out of saved layouts, which fits the
            ' empty SaveToXML.
            Return False
        End Get
    End Property

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetRibbonBar
        Return Nothing
    End Function

    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetWorksheetProjectControl
        Return Nothing
    End Function

    ''' <summary>
    ''' Only stores the flag the host sets; nothing in this control reads it.
    ''' </summary>
    Public Property IsAddedToProject As Boolean = False Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.IsAddedToProject

    Public Sub LoadFromXML(ByVal parentXMLElement As System.Xml.XmlElement) Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.LoadFromXML

    End Sub

    Public Property WorksheetName As String Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetName
        Get
            ' The worksheet name is the control's Name; no WorksheetNameChanged event is raised
            ' from here.
            Return Me.Name
        End Get
        Set(ByVal value As String)
            Me.Name = value
        End Set
    End Property



    Public Sub SaveToXML(ByVal parentXMLElement As System.Xml.XmlElement) Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.SaveToXML

    End Sub

    Private Sub btn_SetSessionTime_Click(sender As Object, e As EventArgs) Handles btn_SetSessionTime.Click

    End Sub


    Public Function CloseWorksheet() As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.CloseWorksheet
        ' Returning True lets the host close the worksheet without any prompt.
        Return True
    End Function

    Public Event RequestCloseWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.RequestCloseWorksheetEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.RequestCloseWorksheet

    Public Event WorksheetNameChanged As Global.BrivoVik.Desktop.Definitions.Worksheet.WorksheetNameChangedEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetNameChanged

    Public Event AddNewWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.AddNewWorksheet

    Public Function GetRibbonBars() As Global.BrivoVik.Desktop.Definitions.PlugInFramework.HHRibbonBar() Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetRibbonBars
        Return Nothing
    End Function

    Public ReadOnly Property RenameAllowed As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.RenameAllowed
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property WorksheetIcon As Icon Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetIcon
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Assigned once per instance, and not saved because SaveToXML writes nothing.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid
    Public ReadOnly Property ControlID As Guid Implements IWorksheetControlInternal.ControlID
        Get
            Return myControlID
        End Get
    End Property
End Class
