' Hosts a driver scoreboard grid as a worksheet and project object, delegating nearly all work to
' a single DriverScoreboardControl held in myScoreboardControl. Incoming UI update messages are
' routed by their runtime type to matching handlers on that control, and a bulk refresh is
' unpacked and replayed with one filter and grid refresh at the end. Each paint call turns the
' change in session time since the previous paint into a delta passed to the inner control.
' Settings are saved to and loaded from XML files under a "Scoreboard" root, and the ribbon bars
' for save, CSV export and live Excel export come from helper controllers.
Imports System.Xml
Imports BrivoVik.DAL
Imports DevComponents.DotNetBar
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports System.Linq
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.WinFormsControls.Workbook
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BeldeVel.Core.WinForms
Imports BeldeVel.ProjectFramework.Definitions

Public Class DriverScoreboard
    Implements IUIUpdateControl, IFilterableControl, IReportJsonTableProvider, IWorksheetControlInternal, IProjectObject, IConfigurableScoreboardAppearance
    ''' <summary>
    ''' The grid, filter object and appearance model all belong to this inner control, and the
    ''' wrapper's members read them through it rather than holding copies.
    ''' </summary>
    Private myScoreboardControl As DriverScoreboardControl
    ''' <summary>
    ''' The controller gets Save and RaiseAddObjectToProjectEvent as callbacks, and it is the source
    ''' IsAddedToProject reads from.
    ''' </summary>
    Private mySaveSaveAsController As New SaveSaveAsController(AddressOf Save, AddressOf RaiseAddObjectToProjectEvent)

    Private myCsvExportController As CsvExportController

    Private myControlID As Guid = Guid.NewGuid

    ''' <summary>
    ''' Double.MaxValue means no session time has been seen yet, so the first real paint only
    ''' records the time and computes no delta.
    ''' </summary>
    Private myLastSessionTime As Double = Double.MaxValue

    Public Sub New()
        InitializeComponent()
        Me.Dock = DockStyle.Fill
        ' This must be created before the CSV controller, whose export delegates are bound to this
        ' control's DGV.
        myScoreboardControl = New DriverScoreboardControl()

        ' The name is passed as a lambda, so each export reads Name when it runs, which picks up
        ' the "Driver Scoreboard" default set below and any later rename.
        myCsvExportController = New CsvExportController(AddressOf myScoreboardControl.DGV.ExportScoreboardToCsv, AddressOf myScoreboardControl.DGV.ExportScoreboardToExcel, Function() Name)
        Controls.Add(myScoreboardControl.ScoreboardDGV)
        ' This goes through the shadowed Name setter, so WorksheetNameChanged is raised if the
        ' value differs from the current base name.
        Name = "Driver Scoreboard"

    End Sub

    ''' <summary>
    ''' A single Guid is made per instance at construction and serves as the ID for all three
    ''' interfaces.
    ''' </summary>
    Public ReadOnly Property ControlID As Guid Implements IUIUpdateControl.ControlID, IWorksheetControl.ControlID, IConfigurableScoreboardAppearance.ControlID
        Get
            Return myControlID
        End Get
    End Property

    Public Function GetDatabaseRequests() As DatabaseRequest() Implements IUIUpdateControl.GetDatabaseRequests
        ' Returning Nothing means this control asks for no database requests.
        Return Nothing
    End Function

    ''' <summary>
    ''' Rest time advances by the session time elapsed between paints. For example, paints at 100.0
    ''' then 100.5 pass a delta of 0.5. A lower time than the previous one passes a negative delta
    ''' unchanged.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements IUIUpdateControl.PaintControl
        If aSessionUIUpdateMessage Is Nothing = False Then
            Dim SessionTime As Double = aSessionUIUpdateMessage.SessionTime
            ' A message carrying Double.MaxValue is skipped without overwriting the stored time,
            ' so the next real time is measured against the last real one.
            If SessionTime <> Double.MaxValue Then 'Edge case in replay
                If myLastSessionTime <> Double.MaxValue Then
                    Dim Delta As Double = SessionTime - myLastSessionTime
                    myScoreboardControl.IncrementRestTimeForOutOfCarDrivers(Delta)
                End If
                myLastSessionTime = SessionTime
            End If
        End If
    End Sub

    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.ReceiveUIUpdateMessage
        ' Dispatch is by runtime type, and the first matching branch wins. A message whose type
        ' matches none of the branches is ignored.
        If TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            myScoreboardControl.HandleCarUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is BulkRefreshDataUIUpdateMessage Then
            ' The bulk flag is held for the whole batch, and the filter and grid are refreshed
            ' once after the loop rather than after each message.
            myScoreboardControl.ScoreboardDGV.MyIsBulkImport = True
            For Each BaseMessage As BaseUIUpdateMessage In CType(anUpdateMessage, BulkRefreshDataUIUpdateMessage).ListOfUIUpdateMessages
                If TypeOf BaseMessage Is DriverUIUpdateMessage Then
                    ' Driver messages inside a bulk refresh pass False as the second argument,
                    ' while a standalone driver message below passes True.
                    myScoreboardControl.HandleDriverUIUpdateMessage(BaseMessage, False)
                ElseIf TypeOf (BaseMessage) Is DriverOptionsUIUpdateMessage Then
                    myScoreboardControl.HandleDriverOptionsUIUpdateMessage(BaseMessage)
                Else
                    ' Any other contained message goes back through this same method, so it takes
                    ' the same type dispatch as a standalone message.
                    ReceiveUIUpdateMessage(BaseMessage)
                End If

            Next
            myScoreboardControl.ScoreboardDGV.MyIsBulkImport = False
            RefreshFilter()
            myScoreboardControl.ScoreboardDGV.RefreshDGV()
        ElseIf TypeOf anUpdateMessage Is DriverUIUpdateMessage Then
            myScoreboardControl.HandleDriverUIUpdateMessage(anUpdateMessage, True)
        ElseIf TypeOf anUpdateMessage Is DriverOptionsUIUpdateMessage Then
            myScoreboardControl.HandleDriverOptionsUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is BestLapUIUpdateMessage Then
            myScoreboardControl.HandleBestLapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is BestRollingLapUIUpdateMessage Then
            myScoreboardControl.HandleBestRollingLapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is TrackUIUpdateMessage Then
            myScoreboardControl.HandleTrackUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is BestSectorUIUpdateMessage Then
            myScoreboardControl.HandleBestSectorUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is BestSpeedTrapUIUpdateMessage Then
            myScoreboardControl.HandleBestSpeedTrapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is SectorUIUpdateMessage Then
            myScoreboardControl.HandleSectorUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is LapUIUpdateMessage Then
            myScoreboardControl.HandleLapUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is CategoryUIUpdateMessage Then
            myScoreboardControl.HandleCategoryUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            myScoreboardControl.HandleResetUIUpdateMessage()
        ElseIf TypeOf anUpdateMessage Is XBestAverageUIUpdateMessage Then
            myScoreboardControl.HandleXBestAverageUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is DriverTrackLimitsWarningUIUpdateMessage Then
            myScoreboardControl.HandleDriverTrackLimitsWarningUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is UserOptionsUIUpdateMessage Then
            myScoreboardControl.HandleOptionsUIMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is DriverOverrideUIUpdateMessage Then
            ' An override message only raises ReinitializationFlag and passes nothing to the inner
            ' control.
            ReinitializationFlag = True
        End If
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

    ''' <summary>
    ''' The function has no body, so it returns Nothing and supplies no initialization messages.
    ''' </summary>
    Public Function GetInitializationMessages(ByVal aTargetControlID As Guid) As List(Of Interfaces.IUIUpdateMessage) Implements IUIUpdateControl.GetInitializationMessages
    End Function

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControlInternal.CanBeSavedInLayout, IProjectObject.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The bars come in a fixed order: save/save-as, then CSV export, then the live Excel export
    ''' controller.
    ''' </summary>
    Public Function GetRibbonBar() As RibbonBar() Implements IWorksheetControlInternal.GetRibbonBar, IProjectObject.GetRibbonBar
        Dim Result As New List(Of RibbonBar)
        Result.Add(mySaveSaveAsController.rbn_1)
        Result.Add(myCsvExportController.rbn_1)
        Result.Add(myScoreboardControl.DGV.LiveExcelExportConfiguration.ControllerRibbonBar)
        Return Result.ToArray
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControlInternal.GetWorksheetProjectControl, IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function

    ''' <summary>
    ''' The setter discards the value, so the result always reflects the save controller's own
    ''' state.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject, IWorksheetControl.IsAddedToProject
        Get
            Return mySaveSaveAsController.IsAddedToProject
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' The inner control first reads its own settings from the same element. Then the five filter
    ''' flags are read from direct children, and each element's text is assigned as is and converted
    ''' by Visual Basic to the property's type. Unknown child names are ignored, and a missing flag
    ''' keeps its current value.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements IWorksheetControl.LoadFromXML, IProjectObject.LoadFromXML
        myScoreboardControl.LoadFromXML(parentXMLElement)

        For i As Integer = 0 To parentXMLElement.ChildNodes.Count - 1
            Select Case parentXMLElement.ChildNodes(i).Name
                Case "ShowPlatinum"
                    FilterObject.ShowPlatinum = parentXMLElement.ChildNodes(i).InnerText
                Case "ShowGold"
                    FilterObject.ShowGold = parentXMLElement.ChildNodes(i).InnerText
                Case "ShowSilver"
                    FilterObject.ShowSilver = parentXMLElement.ChildNodes(i).InnerText
                Case "ShowBronze"
                    FilterObject.ShowBronze = parentXMLElement.ChildNodes(i).InnerText
                Case "ShowInCar"
                    FilterObject.ShowInCar = parentXMLElement.ChildNodes(i).InnerText
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Shadows hides Control.Name so the project, filter and worksheet name members all map here.
    ''' Setting the current value again raises no event.
    ''' </summary>
    Public Shadows Property Name As String Implements IProjectObject.Name, IFilterableControl.Name, IWorksheetControl.WorksheetName, IProjectObject.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            If value <> MyBase.Name Then
                MyBase.Name = value
                RaiseEvent WorksheetNameChanged(Me, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writing is delegated entirely to the inner control, under the element supplied by the
    ''' caller.
    ''' </summary>
    Public Sub SaveToXML(parentXMLElement As XmlElement) Implements IWorksheetControl.SaveToXML, IProjectObject.SaveToXML
        myScoreboardControl.SaveToXML(parentXMLElement)
    End Sub

    Public ReadOnly Property FilterObject As FilterObject Implements IFilterableControl.FilterObject
        Get
            Return myScoreboardControl.FilterObject
        End Get
    End Property

    Public Sub RefreshFilter() Implements IFilterableControl.RefreshFilter
        myScoreboardControl.UpdateFilter()
    End Sub

    ''' <summary>
    ''' A single table item is built from the grid, using the current worksheet name.
    ''' </summary>
    Public Function GetJSONTableItem() As JSONTableItem() Implements IReportJsonTableProvider.GetJSONTableItem
        Dim temp As New List(Of JSONTableItem)
        temp.Add(myScoreboardControl.ScoreboardDGV.GetJSONTableItem(Name, False))

        Return temp.ToArray
    End Function

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub

    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID

    ''' <summary>
    ''' The file path is recorded in the save controller before the file is read. The document's
    ''' root must be named "Scoreboard" for SelectSingleNode to find it. The method returns True
    ''' whenever no exception is thrown.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        mySaveSaveAsController.SetValues(filePath)
        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.Load(filePath)
        LoadFromXML(xmlDoc.SelectSingleNode("Scoreboard"))
        Return True
    End Function

    ''' <summary>
    ''' The path is recorded before writing, matching Load. CloseOutput makes disposing the writer
    ''' at End Using also close the underlying file.
    ''' </summary>
    Public Sub Save(filePath As String) Implements IProjectObject.Save
        mySaveSaveAsController.SetValues(filePath)
        Dim XMLSettings = New XmlWriterSettings
        XMLSettings.Indent = True
        XMLSettings.CloseOutput = True
        Using xmlWriter = System.Xml.XmlWriter.Create(filePath, XMLSettings)
            Dim xmlDoc As New XmlDocument
            Dim xmlRoot As XmlElement
            ' The root name must match the one Load selects, or a saved file would not load back.
            xmlRoot = xmlDoc.CreateElement("Scoreboard")
            xmlDoc.AppendChild(xmlRoot)
            SaveToXML(xmlRoot)
            xmlDoc.WriteTo(xmlWriter)
        End Using
    End Sub

    ''' <summary>
    ''' Returning False cancels the close when the user declines while a live Excel export is
    ''' running. CloseControl runs only once the close goes ahead.
    ''' </summary>
    Private Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet, IProjectObject.CloseWorksheet
        If myScoreboardControl.DGV.LiveExcelExportConfiguration.IsExporting Then
            If MessageBox.Show("An Excel Live Export is still active. Are you sure you want to close this worksheet?", "Confirm close worksheet", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                myScoreboardControl.DGV.LiveExcelExportConfiguration.StopExporting()
            Else
                Return False
            End If
        End If

        myScoreboardControl.CloseControl()
        Return True
    End Function

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars
        Return Nothing
    End Function

    ''' <summary>
    ''' Always reports True, and the setter discards assigned values.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControlInternal.RenameAllowed, IProjectObject.RenameAllowed
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returning True goes with the BulkRefreshDataUIUpdateMessage branch in
    ''' ReceiveUIUpdateMessage, which unpacks such batches.
    ''' </summary>
    Public ReadOnly Property UseBulkInitialization As Boolean Implements IUIUpdateControl.UseBulkInitialization
        Get
            Return True
        End Get
    End Property

    Public Property ReinitializationFlag As Boolean = False Implements IUIUpdateControl.ReinitializationFlag

    Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet

    Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged

    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' MemberwiseClone is a shallow copy, so the clone shares the same inner scoreboard control,
    ''' controllers and control ID as this instance.
    ''' </summary>
    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The icon is read from the application's embedded resources each time the property is read.
    ''' </summary>
    Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControlInternal.WorksheetIcon, IProjectObject.WorksheetIcon
        Get
            Return Global.BrivoVik.Desktop.My.Resources.Resources.DriverScoreboard
        End Get
    End Property

    Public ReadOnly Property ScoreboardAppearanceViewModel As ScoreboardAppearanceViewModel Implements IConfigurableScoreboardAppearance.ScoreboardAppearanceViewModel
        Get
            Return myScoreboardControl.ScoreboardAppearanceViewModel
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing means this control broadcasts no messages of its own.
    ''' </summary>
    Public Function BroadcastUIUpdateMessages() As List(Of IUIUpdateMessage) Implements IUIUpdateControl.BroadcastUIUpdateMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Returning Nothing means no database messages are produced here.
    ''' </summary>
    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements IUIUpdateControl.GetDatabaseMessages
        Return Nothing
    End Function
End Class
