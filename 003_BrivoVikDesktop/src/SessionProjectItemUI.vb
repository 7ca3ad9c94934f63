' Wraps one SessionProjectItem in a docked Windows Forms panel that a workbook host can show as a
' worksheet. The constructor binds the start-time and report-name editors straight to the item and
' hands itself to an appearance editor as the client object. The name and plot-appearance
' properties keep no state of their own: each reads from and writes to the wrapped item, and
' raises PropertyChanged only when the stored value really changes. The worksheet members report
' fixed answers about layout saving, renaming and closing.
Imports BrivoVik.Core
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.WinFormsControls
Imports BeldeVel.Core.NETStandard.Enums
Imports BeldeVel.ProjectFramework.Definitions
Imports System.ComponentModel
Imports System.Xml
Imports BeldeVel.ReportGeneration
Imports DevComponents.DotNetBar

''' <summary>
''' Serves as the plot-appearance client, the change notifier and the workbook worksheet at once,
''' all backed by the single item given to the constructor.
''' </summary>
Public Class SessionProjectItemUI
    Implements IObjectPlotAppearance, INotifyPropertyChanged, Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal


    ''' <summary>
    ''' The ReadOnly attribute only makes property grids show the name as read-only; code can still
    ''' call the setter.
    ''' </summary>
    <[ReadOnly](True)>
    Public Property WorksheetName As String Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.WorksheetName
        Get
            Return mySessionProjectItem.Name
        End Get
        Set(value As String)
            ' Returns at once when the new name is ordinally equal to the current one, so an
            ' unchanged name raises no events.
            If String.Equals(WorksheetName, value, StringComparison.Ordinal) Then Return
            If Me.mySessionProjectItem.Name <> value Then
                mySessionProjectItem.Name = value
                ' WorksheetNameChanged carries the name as read back from the item after the
                ' write, and it fires before the general PropertyChanged notification.
                RaiseEvent WorksheetNameChanged(Me, mySessionProjectItem.Name)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WorksheetName"))
            End If

        End Set
    End Property

    ''' <summary>
    ''' Holds all of the session data shown by this control; the getters below read from it on every
    ''' call, so it must be set before any of them runs.
    ''' </summary>
    Private mySessionProjectItem As SessionProjectItem

    Sub New(aSessionProjectItem As SessionProjectItem)
        InitializeComponent()
        ' Fills whichever container the host places the worksheet in.
        Me.Dock = DockStyle.Fill
        Me.mySessionProjectItem = aSessionProjectItem

        ' OnPropertyChanged writes each edit into the item as soon as the control's Value changes,
        ' not when the control loses focus or is validated.
        dti_SessionStartTime.DataBindings.Add(New Binding("Value", mySessionProjectItem, "SessionStartTime", True, DataSourceUpdateMode.OnPropertyChanged))
        tb_SessionReportName.DataBindings.Add(New Binding("Text", mySessionProjectItem, "ReportName", True, DataSourceUpdateMode.OnPropertyChanged))
        ' Done after the item is stored because the appearance getters read from it; edits made in
        ' that control reach the item through the setters below.
        ObjectPlotAppearanceControl1.ClientObject = Me

    End Sub

    ''' <summary>
    ''' Return the line colour
    ''' </summary>
    Property LineColour As Color Implements IObjectPlotAppearance.LineColour

        Get
            Return mySessionProjectItem.LineColour
        End Get
        Set(ByVal Value As Color)

            ' Same pattern as the other appearance setters: write and notify only on a real
            ' change, so setting LineColour to the colour it already holds raises nothing.
            If Value <> mySessionProjectItem.LineColour Then
                mySessionProjectItem.LineColour = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineColour"))
            End If

        End Set
    End Property

    ''' <summary>
    ''' Return the line style
    ''' </summary>
    Public Property LineStyle() As eDashStyle Implements IObjectPlotAppearance.LineStyle
        Get
            Return mySessionProjectItem.LineStyle
        End Get
        Set(ByVal Value As eDashStyle)
            If mySessionProjectItem.LineStyle <> Value Then
                mySessionProjectItem.LineStyle = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineStyle"))
            End If

        End Set
    End Property

    ''' <summary>
    ''' Return the line width!
    ''' </summary>
    Public Property LineWidth() As Integer Implements IObjectPlotAppearance.LineWidth
        Get
            Return mySessionProjectItem.LineWidth
        End Get
        Set(ByVal Value As Integer)
            ' For example, with a stored width of 2, setting 2 does nothing, while setting 3
            ' stores 3 and raises PropertyChanged for "LineWidth".
            If mySessionProjectItem.LineWidth <> Value Then
                mySessionProjectItem.LineWidth = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LineWidth"))
            End If

        End Set
    End Property

    ''' <summary>
    ''' Return or set the  marker colour
    ''' </summary>
    Property MarkerColour() As Color Implements IObjectPlotAppearance.MarkerColour
        Get
            Return mySessionProjectItem.MarkerColour
        End Get
        Set(ByVal Value As Color)
            If mySessionProjectItem.MarkerColour <> Value Then
                mySessionProjectItem.MarkerColour = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MarkerColour"))
            End If

        End Set
    End Property

    ''' <summary>
    ''' Return or set the marker size
    ''' </summary>
    Public Property MarkerSize() As Integer Implements IObjectPlotAppearance.MarkerSize
        Get
            Return mySessionProjectItem.MarkerSize
        End Get
        Set(ByVal Value As Integer)
            If mySessionProjectItem.MarkerSize <> Value Then
                mySessionProjectItem.MarkerSize = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MarkerSize"))
            End If

        End Set
    End Property

    ''' <summary>
    ''' Return or set the marker style
    ''' </summary>
    Public Property MarkerStyle() As BeldeVel.ReportGeneration.Globals.eMarkerStyle Implements IObjectPlotAppearance.MarkerStyle
        Get
            Return mySessionProjectItem.MarkerStyle
        End Get
        Set(ByVal Value As BeldeVel.ReportGeneration.Globals.eMarkerStyle)
            If mySessionProjectItem.MarkerStyle <> Value Then
                mySessionProjectItem.MarkerStyle = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MarkerStyle"))
            End If

        End Set
    End Property


    ''' <summary>
    ''' Raised by the WorksheetName setter and by each appearance setter, always with that
    ''' property's name.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event RequestCloseWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.RequestCloseWorksheetEventHandler Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.RequestCloseWorksheet
    Public Event WorksheetNameChanged As Global.BrivoVik.Desktop.Definitions.Worksheet.WorksheetNameChangedEventHandler Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.WorksheetNameChanged
    Public Event AddNewWorksheet As Global.BrivoVik.Desktop.Definitions.Worksheet.AddNewWorksheetEventHandler Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.AddNewWorksheet

    Public ReadOnly Property WorksheetIcon() As System.Drawing.Icon Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.WorksheetIcon
        Get
            ' The same icon resource is returned for every instance.
            Return My.Resources.Flag
        End Get
    End Property

    ''' <summary>
    ''' Always False, so a saved layout never includes this worksheet; SaveToXML and LoadFromXML
    ''' below do nothing.
    ''' </summary>
    Public ReadOnly Property CanBeSavedInLayout() As Boolean Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.GetRibbonBar

    End Function


    ''' <summary>
    ''' Gives the host the same item instance that the bindings and setters write to, so no copying
    ''' is needed to pick up edits.
    ''' </summary>
    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.GetWorksheetProjectControl
        Return mySessionProjectItem
    End Function

    Public Sub SaveToXML(parentXMLElement As XmlElement) Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.SaveToXML
    End Sub

    Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.LoadFromXML
    End Sub

    ''' <summary>
    ''' Always agrees to close, because every edit has already been written into the item.
    ''' </summary>
    Public Function CloseWorksheet() As Boolean Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.CloseWorksheet
        Return True
    End Function

    Public Function GetRibbonBars() As PlugInFramework.HHRibbonBar() Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.GetRibbonBars

    End Function

    ''' <summary>
    ''' Starts as True for each new instance, and the host may change it.
    ''' </summary>
    Public Property IsAddedToProject() As Boolean = True Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.IsAddedToProject

    Public ReadOnly Property RenameAllowed() As Boolean Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.RenameAllowed
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The worksheet's visible control is this panel itself.
    ''' </summary>
    Public ReadOnly Property WorksheetControl() As Control Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' A fresh GUID for each instance, so two panels over the same item still get different IDs.
    ''' </summary>
    Private myControlID As Guid = Guid.NewGuid()

    ''' <summary>
    ''' Stays the same for the life of the instance because the field is set only once, when the
    ''' object is created.
    ''' </summary>
    Public ReadOnly Property ControlID() As Guid Implements Global.BrivoVik.WinFormsControls.Workbook.IWorksheetControlInternal.ControlID
        Get

            Return myControlID

        End Get
    End Property
End Class
