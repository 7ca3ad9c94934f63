' Runs one background writer that pushes values from registered controls into workbooks open in
' Excel through COM interop. Controls register a workbook path with RegisterClient and then hand
' elements to AddElementToWrite, which drops elements whose source ID is not registered. A
' below-normal-priority background thread drains the element queue every two seconds and discards
' elements from controls queued by AddControlToQuit. It passes each remaining element to a
' single-cell write, an array write, a new-worksheet creation or a template copy. Failed elements
' go back on the queue for a later pass, and a target file that can be opened for writing counts
' as closed in Excel, so its pending elements are purged and its clients are told. Both queues and
' the client list are shared between caller threads and the writer thread, and each access to them
' in this class is taken under myLockObject.
Imports System.IO
Imports System.Threading
Imports System.Reflection

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel
Imports BrivoVik.Core.Globals

Public Class LiveExcelExportWriter
    Implements ILiveExcelExportWriter

#Region "LiveExcelExportWriter"

    ''' <summary>
    ''' Created when the class is first used, and because the constructor starts the writer thread,
    ''' that thread starts with the first access to Instance.
    ''' </summary>
    Private Shared _Instance As ILiveExcelExportWriter = New LiveExcelExportWriter
    ''' <summary>
    ''' Instance of class implementing ILiveExcelExportWriter
    ''' </summary>
    Public Shared Property Instance As ILiveExcelExportWriter
        Get
            Return _Instance
        End Get
        Set(ByVal value As ILiveExcelExportWriter)
            _Instance = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Queue of BaseExcelExportElements to write
    ''' </summary>
    Private myQueueOfElementsToWrite As Queue(Of BaseExcelExportElement)

    ''' <summary>
    ''' Queue of ControlsIDs to quit listening for from the Export Writer
    ''' </summary>
    Private myQueueOfControlsToStop As Queue(Of Guid)

    Private myThreadTimer As System.Threading.Timer

    ''' <summary>
    ''' DotNet Thread
    ''' </summary>
    Private myThread As Thread

    ''' <summary>
    ''' Object to lock threads
    ''' </summary>
    Private myLockObject As New Object

    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))

    ''' <summary>
    ''' Private, so the shared Instance is the only way to reach the writer. The queues are created
    ''' before the thread starts because MainLoop reads them on its first pass, and as a background
    ''' thread it does not keep the process alive at exit.
    ''' </summary>
    Private Sub New()

        Me.myQueueOfElementsToWrite = New Queue(Of BaseExcelExportElement)
        Me.myQueueOfControlsToStop = New Queue(Of System.Guid)

        Me.myThread = New Thread(New ThreadStart(AddressOf MainLoop))
        Me.myThread.Name = "LiveExcelExportThread"
        Me.myThread.Priority = ThreadPriority.BelowNormal
        Me.myThread.IsBackground = True
        Me.myThread.Start()

    End Sub

    ''' <summary>
    ''' Copies and empties the quit queue in one locked step, so each quit ID is seen by exactly one
    ''' pass of MainLoop.
    ''' </summary>
    Private Function GetControlsToQuit() As List(Of Guid)
        Dim xReturnList As List(Of Guid)

        SyncLock Me.myLockObject
            xReturnList = myQueueOfControlsToStop.ToList
            Me.myQueueOfControlsToStop.Clear()
        End SyncLock

        Return xReturnList
    End Function

    ''' <summary>
    ''' An element is accepted only when its SourceControlID matches a registered client by ID (see
    ''' ExcelWriterClientComparer), so elements from unknown or already quit controls are dropped
    ''' without notice. This runs on caller threads, so both the check and the enqueue take the
    ''' lock.
    ''' </summary>
    Public Sub AddElementToWrite(ByVal anElement As BaseExcelExportElement) Implements ILiveExcelExportWriter.AddElementToWrite
        Dim xValidElement As Boolean = False

        SyncLock Me.myLockObject
            xValidElement = Me.myListOfClients.Contains(New ExcelWriterClient With {.ID = anElement.SourceControlID}, New ExcelWriterClientComparer)
        End SyncLock

        If xValidElement Then
            SyncLock Me.myLockObject
                Me.myQueueOfElementsToWrite.Enqueue(anElement)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Uses the same copy-and-clear pattern as GetControlsToQuit. The writer works on the copy
    ''' without holding the lock during slow COM calls, and anything requeued or added meanwhile
    ''' lands in the emptied queue for the next pass.
    ''' </summary>
    Private Function GetElementsToWrite() As List(Of BaseExcelExportElement)
        Dim xReturnList As List(Of BaseExcelExportElement)

        SyncLock Me.myLockObject
            xReturnList = Me.myQueueOfElementsToWrite.ToList
            myQueueOfElementsToWrite.Clear()
        End SyncLock

        Return xReturnList

    End Function

    ''' <summary>
    ''' Runs on the writer thread until StopProcessing sets the flag. The flag is checked once per
    ''' pass and each pass ends with a two-second sleep, so stopping can lag by that much plus the
    ''' current batch. An exception that escapes a pass is logged and ends the loop and the thread.
    ''' </summary>
    Private Sub MainLoop()
        Try
            While Not Me.myIsStopping
                'Check if there are any controls to stop writing data for
                Dim xControlsToQuitList As List(Of Guid) = Me.GetControlsToQuit

                'Purge Elements from queue for Controls which are closing
                Dim xListOfElements As List(Of BaseExcelExportElement) = Me.GetElementsToWrite

                ' Walking backwards keeps the remaining indexes valid while RemoveAt shrinks the
                ' list.
                For i As Integer = xListOfElements.Count - 1 To 0 Step -1
                    If Not xListOfElements(i) Is Nothing AndAlso xControlsToQuitList.Contains(xListOfElements(i).SourceControlID) Then
                        xListOfElements.RemoveAt(i)
                    End If
                Next

                ' Nothing entries survive the purge above, because it only removes non-Nothing
                ' elements, so they are skipped here.
                For Each anElem As BaseExcelExportElement In xListOfElements
                    'Check should we longer be stopping before we write to file
                    If anElem Is Nothing OrElse xControlsToQuitList.Contains(anElem.SourceControlID) Then Continue For


                    ' Dispatch is by runtime type, and an element of any other type is dropped
                    ' silently.
                    If TypeOf anElem Is ExcelExportElementToWrite Then
                        Me.WriteSingleElementToWorkbook(CType(anElem, ExcelExportElementToWrite))
                    ElseIf TypeOf anElem Is ExcelExportElementToWrite_Array Then
                        Me.WriteSingleElementToWorkbook(CType(anElem, ExcelExportElementToWrite_Array))

                    ElseIf TypeOf anElem Is CreateWorksheetExcelExportElement Then
                        Me.CreateNewWorksheet(anElem)

                    ElseIf TypeOf anElem Is CopyWorksheetExcelExportElement Then
                        Me.CopyWorksheet(anElem)
                    End If

                Next
                ' Elements requeued during this pass wait through this sleep before the next
                ' attempt.
                Thread.Sleep(2000)
            End While

        Catch ex As Exception
            logger.Error(ex, "{A035F0F8-ECAA-41FF-BE08-78385A6A65B2}", "Error in mainloop")
        End Try


    End Sub

    ''' <summary>
    ''' Set by StopProcessing on a caller thread and read by MainLoop at the top of each pass.
    ''' </summary>
    Dim myIsStopping As Boolean = False
    Public Sub StopProcessing() Implements ILiveExcelExportWriter.StopProcessing

        ' Does not wait for the thread, so the current pass still runs to its end.
        myIsStopping = True
    End Sub

    ''' <summary>
    ''' Writes one value into one cell of an open workbook and then optionally runs a workbook
    ''' macro. A missing file or a worksheet name that does not exist drops the element. An
    ''' unreachable workbook, a failed sheet lookup or a failed write puts it back on the queue.
    ''' </summary>
    Private Sub WriteSingleElementToWorkbook(ByVal anElem As ExcelExportElementToWrite)

        Try

            ' Excel limits sheet names to 31 characters, and longer names are cut to their last
            ' 30; a 40-character name keeps characters 11 to 40. The element itself is changed, so
            ' a requeued element keeps the short name.
            If anElem.WorksheetName.Count > 31 Then
                anElem.WorksheetName = anElem.WorksheetName.Substring(anElem.WorksheetName.Count - 30, 30)
            End If

            ' A deleted or moved file drops the element without a retry.
            If Not File.Exists(anElem.WorkbookPath) Then
                Exit Sub
            End If

            ' GetWorkbook returns Nothing when the file is writable (after purging its queue and
            ' alerting its clients) and when the open workbook cannot be found, and the element is
            ' requeued in both cases.
            Dim xWb As Excel.Workbook = GetWorkbook(anElem.WorkbookPath)

            If xWb Is Nothing Then
                RequeueElement(anElem)
                Exit Sub
            End If


            'Check if WorksheetName exists
            Select Case SheetExists(xWb, anElem.WorksheetName)
                Case FunctionReturn.Successful
                    'Get the worksheet
                    Dim xWs As Excel.Worksheet = Nothing
                    Dim xWsCells As Excel.Range = Nothing


                    Try
                        xWs = xWb.Worksheets(anElem.WorksheetName)

                        ' Row and Column are 1-based Excel indexes, so zero or negative values
                        ' skip the write without any error.
                        If Not xWs Is Nothing AndAlso anElem.Row > 0 AndAlso anElem.Column > 0 Then
                            xWsCells = xWs.Cells
                            xWsCells.Item(anElem.Row, anElem.Column) = anElem.Value

                            ' The macro is first called with four arguments, and the next block
                            ' repeats the call with the worksheet name added as a fifth. A
                            ' TargetParameterCountException from either form is ignored, and any
                            ' other failure is only logged.
                            Try
                                'Try to call a predefined function in Excel
                                If Not anElem.VBAFunctionToCallAfterCellWrite.Trim = "" Then
                                    xWb.Application.Run(anElem.VBAFunctionToCallAfterCellWrite, anElem.ParameterName, anElem.Column, anElem.Row, anElem.Value)
                                End If

                            Catch ex As TargetParameterCountException
                                'Function was not declared with WSName parameter as well
                            Catch ex As Exception
                                logger.Info(ex, "{40A10B44-1DCC-4F89-914A-B57574B4CA97}", "Error calling Macro in Excel Workbook: " & anElem.VBAFunctionToCallAfterCellWrite.ToString())

                            End Try

                            ' Runs whenever a macro name is set, whatever the outcome of the
                            ' four-argument call.
                            Try
                                'Try to call a predefined function in Excel
                                If Not anElem.VBAFunctionToCallAfterCellWrite.Trim = "" Then
                                    xWb.Application.Run(anElem.VBAFunctionToCallAfterCellWrite, anElem.ParameterName, anElem.Column, anElem.Row, anElem.Value, anElem.WorksheetName)
                                End If
                            Catch ex As TargetParameterCountException
                                'Function was not declared with WSName parameter as well
                            Catch ex As Exception
                                logger.Info(ex, "{66F9DEB2-F63C-45D8-BEE6-1E0180B6A253}", "Error calling Macro in Excel Workbook: " & anElem.VBAFunctionToCallAfterCellWrite.ToString())
                            End Try


                        End If

                    Catch ex As Exception
                        ' Any failure fetching the sheet or writing the cell requeues the element,
                        ' while macro failures never reach here because they are caught above.
                        RequeueElement(anElem)

                    Finally
                        'Clean Up
                        If xWsCells IsNot Nothing Then
                            ReleaseComObject(xWsCells)
                        End If

                        If xWs IsNot Nothing Then
                            ReleaseComObject(xWs)
                        End If

                    End Try

                ' A sheet lookup that threw is retried later, while Case Else (sheet not found)
                ' drops the element. Both cases exit early, so the workbook is released here
                ' instead of below.
                Case FunctionReturn.InternalError1

                    RequeueElement(anElem)
                    ReleaseComObject(xWb)
                    Exit Sub
                Case Else
                    ReleaseComObject(xWb)
                    Exit Sub
            End Select

            'Clean UP
            If xWb IsNot Nothing Then
                ReleaseComObject(xWb)
            End If


        Catch ex As Exception
            logger.Error(ex, "{D57C7A39-3B75-4760-8A01-206432A345AD}", "Error writing element in Excel workbook")
        End Try

    End Sub

    ''' <summary>
    ''' Writes a two-dimensional array into a block of cells in one COM call. Unlike the single-cell
    ''' path, every retry here depends on RetryWriteOnFail, so when it is False any failure drops
    ''' the element.
    ''' </summary>
    Private Sub WriteSingleElementToWorkbook(ByVal anElem As ExcelExportElementToWrite_Array)

        Try

            If anElem.WorksheetName.Count > 31 Then
                anElem.WorksheetName = anElem.WorksheetName.Substring(anElem.WorksheetName.Count - 30, 30)
            End If

            If Not File.Exists(anElem.WorkbookPath) Then
                Exit Sub
            End If

            Dim xWb As Excel.Workbook = GetWorkbook(anElem.WorkbookPath)

            If xWb Is Nothing Then
                If anElem.RetryWriteOnFail Then
                    RequeueElement(anElem)
                End If
                Exit Sub
            End If


            'Check if WorksheetName exists
            Select Case SheetExists(xWb, anElem.WorksheetName)
                Case FunctionReturn.Successful
                    'Get the worksheet
                    Dim xWs As Excel.Worksheet = Nothing
                    Dim xAddressRange As Excel.Range = Nothing


                    Try
                        xWs = xWb.Worksheets(anElem.WorksheetName)
                        If Not xWs Is Nothing AndAlso anElem.Row > 0 AndAlso anElem.Column > 0 Then
                            ' The block starts at Row and Column and spans the array, with
                            ' dimension 0 as rows and dimension 1 as columns. For example, Row 5,
                            ' Column 2 and a 3-by-4 array give B5:E7.
                            Dim xStartCol As String = GetExcelColumnName(anElem.Column)
                            Dim xStartRow As String = anElem.Row
                            Dim xEndCol As String = GetExcelColumnName(anElem.Column + anElem.Value.GetLength(1) - 1)
                            Dim xEndRow As String = anElem.Row + anElem.Value.GetLength(0) - 1

                            Dim xAddressRangeRef = xStartCol & xStartRow & ":" & xEndCol & xEndRow

                            ' Assigning the whole array to Range.Value fills every cell of the
                            ' block at once.
                            xWs.Range(xAddressRangeRef).Value = anElem.Value
                        End If

                    Catch ex As Exception
                        If anElem.RetryWriteOnFail Then
                            RequeueElement(anElem)
                        End If

                    Finally
                        'Clean Up
                        If xAddressRange IsNot Nothing Then
                            ReleaseComObject(xAddressRange)
                        End If

                        If xWs IsNot Nothing Then
                            ReleaseComObject(xWs)
                        End If

                    End Try

                Case FunctionReturn.InternalError1
                    If anElem.RetryWriteOnFail Then
                        RequeueElement(anElem)
                    End If
                    ReleaseComObject(xWb)
                    Exit Sub
                Case Else
                    ReleaseComObject(xWb)
                    Exit Sub
            End Select

            'Clean UP
            If xWb IsNot Nothing Then
                ReleaseComObject(xWb)
            End If


        Catch ex As Exception
            logger.Error(ex, "{9A7BFC16-7742-4B40-BFC1-0F3E227A900A}", "Error writing element in Excel workbook")
        End Try

    End Sub


    ''' <summary>
    ''' Converts a 1-based column number into Excel letters in bijective base 26, building the name
    ''' from the last letter backwards. For 28, (27 Mod 26)=1 gives B and the dividend becomes
    ''' (28-1)\26=1, then 0 gives A, so the result is AB. For 26, modulo 25 gives Z and the dividend
    ''' becomes 0, so the result is Z. Zero or negative input returns an empty string.
    ''' </summary>
    Private Function GetExcelColumnName(ByVal columnNumber As Integer) As String
        Dim dividend As Integer = columnNumber
        Dim columnName As String = String.Empty
        Dim modulo As Integer

        While dividend > 0
            modulo = (dividend - 1) Mod 26
            columnName = Convert.ToChar(65 + modulo).ToString() & columnName
            dividend = (dividend - modulo) \ 26
        End While

        Return columnName
    End Function


    ''' <summary>
    ''' Returns Successful when a worksheet has this exact name and Failed when none does. It
    ''' returns InternalError1 when reading the sheets throws, which includes aWb being Nothing.
    ''' </summary>
    Private Function SheetExists(ByVal aWb As Excel.Workbook, ByVal aWsName As String) As FunctionReturn
        Dim xWss As Excel.Sheets


        Try

            xWss = aWb.Worksheets
            Dim xFound As Boolean = False

            For Each xWs As Excel.Worksheet In xWss
                If xWs.Name = aWsName Then
                    xFound = True
                    Exit For
                End If
            Next

            If xFound Then
                Return FunctionReturn.Successful
            Else
                Return FunctionReturn.Failed
            End If

        Catch ex As Exception
            Return FunctionReturn.InternalError1
        Finally
            ' Runs on every return path, including the early Returns above.
            If xWss IsNot Nothing Then
                ReleaseComObject(xWss)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Releases a COM reference; objects that are no COM objects (Excel's stand-in) hold none.
    ''' </summary>
    Private Shared Sub ReleaseComObject(anObject As Object)
        ' Marshal.ReleaseComObject throws for objects that are not COM objects, hence the check.
        If Marshal.IsComObject(anObject) Then Marshal.ReleaseComObject(anObject)
    End Sub

    ''' <summary>
    ''' The writer thread puts a failed element back under the lock that screen threads add under.
    ''' </summary>
    Private Sub RequeueElement(ByVal anElem As BaseExcelExportElement)
        SyncLock Me.myLockObject
            ' Appended at the back, so a retried element is written after anything queued since
            ' then, and not before the next pass of MainLoop.
            myQueueOfElementsToWrite.Enqueue(anElem)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Looks up the workbook at aPath among those open in Excel. When IsWorkbookOpen reports the
    ''' file as not in use, it counts as closed. All queued elements for that path are then
    ''' discarded, each client registered for it is told, and Nothing is returned.
    ''' </summary>
    Private Function GetWorkbook(aPath As String) As Microsoft.Office.Interop.Excel.Workbook
        Dim xWb As Excel.Workbook

        If Not IsWorkbookOpen(aPath) Then
            'If the Workbook is closed, there is no point trying to write data, remove them from the list
            Dim xAllClientsWithPath As List(Of IExcelWriterClient) = GetAllClientsWithPath(aPath)

            SyncLock Me.myLockObject
                'Remove any data waiting to write too
                For i As Integer = 0 To Me.myQueueOfElementsToWrite.Count - 1
                    If Me.myQueueOfElementsToWrite.Count > 0 Then
                        Dim xElem As BaseExcelExportElement = Me.myQueueOfElementsToWrite.Dequeue

                        If xElem.WorkbookPath <> aPath Then
                            Me.myQueueOfElementsToWrite.Enqueue(xElem)
                        End If
                    End If

                Next
            End SyncLock


            'Flag all closing workbooks
            Dim xShowError As Boolean = False
            ' The first client is called with False and each later one with True.
            For Each xClient As IExcelWriterClient In xAllClientsWithPath
                'For Wb Closed Error, bubble it straight up, dont pass go. Dont collect $200 - Straight to Jail
                xClient.HandleWorkbookClosedError(xShowError)
                xShowError = True
            Next


            Return Nothing
        End If

        Try
            ' Any exception from the lookup counts as not found and returns Nothing.
            xWb = Excel.Workbooks.FindOpen(aPath)
        Catch ex As Exception
            Return Nothing
        End Try


        Return xWb


    End Function

    ''' <summary>
    ''' Matches on the exact path string, so the same file written as a different string is not
    ''' matched.
    ''' </summary>
    Private Function GetAllClientsWithPath(ByVal aPath As String) As List(Of IExcelWriterClient)
        Dim xReturnList As New List(Of IExcelWriterClient)

        SyncLock Me.myLockObject
            For Each xClient As ExcelWriterClient In Me.myListOfClients
                If xClient.PathtoWorkbook = aPath Then
                    xReturnList.Add(xClient.Reference)
                End If
            Next
        End SyncLock

        Return xReturnList
    End Function

    ''' <summary>
    ''' Adds an empty worksheet with the requested name unless one already exists. An existing name
    ''' does nothing, while a failed add or a failed sheet lookup requeues the element. The Exit Sub
    ''' below still runs the Finally, so the workbook reference is released on every path.
    ''' </summary>
    Private Sub CreateNewWorksheet(ByVal anElem As CreateWorksheetExcelExportElement)

        Try


            If Not File.Exists(anElem.WorkbookPath) Then
                Exit Sub
            End If

            If anElem.NewWorksheetName.Count > 31 Then
                anElem.NewWorksheetName = anElem.NewWorksheetName.Substring(anElem.NewWorksheetName.Count - 30, 30)
            End If


            ' Not checked for Nothing, because a closed or missing workbook makes SheetExists
            ' report InternalError1, which requeues the element.
            Dim xWb As Excel.Workbook = GetWorkbook(anElem.WorkbookPath)

            Try
                'Check if WorksheetName exists
                Select Case SheetExists(xWb, anElem.NewWorksheetName)
                    Case FunctionReturn.Successful
                        'Nothing to do, already exists
                        Exit Sub
                    Case FunctionReturn.Failed
                        Dim xWss As Excel.Sheets
                        Dim xWs As Excel.Worksheet


                        Try
                            xWss = xWb.Worksheets

                            ' Sheets.Add with no arguments inserts the new sheet before the active
                            ' sheet.
                            xWs = xWss.Add()
                            xWs.Name = anElem.NewWorksheetName


                        Catch ex As Exception
                            'in case of error.. dont change anything, try again
                            RequeueElement(anElem)

                        Finally
                            If xWss IsNot Nothing Then
                                ReleaseComObject(xWss)
                            End If


                            If xWs IsNot Nothing Then
                                ReleaseComObject(xWs)
                            End If

                        End Try

                    Case FunctionReturn.InternalError1
                        RequeueElement(anElem)
                End Select
            Catch ex As Exception
                'In case of error, don't do anything
            Finally
                If Not xWb Is Nothing Then
                    ReleaseComObject(xWb)
                End If
            End Try

        Catch ex As Exception
            logger.Error(ex, "{5B24D9D3-4755-49AD-B368-C642F73DA58D}", "Error creating new worksheet")
        End Try


    End Sub

    ''' <summary>
    ''' Creates a worksheet by copying a template sheet and then optionally runs a macro with the
    ''' new name. An existing new name or a missing template drops the element, while a failed
    ''' lookup or a failed copy requeues it.
    ''' </summary>
    Private Sub CopyWorksheet(ByVal anElem As CopyWorksheetExcelExportElement)

        Try

            If Not File.Exists(anElem.WorkbookPath) Then
                Exit Sub
            End If

            If anElem.NewWorksheetName.Count > 31 Then
                anElem.NewWorksheetName = anElem.NewWorksheetName.Substring(anElem.NewWorksheetName.Count - 30, 30)
            End If

            Dim xWb As Excel.Workbook = GetWorkbook(anElem.WorkbookPath)
            Try
                'Check if WorksheetName exists
                Select Case SheetExists(xWb, anElem.NewWorksheetName)
                    Case FunctionReturn.Successful
                        'Nothing to do, already exists
                        Exit Sub
                    Case FunctionReturn.Failed

                        Select Case SheetExists(xWb, anElem.TemplateWorksheetName)
                            Case FunctionReturn.Successful
                                Dim xCopyFromWs, xNewWs, xTempWs As Excel.Worksheet
                                Dim xWss As Excel.Sheets


                                Try
                                    xWss = xWb.Worksheets
                                    xCopyFromWs = xWss(anElem.TemplateWorksheetName)

                                    ' Copy with a Before sheet places the copy ahead of the
                                    ' current first sheet, so the copy becomes Sheets(1) and is
                                    ' picked up by that index right after.
                                    xTempWs = xWss(1)
                                    xCopyFromWs.Copy(xTempWs)
                                    xNewWs = xWss(1)


                                    xNewWs.Name = anElem.NewWorksheetName

                                    Try
                                        'Try to call a predefined function in Excel
                                        If Not anElem.VBAFunctionToCallAfterNewWorksheet.Trim = "" Then
                                            ' Macro failures are only logged and never requeue,
                                            ' because the sheet has already been created by then.
                                            xWb.Application.Run(anElem.VBAFunctionToCallAfterNewWorksheet, anElem.NewWorksheetName)
                                        End If
                                    Catch ex As Exception
                                        logger.Info(ex, "{40A10B44-1DCC-4F89-914A-B57574B4CA97}", "Error calling Macro in Excel Workbook: " & anElem.VBAFunctionToCallAfterNewWorksheet.ToString())
                                    End Try

                                Catch ex As Exception
                                    'In case it fails, try again
                                    RequeueElement(anElem)
                                Finally
                                    If xWss IsNot Nothing Then
                                        ReleaseComObject(xWss)
                                    End If
                                    If xNewWs IsNot Nothing Then
                                        ReleaseComObject(xNewWs)
                                    End If
                                    If xCopyFromWs IsNot Nothing Then
                                        ReleaseComObject(xCopyFromWs)
                                    End If
                                    If xTempWs IsNot Nothing Then
                                        ReleaseComObject(xTempWs)
                                    End If


                                End Try

                            Case FunctionReturn.Failed
                                Exit Sub
                            Case FunctionReturn.InternalError1
                                RequeueElement(anElem)
                        End Select
                    Case FunctionReturn.InternalError1

                        RequeueElement(anElem)
                End Select
            Catch ex As Exception
                'Dont do anything
            Finally
                If Not xWb Is Nothing Then
                    ReleaseComObject(xWb)
                End If


            End Try

        Catch ex As Exception
            logger.Error(ex, "{CFF20129-2C30-4035-B542-3DFF8A00DBCE}", "Error copying worksheet")
        End Try


    End Sub

    ''' <summary>
    ''' Returns True when the file cannot be opened for write access, which is how a workbook locked
    ''' by Excel appears. Any other failure, such as a missing file or denied access, also returns
    ''' True.
    ''' </summary>
    Public Shared Function IsWorkbookOpen(ByVal aPath As String)
        Dim xIsNotAvailable As Boolean
        logger.Trace("Checking IsWorkbookOpen")

        Try
            ' Opening and closing at once only probes the lock, and nothing is written.
            System.IO.File.Open(aPath, FileMode.Open, FileAccess.Write).Close()
            xIsNotAvailable = False
        Catch Ex As Exception
            xIsNotAvailable = True
        End Try

        logger.Trace("Finished checking IsWorkbookOpen: " & xIsNotAvailable)

        Return xIsNotAvailable
    End Function

    ''' <summary>
    ''' List of clients registered with the writer
    ''' </summary>
    Private myListOfClients As New List(Of ExcelWriterClient)

    ''' <summary>
    ''' IExcelWriterClient class to register as a client with the Excel Writer
    ''' </summary>
    Public Function RegisterClient(ByVal aSender As IExcelWriterClient, ByVal aSenderID As System.Guid, ByVal aWorkbookPath As String, ByVal aNotifyUserOfError As Boolean, ByVal AutoWorksheetEnabled As Boolean, ByVal TemplateWorksheetName As String) As Boolean Implements ILiveExcelExportWriter.RegisterClient
        'Start a new excel instance

        If Not IsWorkbookOpen(aWorkbookPath) Then
            ' Reached only when the file is writable, meaning it is not already open. A new
            ' visible Excel instance opens it, so later writes find it locked. In Auto Worksheet
            ' mode a missing template sheet closes the workbook without saving, quits that
            ' instance and refuses the registration, while an InternalError1 from the lookup lets
            ' registration go ahead.
            Dim xExcelApp As Microsoft.Office.Interop.Excel.Application
            Dim xWbs As Excel.Workbooks
            Dim xWb As Excel.Workbook

            Try
                xExcelApp = CreateObject("Excel.Application")
                xExcelApp.Visible = True
                xWbs = xExcelApp.Workbooks
                xWb = xWbs.Open(aWorkbookPath)

                If AutoWorksheetEnabled AndAlso Not TemplateWorksheetName = "" AndAlso Me.SheetExists(xWb, TemplateWorksheetName) = FunctionReturn.Failed Then
                    MessageBox.Show("The specified Template worksheet name '" & TemplateWorksheetName & "' was not found. Please ensure that the Template Name matches a worksheet in the target workbook or disable Auto Worksheet mode if not using Auto Worksheet mode.", "Specify Template Name", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    xWb.Close(0)
                    xExcelApp.Quit()

                    Return False
                End If

            Catch ex As Exception
                ' The elevation case is recognised by the exception's message text, and in every
                ' case the error is logged and registration returns False.
                If aNotifyUserOfError Then
                    If ex.Message.Contains("The requested operation requires elevation") Then
                        MessageBox.Show("Insufficient user privileges to open the workbook.  Hint: Try running BrivoVik as an Administrator", "Unable to open workbook", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        MessageBox.Show("Unable to open the selected workbook.", "Unable to open workbook", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
                logger.Error(ex, "{837F93F1-33E9-4E4D-9E51-A993D8EB4E84}", "Error opening Excel workbook")
                Return False
            Finally
                ' Only the interop references are released here, so on success the Excel instance
                ' keeps running with the workbook open.
                If xWb IsNot Nothing Then
                    ReleaseComObject(xWb)
                End If
                If xWbs IsNot Nothing Then
                    ReleaseComObject(xWbs)
                End If
                If xExcelApp IsNot Nothing Then
                    ReleaseComObject(xExcelApp)
                End If
            End Try

        End If

        ' Clients are matched by ID alone, so registering an existing ID again returns True
        ' without changing its stored path or reference.
        Dim xNewRegistration As New ExcelWriterClient With {.ID = aSenderID, .PathtoWorkbook = aWorkbookPath, .Reference = aSender}

        Dim xControlAlreadyRegistered As Boolean = False
        SyncLock Me.myLockObject
            If Me.myListOfClients.Contains(xNewRegistration, New ExcelWriterClientComparer) Then
                xControlAlreadyRegistered = True
            End If
        End SyncLock

        If xControlAlreadyRegistered Then
            Return True
        Else
            SyncLock Me.myLockObject
                Me.myListOfClients.Add(xNewRegistration)
                Return True
            End SyncLock
        End If

    End Function

    ''' <summary>
    ''' IExcelWriterClient class to unregister from the Excel Writer
    ''' </summary>
    Public Sub AddControlToQuit(ByVal aSourceControlID As Guid) Implements ILiveExcelExportWriter.AddControlToQuit
        ' The ID is enqueued and its client entries removed under one lock. From that moment
        ' AddElementToWrite rejects new elements from that control, and MainLoop purges the ones
        ' already queued. Walking backwards lets RemoveAt drop every entry with this ID.
        SyncLock Me.myLockObject
            Me.myQueueOfControlsToStop.Enqueue(aSourceControlID)
            For i As Integer = Me.myListOfClients.Count - 1 To 0 Step -1
                If Me.myListOfClients(i).ID = aSourceControlID Then
                    Me.myListOfClients.RemoveAt(i)
                End If
            Next
        End SyncLock
    End Sub

#Region "API Calls"

    <DllImport("ole32.dll")>
    Private Shared Sub CreateBindCtx(reserved As Integer, ByRef ppbc As IBindCtx)

    End Sub

    <DllImport("ole32.dll")>
    Private Shared Function GetRunningObjectTable(reserved As Integer, ByRef prot As IRunningObjectTable) As Integer

    End Function

#End Region

    ''' <summary>
    ''' Compares 2 ExcelWriterClients.  If they have the same ID, then they are considered equal
    ''' </summary>
    Private Class ExcelWriterClientComparer
        Implements IEqualityComparer(Of ExcelWriterClient)

        ''' <summary>
        ''' Equality is by ID only, which the Contains checks in AddElementToWrite and
        ''' RegisterClient rely on.
        ''' </summary>
        Public Overloads Function Equals(x As ExcelWriterClient, y As ExcelWriterClient) As Boolean Implements IEqualityComparer(Of ExcelWriterClient).Equals
            Return x.ID = y.ID
        End Function

        Public Overloads Function GetHashCode(obj As ExcelWriterClient) As Integer Implements IEqualityComparer(Of ExcelWriterClient).GetHashCode
            Return obj.PathtoWorkbook.Count
        End Function
    End Class

End Class
