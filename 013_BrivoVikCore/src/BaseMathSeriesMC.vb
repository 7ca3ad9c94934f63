' Builds a numeric series of averaged values for a chart, fed either by another function evaluator
' or by a database select. The expression constructor takes the evaluator of the first parameter
' and copies its non-empty elements in as one-based items whenever it reports ready. The database
' constructor builds a parameterised select and submits it to a SelectResultInbox, with this
' object as the receiver. While a select is pending, myWaitingForDatabase sends new items to
' myDatabaseHoldingList, and ReceiveData clears the flag before it feeds the result rows through
' AddNewItem. Subclasses implement AddNewItem to fill myListOfPostProcessedValues, which
' GetElementByIndex and NumberOfElements expose, with Double.MaxValue marking positions that have
' no value.
Imports BeldeVel.ReportGeneration
Imports OxyPlot.Series

Public MustInherit Class BaseMathSeriesMC
    Inherits BaseFunctionEvaluator
    Implements BeldeVel.ReportGeneration.ISelectStatementReceiver

    Public Enum BaseMathSeriesTypes
        RaisingAverage
        MovingAverage
    End Enum

    Protected myComponentName As String
    Protected myDbInbox As SelectResultInbox
    Protected myGraphID As Guid

    Private myDriverId As String

    Protected myIdColumnName As String
    Protected myValueColumnName As String
    Protected myTableName As String

    Protected mySubjectIdColumn() As String
    Protected mySubjectId() As String

    Property yAxisType As Integer
    Property GraphSeries As LineSeries

    ''' <summary>
    ''' True from submitting a select until its reply or a deregistration arrives. While it is set,
    ''' subclasses hold new items in myDatabaseHoldingList, and EvaluatorReady reports False in
    ''' database mode.
    ''' </summary>
    Protected myWaitingForDatabase As Boolean = False
    Protected myDatabaseHoldingList As New List(Of RaisingAverageItem)

    Structure RaisingAverageItem
        Public ItemID As Integer
        Public ItemValue As Double
    End Structure

    ''' <summary>
    ''' Averaged output with one entry per one-based item position; gaps keep Y = Double.MaxValue,
    ''' which GetElementByIndex turns into an empty data point.
    ''' </summary>
    Protected myListOfPostProcessedValues As New List(Of DataPoint)

    Protected myTransactionIDList As New List(Of Guid)

    ''' <summary>
    ''' Set only by the expression constructor, so Nothing means the series is fed from the
    ''' database.
    ''' </summary>
    Private myFunctionEvaluator As BaseFunctionEvaluator
    Property UpdateNeeded As Boolean = False

    ''' <summary>
    ''' Created once per instance and sent as the client ID with every select this object submits.
    ''' </summary>
    Private myClientID As Guid = Guid.NewGuid()

    Public ReadOnly Property Name() As String Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.Name
        Get
            Return myComponentName
        End Get
    End Property

    Public ReadOnly Property GraphID() As Guid Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.receiverId
        Get
            Return myGraphID
        End Get
    End Property

    Public ReadOnly Property DriverID() As String
        Get
            Return myDriverId
        End Get
    End Property

    ''' <summary>
    ''' Throws ArgumentException unless parameter 0 is an ExpressionParameter, and subscribes to the
    ''' ready changes of its evaluator.
    ''' </summary>
    Sub New(ByVal aFunctionName As String, ByVal aParamManager As ParameterManager, ByVal anAliasDictionary As Dictionary(Of String, String()), ByVal aDBContainer As ReportDatabaseClassContainer)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)
        myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.NumberSeries
        Dim firstParam As BaseParameterElement
        firstParam = myParameterManager.GetParameterByIndex(0)
        If TypeOf firstParam Is ExpressionParameter = False Then
            Throw New ArgumentException("First parameter must be of type ExpressionParameter")
        Else
            myFunctionEvaluator = DirectCast(firstParam, ExpressionParameter).FunctionEvaluator
            AddHandler myFunctionEvaluator.EvaluatorReadyChanged, AddressOf HandleEvaluatorReadyChanged
        End If
    End Sub

    Public Sub New(ByVal aComponentName As String,
                   ByVal anIdColumnName As String,
                   ByVal aValueColumnName As String,
                   ByVal aTableName As String,
                   ByVal aSubjectId As String(),
                   ByVal aSubjectIdColumn As String(),
                   ByVal aDbInbox As SelectResultInbox,
                   ByVal aSeries As LineSeries,
                   ByVal aGraphID As Guid,
                   ByVal aDriverId As String,
                   ByVal aYAxisType As Integer)
        ' An empty function name, a new parameter manager and no database container go to the
        ' base, so myFunctionEvaluator stays Nothing.
        MyBase.New("", New ParameterManager, New Dictionary(Of String, String()), Nothing)
        myComponentName = aComponentName
        myIdColumnName = anIdColumnName
        myValueColumnName = aValueColumnName
        myTableName = aTableName
        mySubjectId = aSubjectId
        mySubjectIdColumn = aSubjectIdColumn

        myDbInbox = aDbInbox
        myDriverId = aDriverId
        myGraphID = aGraphID
        GraphSeries = aSeries
        yAxisType = aYAxisType

        ' An empty table name skips the first select; RefreshAllData can issue it later, after
        ' UpdateDatabaseParameters has supplied a table.
        If myTableName <> "" Then
            InitializeData()
        End If
    End Sub

    Sub UpdateGraphSeries()
        UpdateNeeded = False
    End Sub

    ''' <summary>
    ''' Adds a LapTable.DriverID column and value to the caller's own lists unless DriverID is
    ''' Nothing or equals the marker literal checked here, then stores array copies. The ID column
    ''' is kept and no select is issued; call RefreshAllData for that.
    ''' </summary>
    Public Overridable Sub UpdateDatabaseParameters(ByVal aValueColumnName As String,
                                                    ByVal aTableName As String,
                                                    ByVal aSubjectId As List(Of String),
                                                    ByVal aSubjectIdColumn As List(Of String))
        If (DriverID IsNot Nothing) AndAlso (DriverID <> "%^&*&^%") Then
            aSubjectIdColumn.Add("LapTable.DriverID")
            aSubjectId.Add(DriverID)
        End If

        myValueColumnName = aValueColumnName
        myTableName = aTableName
        mySubjectId = aSubjectId.ToArray
        mySubjectIdColumn = aSubjectIdColumn.ToArray
    End Sub

    Sub RefreshAllData()
        InitializeData()

    End Sub

    Private Sub InitializeData()
        Dim aTransactionId As Guid = Guid.NewGuid
        Dim aWhereString As String = ""
        Dim aParamList As New List(Of GenericParameter)
        If mySubjectId.Count > 0 And mySubjectIdColumn.Count > 0 Then
            Dim aParamName As String
            Dim aParamValue As String
            ' All pairs but the last end with " AND "; the last pair is added after the loop, so
            ' no AND is left dangling before the filters below.
            For i As Integer = 0 To mySubjectIdColumn.Count - 2
                aParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
                aParamValue = mySubjectId(i).ToString
                aParamList.Add(New GenericParameter(aParamName, aParamValue))
                aWhereString += mySubjectIdColumn(i).ToString & "=" & aParamName & " AND "
            Next
            aParamName = "@a" & BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
            aParamValue = mySubjectId(mySubjectIdColumn.Count - 1).ToString
            aParamList.Add(New GenericParameter(aParamName, aParamValue))
            aWhereString += mySubjectIdColumn(mySubjectIdColumn.Count - 1).ToString & "=" & aParamName
        End If

        If myTableName = "LapTable" Then
            If aWhereString <> "" Then aWhereString &= " AND "
            aWhereString &= "LapTable.Laptime>0 "
        End If

        If myTableName <> "" Then
            If aWhereString <> "" Then aWhereString &= " AND "
            ' ReceiveData reads column 0 as the integer IDs and column 1 as the double values, in
            ' the order requested here; rows whose value is not above zero are filtered out.
            Dim aMsg As New DB_SubmitSelectMessage(myClientID,
                                                   aTransactionId,
                                                   myTableName,
                                                   {myIdColumnName, myValueColumnName},
                                                   {GetType(Integer), GetType(Double)},
                                                   aWhereString & myValueColumnName.ToString & " > 0",
                                                   Me,
                                                   -1, myValueColumnName,
                                                   aParamList)

            ' The ID is recorded before submitting and the flag is set after it, so from here on
            ' AddNewItem holds items until ReceiveData runs.
            myTransactionIDList.Add(aTransactionId)
            myDbInbox.SubmitSelectStatement(Me, aMsg)
            myWaitingForDatabase = True
        End If

    End Sub


    ''' <summary>
    ''' Clears the chart points and the processed values, and subclasses also clear their raw
    ''' values; the holding list, the transaction IDs and the waiting flag are kept.
    ''' </summary>
    Overridable Overloads Sub Reset() Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.Reset
        Call GraphSeries.Points.Clear()
        myListOfPostProcessedValues.Clear()
    End Sub

    ''' <summary>
    ''' Overwrites in place the ID that pairs with the first LapTable.SessionID column, and does
    ''' nothing when there is no such pair. A caller holding the same array sees the change, and no
    ''' select is issued.
    ''' </summary>
    Public Sub UpdateSessionID(aNewSessionID As String)
        For e = 0 To mySubjectIdColumn.Length - 1
            If mySubjectIdColumn(e) = "LapTable.SessionID" AndAlso mySubjectId.Length > e Then
                mySubjectId(e) = aNewSessionID
                Exit Sub
            End If
        Next
    End Sub

    Public Sub UpdateSubjectIDAndColumn(aSubjectId() As String, aSubjectIdColumn() As String) Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.UpdateSubjectIDAndColumn
        mySubjectId = aSubjectId
        mySubjectIdColumn = aSubjectIdColumn
    End Sub

    Public Sub HandleRecipientDeregistration() Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.HandleRecipientDeregistration
        myWaitingForDatabase = False
    End Sub

    ''' <summary>
    ''' A failed select only ends the wait. On success, held items whose ID appears in the reply are
    ''' dropped, and every reply row then goes through AddNewItem, which stores it because the flag
    ''' is now cleared. Held items with IDs missing from the reply stay in the holding list. Returns
    ''' True in both cases.
    ''' </summary>
    Public Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.ReceiveData
        If Not message.IsSuccessful Then
            myWaitingForDatabase = False
            Return True
        End If
        myWaitingForDatabase = False
        ' Walks backwards so that RemoveAt does not shift entries still to be checked.
        For i = myDatabaseHoldingList.Count - 1 To 0 Step -1
            For n As Integer = 0 To message.DataStruct(0).Count - 1
                If message.DataStruct(0)(n) = myDatabaseHoldingList(i).ItemID Then
                    myDatabaseHoldingList.RemoveAt(i)
                    Exit For
                End If
            Next
        Next
        For i As Integer = 0 To message.DataStruct(0).Count - 1
            AddNewItem(message.DataStruct(0)(i), message.DataStruct(1)(i))
        Next
        RaiseEvaluatorReadyChanged()
        Return True
    End Function

    Public ReadOnly Property TransactionIDList() As List(Of Guid) Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.TransactionIDList
        Get
            Return myTransactionIDList
        End Get
    End Property

    Public Overrides ReadOnly Property EvaluatorReady() As Boolean
        Get
            If myFunctionEvaluator Is Nothing Then Return Not myWaitingForDatabase
            Return myFunctionEvaluator.EvaluatorReady
        End Get
    End Property

    ''' <summary>
    ''' When the inner evaluator is ready, its element i is added as item i + 1, empty elements
    ''' leave gaps, and readiness is then passed on to this evaluator's listeners.
    ''' </summary>
    Private Sub HandleEvaluatorReadyChanged()
        If myFunctionEvaluator.EvaluatorReady Then
            For i = 0 To myFunctionEvaluator.NumberOfElements - 1
                Dim aValue As IReportReturnDataPoint = myFunctionEvaluator.GetElementByIndex(i)
                If Not aValue.Empty Then
                    AddNewItem(i + 1, aValue.ScalarValue)
                End If
            Next
            RaiseEvaluatorReadyChanged()
        End If
    End Sub

    ''' <summary>
    ''' anIndex must be below NumberOfElements; placeholders come back as an
    ''' EmptyReportReturnDataType.
    ''' </summary>
    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        If myListOfPostProcessedValues(anIndex).Y = Double.MaxValue Then
            Return New EmptyReportReturnDataType
        Else
            Return New BasicReportReturnDataType(myListOfPostProcessedValues(anIndex).Y)
        End If
    End Function

    Public Overrides Function NumberOfElements() As Integer
        Return myListOfPostProcessedValues.Count

    End Function


    Protected Class DataPoint
        Property X As Double
        Property Y As Double
        Sub New(ByVal anX As Double,
                ByVal aY As Double)
            X = anX
            Y = aY
        End Sub

        Public Overrides Function ToString() As String
            Return X & "," & Y
        End Function
    End Class

    ''' <summary>
    ''' Takes a value for a one-based item ID; the subclasses hold it while a select is pending, and
    ''' otherwise store it and refresh the averages.
    ''' </summary>
    Public MustOverride Overloads Sub AddNewItem(anId As Integer, aValue As Double)

    Public MustOverride Sub RemoveLapsFasterThanBest(newBestLap As Double)

    ''' <summary>
    ''' Only expression mode has anything to initialise; in database mode the returned task is
    ''' already complete.
    ''' </summary>
    Public Overrides Async Function InitializeEvaluator() As Task
        If myFunctionEvaluator IsNot Nothing Then
            Await myFunctionEvaluator.InitializeEvaluator
        End If
    End Function

    Public Overrides Function GetValueType() As Type
        Return GetType(Double)
    End Function

    Public ReadOnly Property ClientID() As Guid Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.ClientID
        Get
            Return myClientID
        End Get
    End Property

End Class
