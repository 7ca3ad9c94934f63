Imports DevComponents.DotNetBar

''' <summary>
''' The main ribbon window: the ribbon across the top and the project tree (AdvTree1) on the left
''' behind a splitter; the worksheet tabs (WorkbookDockControl) fill the rest. Main creates one per
''' window and puts the project's nodes into AdvTree1; closing the window raises
''' BeforeWorkbookClose first, so Main can take it out of its list or cancel the close.
''' </summary>
Partial Public Class Workbook
    Inherits RibbonForm

    Friend WithEvents RibbonControl1 As RibbonControl
    Friend WithEvents AdvTree1 As DevComponents.AdvTree.AdvTree
    Friend WithEvents ExpandableSplitter1 As ExpandableSplitter

    Private myWorkbookName As String = ""
    Private myWorkbookID As Guid = Guid.NewGuid()

    ''' <summary>
    ''' Raised from FormClosing before the window closes; a handler may cancel the close.
    ''' </summary>
    Public Event BeforeWorkbookClose As FormClosingEventHandler

    Public Sub New()
        Size = New Size(1200, 800)

        AdvTree1 = New DevComponents.AdvTree.AdvTree With {.Name = "AdvTree1", .Dock = DockStyle.Left, .Width = 250}
        ExpandableSplitter1 = New ExpandableSplitter With {.Name = "ExpandableSplitter1", .Dock = DockStyle.Left, .ExpandableControl = AdvTree1}
        RibbonControl1 = New RibbonControl With {.Name = "RibbonControl1", .Dock = DockStyle.Top}

        ' Docked controls are laid out from the last added: ribbon first, then tree, then splitter.
        Controls.Add(ExpandableSplitter1)
        Controls.Add(AdvTree1)
        Controls.Add(RibbonControl1)
    End Sub

#Region "Properties"

    Public ReadOnly Property WorkbookName As String
        Get
            Return myWorkbookName
        End Get
    End Property

    Public ReadOnly Property WorkbookID As Guid
        Get
            Return myWorkbookID
        End Get
    End Property

#End Region

    Private Sub Workbook_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RaiseEvent BeforeWorkbookClose(Me, e)
    End Sub

End Class
