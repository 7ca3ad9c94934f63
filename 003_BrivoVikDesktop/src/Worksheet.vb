Imports DevComponents.DotNetBar
Imports BrivoVik.Core.Definitions

Partial Public Class Worksheet

    Private myDockContainerItem As DockContainerItem
    Private myCurrentWorkbook As Workbook

    Private myWorksheetName$ = "Worksheet"

    Private myControl As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl

    Private myUserControl As Control

#Region "Properties and Constructor"

    Public ReadOnly Property WorksheetControl As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl
        Get
            Return myControl
        End Get
    End Property

    ''' <summary>
    ''' Empty when no control has been added or after it was disposed.
    ''' </summary>
    Public ReadOnly Property WorksheetName As String
        Get
            If myControl IsNot Nothing Then
                Return myControl.WorksheetName
            End If
            Return ""
        End Get
    End Property

    Public Sub New(aDockContainerItem As DockContainerItem, aCurrentWorkbook As Workbook)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myDockContainerItem = aDockContainerItem
        myCurrentWorkbook = aCurrentWorkbook

    End Sub

#End Region 'Properties and Constructor

#Region "AddControl and events"

    ''' <summary>
    ''' aControl and its WorksheetControl must not be Nothing. The Disposed handler clears both
    ''' references so the worksheet does not keep a disposed control.
    ''' </summary>
    Public Sub AddControl(aControl As Global.BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl)
        myControl = aControl
        myUserControl = aControl.WorksheetControl
        myUserControl.Parent = Me

        Me.Controls.Add(myUserControl)
        AddHandler myUserControl.Disposed, AddressOf HandleUserControlDisposed
    End Sub

    Public Sub LockWorksheet()
        ' worksheets are no longer locked, but have to be kept for portability of older workbooks
    End Sub

    Public Sub UnlockWorksheet()
        ' worksheets are no longer unlocked, but have to be kept for portability of older workbooks
    End Sub


    Private Sub HandleUserControlDisposed(sender As Object, e As EventArgs)
        RemoveHandler myUserControl.Disposed, AddressOf HandleUserControlDisposed

        myControl = Nothing
        myUserControl = Nothing
    End Sub

    Private Sub Worksheet_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' Guards against resizes before AddControl or after the control was disposed.
        If myControl Is Nothing OrElse myUserControl Is Nothing Then Exit Sub

        ' Docked controls are resized by layout. An undocked one is only redrawn and keeps its own
        ' size inside the scrolling panel.
        If myUserControl.Dock = DockStyle.None Then
            myUserControl.Refresh()
        End If

    End Sub

#End Region 'AddControl and events

End Class
