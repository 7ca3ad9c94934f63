' Holds the settings for exporting to an Excel workbook (workbook path, worksheet name, starting
' column and row) and whether an export is running. The Start and Stop buttons flip IsExporting
' and raise StartExport or StopExport, and the button Enabled bindings follow that flag through
' PropertyChanged. The Configuration button edits the settings in a dialog. SaveToXML and
' LoadFromXML store the settings as one XML element and read them back.
Imports System.Xml
Imports System.ComponentModel
Imports BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions

Public Class ControlExportConfiguration
    Implements INotifyPropertyChanged

#Region "Events"
    Public Event StartExport(sender As ControlExportConfiguration)
    Public Event StopExport(sender As ControlExportConfiguration)

#End Region

#Region "Properties"
    Dim myIsExporting As Boolean = False
    Public Property IsExporting As Boolean
        Get
            Return myIsExporting
        End Get
        Set(value As Boolean)
            ' Raises only on a real change, and raises for both names so bindings to
            ' IsNotExporting refresh too.
            If value <> myIsExporting Then
                myIsExporting = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsExporting"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsNotExporting"))

            End If
        End Set
    End Property
    Public ReadOnly Property IsNotExporting As Boolean
        Get
            Return Not myIsExporting
        End Get
    End Property

    ''' <summary>
    ''' Removes the Enabled bindings that the constructor added to the three buttons.
    ''' </summary>
    Private Sub ControlExportConfiguration_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed

        'clear out the data binding
        Me.btn_StartExport.DataBindings.Clear()
        Me.btn_Configuration.DataBindings.Clear()
        Me.btn_StopExport.DataBindings.Clear()

    End Sub
    ''' <summary>
    ''' The default points under My Documents; Start refuses to run until this file exists.
    ''' </summary>
    Public Property WorkbookPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BrivoVik\" & "Workbook1.xlsx"
    Public Property WorksheetName As String = "Sheet1"
    Public Property StartingColumn As Integer = 1
    Public Property StartingRow As Integer = 1
#End Region


#Region "Constructors"
    Public Sub New()
        InitializeComponent()

        'setup binding
        Me.btn_StartExport.DataBindings.Add(New Binding("Enabled", Me, "IsNotExporting"))
        Me.btn_Configuration.DataBindings.Add(New Binding("Enabled", Me, "IsNotExporting"))
        Me.btn_StopExport.DataBindings.Add(New Binding("Enabled", Me, "IsExporting"))

    End Sub
#End Region

#Region "Subs, Functions..."
    Private Sub btn_StartExport_Click(sender As Object, e As EventArgs) Handles btn_StartExport.Click

        'check if the file exists before going ahead
        If Not IO.File.Exists(WorkbookPath) Then
            MessageBox.Show("The specified Excel Workbook does not exist.  Please select a valid workbook using the Configuration form.")
            Return
        End If

        IsExporting = True
        RaiseEvent StartExport(Me)
    End Sub

    Private Sub btn_StopExport_Click(sender As Object, e As EventArgs) Handles btn_StopExport.Click
        IsExporting = False

        RaiseEvent StopExport(Me)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub btn_Configuration_Click(sender As Object, e As EventArgs) Handles btn_Configuration.Click

        Dim frm As LiveExcelExportConfigurationForm
        ' The dialog is seeded with the current values, which are replaced only when it returns
        ' OK; it is disposed either way.
        frm = New LiveExcelExportConfigurationForm(WorkbookPath, WorksheetName, StartingColumn, StartingRow)

        If frm.ShowDialog = DialogResult.OK Then

            WorkbookPath = frm.WorkbookPath
            WorksheetName = frm.WorksheetName
            StartingColumn = frm.StartingColumn
            StartingRow = frm.StartingRow

        End If
        frm.Dispose()

    End Sub

    Public Sub SaveToXML(ByVal aParentElem As XmlElement)

        ' Each value becomes child text, with integers as strings, e.g. StartingRow 3 is written
        ' as "3".
        Dim myElem = aParentElem.OwnerDocument.CreateElement("ControlExportConfiguration")

        'create the child elements
        WriteToXML(aParentElem.OwnerDocument, "WorkbookPath", WorkbookPath, myElem)
        WriteToXML(aParentElem.OwnerDocument, "WorksheetName", WorksheetName, myElem)
        WriteToXML(aParentElem.OwnerDocument, "StartingColumn", CStr(StartingColumn), myElem)
        WriteToXML(aParentElem.OwnerDocument, "StartingRow", CStr(StartingRow), myElem)

        'add the parent element to the parent
        aParentElem.AppendChild(myElem)

    End Sub

    Public Sub LoadFromXML(ByVal aParentElem As XmlElement)

        ' Scans only direct children; each matching element is applied in order, so a later
        ' duplicate overwrites earlier values. Unknown names are ignored, and settings with no
        ' child keep their current values.
        For i = 0 To aParentElem.ChildNodes.Count - 1
            If aParentElem.ChildNodes(i).Name = "ControlExportConfiguration" Then

                With aParentElem.ChildNodes(i)

                    For j = 0 To .ChildNodes.Count - 1
                        Select Case .ChildNodes(j).Name

                            Case "WorkbookPath"
                                WorkbookPath = .ChildNodes(j).InnerText
                            Case "WorksheetName"
                                WorksheetName = .ChildNodes(j).InnerText
                            Case "StartingColumn"
                                ' Text that is not a whole number throws InvalidCastException
                                ' here, and loading stops partway through.
                                StartingColumn = CType(.ChildNodes(j).InnerText, Integer)
                            Case "StartingRow"
                                StartingRow = CType(.ChildNodes(j).InnerText, Integer)

                        End Select

                    Next
                End With

            End If
        Next

    End Sub

    ''' <summary>
    ''' Reuses the click handler with Nothing arguments, so stopping from code also clears the flag
    ''' and raises StopExport.
    ''' </summary>
    Public Sub StopExporting()
        btn_StopExport_Click(Nothing, Nothing)
    End Sub

#End Region

End Class
