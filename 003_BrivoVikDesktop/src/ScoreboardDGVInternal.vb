' Extends the shared scoreboard grid with three exports: a live Excel feed, CSV files and
' comma-separated text files. A ControlExportConfiguration drives the live feed, and its
' StartExport and StopExport events create or tear down a 10-second timer. Each tick snapshots the
' visible cells, in display order, into a string array and queues it on the LiveExcelExportWriter
' singleton under this grid's Guid. The writer calls back when the workbook closes, which stops
' the export on the UI thread. The configuration is saved and loaded with the grid's XML and
' cleared in HandleDispose, after which save and load only log.
Imports System.Xml
Imports BrivoVik.DAL
Imports DevComponents.DotNetBar.Controls
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETFramework.Helpers
Imports System.Text
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class ScoreboardDGVInternal(Of T As IIdentifiableDataContainer)
    Inherits ScoreboardDGV(Of T)
    Implements IExcelWriterClient

    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' One identifier per grid instance. It is used to register with the writer, to tag every
    ''' queued write and to ask the writer to drop this control.
    ''' </summary>
    Private myID As Guid = Guid.NewGuid

    Protected ReadOnly Property ExcelExportID As Guid
        Get
            Return myID
        End Get
    End Property

    Public Sub New(aList As AdvBindingList(Of T), aDefaultNameForSectorListColumn As String, aUICarManager As BasicUICarManager, aTimerRefreshRequired As Boolean, aShowRowNumbers As Boolean, aSmartColumnUpdatingEnabled As Boolean)
        Me.New(aList, aDefaultNameForSectorListColumn, aUICarManager, aTimerRefreshRequired, aShowRowNumbers, aSmartColumnUpdatingEnabled, Nothing)
    End Sub

    Public Sub New(aList As AdvBindingList(Of T), aDefaultNameForSectorListColumn As String, aUICarManager As BasicUICarManager, aTimerRefreshRequired As Boolean, aShowRowNumbers As Boolean, aSmartColumnUpdatingEnabled As Boolean, customItemType As Type)
        MyBase.New(aList, aDefaultNameForSectorListColumn, aUICarManager, aTimerRefreshRequired, False, aSmartColumnUpdatingEnabled, customItemType)
        ' Column autosizing on each refresh follows the user's default scoreboard option.
        AutoSizeColumnsEachRefresh = UserOptions.GetInstance.DefaultScoreboardAutosizeColumns

        ' live excel export
        LiveExcelExportConfiguration = New ControlExportConfiguration()
        ' subscribe
        AddHandler LiveExcelExportConfiguration.StartExport, AddressOf StartLiveExcelExport
        AddHandler LiveExcelExportConfiguration.StopExport, AddressOf StopLiveExcelExport
    End Sub

    ''' <summary>
    ''' Releases the timer and tells the writer to forget this control before dropping the export
    ''' configuration. After this the configuration is Nothing, which the XML methods check for.
    ''' </summary>
    Protected Overrides Sub HandleDispose(sender As Object, e As EventArgs)
        MyBase.HandleDispose(sender, e)

        ' export timer
        If myExportTimer IsNot Nothing Then
            RemoveHandler myExportTimer.Tick, AddressOf HandleExcelExportTimerTick
            myExportTimer.Dispose()
            LiveExcelExportWriter.Instance.AddControlToQuit(ExcelExportID)
        End If

        ' excel export
        RemoveHandler LiveExcelExportConfiguration.StartExport, AddressOf StartLiveExcelExport
        RemoveHandler LiveExcelExportConfiguration.StopExport, AddressOf StopLiveExcelExport
        LiveExcelExportConfiguration.Dispose()
        LiveExcelExportConfiguration = Nothing

    End Sub

    ''' <summary>
    ''' Save additional info to xml.
    ''' Inheriting classes should call base.SaveAdditionalInfoToXML(parentXMLElement) and then add their own info
    ''' </summary>
    ''' <param name="parentXMLElement"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SaveAdditionalInfoToXML(parentXMLElement As XmlElement)
        ' The configuration becomes Nothing only once the grid has been disposed, so saving after
        ' that just logs.
        If LiveExcelExportConfiguration Is Nothing Then
            logger.DebugExt("{B6A94403-9141-45B1-B66E-011D9C4DF3D8}", "ScoreboardDGVInternal.LiveExcelExportConfiguration Is Nothing")
        Else
            LiveExcelExportConfiguration.SaveToXML(parentXMLElement)
        End If

    End Sub

    ''' <summary>
    ''' Loads additional info from xml
    ''' Inheriting classes should call base.LoadAdditionalInfoFromXML(parentXMLElement) and then add their own info
    ''' </summary>
    ''' <param name="parentXMLElement"></param>
    ''' <remarks></remarks>
    Public Overrides Sub LoadAdditionalInfoFromXML(parentXMLElement As XmlElement)
        If LiveExcelExportConfiguration Is Nothing Then
            logger.DebugExt("{A50BAB29-AFE5-4C9B-B84A-14E248C4B604}", "ScoreboardDGVInternal.LiveExcelExportConfiguration Is Nothing")
        Else
            LiveExcelExportConfiguration.LoadFromXML(parentXMLElement)
        End If
    End Sub


    ' EXCEL EXPORTING ROUTINES

#Region "Excel Export"
    Public Property LiveExcelExportConfiguration As ControlExportConfiguration
    Private myExportTimer As Timer

    ''' <summary>
    ''' A new timer is built on each start. The first snapshot is written and the timer started only
    ''' when the writer accepts the registration for the configured workbook; otherwise no ticks
    ''' run.
    ''' </summary>
    Private Sub StartLiveExcelExport()
        myExportTimer = New Timer With {
            .Interval = 10000
        }
        ' Visual Basic's relaxed delegate conversion lets this parameterless routine handle Tick.
        AddHandler myExportTimer.Tick, AddressOf HandleExcelExportTimerTick

        If LiveExcelExportWriter.Instance.RegisterClient(Me, Me.ExcelExportID,
           LiveExcelExportConfiguration.WorkbookPath, True, False, String.Empty) Then
            HandleExcelExportTimerTick()
            myExportTimer.Start()
        End If
    End Sub

    Private Sub StopLiveExcelExport()
        ' The guard makes a second stop, or a stop before any start, do nothing.
        If myExportTimer IsNot Nothing Then
            myExportTimer.Stop()
            RemoveHandler myExportTimer.Tick, AddressOf HandleExcelExportTimerTick
            myExportTimer.Dispose()
            myExportTimer = Nothing
            ' The writer is told to drop this control only after the timer can no longer queue
            ' writes.
            LiveExcelExportWriter.Instance.AddControlToQuit(ExcelExportID)
        End If
    End Sub

    ''' <summary>
    ''' Overridable so that derived grids can change what is sent. Each call queues a full snapshot,
    ''' placed at the configured row, column and worksheet.
    ''' </summary>
    Protected Overridable Sub HandleExcelExportTimerTick()
        Dim CellValues As String(,) = BuildArrayForExcelExport()
        LiveExcelExportWriter.Instance.AddElementToWrite(New ExcelExportElementToWrite_Array(
           LiveExcelExportConfiguration.WorkbookPath,
           LiveExcelExportConfiguration.StartingRow,
           LiveExcelExportConfiguration.StartingColumn,
           LiveExcelExportConfiguration.WorksheetName,
           CellValues, Me.ExcelExportID, False))
    End Sub


    Private Delegate Sub HandleWorkbookClosedErrorDelegate(aUserAlreadyWarned As Boolean)
    ''' <summary>
    ''' The writer may call from another thread, so this method re-enters itself on the UI thread
    ''' through Invoke before touching a message box or the configuration.
    ''' </summary>
    Public Sub HandleWorkbookClosedError(aUserAlreadyWarned As Boolean) Implements IExcelWriterClient.HandleWorkbookClosedError
        If Me.InvokeRequired Then
            Invoke(New HandleWorkbookClosedErrorDelegate(AddressOf HandleWorkbookClosedError), New Object() {aUserAlreadyWarned})
        Else
            ' The message appears only when the writer reports that the user has not yet been
            ' warned.
            If Not aUserAlreadyWarned AndAlso LiveExcelExportConfiguration IsNot Nothing Then
                MessageBox.Show("The workbook " & LiveExcelExportConfiguration.WorkbookPath & " is no longer open.  The export to this workbook has been stopped.")
            End If

            If LiveExcelExportConfiguration IsNot Nothing Then
                LiveExcelExportConfiguration.StopExporting()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Row 0 holds the visible headers, followed by one row per grid row with its visible cell
    ''' values, all in display order; Nothing values become empty strings. Three visible columns and
    ''' two rows give a 3 by 3 array.
    ''' </summary>
    Protected Function BuildArrayForExcelExport() As String(,)

        Dim valuesList As New List(Of List(Of String))

        Dim headers_VisibleColumns As New List(Of String)
        Dim numberOfVisibleColumns As Integer = 0

        For i As Integer = 0 To Columns.Count - 1
            ' Walks display positions rather than collection indices, so the output matches the
            ' on-screen column order.
            Dim column = GetColumnOfGivenDisplayIndex(i)
            If column.Visible Then
                headers_VisibleColumns.Add(column.HeaderText)
            End If
        Next
        valuesList.Add(headers_VisibleColumns)

        For Each row As DataGridViewRow In Rows
            Dim row_VisibleCellValues As New List(Of String)

            For i As Integer = 0 To row.Cells.Count - 1
                Dim cell As DataGridViewCell = GetCellOfGivenDisplayIndex(i, row)
                If cell IsNot Nothing AndAlso cell.Visible Then
                    If cell.Value IsNot Nothing Then
                        row_VisibleCellValues.Add(cell.Value.ToString)
                    Else
                        row_VisibleCellValues.Add("")
                    End If
                End If
            Next

            valuesList.Add(row_VisibleCellValues)

        Next

        If valuesList.Count > 0 Then
            ' The extra row holds the headers, and the width comes from the header row.
            Dim totalRows As Integer = RowCount + 1
            Dim totalColumns As Integer = valuesList(0).Count

            Dim cellValues(totalRows - 1, totalColumns - 1) As String

            For x As Integer = 0 To totalRows - 1
                For y As Integer = 0 To totalColumns - 1
                    cellValues(x, y) = valuesList(x)(y)
                Next
            Next

            Return cellValues
        Else
            Return Nothing
        End If

    End Function
#End Region

    Public Sub ExportScoreboardToCsv(aFilePath As String)

        Try

            ' Overwrites any existing file and writes UTF-8.
            Using sw As New IO.StreamWriter(aFilePath, False, Encoding.UTF8)
                ' export in the correct order
                Dim listOfColumnsInDisplayIndexOrder As New List(Of DataGridViewColumn)
                For Each col As DataGridViewColumn In Me.Columns
                    listOfColumnsInDisplayIndexOrder.Add(col)
                Next

                ' Sorting by DisplayIndex exports columns in the order the user sees, not the
                ' order they were added.
                listOfColumnsInDisplayIndexOrder.Sort(Function(x, y) x.DisplayIndex.CompareTo(y.DisplayIndex))

                For i As Integer = 0 To listOfColumnsInDisplayIndexOrder.Count - 1

                    If listOfColumnsInDisplayIndexOrder(i).Visible Then
                        ' Every header is quoted and followed by the separator, including the last
                        ' one.
                        sw.Write("""" & listOfColumnsInDisplayIndexOrder(i).HeaderText & """" & CSVSeparator)
                    End If
                Next
                sw.WriteLine()

                For i As Integer = 0 To Me.Rows.Count - 1
                    For j As Integer = 0 To listOfColumnsInDisplayIndexOrder.Count - 1
                        If listOfColumnsInDisplayIndexOrder(j).Visible Then
                            For Each thisColumn As DataGridViewColumn In Me.Columns
                                ' Matching by Name finds the cell index for this display position.
                                If thisColumn.Name = listOfColumnsInDisplayIndexOrder(j).Name Then
                                    If Me.Rows(i).Cells(thisColumn.Index).Value IsNot Nothing Then
                                        ' Embedded quotes are doubled so each value stays a single
                                        ' quoted CSV field; a missing value becomes an empty
                                        ' quoted field.
                                        sw.Write("""" & Me.Rows(i).Cells(thisColumn.Index).Value.ToString().Replace("""", """""") & """" & CSVSeparator)
                                    Else
                                        sw.Write("""""" & CSVSeparator)
                                    End If
                                End If
                            Next
                        End If
                    Next
                    sw.WriteLine()
                Next
            End Using

            ' The random alert ID is mapped to the path so that clicking this alert can find its
            ' file.
            Dim myDesktopAlertID As Long = RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next

            myDictionaryOfDesktopAlertIDsAndFileNames.Add(myDesktopAlertID, aFilePath)

            ' Shown only after the Using block has closed the file, so the file is complete when
            ' the user opens it.
            DesktopAlert.Show("The CSV file was successfully created at: " & aFilePath,
                  Nothing,
                  Nothing,
                  Color.Empty,
                  eDesktopAlertColor.Green,
                  eAlertPosition.Bottom,
                  10, myDesktopAlertID, AddressOf HandleCSVExportAlertClick)

        Catch ex As Exception
            logger.Error(ex, "{411693B9-5897-40C9-8354-21B4F43FC032}", "Error exporting scoreboard to CSV")
            DesktopAlert.Show("There was an error creating the CSV file " & aFilePath, eDesktopAlertColor.Red, eAlertPosition.Bottom)
        End Try

    End Sub

    Private myDictionaryOfDesktopAlertIDsAndFileNames As New Dictionary(Of Long, String)
    ''' <summary>
    ''' Unknown IDs are ignored and any failure opening Explorer is swallowed, so clicking an alert
    ''' never raises.
    ''' </summary>
    Public Sub HandleCSVExportAlertClick(anID As Long)
        Try
            Dim resultFilename As String = ""
            If myDictionaryOfDesktopAlertIDsAndFileNames.TryGetValue(anID, resultFilename) Then
                WindowsFileHelpers.OpenWindowsExplorerAndSelectFile(resultFilename)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes comma-separated values in column collection order, overwriting any existing file.
    ''' There is no quoting, each line ends with a trailing comma, and the text uses the
    ''' StreamWriter's default encoding.
    ''' </summary>
    Public Sub ExportScoreboardToExcel(aFilePath As String)
        Using sw As New IO.StreamWriter(aFilePath)
            'write headers
            For i As Integer = 0 To Me.Columns.Count - 1
                If Me.Columns(i).Visible Then
                    sw.Write(Me.Columns(i).HeaderText & ",")
                End If
            Next
            sw.WriteLine()

            For i As Integer = 0 To Me.Rows.Count - 1
                For j As Integer = 0 To Me.Columns.Count - 1
                    If Me.Columns(j).Visible Then
                        If Me.Rows(i).Cells(j).Value IsNot Nothing Then
                            sw.Write(Me.Rows(i).Cells(j).Value.ToString() & ",")
                        Else
                            sw.Write(",")
                        End If
                    End If
                Next
                sw.WriteLine()
            Next
        End Using

    End Sub

End Class
