' A worksheet control that shows pit entry and pit exit light states and lets the user choose
' which of the two lights it follows. A combo box is built from the enum's Display names and bound
' two-way to PitLightMode. The PitLightMode setter forwards each choice to PitLightStatus1.
' Session status messages update the lights, whether they arrive through ReceiveUIUpdateMessage or
' PaintControl, and a reset message clears them. SaveToXML writes the chosen mode into a layout as
' the enum member name, and LoadFromXML parses that name back. Most of the data-provider members
' return Nothing or fixed values.
Imports System.ComponentModel.DataAnnotations
Imports BeldeVel.Core.NETStandard.Extensions

Public Class PitLightStatusWorksheet
    Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal
    Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl

#Region "Fields"

    ''' <summary>
    ''' Created once per instance and returned as ControlID for both interfaces. SaveToXML does not
    ''' write it, so a worksheet loaded from a layout gets a new ID.
    ''' </summary>
    Private _id As Guid = Guid.NewGuid()

#End Region

#Region "Enum"
    ''' <summary>
    ''' Each member is expected to carry a Display attribute, because the constructor reads its Name
    ''' directly. Member names are also the saved XML text, so renaming a member makes Enum.Parse
    ''' throw on older layouts.
    ''' </summary>
    Public Enum ePitLightEnum
        <Display(Name:="Pit Entry")>
        PitEntry

        <Display(Name:="Pit Exit")>
        PitExit
    End Enum


#End Region


#Region "Constructor"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Dock = DockStyle.Fill
        ' Items show their Name text, and their Value becomes the combo's SelectedValue.
        Me.cmb_PitLightMode.DisplayMember = "Name"
        Me.cmb_PitLightMode.ComboBoxEx.ValueMember = "Value"
        ' Items follow declaration order, so PitEntry gives "Pit Entry" and PitExit gives "Pit
        ' Exit". Cast(Of [Enum]) boxes each value so it fits PitPitLightModeComboBoxItem.Value.
        Me.cmb_PitLightMode.ComboBoxEx.DataSource =
            [Enum].GetValues(GetType(ePitLightEnum)).
                        Cast(Of [Enum])().
                            Select(Function(x)
                                       Dim attr = x.GetAttribute(Of DisplayAttribute)()
                                       Return New PitLightModeComboBoxItem With {
                                           .Name = attr.Name,
                                           .Value = x}
                                   End Function).ToList()

        ' Two-way binding with OnPropertyChanged: a new selection is written into PitLightMode at
        ' once, which runs its setter and updates PitLightStatus1.
        Me.cmb_PitLightMode.ComboBoxEx.DataBindings.Add("SelectedValue", Me, "PitLightMode", False, DataSourceUpdateMode.OnPropertyChanged)


        ' Set directly rather than through WorksheetName, so no WorksheetNameChanged event fires
        ' during construction.
        Me.Name = "Pit Light"

    End Sub


    ''' <summary>
    ''' Field initializers run before this constructor body, so the binding above already sees
    ''' PitEntry as the starting value.
    ''' </summary>
    Private myPitLight As ePitLightEnum = ePitLightEnum.PitEntry
#End Region

#Region "Properties"
    ''' <summary>
    ''' The setter forwards to PitLightStatus1 even when the value is unchanged, and the combo
    ''' binding and LoadFromXML both go through it.
    ''' </summary>
    Public Property PitLightMode As ePitLightEnum
        Get
            Return myPitLight
        End Get
        Set(value As ePitLightEnum)
            myPitLight = value
            PitLightStatus1.UpdatePitLightMode(value)
        End Set
    End Property
#End Region

#Region "IWorksheetControl Implementation"

    ''' <summary>
    ''' Mirrors Control.Name. Setting it raises WorksheetNameChanged so listeners can pick up the
    ''' new title.
    ''' </summary>
    Public Property WorksheetName As String Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetName
        Get
            Return Me.Name
        End Get
        Set(ByVal value As String)
            Me.Name = value
            RaiseEvent WorksheetNameChanged(Me, value)
        End Set
    End Property

    Public ReadOnly Property RenameAllowed As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.RenameAllowed
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.CanBeSavedInLayout
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Always reports False, and assignments are ignored.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.IsAddedToProject
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            'Do nothing
        End Set
    End Property

    ''' <summary>
    ''' A single ID serves as ControlID for both the worksheet interface and the UI-update
    ''' interface.
    ''' </summary>
    Public ReadOnly Property ControlID As Guid Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.ControlID, Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.ControlID
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetIcon
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As System.Windows.Forms.Control Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property RunsInUIThread As Boolean Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.RunsInUIThread
        Get
            Return True
        End Get
    End Property


    Public ReadOnly Property UseBulkInitialization As Boolean Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.UseBulkInitialization
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property RequiresPaint As Boolean Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.RequiresPaint
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Auto-property that starts False; nothing in this class reads or sets it.
    ''' </summary>
    Public Property ReinitializationFlag As Boolean = False Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.ReinitializationFlag

#Region "Events"

    Public Event RequestCloseWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.RequestCloseWorksheetEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged As Global.BrivoVik.Desktop.Definitions.Worksheet.WorksheetNameChangedEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.WorksheetNameChanged
    Public Event AddNewWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.AddNewWorksheet

