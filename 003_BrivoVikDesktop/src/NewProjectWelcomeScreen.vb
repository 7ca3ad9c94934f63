' Hosts a new-project wizard as a worksheet. An introduction panel is shown first, then a fixed
' series of step controls follows, one step at a time. Completion signals from the step controls,
' or calls to AdvanceWizard, move the shared state forward one step. That move switches which step
' control is enabled and raises StateChanged with the old and new states. The worksheet interface
' members are mostly inert: no ribbon, no icon, no XML content, and closing is never refused. A
' resize handler centres and caps the two layout panels.
Imports DevComponents.DotNetBar.Controls
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.WinFormsControls.Workbook
Imports System.Drawing.Drawing2D
Imports DevComponents.DotNetBar
Imports System.Xml

Public Class NewProjectWelcomeScreen
    Implements WinFormsControls.Workbook.IWorksheetControlInternal

    Public Event StateChanged(anOldState As eWizardState, aNewState As eWizardState)
    Public Event OpenHelpFile()

    Public Enum eWizardState
        Championship = 0
        Track = 1
        Import = 2
        ConfigureCars = 3
        CreateDisplays = 4
        CreateTemplateProject = 5
    End Enum
    ''' <summary>
    ''' HandleSelectionCompleted adds one to this, so the enum's numeric order is the order of the
    ''' wizard steps.
    ''' </summary>
    Private myCurrentState As eWizardState = eWizardState.Championship

    Public Event RequestCloseWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.RequestCloseWorksheetEventHandler Implements IWorksheetControlInternal.RequestCloseWorksheet
    Public Event WorksheetNameChanged As Global.BrivoVik.Desktop.Definitions.Worksheet.WorksheetNameChangedEventHandler Implements IWorksheetControlInternal.WorksheetNameChanged
    Public Event AddNewWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler Implements IWorksheetControlInternal.AddNewWorksheet

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' ResizeRedraw repaints the whole control on resize, so OnPaint's full-area fill also
        ' covers newly exposed space.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        ' The introduction panel covers the step controls until btn_Continue hides it.
        pan_Introduction.BringToFront()
        Dock = DockStyle.Fill
        Name = "New Project Wizard"

        ' The three selection steps share one handler, so each completion advances exactly one
        ' step. ConfigureCars1 is not hooked here, so moving past its step goes through
        ' AdvanceWizard.
        AddHandler SelectChampionship1.SelectionCompleted, AddressOf HandleSelectionCompleted
        AddHandler SelectTrack1.SelectionCompleted, AddressOf HandleSelectionCompleted
        AddHandler SelectData1.SelectionCompleted, AddressOf HandleSelectionCompleted
        AddHandler CreateDisplays1.OpenHelpFile, AddressOf HandleOpenHelpFile

        ' Matches the Championship case in HandleSelectionCompleted, since the state starts there
        ' without that handler running.
        SelectChampionship1.Disabled = False
        SelectTrack1.Disabled = True
        SelectData1.Disabled = True
        ConfigureCars1.Disabled = True
        CreateDisplays1.Disabled = True

        ' The checkbox means "do not show" while the option means "use", so the binding is
        ' NegateBinding rather than a plain Binding.
        chb_DoNotShowProjectWizard.DataBindings.Add(New NegateBinding("Checked", UserOptions.GetInstance(), "UseNewProjectWizard"))
        ' The close button inside the last step closes the worksheet the same way btn_No does.
        AddHandler CreateDisplays1.btn_CloseWizard.Click, AddressOf HandleCloseWizardButtonClick
    End Sub

    Private Sub HandleCloseWizardButtonClick(sender As Object, e As EventArgs)
        RaiseEvent RequestCloseWorksheet(Me)
    End Sub

    Private Sub HandleOpenHelpFile()
        RaiseEvent OpenHelpFile()
    End Sub

    ''' <summary>
    ''' False keeps the wizard out of saved layouts, and LoadFromXML and SaveToXML below do nothing.
    ''' </summary>
    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar
        Return Nothing
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl
        Return Nothing
    End Function

    Public Property IsAddedToProject As Boolean = False Implements IWorksheetControlInternal.IsAddedToProject

    Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements IWorksheetControlInternal.LoadFromXML

    End Sub

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed
        Get
            Return False
        End Get
    End Property

    Public Property WorksheetName As String Implements IWorksheetControlInternal.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            MyBase.Name = value
        End Set
    End Property

    Public Sub SaveToXML(parentXMLElement As XmlElement) Implements IWorksheetControlInternal.SaveToXML

    End Sub

    ''' <summary>
    ''' Advances only when the caller names the current step, so repeated or stale requests are
    ''' ignored. For example, if the state is Track, then AdvanceWizard(Championship) does nothing,
    ''' while AdvanceWizard(Track) moves to Import.
    ''' </summary>
    Public Sub AdvanceWizard(aState As eWizardState)
        If aState = myCurrentState Then
            HandleSelectionCompleted()
        End If
    End Sub

    Private Sub HandleSelectionCompleted()
        ' After CreateDisplays (4) this yields 5, which no case below matches, so the enabled
        ' controls stay as they are but StateChanged is still raised.
        myCurrentState += 1

        Select Case myCurrentState
            Case eWizardState.Championship
                SelectChampionship1.Disabled = False
                SelectTrack1.Disabled = True
                SelectData1.Disabled = True
                ConfigureCars1.Disabled = True
                CreateDisplays1.Disabled = True
            Case eWizardState.Track
                SelectChampionship1.Disabled = True
                SelectTrack1.Disabled = False
                SelectData1.Disabled = True
                ConfigureCars1.Disabled = True
                CreateDisplays1.Disabled = True
            Case eWizardState.Import
                SelectChampionship1.Disabled = True
                SelectTrack1.Disabled = True
                SelectData1.Disabled = False
                ConfigureCars1.Disabled = True
                CreateDisplays1.Disabled = True
            Case eWizardState.ConfigureCars
                SelectChampionship1.Disabled = True
                SelectTrack1.Disabled = True
                SelectData1.Disabled = True
                ConfigureCars1.Disabled = False
                CreateDisplays1.Disabled = True
            Case eWizardState.CreateDisplays
                SelectChampionship1.Disabled = True
                SelectTrack1.Disabled = True
                SelectData1.Disabled = True
                ConfigureCars1.Disabled = True
                CreateDisplays1.Disabled = False
        End Select
        ' The old state is derived as current minus one because the state moves by exactly one
        ' step each time.
        RaiseEvent StateChanged(myCurrentState - 1, myCurrentState)
    End Sub

    Private Sub btn_Continue_Click(sender As Object, e As EventArgs) Handles btn_Continue.Click
        pan_Introduction.Visible = False

        ' -1 is not an enum member and marks leaving the introduction. myCurrentState is not
        ' changed here because it already starts at Championship.
        RaiseEvent StateChanged(-1, eWizardState.Championship)
    End Sub

    Private Sub btn_No_Click(sender As Object, e As EventArgs) Handles btn_No.Click
        RaiseEvent RequestCloseWorksheet(Me)
    End Sub

    Const MAX_WIDTH = 950
    Const MAX_HEIGHT = 550
    Const MAX_HEIGHT_INTRODUCTION = 400

    ''' <summary>
    ''' Caps both panels at MAX_WIDTH and centres them horizontally. For example, width 1150 gives
    ''' panels 950 wide at x 100. VB's "/" returns a Double that is rounded to Integer, so an odd
    ''' difference of 101 gives x 50.
    ''' </summary>
    Private Sub NewProjectWelcomeScreen_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        Dim PosX As Integer
        Dim PosY As Integer

        If MyBase.Width > MAX_WIDTH Then
            TableLayoutPanel1.Width = MAX_WIDTH
            DoubleBufferedTableLayoutPanel1.Width = MAX_WIDTH
            PosX = (MyBase.Width - MAX_WIDTH) / 2
        Else
            TableLayoutPanel1.Width = MyBase.Width
            DoubleBufferedTableLayoutPanel1.Width = MyBase.Width
            PosX = 0
        End If

        ' For example, height 700 gives TableLayoutPanel1 a height of 550 at y 75.
        If MyBase.Height > MAX_HEIGHT Then
            TableLayoutPanel1.Height = MAX_HEIGHT
            DoubleBufferedTableLayoutPanel1.Height = MAX_HEIGHT
            PosY = (MyBase.Height - MAX_HEIGHT) / 2
        Else
            TableLayoutPanel1.Height = MyBase.Height
            DoubleBufferedTableLayoutPanel1.Height = MyBase.Height
            PosY = 0
        End If

        TableLayoutPanel1.Location = New Point(PosX, PosY)

        ' This overrides the introduction panel's height set above. It is centred less strongly:
        ' height 700 gives y = Min(300/4, 75) = 75, and height 500 gives y = Min(100/4, 75) = 25.
        If MyBase.Height > MAX_HEIGHT_INTRODUCTION Then
            DoubleBufferedTableLayoutPanel1.Height = MAX_HEIGHT_INTRODUCTION
            PosY = Math.Min((MyBase.Height - MAX_HEIGHT_INTRODUCTION) / 4, 75)
        Else
            DoubleBufferedTableLayoutPanel1.Height = MyBase.Height
            PosY = 0
        End If

        ' The introduction panel reuses the horizontal position computed for TableLayoutPanel1.
        DoubleBufferedTableLayoutPanel1.Location = New Point(PosX, PosY)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' Paints the whole client area a flat grey after the base painting.
        Using oBrush As New SolidBrush(Color.FromArgb(190, 190, 190))
            e.Graphics.FillRectangle(oBrush, New Rectangle(New Point(0, 0), MyBase.Size))
        End Using
    End Sub

    ''' <summary>
    ''' Returning True lets the host close the wizard without asking.
    ''' </summary>
    Private Function IWorksheetControl_CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet
        Return True
    End Function

    ''' <summary>
    ''' With no Return statement, this yields Nothing.
    ''' </summary>
    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars
    End Function

    Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControl.WorksheetIcon
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControl.WorksheetControl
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
    ''' Created once per instance, so each wizard control has its own ControlID.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid()
End Class
