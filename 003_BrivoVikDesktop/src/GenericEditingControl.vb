' Shows any object in a property grid so it can be edited as a worksheet that fills its parent.
' The object, display name and icon come in through the constructor and are kept for the control's
' lifetime. Whether the object implements IProjectObject decides the project link, the
' added-to-project state and where the worksheet name is read and written. The control contributes
' no ribbons, is not saved in layouts and writes nothing to XML. Closing commits any pending grid
' edit before the grid is disposed.
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Workbook
Imports System.Windows.Forms

Public Class GenericEditingControl
    Implements IWorksheetControlInternal


    ''' <summary>
    ''' Object being edited; its type, not a flag, switches the behaviour of several members below.
    ''' </summary>
    Private myObject As Object
    Private myIcon As System.Drawing.Icon

    Public ReadOnly Property TheObject As Object
        Get
            Return myObject
        End Get
    End Property

    Public Sub New(ByVal anObject As Object, aName As String, anIcon As System.Drawing.Icon)

        ' This call is required by the designer.
        InitializeComponent()
        Me.Dock = DockStyle.Fill

        ' Add any initialization after the InitializeComponent() call.
        myObject = anObject
        ' The grid edits this very object, so changes land on it directly.
        AdvPropertyGrid1.SelectedObject = myObject
        ' The control's own Name serves as the worksheet name whenever the object is not an
        ' IProjectObject.
        Me.Name = aName
        myIcon = anIcon
    End Sub

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl
        ' A plain object yields Nothing, so callers must handle a worksheet with no project link.
        If TypeOf myObject Is IProjectObject Then
            Return CType(myObject, IProjectObject)
        Else
            Return Nothing
        End If
    End Function

    Public Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject
        Get
            ' The result follows only from the object's type: a plain object always reports False,
            ' whatever was assigned.
            If TypeOf myObject Is IProjectObject Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Property WorksheetName As String Implements IWorksheetControl.WorksheetName
        Get
            If TypeOf myObject Is IProjectObject Then
                Return CType(myObject, IProjectObject).Name
            Else
                Return Me.Name
            End If
        End Get
        Set(ByVal value As String)
            If TypeOf myObject Is IProjectObject Then
                ' The event fires only on a real change, so assigning the current name again
                ' raises nothing.
                If CType(myObject, IProjectObject).Name <> value Then
                    CType(myObject, IProjectObject).Name = value
                    RaiseEvent WorksheetNameChanged(Me, value)
                End If
            Else
                If Me.Name <> value Then
                    Me.Name = value
                    RaiseEvent WorksheetNameChanged(Me, value)
                End If
            End If
        End Set
    End Property

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IWorksheetControl.GetRibbonBar
        Return Nothing
    End Function

    ''' <summary>
    ''' Because this is False, the empty SaveToXML and LoadFromXML below leave layouts without this
    ''' worksheet.
    ''' </summary>
    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property

    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControl.SaveToXML
        Exit Sub
    End Sub

    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements IWorksheetControl.LoadFromXML
        Exit Sub
    End Sub

    Private Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet
        ' Committing first writes a half-finished cell edit into the object before the grid that
        ' holds it is disposed.
        AdvPropertyGrid1.CommitEdit()
        AdvPropertyGrid1.Dispose()
        Return True
    End Function


    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars
        Return Nothing
    End Function

    Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed
        Get
            Return False
        End Get
    End Property

    Public Event RequestCloseWorksheet(worksheet As IWorksheetControl) Implements IWorksheetControl.RequestCloseWorksheet
    Public Event WorksheetNameChanged(worksheet As IWorksheetControl, newName As String) Implements IWorksheetControl.WorksheetNameChanged
    Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

    Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControlInternal.WorksheetIcon
        Get
            Return myIcon
        End Get
    End Property

    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Each instance gets a fresh Guid, so two controls for the same object still have different
    ''' IDs.
    ''' </summary>
    Private ReadOnly myControlID As Guid = Guid.NewGuid()
    Public ReadOnly Property ControlID As Guid Implements IWorksheetControlInternal.ControlID
        Get
            Return myControlID
        End Get
    End Property

End Class
