' Wraps a push-to-pass scoreboard as a workbook worksheet and hands nearly all real work to an
' inner Push2PassScoreboardControl. The constructor builds that inner control and places only its
' grid on this surface, which fills its parent. Saving and loading layout XML, filtering and
' incoming UI update messages are passed straight through to the inner control. Toward the update
' framework it requests the scoreboard configuration under its own ControlID, runs in the UI
' thread and never asks to be painted. The reset button only raises ReinitializationFlag.
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums.Web
Imports BrivoVik.Core.Definitions.RegularServerModels
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Filtering

Public Class PushToPassScoreboard : Implements BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal, IUIUpdateControl, IFilterableControl
    '################################################################################
    ' EVENTS
    '################################################################################

    '################################################################################
    ' MEMBER VARIABLES
    '################################################################################
    Private myScoreboardControl As Push2PassScoreboardControl
    ''' <summary>
    ''' Created once per instance. The same value answers ControlID for both the update and
    ''' worksheet interfaces and tags the database request in GetDatabaseRequests, so both
    ''' identities always match.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid()

    '################################################################################
    ' CONSTRUCTION / INITIALIZATION
    '################################################################################
    Public Sub New()
        InitializeComponent()
        Me.Dock = DockStyle.Fill

        myScoreboardControl = New Push2PassScoreboardControl
        ' Only the inner control's grid becomes a child here. The wrapper keeps the inner object
        ' in a field so it can delegate persistence, filtering and message handling to it.
        Controls.Add(myScoreboardControl.ScoreboardDGV)
    End Sub

    '####################################################################################################
    ' PROPERTIES
    '####################################################################################################
    Private Property Name As String Implements IFilterableControl.Name, Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetName
        Set(value As String)
            ' The guard skips assigning an unchanged name. The property is Private, so it is
            ' reachable only through the interface members it implements.
            If MyBase.Name <> value Then MyBase.Name = value
        End Set
        Get
            Return MyBase.Name
        End Get
    End Property
    Public Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject
        Set(value As Boolean)

        End Set
        Get
            ' Whatever is assigned is thrown away, so this worksheet always reports that it is not
            ' part of a project.
            Return False
        End Get
    End Property
    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed
        Get
            Return True
        End Get
    End Property
    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControl.GetRibbonBar
        ' Builds a one-element array holding only the designer's rbn_1 bar.
        Return (New List(Of DevComponents.DotNetBar.RibbonBar) From {rbn_1}).ToArray
    End Function
    Public Sub SaveToXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControl.SaveToXML
        myScoreboardControl.SaveXML(parentXMLElement)
    End Sub
    Public Sub LoadFromXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControl.LoadFromXML
        myScoreboardControl.LoadXML(parentXMLElement)
    End Sub

    '################################################################################
    ' IUIUpdateControl Implementation
    '################################################################################
    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID
        Get
            Return myControlID
        End Get
    End Property
    '! Set to true to request a full repaint of the control
    Public Property ReinitializationFlag As Boolean Implements IUIUpdateControl.ReinitializationFlag
    '! Set to true if the calling thread should request that the UI control repaints, false otherwise
    Public ReadOnly Property RequiresPaint As Boolean Implements IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property
    '! Set to true if the calling thread should ensure that the PaintControl method is executed on the own thread
    Public ReadOnly Property RunsInUIThread As Boolean Implements IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property
    Public Event RequestCloseWorksheet(aWorksheetControl As IWorksheetControl) Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged(aWorksheetControl As IWorksheetControl, aNewName As String) Implements IWorksheetControl.WorksheetNameChanged
    Public Event AddNewWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    ''' <summary>
    ''' The body is empty, so session status messages and the flash flag have no effect here. This
    ''' matches RequiresPaint returning False.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
    End Sub
    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        ' Exactly one request is made, for the scoreboard configuration, with an empty parameter
        ' array. It is tagged with this instance's ID.
        Dim myRequestAry = New List(Of DatabaseRequest) From {New DatabaseRequest(Enums.eDatabaseRequestType.ScoreboardConfiguration, New String() {}, myControlID)}
        Return myRequestAry.ToArray()
    End Function
    Public Function GetInitializationMessages(aTargetControlID As Guid) As List(Of IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages
        ' Returns Nothing rather than an empty list, so callers must handle a null result.
        Return Nothing
    End Function
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        ' Every message is forwarded unfiltered. Deciding which message types matter is left to
        ' the inner control.
        myScoreboardControl.HandleUIUpdateMessage(anUpdateMessage)
    End Sub

    Public ReadOnly Property FilterObject As BrivoVik.WinFormsControls.Filtering.FilterObject Implements BrivoVik.WinFormsControls.Filtering.IFilterableControl.FilterObject
        Get
            Return myScoreboardControl.FilterObject
        End Get
    End Property
    Public Sub RefreshFilter() Implements BrivoVik.WinFormsControls.Filtering.IFilterableControl.RefreshFilter
        ' The interface's RefreshFilter maps onto the inner control's UpdateFilter, and
        ' FilterObject above reads the inner control's state.
        myScoreboardControl.UpdateFilter()
    End Sub
    Private Sub btn_Configure_Click(sender As Object, e As EventArgs) Handles btn_Configure.Click
        myScoreboardControl.ShowConfigForm()
    End Sub
    Private Sub btn_Reset_Click(sender As Object, e As EventArgs) Handles btn_Reset.Click
        ' Nothing is cleared or redrawn here. The only effect is raising the flag on the update
        ' interface.
        ReinitializationFlag = True
    End Sub
    ''' <summary>
    ''' The function has no body, so by Visual Basic rules it returns the Boolean default, False.
    ''' </summary>
    Private Function IWorksheetControl_CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet
    End Function
    Public Function GetRibbonBars() As HHRibbonBar() Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetRibbonBars
        ' Unlike GetRibbonBar, this returns Nothing instead of an array.
        Return Nothing
    End Function
    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetWorksheetProjectControl
        ' No project object is exposed. This is consistent with IsAddedToProject always being
        ' False.
        Return Nothing
    End Function

    Public ReadOnly Property WorksheetIcon As Drawing.Icon Implements IWorksheetControl.WorksheetIcon
        Get
            Return My.Resources.ScoreboardIcon
        End Get
    End Property
    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControl.WorksheetControl
        Get
            ' The worksheet control is this wrapper itself, not the inner grid.
            Return Me
        End Get
    End Property
    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        ' This worksheet broadcasts no update messages. The result is Nothing, not an empty list.
        Return Nothing
    End Function
    Public Function GetDatabaseMessages() As List(Of BrivoVik.Core.Definitions.UIUpdate.Database.IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        ' No database messages are produced. As with the other list-returning members, the result
        ' is Nothing.
        Return Nothing
    End Function

End Class
