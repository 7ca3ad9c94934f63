' Hosts a FilterTree editor for one FilterObject as a worksheet page that fills its host. The
' worksheet name reads and writes the filter's name through the editor, and setting it raises
' WorksheetNameChanged. The filter management button opens a modal options dialog with the stored
' filterable controls and the filter being edited. Closing raises FilterWorksheetControlClosed
' with the editor and reports success, and the page is kept out of saved layouts.
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Desktop.Definitions
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Workbook

Public Class FilterWorksheetControl
	Implements IWorksheetControlInternal
	''' <summary>
	''' Filterable controls handed in at construction; they are only passed on to the filter
	''' management dialog.
	''' </summary>
	Private myListOfFilterableControls As List(Of IFilterableControl)
	Private myFilterEditorControl As FilterTree

	''' <summary>
	''' Created once per instance, so each worksheet page has its own identity, returned by
	''' ControlID.
	''' </summary>
	Private myControlID As Guid = Guid.NewGuid()
	''' <summary>
	''' Builds the FilterTree from aFilterObject after InitializeComponent, so the editor is added
	''' on top of the designer-created controls.
	''' </summary>
	Public Sub New(aFilterObject As FilterObject, aTreeNodeCollection As NodeCollection, ByVal aListOfProjectfilters As List(Of FilterObject), ByVal aListOfIFilterableObjects As List(Of IFilterableControl), ByVal isNewFilter As Boolean)

		' This call is required by the Windows Form Designer.
		Me.InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		myFilterEditorControl = New FilterTree(aFilterObject)
		Me.myListOfFilterableControls = aListOfIFilterableObjects
		myFilterEditorControl.Dock = DockStyle.Fill
		Me.Controls.Add(myFilterEditorControl)
		Me.Dock = DockStyle.Fill
	End Sub

	''' <summary>
	''' Raised by CloseWorksheet and carries the editor, so a listener can tell which filter's page
	''' closed.
	''' </summary>
	Public Event FilterWorksheetControlClosed(aFilterEditorControl As FilterTree)

	''' <summary>
	''' The project object is the FilterObject held by the editor, not this control.
	''' </summary>
	Public Function GetWorksheetProjectControl() As IProjectObject Implements IWorksheetControl.GetWorksheetProjectControl
		Return myFilterEditorControl.FilterObject
	End Function

	Public Property IsAddedToProject As Boolean Implements IWorksheetControl.IsAddedToProject
		Get
			Return True
		End Get
		Set(value As Boolean)

		End Set
	End Property

	''' <summary>
	''' The name lives on the editor's filter object, so renaming the worksheet renames the filter.
	''' </summary>
	Public Property WorksheetName As String Implements IWorksheetControl.WorksheetName
		Get
			Return myFilterEditorControl.FilterObjectName
		End Get
		Set(value As String)
			myFilterEditorControl.FilterObjectName = value
			' Raised on every set, even when the value is unchanged.
			RaiseEvent WorksheetNameChanged(Me, value)
		End Set
	End Property

	Public Event RequestCloseWorksheet As RequestCloseWorksheetEventHandler Implements IWorksheetControl.RequestCloseWorksheet
	Public Event WorksheetNameChanged As WorksheetNameChangedEventHandler Implements IWorksheetControl.WorksheetNameChanged

	Public Event AddNewWorksheet As AddNewWorksheetEventHandler Implements IWorksheetControl.AddNewWorksheet

	''' <summary>
	''' Returns a one-element array holding the designer's RibbonBar2.
	''' </summary>
	Public Function GetRibbonBar() As RibbonBar() Implements IWorksheetControl.GetRibbonBar
		Dim lRibbonBar(0) As RibbonBar
		lRibbonBar(0) = RibbonBar2
		Return lRibbonBar
	End Function

	Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IWorksheetControl.CanBeSavedInLayout
		Get
			Return False
		End Get
	End Property

	Public Sub SaveToXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControl.SaveToXML

	End Sub

	Public Sub LoadFromXML(parentXMLElement As Xml.XmlElement) Implements IWorksheetControl.LoadFromXML

	End Sub

	Private Sub btn_FilterManagement_Click(sender As Object, e As EventArgs) Handles btn_FilterManagement.Click
		' Using disposes the dialog once ShowDialog returns.
		Using aFilterManagaerForm As Form = New GlobalProjectFilterControlOptions(myListOfFilterableControls, myFilterEditorControl.FilterObject)
			aFilterManagaerForm.StartPosition = FormStartPosition.CenterParent
			aFilterManagaerForm.ShowDialog()
		End Using
	End Sub

	''' <summary>
	''' Returns True on every call, so closing is never refused.
	''' </summary>
	Public Function CloseWorksheet() As Boolean Implements IWorksheetControl.CloseWorksheet
		RaiseEvent FilterWorksheetControlClosed(myFilterEditorControl)
		Return True
	End Function

	Public Function GetRibbonBars() As PlugInFramework.HHRibbonBar() Implements IWorksheetControl.GetRibbonBars
		Dim lRibbonBar() As HHRibbonBar
		Return lRibbonBar
	End Function

	Public ReadOnly Property RenameAllowed As Boolean Implements IWorksheetControl.RenameAllowed
		Get
			Return True
		End Get
	End Property

	Public ReadOnly Property WorksheetIcon As Icon Implements IWorksheetControl.WorksheetIcon
		Get
			Return My.Resources.CarFilterIcon
		End Get
	End Property

	Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControl.WorksheetControl
		Get
			Return Me
		End Get
	End Property

	Public ReadOnly Property ControlID As Guid Implements IWorksheetControl.ControlID
		Get
			Return myControlID
		End Get
	End Property

End Class