#End Region

    ''' <summary>
    ''' Returns Nothing rather than an empty list, like the other message and request getters below.
    ''' </summary>
    Public Function BroadcastUIUpdateMessages() As System.Collections.Generic.List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.BroadcastUIUpdateMessages
        'Do nothing
        Return Nothing
    End Function

    Public Function CloseWorksheet() As Boolean Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.CloseWorksheet
        'Do no validation. This worsheet can be closed at any point in time.
        Return True
    End Function

    Public Function GetRibbonBars() As Definitions.PlugInFramework.HHRibbonBar() Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetRibbonBars
        Return Nothing
    End Function

    Public Function GetDatabaseMessages() As System.Collections.Generic.List(Of Core.Definitions.UIUpdate.Database.IUIDbMessage) Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.GetDatabaseMessages
        'This control does not send messages to the Database Manager.
        Return Nothing
    End Function

    Public Function GetDatabaseRequests() As Core.Definitions.UIUpdate.Implementations.DatabaseRequest() Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.GetDatabaseRequests
        'This control does not request messages.
        Return Nothing
    End Function

    Public Function GetInitializationMessages(aTargetControlID As Guid) As System.Collections.Generic.List(Of Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.GetInitializationMessages
        'No initialization here. This control presents live data only.
        Return Nothing
    End Function

    ''' <summary>
    ''' RibbonBar2 is the only ribbon bar offered, wrapped in a one-element array, while
    ''' GetRibbonBars returns Nothing.
    ''' </summary>
    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetRibbonBar
        Return {Me.RibbonBar2}
    End Function

    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.GetWorksheetProjectControl
        Return Nothing
    End Function

    ''' <summary>
    ''' Scans only direct children and ignores any name other than PitLightMode. If the element is
    ''' absent, the current mode stays. If it repeats, the last one wins.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.LoadFromXML
        For i As Integer = 0 To parentXMLElement.ChildNodes.Count - 1
            ' Text and comment nodes report names such as "#text", which match no case and are
            ' skipped.
            Dim XMLElementName = parentXMLElement.ChildNodes(i).Name
            Select Case XMLElementName
                Case "PitLightMode"
                    Dim pitLightText = parentXMLElement.ChildNodes.Item(i).InnerText
                    ' Enum.Parse is case-sensitive and throws ArgumentException on unknown text.
                    ' "PitExit" gives ePitLightEnum.PitExit, and the numeric string "1" also maps
                    ' to PitExit. Assigning through the property also updates PitLightStatus1.
                    PitLightMode = CType(System.Enum.Parse(GetType(ePitLightEnum), pitLightText), ePitLightEnum)

            End Select
        Next

    End Sub
    ''' <summary>
    ''' Reads the same two light fields as ReceiveUIUpdateMessage. aFlashFlag is not used here.
    ''' </summary>
    Public Sub PaintControl(aSessionUIUpdateMessage As Core.Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage, aFlashFlag As Boolean) Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.PaintControl
        Me.PitLightStatus1.UpdatePitLightState(aSessionUIUpdateMessage.PitEntryLightStatus, aSessionUIUpdateMessage.PitExitLightStatus)
    End Sub
    ''' <summary>
    ''' Only session status and reset messages have an effect; other message types are ignored.
    ''' </summary>
    Public Sub ReceiveUIUpdateMessage(anUpdateMessage As Core.Definitions.UIUpdate.Interfaces.IUIUpdateMessage) Implements Global.BrivoVik.Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl.ReceiveUIUpdateMessage
        'Update the status!
        If TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage Then
            Dim myMessage = CType(anUpdateMessage, Core.Definitions.UIUpdate.Implementations.Messages.SessionStatusUIUpdateMessage)
            Me.PitLightStatus1.UpdatePitLightState(myMessage.PitEntryLightStatus, myMessage.PitExitLightStatus)

        ElseIf TypeOf anUpdateMessage Is Core.Definitions.UIUpdate.Implementations.Messages.ResetUIUpdateMessage Then
            ' On reset, Nothing is passed for both lights.
            Me.PitLightStatus1.UpdatePitLightState(Nothing, Nothing)

        End If
    End Sub

    ''' <summary>
    ''' Writes one PitLightMode child holding the enum name, for example "PitExit", which is the
    ''' format LoadFromXML parses. The element must be created by the parent's OwnerDocument before
    ''' it can be appended. Calling this twice on one parent adds two elements.
    ''' </summary>
    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl.SaveToXML

        Dim PitLightNode = parentXMLElement.OwnerDocument.CreateElement("PitLightMode")
        PitLightNode.InnerText = myPitLight.ToString

        parentXMLElement.AppendChild(PitLightNode)

    End Sub

#End Region

    ''' <summary>
    ''' Combo item: Name is the displayed text and Value is the bound value. Value is typed
    ''' System.Enum so it can hold the boxed ePitLightEnum that the binding writes back to
    ''' PitLightMode.
    ''' </summary>
    Public Class PitLightModeComboBoxItem
        Public Property Name As String
        Public Property Value As System.Enum

    End Class

End Class
