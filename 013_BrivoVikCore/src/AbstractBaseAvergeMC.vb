' Averages lap-time values for the x-best lap functions and exposes the result as a one-element
' report value. The first constructor parameter must be an expression whose inner evaluator
' supplies the data, and readiness and initialization are both passed on to that inner evaluator.
' Subclasses implement ReceiveData to handle database select results, using the waiting flag,
' holding list and transaction IDs kept here. A computed average is stored in myAverage, and
' Double.MaxValue in that field means "no result".
Imports BeldeVel.ReportGeneration

''' <summary>
''' This class is used to hold common code shared between the XBestMC class (which finds the x best laps for a given driver) and
''' the XBestSetMC class (which finds a set of x best laps for a given driver where all the laps are from the same session/car/driver
''' </summary>
''' <remarks></remarks>
Public MustInherit Class AbstractBaseAvergeMC(Of IdType)
    Inherits BaseFunctionEvaluator
    Implements BeldeVel.ReportGeneration.ISelectStatementReceiver
    Protected myComponentName As String
    ''' <summary>
    ''' Double.MaxValue is the "no result" marker that GetElementByIndex and NumberOfElements test
    ''' for. Only the List overload of CalculateXBestLapsAverage writes this field.
    ''' </summary>
    Protected myAverage As Double = Double.MaxValue
    Protected myDbInbox As SelectResultInbox

    Protected myIdColumnName As String
    Protected myValueColumnName As String
    Protected myTableName As String

    Protected mySubjectIdColumn() As String
    Protected mySubjectId() As String

    Protected myWaitingForDatabase As Boolean = False
    ''' <summary>
    ''' Reset and HandleRecipientDeregistration both clear this list and the waiting flag.
    ''' Subclasses fill and consume them while a select is outstanding.
    ''' </summary>
    Protected myDatabaseHoldingList As New List(Of XBestItemStructure(Of IdType))
    ''' <summary>
    ''' The list is handed out by reference through TransactionIDList, so callers can add or remove
    ''' IDs directly.
    ''' </summary>
    Protected myTransactionIDList As New List(Of Guid)

    Protected myFunctionEvaluator As BaseFunctionEvaluator
    ''' <summary>
    ''' Generated once per instance. The same value answers both the ClientID and receiverId
    ''' interface members.
    ''' </summary>
    Protected myClientID As Guid = Guid.NewGuid

    Public MustOverride Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.ReceiveData

    Public ReadOnly Property Name As String Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.Name
        Get
            Return myComponentName
        End Get
    End Property

    Public ReadOnly Property Average As Double
        Get
            Return myAverage
        End Get
    End Property

    Public ReadOnly Property WaitingForDatabase As Boolean
        Get
            Return myWaitingForDatabase
        End Get
    End Property

    Public Sub New(ByVal aFunctionName As String, ByVal aParamManager As ParameterManager, ByVal anAliasDictionary As Dictionary(Of String, String()), ByVal aDBContainer As ReportDatabaseClassContainer)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)

        ' The constructor throws ArgumentException unless parameter 0 is an ExpressionParameter,
        ' because every later call relies on its FunctionEvaluator.
        Dim par1 As BaseParameterElement = myParameterManager.GetParameterByIndex(0)
        If Not TypeOf (par1) Is ExpressionParameter Then
            Throw New ArgumentException("First parameter must be of type ExpressionParameter")
        End If
        myFunctionEvaluator = CType(par1, ExpressionParameter).FunctionEvaluator
        myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.set
        ' The base handler below is empty, so subclasses must override HandleEvaluatorReadyChanged
        ' to react when the inner evaluator becomes ready.
        AddHandler myFunctionEvaluator.EvaluatorReadyChanged, AddressOf HandleEvaluatorReadyChanged
    End Sub

    ''' <summary>
    ''' This overload only returns the sample mean. It does not store it in myAverage, so
    ''' GetElementByIndex will not see the value unless the caller stores it.
    ''' </summary>
    Protected Overridable Function CalculateXBestLapsAverage(aSample As Meta.Numerics.Statistics.Sample) As Double
        Return aSample.Mean
    End Function

    Protected Function CalculateXBestLapsAverage(aList As List(Of Double)) As Double
        ' An empty list returns the marker and leaves myAverage as it was. For example, [60.0,
        ' 62.0, 61.0] gives a total of 183.0, and 183.0 / 3 = 61.0 is both stored and returned.
        If aList.Count <= 0 Then
            Return Double.MaxValue
        Else
            Dim lTotal As Double = 0.0
            For Each lapTime As Double In aList
                lTotal += lapTime
            Next
            Dim lRetVal As Double = lTotal / aList.Count
            myAverage = lRetVal
            Return lRetVal
        End If
    End Function
    Public ReadOnly Property TransactionIDList As List(Of Guid) Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.TransactionIDList
        Get
            Return myTransactionIDList
        End Get
    End Property

    Public Sub HandleRecipientDeregistration() Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.HandleRecipientDeregistration
        ' myAverage is not reset here or in Reset, so a previously computed average is still
        ' reported afterwards.
        myWaitingForDatabase = False
        myDatabaseHoldingList.Clear()
    End Sub

    Public Sub UpdateSubjectIDAndColumn(aSubjectId() As String, aSubjectIdColumn() As String) Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.UpdateSubjectIDAndColumn
        ' The arrays are kept as the caller's references, not copies.
        mySubjectId = aSubjectId
        mySubjectIdColumn = aSubjectIdColumn
    End Sub

    Public Overridable Sub Reset() Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.Reset
        myWaitingForDatabase = False
        myDatabaseHoldingList.Clear()
    End Sub

    Public ReadOnly Property ClientID() As Guid Implements BeldeVel.ReportGeneration.ISelectStatementReceiver.ClientID, BeldeVel.ReportGeneration.ISelectStatementReceiver.receiverId
        Get
            Return myClientID
        End Get
    End Property

    Public Overrides ReadOnly Property EvaluatorReady As Boolean
        Get
            Return myFunctionEvaluator.EvaluatorReady
        End Get
    End Property

    Protected Overridable Sub HandleEvaluatorReadyChanged()

    End Sub

    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        ' The exact comparison with the marker works because the marker is only ever assigned,
        ' never computed. Any other value, even 0.0, yields a single basic data point.
        If myAverage = Double.MaxValue Then
            Return New EmptyReportReturnDataType
        Else
            Return New BasicReportReturnDataType(myAverage)
        End If
    End Function

    Public Overrides Function NumberOfElements() As Integer
        If myAverage = Double.MaxValue Then
            Return 0
        Else
            Return 1
        End If
    End Function

    Public Overrides Function GetValueType() As Type
        Return GetType(Double)
    End Function

    Public Overrides Async Function InitializeEvaluator() As Task

        Await myFunctionEvaluator.InitializeEvaluator()

    End Function

End Class
