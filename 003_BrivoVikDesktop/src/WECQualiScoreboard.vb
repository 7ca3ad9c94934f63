' Wraps a WECQualiScoreboardControl as a workbook worksheet. It shows that scoreboard's grid and a
' ribbon text box that is bound to the scoreboard's FocusCar. UI update messages come in through
' ReceiveUIUpdateMessage and are passed, by their runtime type, to the matching handler on the
' wrapped scoreboard. Layout persistence, filtering, appearance settings, CSV/Excel export and
' JSON report tables are all forwarded to the wrapped scoreboard or its grid. The control's Name
' is used as the worksheet name, filter name, export name and report table title, and changing it
' raises WorksheetNameChanged.
Imports System.ComponentModel
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BeldeVel.ProjectFramework.Definitions
Imports BeldeVel.Core.WinForms
Imports BrivoVik.WinFormsControls.Workbook
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Scoreboards

''' <summary>
''' Control to display timing scoreboard from a scoreboard control 
''' </summary>
''' <remarks>Just a control with a side ribbon bar containing settings for the reference car.  
''' If more functionality is desired, rather create a new scoreboard control and wrap it into a IWorksheetControl first rather
''' than adding new functionality to this control and the scoreboard control.</remarks>
Public Class WECQualiScoreboard
    Implements IWorksheetControlInternal
    Implements IUIUpdateControl
    Implements IFilterableControl
    Implements IConfigurableScoreboardAppearance
    Implements IReportJsonTableProvider

    ''' <summary>
    ''' The one wrapped scoreboard, created in the constructor; almost every interface member
    ''' forwards to it, so it must exist before any of them is called.
    ''' </summary>
    Private myScoreboardControl As WECQualiScoreboardControl
    ''' <summary>
    ''' Holds delegates to the grid's export methods and a name lambda; its ribbon bar is the second
    ''' one returned by GetRibbonBar.
    ''' </summary>
    Private myCsvExportController As CsvExportController
    ''' <summary>
    ''' Generated once per instance, so the same ID is reported for all three interfaces that ask
    ''' for it for the life of the control.
    ''' </summary>
    Private myControlID As System.Guid = System.Guid.NewGuid

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Dock = DockStyle.Fill

        ' This assignment goes through the shadowing Name property below, so WorksheetNameChanged
        ' is raised if the text differs from the current base name; no outside handler can be
        ' attached yet at this point.
        Me.Name = "2 Driver Average Qualifying Scoreboard"

        myScoreboardControl = New WECQualiScoreboardControl
        ' Both export delegates are bound to the grid that exists now, and the DirectCast throws
        ' if ScoreboardDGV is not a WECQualiScoreboardDGV; the name lambda reads Me.Name at export
        ' time, so a later rename changes the export name.
        myCsvExportController = New CsvExportController(AddressOf DirectCast(myScoreboardControl.ScoreboardDGV, WECQualiScoreboardDGV).ExportScoreboardToCsv, AddressOf DirectCast(myScoreboardControl.ScoreboardDGV, WECQualiScoreboardDGV).ExportScoreboardToExcel, Function() Me.Name)
        ' Only the grid is placed on this control, and with Dock set to Fill above it fills the
        ' worksheet area.
        Me.Controls.Add(myScoreboardControl.ScoreboardDGV)
        ' Two-way binding with formatting off; OnPropertyChanged pushes every edit of the text box
        ' into FocusCar right away instead of waiting for the box to lose focus.
        tb_ReferenceCar.DataBindings.Add(New Binding("Text", myScoreboardControl, "FocusCar", False, DataSourceUpdateMode.OnPropertyChanged))
    End Sub

    Public ReadOnly Property ControlID As System.Guid Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.ControlID, IWorksheetControlInternal.ControlID, IConfigurableScoreboardAppearance.ControlID
        Get
            Return myControlID
        End Get
    End Property

    Public Function GetDatabaseRequests() As Core.Definitions.UIUpdate.Implementations.DatabaseRequest() Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.GetDatabaseRequests

    End Function

    Public Sub PaintControl(aSessionUIUpdateMessage As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.PaintControl
        ''No periodic repaint necessary
    End Sub

    ''' <summary>
    ''' Checks message types in a fixed order and stops at the first match; a message of any type
    ''' not listed here is dropped without effect.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.ReceiveUIUpdateMessage
        If TypeOf anUpdateMessage Is BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.CarUIUpdateMessage Then
            myScoreboardControl.HandleCarUIUpdateMessage(DirectCast(anUpdateMessage, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.CarUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.TrackUIUpdateMessage Then
            myScoreboardControl.HandleTrackUIUpdateMessage(DirectCast(anUpdateMessage, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.TrackUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.CategoryUIUpdateMessage Then
            myScoreboardControl.HandleCategoryUIUpdateMessage(DirectCast(anUpdateMessage, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.CategoryUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.ResetUIUpdateMessage Then
            ' The reset handler takes no argument, so nothing from the reset message itself
            ' reaches the scoreboard.
            myScoreboardControl.HandleResetUIUpdateMessage()
        ElseIf TypeOf anUpdateMessage Is BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.UserOptionsUIUpdateMessage Then
            myScoreboardControl.HandleOptionsUIMessage(DirectCast(anUpdateMessage, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.UserOptionsUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.WECQualifyingResultUIUpdateMessage Then
            myScoreboardControl.HandleWECQualiUIUpdateMessage(DirectCast(anUpdateMessage, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.WECQualifyingResultUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage Then
            myScoreboardControl.HandlePositionUIUpdateMessage(DirectCast(anUpdateMessage, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.PositionUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.DriverOptionsUIUpdateMessage Then
            myScoreboardControl.HandleDriverOptionsUIUpdateMessage(DirectCast(anUpdateMessage, BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.DriverOptionsUIUpdateMessage))
        End If
    End Sub

    ''' <summary>
    ''' Random scoreboard repaint not needed
    ''' </summary>
    Public ReadOnly Property RequiresPaint As Boolean Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property RunsInUIThread As Boolean Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    Public Function GetInitializationMessages(aTargetControlID As Guid) As System.Collections.Generic.List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.GetInitializationMessages

    End Function

#Region "IWorksheetControlInternal"

    Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements IWorksheetControlInternal.WorksheetIcon
        Get
            Return My.Resources.ScoreboardIcon
        End Get
    End Property

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the ribbonbar for Scoreboard
    ''' </summary>
    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar
        ' The control's own ribbon comes first and the export ribbon second, which sets the order
        ' in which they are returned to the workbook.
        Return (New System.Collections.Generic.List(Of DevComponents.DotNetBar.RibbonBar) From
                          {
                              RibbonBar1, myCsvExportController.rbn_1
                          }).ToArray
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl
        ' Returns Nothing; this worksheet supplies no project object.
        Return Nothing
    End Function

    Public Property IsAddedToProject As Boolean Implements IWorksheetControlInternal.IsAddedToProject

    ''' <summary>
    ''' Restoring layout is fully delegated; this method reads nothing from the element for the
    ''' worksheet's own Name.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControlInternal.LoadFromXML
        Me.myScoreboardControl.LoadFromXML(parentXMLElement)
    End Sub

    ''' <summary>
    ''' Shadows the base Name so that one property serves both as the filter name and as the
    ''' worksheet name shown by the workbook.
    ''' </summary>
    Public Shadows Property Name As String Implements IFilterableControl.Name, IWorksheetControlInternal.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(ByVal Value As String)
            ' The equality check keeps a repeated set from raising the event: setting "Quali A"
            ' twice raises WorksheetNameChanged only once.
            If Value <> MyBase.Name Then
                MyBase.Name = Value
                RaiseEvent WorksheetNameChanged(Me, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Saving is delegated the same way as loading, so whatever the scoreboard writes here is what
    ''' LoadFromXML must be able to read back.
    ''' </summary>
    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControlInternal.SaveToXML
        Me.myScoreboardControl.SaveToXML(parentXMLElement)
    End Sub

    Public ReadOnly Property RenameAllowed As Boolean = True Implements IWorksheetControlInternal.RenameAllowed

    ''' <summary>
    ''' Hands out the wrapped scoreboard's own FilterObject, so edits made through it take effect
    ''' when RefreshFilter calls UpdateFilter.
    ''' </summary>
    Public ReadOnly Property FilterObject As FilterObject Implements IFilterableControl.FilterObject
        Get
            Return Me.myScoreboardControl.FilterObject
        End Get
    End Property

    Public Sub RefreshFilter() Implements IFilterableControl.RefreshFilter
        'Apply the filter
        myScoreboardControl.UpdateFilter()
    End Sub

    ''' <summary>
    ''' CloseControl runs before True is returned, so the scoreboard is detached before the workbook
    ''' removes and disposes this worksheet.
    ''' </summary>
    Function CloseWorksheet() As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.CloseWorksheet
        ''When closing the control, disconnect from all managers to avoid new events
        ''being sent to the control when already disposed
        Me.myScoreboardControl.CloseControl()
        ''Allow the workbook to close this worksheet
        Return True
    End Function

    Public Function GetRibbonBars() As Definitions.PlugInFramework.HHRibbonBar() Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetRibbonBars

    End Function

#End Region

    ''' <summary>
    ''' Returned as False, so this control reports that it does not take bulk initialization.
    ''' </summary>
    Public ReadOnly Property UseBulkInitialization As Boolean Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    Public Property ReinitializationFlag As Boolean = False Implements BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.ReinitializationFlag

    Public Event RequestCloseWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.RequestCloseWorksheetEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.RequestCloseWorksheet

    Public Event WorksheetNameChanged As Global.BrivoVik.Desktop.Definitions.Worksheet.WorksheetNameChangedEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetNameChanged

    Public Event AddNewWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.AddNewWorksheet

    ''' <summary>
    ''' Returns this control itself; the grid and ribbon text box are children of it.
    ''' </summary>
    Public ReadOnly Property WorksheetControl As Control Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the wrapped scoreboard, so appearance edits go straight to the scoreboard that
    ''' paints the grid.
    ''' </summary>
    Public ReadOnly Property ScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel Implements IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
        Get
            Return myScoreboardControl.ScoreboardAppearanceViewModel
        End Get
    End Property

    Public Function BroadcastUIUpdateMessages() As System.Collections.Generic.List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

    Public Function GetDatabaseMessages() As System.Collections.Generic.List(Of Core.Definitions.UIUpdate.Database.IUIDbMessage) Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the report table from the grid with the current worksheet name as its title, so a
    ''' renamed worksheet shows its new name in reports.
    ''' </summary>
    Public Function GetJSONTableItem() As JSONTableItem() Implements IReportJsonTableProvider.GetJSONTableItem
        Dim myDataTable As JSONTableItem = myScoreboardControl.ScoreboardDGV.GetJSONTableItem(Me.Name, False)
        ' When the grid gives no table, Nothing is returned and not an empty array, so callers
        ' must check for Nothing; otherwise the result is a one-element array.
        If Not myDataTable Is Nothing Then
            Return {myDataTable}
        Else
            Return Nothing
        End If
    End Function

End Class
