' Presents a lap overview child control, LapOverview1, as a workbook worksheet that can be
' filtered and that takes part in UI updates. Nearly every member passes straight through to
' LapOverview1: filter access, painting, incoming update messages, the control ID, resizing and
' closing. SaveToXML and LoadFromXML keep the layout. They write and read a "StrategyOverview"
' child element, and the filter stores its own XML on the same parent element. Messages that the
' child broadcasts are gathered by a handler wired in the constructor and handed out through
' BroadcastUIUpdateMessages.
Imports BrivoVik.WinFormsControls.SessionOverview.BaseItems
Imports BrivoVik.WinFormsControls.Workbook
Imports BrivoVik.WinFormsControls.Filtering
Imports System.Xml
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Communication
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.UIUpdate.Database
Imports BrivoVik.Core
Imports DevComponents.DotNetBar
Imports BeldeVel.Core.Definitions

Public Class LapOverviewWorksheetControl
    Implements IUIUpdateControl
    Implements IWorksheetControlInternal
    Implements IFilterableControl
    Implements IReportJsonChartProvider

#Region " public interface implementation "
    ''' <summary>
    ''' The filter lives in the child control, and this may return Nothing; LoadFromXML and
    ''' SaveToXML both check for that before touching it.
    ''' </summary>
    Public ReadOnly Property FilterObject() As WinFormsControls.Filtering.FilterObject Implements WinFormsControls.Filtering.IFilterableControl.FilterObject
        Get
            Return Me.LapOverview1.FilterObject
        End Get
    End Property

    ''' <summary>
    ''' Only sets a refresh flag on the child; this method itself does no filtering or repainting.
    ''' </summary>
    Public Sub RefreshFilter() Implements WinFormsControls.Filtering.IFilterableControl.RefreshFilter
        Me.LapOverview1.SetRefreshFilterFlag()
    End Sub

    Public ReadOnly Property CanBeSavedInLayout() As Boolean Implements WinFormsControls.Workbook.IWorksheetControlInternal.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns a one-element array that holds the child's ribbon bar rbn_1.
    ''' </summary>
    Public Function GetRibbonBar() As RibbonBar() Implements WinFormsControls.Workbook.IWorksheetControlInternal.GetRibbonBar

        Return New RibbonBar() {Me.LapOverview1.rbn_1}
    End Function

    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements WinFormsControls.Workbook.IWorksheetControlInternal.GetWorksheetProjectControl
        Return Nothing
    End Function

    ''' <summary>
    ''' Always reports False, and the setter throws the assigned value away, so callers cannot
    ''' change this flag.
    ''' </summary>
    Public Property IsAddedToProject() As Boolean Implements WinFormsControls.Workbook.IWorksheetControlInternal.IsAddedToProject
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Visits every direct child of the parent element and reads each one named "StrategyOverview".
    ''' If there are several, later ones overwrite the values of earlier ones. Unknown element names
    ''' are ignored, and any setting with no element keeps its current value.
    ''' </summary>
    Public Sub LoadFromXML(ByVal parentXMLElement As System.Xml.XmlElement) Implements WinFormsControls.Workbook.IWorksheetControlInternal.LoadFromXML
        Dim myNode As XmlNode
        For lCount As Integer = 0 To parentXMLElement.ChildNodes.Count - 1
            If parentXMLElement.ChildNodes(lCount).Name = "StrategyOverview" Then
                myNode = parentXMLElement.ChildNodes(lCount)
                For lCount2 As Integer = 0 To myNode.ChildNodes.Count - 1
                    Select Case myNode.ChildNodes.Item(lCount2).Name
                        Case "HorizontalResolution"
                            ' CDbl and CBool convert using the current culture. A malformed value
                            ' throws, which stops the remaining settings and the filter from
                            ' loading.
                            Me.LapOverview1.HorizontalResolution = CDbl(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "VerticalResolution"
                            Me.LapOverview1.VerticalResolution = CDbl(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "TimeInSeconds"
                            Me.LapOverview1.TimeInSeconds = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "AutoHorizontalScale"
                            Me.LapOverview1.AutoHorizontalScale = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "ShowCarColours"
                            Me.LapOverview1.ShowCarColours = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "ColourInOutLaps"
                            Me.LapOverview1.ColourInOutLaps = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "ShowPitStops"
                            Me.LapOverview1.ShowPitStops = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "ShowInOutLaps"
                            Me.LapOverview1.ShowInOutLaps = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "IndividualBestLapColouring"
                            Me.LapOverview1.IndividualBestLapColouring = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "HeatMapLapsByStint"
                            Me.LapOverview1.HeatMapLapsByStint = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "HeatMapLapsOverall"
                            Me.LapOverview1.HeatMapLapsOverall = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "LowerThresholdForHeatMap"
                            Me.LapOverview1.LowerThresholdForHeatMap = CDbl(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "OutlineCars"
                            ' The element name "OutlineCars" feeds the OutlineRows property, and
                            ' SaveToXML writes under the same name, so both sides must be renamed
                            ' together.
                            Me.LapOverview1.OutlineRows = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "RaceAutoScaleMode"
                            ' Enum.Parse is case-sensitive here and expects an eAutoScaleMode
                            ' member name such as the one SaveToXML writes with ToString; an
                            ' unknown name throws ArgumentException.
                            Me.LapOverview1.RaceAutoScaleMode = [Enum].Parse(GetType(eAutoScaleMode), myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "AutoScaleWindowSize"
                            ' Parsed with the invariant culture to match the invariant ToString in
                            ' SaveToXML, so a value such as "2.5" round-trips even where the comma
                            ' is the decimal separator.
                            Me.LapOverview1.AutoScaleWindowSize = Double.Parse(myNode.ChildNodes.Item(lCount2).InnerText, Globalization.CultureInfo.InvariantCulture)
                        Case "BlackBackground"
                            Me.LapOverview1.BlackBackground = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "DistanceMode"
                            Me.LapOverview1.DistanceMode = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                        Case "AutoXAxisMode"
                            Me.LapOverview1.AutoXAxisMode = CBool(myNode.ChildNodes.Item(lCount2).InnerText)
                    End Select
                Next
            End If
        Next
        ' Filter settings are read from the parent element itself, not from the StrategyOverview
        ' element, because that is where SaveToXML writes them. RefreshFilter then flags the child
        ' so the loaded filter takes effect.
        If Not Me.LapOverview1.FilterObject Is Nothing Then
            Me.LapOverview1.FilterObject.LoadXML(parentXMLElement)
            Me.RefreshFilter()
        End If
    End Sub

    ''' <summary>
    ''' Shadows the base Control.Name and serves as both the filter interface's Name and the
    ''' worksheet's WorksheetName.
    ''' </summary>
    Public Property Name() As String Implements WinFormsControls.Filtering.IFilterableControl.Name, WinFormsControls.Workbook.IWorksheetControlInternal.WorksheetName
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)

            ' The event fires only on a real change, so assigning the current name again notifies
            ' no one.
            If MyBase.Name <> value Then
                MyBase.Name = value

                RaiseEvent WorksheetNameChanged(Me, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates the StrategyOverview element from the parent's owner document, fills it and appends
    ''' it to the parent. The filter's XML then goes onto the parent element directly.
    ''' </summary>
    Public Sub SaveToXML(ByVal parentXMLElement As System.Xml.XmlElement) Implements WinFormsControls.Workbook.IWorksheetControlInternal.SaveToXML
        Dim myOwnerDocument As XmlDocument = parentXMLElement.OwnerDocument
        Dim myXMLElement As XmlElement
        myXMLElement = myOwnerDocument.CreateElement("StrategyOverview")

        ' LoadFromXML has no case for RaceDuration, so this value has no effect when a layout is
        ' read back.
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "RaceDuration", Me.LapOverview1.RaceDurationSeconds, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "HorizontalResolution", Me.LapOverview1.HorizontalResolution, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "VerticalResolution", Me.LapOverview1.VerticalResolution, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "TimeInSeconds", Me.LapOverview1.TimeInSeconds, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "BlackBackground", Me.LapOverview1.BlackBackground, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "DistanceMode", Me.LapOverview1.DistanceMode, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "AutoXAxisMode", Me.LapOverview1.AutoXAxisMode, myXMLElement)

        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "ShowCarColours", Me.LapOverview1.ShowCarColours, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "ColourInOutLaps", Me.LapOverview1.ColourInOutLaps, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "ShowInOutLaps", Me.LapOverview1.ShowInOutLaps, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "ShowPitStops", Me.LapOverview1.ShowPitStops, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "IndividualBestLapColouring", Me.LapOverview1.IndividualBestLapColouring, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "HeatMapLapsByStint", Me.LapOverview1.HeatMapLapsByStint, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "HeatMapLapsOverall", Me.LapOverview1.HeatMapLapsOverall, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "LowerThresholdForHeatMap", Me.LapOverview1.LowerThresholdForHeatMap, myXMLElement)

        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "OutlineCars", Me.LapOverview1.OutlineRows, myXMLElement)
        ' These last three values are converted to strings here. AutoScaleWindowSize uses the
        ' invariant culture so that Double.Parse in LoadFromXML reads it back the same way.
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "AutoHorizontalScale", Me.LapOverview1.AutoHorizontalScale.ToString, myXMLElement)
        ' Writes the enum member name, which is the form Enum.Parse in LoadFromXML expects.
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "RaceAutoScaleMode", Me.LapOverview1.RaceAutoScaleMode.ToString, myXMLElement)
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(myOwnerDocument, "AutoScaleWindowSize", Me.LapOverview1.AutoScaleWindowSize.ToString(Globalization.CultureInfo.InvariantCulture), myXMLElement)

        ' Appended only after every value has been written into the new element.
        parentXMLElement.AppendChild(myXMLElement)

        If Not Me.LapOverview1.FilterObject Is Nothing Then
            Me.LapOverview1.FilterObject.SaveXML(parentXMLElement)
        End If
    End Sub

    Public ReadOnly Property RenameAllowed() As Boolean Implements WinFormsControls.Workbook.IWorksheetControlInternal.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property WorksheetIcon() As System.Drawing.Icon Implements WinFormsControls.Workbook.IWorksheetControlInternal.WorksheetIcon
        Get
            Return My.Resources.LapOverview
        End Get
    End Property

    ''' <summary>
    ''' Of these three events, this class raises only WorksheetNameChanged, from the Name setter;
    ''' RequestCloseWorksheet and AddNewWorksheet are declared for the interface and never raised
    ''' here.
    ''' </summary>
    Public Event RequestCloseWorksheet As Definitions.Worksheet.RequestCloseWorksheetEventHandler Implements WinFormsControls.Workbook.IWorksheetControlInternal.RequestCloseWorksheet
    Public Event WorksheetNameChanged As Definitions.Worksheet.WorksheetNameChangedEventHandler Implements WinFormsControls.Workbook.IWorksheetControlInternal.WorksheetNameChanged
    Public Event AddNewWorksheet As Definitions.Worksheet.AddNewWorksheetEventHandler Implements WinFormsControls.Workbook.IWorksheetControlInternal.AddNewWorksheet

    ''' <summary>
    ''' One ID serves both interfaces and comes from the child, so update routing and the workbook
    ''' identify this worksheet by the child's ID.
    ''' </summary>
    Public ReadOnly Property ControlID() As System.Guid Implements Interfaces.IUIUpdateControl.ControlID, WinFormsControls.Workbook.IWorksheetControlInternal.ControlID
        Get
            Return Me.LapOverview1.ControlID
        End Get
    End Property

    ''' <summary>
    ''' Requests five kinds of data, each tagged with this control's ID so replies can be routed
    ''' back. Only the LapAgg request carries parameters, the four GUID strings passed as written;
    ''' the others pass empty arrays.
    ''' </summary>
    Public Function GetDatabaseRequests() As Implementations.DatabaseRequest() Implements Interfaces.IUIUpdateControl.GetDatabaseRequests
        Return New Implementations.DatabaseRequest() {New Implementations.DatabaseRequest(eDatabaseRequestType.SessionByLiveSessionID, New String() {}, Me.ControlID), _
                                                      New Implementations.DatabaseRequest(eDatabaseRequestType.SessionUpdates, New String() {}, Me.ControlID), _
                                                      New Implementations.DatabaseRequest(eDatabaseRequestType.CarUIUpdates, New String() {}, Me.ControlID), _
                                                      New Implementations.DatabaseRequest(eDatabaseRequestType.LapAgg, _
                                                      New String() {"111B540D-9127-40F3-A7F0-BFADAE10C713", _
                                                                    "E488DEBC-8C88-4340-B0F9-2B3BDCC8DAD5", _
                                                                    "58BFB433-2305-463C-BDBF-3C0D54AFCBFD", _
                                                                    "E1465524-30B3-41B0-9752-E5FC2A1767D6"}, Me.ControlID), _
                                                      New Implementations.DatabaseRequest(eDatabaseRequestType.CarLifeTimeKeyCodes, New String() {}, Me.ControlID)}
    End Function

    ''' <summary>
    ''' Painting is done entirely by the child, using the session status message and the flash flag
    ''' as given.
    ''' </summary>
    Public Sub PaintControl(ByVal aSessionUIUpdateMessage As Implementations.Messages.SessionStatusUIUpdateMessage, ByVal aFlashFlag As Boolean) Implements Interfaces.IUIUpdateControl.PaintControl
        Me.LapOverview1.PaintControl(aSessionUIUpdateMessage, aFlashFlag)
    End Sub

    ''' <summary>
    ''' Each incoming update message is handed to the child unchanged.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(ByVal anUpdateMessage As Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.ReceiveUIUpdateMessage
        Me.LapOverview1.ReceiveUIUpdateMessage(anUpdateMessage)
    End Sub

    ''' <summary>
    ''' Constant True; together with RunsInUIThread and UseBulkInitialization, this tells the update
    ''' framework how to treat the control, and none of the three depends on state.
    ''' </summary>
    Public ReadOnly Property RequiresPaint() As Boolean Implements Interfaces.IUIUpdateControl.RequiresPaint
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property RunsInUIThread() As Boolean Implements Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The body is empty, so this returns Nothing for any target ID; callers must handle a null
    ''' list.
    ''' </summary>
    Public Function GetInitializationMessages(ByVal aTargetControlID As System.Guid) As System.Collections.Generic.List(Of Interfaces.IUIUpdateMessage) Implements Interfaces.IUIUpdateControl.GetInitializationMessages
    End Function

    Public ReadOnly Property UseBulkInitialization() As Boolean Implements Interfaces.IUIUpdateControl.UseBulkInitialization
        Get
            Return True
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Fills its parent, and enables double buffering with all painting in WM_PAINT to reduce
    ''' flicker. Setting Name goes through the property above, so WorksheetNameChanged fires, but
    ''' nothing has subscribed this early.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
        Me.Dock = System.Windows.Forms.DockStyle.Fill
        MyBase.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        MyBase.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.Name = "Lap Overview"

        ' Every message the child broadcasts is queued for BroadcastUIUpdateMessages.
        AddHandler Me.LapOverview1.BroadcastUIUpdateMessage, AddressOf HandleBroadcastUIUpdateMessage
    End Sub

    ''' <summary>
    ''' Auto-property that starts as False; nothing in this class reads or changes it.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean = False Implements Interfaces.IUIUpdateControl.ReinitializationFlag


    ''' <summary>
    ''' The body is empty, so this returns Nothing.
    ''' </summary>
    Public Function GetJSONChartItem() As Core.JSONBaseD3Item() Implements IReportJsonChartProvider.GetJSONChartItem

    End Function

    ''' <summary>
    ''' Any scroll invalidates this control and its children so the view repaints. A horizontal
    ''' scroll while AutoHorizontalScale is on switches that setting off, and vertical scrolls leave
    ''' it alone. It stays off until something sets it again, for example LoadFromXML.
    ''' </summary>
    Protected Overrides Sub OnScroll(ByVal se As System.Windows.Forms.ScrollEventArgs)
        Me.Invalidate(True)

        If (Me.LapOverview1.AutoHorizontalScale) AndAlso (se.ScrollOrientation = ScrollOrientation.HorizontalScroll) Then
            Me.LapOverview1.AutoHorizontalScale = False
        End If

        MyBase.OnScroll(se)

    End Sub
    ''' <summary>
    ''' Handles this control's own SizeChanged and passes this control as sender, along with the
    ''' same arguments, to the child's size handler.
    ''' </summary>
    Private Sub StrategyOverviewWorksheetControl_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged

        Me.LapOverview1.HandleSizeChanged(sender, e)

    End Sub

    ''' <summary>
    ''' Closes the child and always returns True, so closing the worksheet is never refused.
    ''' </summary>
    Public Function CloseWorksheet() As Boolean Implements WinFormsControls.Workbook.IWorksheetControlInternal.CloseWorksheet
        Me.LapOverview1.Close()
        Return True
    End Function


    ''' <summary>
    ''' The body is empty, so this returns Nothing.
    ''' </summary>
    Public Function GetRibbonBars() As Definitions.PlugInFramework.HHRibbonBar() Implements WinFormsControls.Workbook.IWorksheetControlInternal.GetRibbonBars

    End Function

    Public ReadOnly Property WorksheetControl() As System.Windows.Forms.Control Implements WinFormsControls.Workbook.IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Only appends; nothing in this class ever clears the list.
    ''' </summary>
    Private Sub HandleBroadcastUIUpdateMessage(ByVal sender As Object, ByVal e As BroadcastUIUpdateMessageEventArgs)
        Me.myListOfBroadcastMessages.Add(e.Message)
    End Sub

    ''' <summary>
    ''' A single list shared by the handler above and the method below. The method returns the same
    ''' instance rather than a copy, so a caller sees messages as they are added, and the messages
    ''' build up until a caller empties the list.
    ''' </summary>
    Private myListOfBroadcastMessages As New List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage)
    Public Function BroadcastUIUpdateMessages() As System.Collections.Generic.List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.BroadcastUIUpdateMessages
        Return myListOfBroadcastMessages
    End Function

    ''' <summary>
    ''' The body is empty, so this returns Nothing.
    ''' </summary>
    Public Function GetDatabaseMessages() As List(Of IUIDbMessage) Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.GetDatabaseMessages

    End Function
End Class
