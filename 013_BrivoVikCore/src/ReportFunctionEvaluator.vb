' Evaluates one named report function, such as a lap time, stint, in/out lap or rolling lap time,
' by building a parameterised SQL select from the function name and its resolved parameters.
' InitializeEvaluator asks GenerateSQLStatement for a message whose WHERE, column list, table and
' ORDER BY each come from a Select Case on the function name, then submits it to the database
' container with itself as receiver. The container later calls ReceiveData, which turns the
' column-major result into IReportReturnDataPoint objects in myData and raises the ready event.
' Column positions chosen in SetColumnLists are read back by index in ReceiveData, so the two must
' change together.
Imports System.Data.Common
Imports BrivoVik.Core.Definitions
Imports BrivoVik.DAL.Entities
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.ReportGeneration
''' <summary>
''' Implementing ISelectStatementReceiver lets the database container route select results back to
''' this instance through ReceiveData, matched by ClientID.
''' </summary>
Public Class ReportFunctionEvaluator
    Inherits BaseFunctionEvaluator
    Implements ISelectStatementReceiver

#Region " Private Members "
    ''' <summary>
    ''' Declared type of the "ID" column used by functions that go through the Case Else branch of
    ''' SetColumnLists; the constructor always sets it to Integer.
    ''' </summary>
    Private myIDType As Type
    ''' <summary>
    ''' Type of the value column, fixed at construction from the function name and returned by
    ''' GetValueType.
    ''' </summary>
    Private myValueType As Type
    ''' <summary>
    ''' Becomes True once a result, or a failure to build the query, has been handled; it is
    ''' reported through EvaluatorReady.
    ''' </summary>
    Private myEvaluatorReady As Boolean = False
    Private myEvaluatorInitialized As Boolean = False
    ''' <summary>
    ''' Points built by the most recent successful ReceiveData; GetElementByIndex and
    ''' NumberOfElements read from it.
    ''' </summary>
    Private myData As New List(Of IReportReturnDataPoint)
    ''' <summary>
    ''' Selects which database context ReceiveData opens when it counts track sectors for
    ''' RollingLapTime.
    ''' </summary>
    Private mySoftwareMode As BrivoVikCoreGlobals.eSoftwareMode = BrivoVikCoreGlobals.eSoftwareMode.PRIMARY
    Private myCarProfileManager As BaseCarProfileManager
    ''' <summary>
    ''' Returned by reference through TransactionIDList, so callers that change the returned list
    ''' change this one.
    ''' </summary>
    Private myTransactionIDList As New List(Of Guid)
    ''' <summary>
    ''' Positions in myData where a lap-number gap was seen, filled by ReceiveData for LapTime,
    ''' OverallPosition and ClassPosition.
    ''' </summary>
    Private myListOfAddedEmptyPoints As New List(Of Integer)

    ''' <summary>
    ''' Created once per instance and stamped on every select message, so the container can send
    ''' results to this receiver.
    ''' </summary>
    Private myClientID As Guid = Guid.NewGuid()

#End Region

#Region " Constructor "
    ''' <summary>
    ''' GetValueColumnTypeFromFunctionName throws NotImplementedException for a name it does not
    ''' list, so an unknown function name makes construction fail. The car profile manager must not
    ''' be Nothing for LapTime, SectorTime or RollingLapTime, because BuildWhereStatement reads
    ''' AllowFirstLapAsBest.
    ''' </summary>
    Public Sub New(ByVal aFunctionName As String, ByVal aParamManager As ParameterManager, ByVal anAliasDictionary As Dictionary(Of String, String()), ByVal aDBContainer As ReportDatabaseClassContainer, ByVal aCarProfileManager As BaseCarProfileManager, ByVal aSoftareMode As BrivoVikCoreGlobals.eSoftwareMode)
        'Finally populate TypeInfo and Value and we are done.
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)
        myCarProfileManager = aCarProfileManager
        mySoftwareMode = aSoftareMode
        myIDType = GetType(Integer)
        myValueType = GetValueColumnTypeFromFunctionName(myFunctionName)
    End Sub
#End Region

#Region " Private Overrideable Methods "

    ''' <summary>
    ''' Builds the WHERE first and returns Nothing if it cannot, before the column, order and table
    ''' lookups run; each of those throws NotImplementedException for a name it does not list. A
    ''' Nothing result makes InitializeEvaluator mark the evaluator ready with no data.
    ''' </summary>
    Private Function GenerateSQLStatement(ByVal anAliasDictionary As Dictionary(Of String, String())) As DB_SubmitSelectMessage
        'Need to flesh out the details depending on the actual function being evaluated.
        Dim lWhereStatement As New WhereStringWithParams
        Dim lResult As Boolean = BuildWhereStatement(lWhereStatement, myFunctionName, myParameterManager)
        If Not lResult Then Return Nothing
        If lWhereStatement Is Nothing Then Return Nothing

        Dim lListOfColumnNames As New List(Of String)
        Dim lListOfColumnTypes As New List(Of Type)
        Dim lListOfColumnAlias As New List(Of String)
        SetColumnLists(lListOfColumnNames, lListOfColumnTypes, lListOfColumnAlias, myFunctionName, myParameterManager)

        Dim lOrderByStatement As String = GetOrderByStatement(myFunctionName, myParameterManager, anAliasDictionary)
        Dim lTable As String = GetTableNameFromFunctionName(myFunctionName)

        ' The message carries the per-instance client ID, a new transaction Guid, this instance as
        ' the result receiver, the column aliases in the same order as the names and types, and
        ' the named parameters the WHERE text refers to.
        Dim lMsg As New DB_SubmitSelectMessage(myClientID, Guid.NewGuid, lTable, lListOfColumnNames.ToArray, lListOfColumnTypes.ToArray, lWhereStatement.WhereString, Me, -1, lOrderByStatement, lListOfColumnAlias.ToArray, Nothing, lWhereStatement.ListOfParams)
        Return lMsg
    End Function

    Private Sub AddColumnsForCleanliness()

    End Sub


    Private Class WhereStringWithParams
        Public Property WhereString As String = ""
        Public Property ListOfParams As New List(Of GenericParameter)
    End Class

    Private Function BuildWhereStatement(ByVal aWhereStringWithParams As WhereStringWithParams, ByVal aFunctionName As String, ByVal aParamManager As ParameterManager) As Boolean
        Select Case aFunctionName
            Case "LapTime", "ElapsedTime", "DriverName", "LapNumber", "OverallPosition", "ClassPosition", "NumberOfCarsPassed", "Lap", "OutLap", "InLap", "RollingLapTime"
                ' The columns are qualified with LapTable because several of these functions join
                ' Stint or LapSectorTable, where unqualified SessionID or CarID could be
                ' ambiguous.
                If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "LapTable.SessionID", 0, aParamManager) Then Return False
                If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "LapTable.CarID", 1, aParamManager) Then Return False
                If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "LapTable.DriverID", 2, aParamManager) Then Return False
                If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "LapTable.StintID", 3, aParamManager) Then Return False
                ' At least one of the four filters must be present, so the fixed " AND …" suffixes
                ' below always follow a real condition.
                If aWhereStringWithParams.WhereString = "" Then Return False

                'Retrieve only "Representative" Laps.
                aWhereStringWithParams.WhereString = aWhereStringWithParams.WhereString & " AND LapTable.Laptime > 0"
                ' OutLap and InLap keep only flagged laps of the joined Stint, one per stint when
                ' the flags are unique.
                If aFunctionName = "OutLap" Then
                    aWhereStringWithParams.WhereString = aWhereStringWithParams.WhereString & " AND LapTable.OutLap = 1"
                End If

                If aFunctionName = "InLap" Then
                    aWhereStringWithParams.WhereString = aWhereStringWithParams.WhereString & " AND LapTable.InLap = 1"
                End If

                ' Limits rows to type-0 sectors, the same sector type ReceiveData counts to size
                ' its rolling buffers; the two must agree or windows never fill.
                If aFunctionName = "RollingLapTime" Then
                    aWhereStringWithParams.WhereString = aWhereStringWithParams.WhereString & " AND LapSectorTable.SectorType=0"
                End If

                ' Drops lap 1 for LapTime when the car profile does not allow the first lap as
                ' best.
                If aFunctionName = "LapTime" AndAlso Not myCarProfileManager.AllowFirstLapAsBest Then
                    'If the Lap profile does not allow first lap as best, exclude all first laps.
                    aWhereStringWithParams.WhereString = aWhereStringWithParams.WhereString & " AND LapTable.LapNumber > 1"
                End If
            ' Stint-based functions query the Stint table alone, so unqualified column names are
            ' used, and an empty WHERE is accepted here.
            Case "NumberOfLapsStint", "StintNumber", "Stint"
                If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SessionID", 0, aParamManager) Then Return False
                If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "CarID", 1, aParamManager) Then Return False
                If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "DriverID", 2, aParamManager) Then Return False
                If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "StintID", 3, aParamManager) Then Return False

            Case "SectorTime"
                ' The parameter count picks the layout: with 3 parameters the sector name is
                ' third, with 4 a driver is inserted, with 5 a driver and stint. Any other count
                ' adds no filter and then fails the empty check below.
                If aParamManager.NumberOfParameters = 3 Then
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SessionID", 0, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "CarID", 1, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SectorName", 2, aParamManager) Then Return False
                ElseIf aParamManager.NumberOfParameters = 4 Then
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SessionID", 0, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "CarID", 1, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "DriverID", 2, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SectorName", 3, aParamManager) Then Return False
                ElseIf aParamManager.NumberOfParameters = 5 Then
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SessionID", 0, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "CarID", 1, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "DriverID", 2, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "StintID", 3, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SectorName", 4, aParamManager) Then Return False
                End If

                'Retrieve only "Representative" Laps.
                If aWhereStringWithParams.WhereString = "" Then Return False
                ' Because LapTable is joined in for SectorTime, the lap-1 exclusion can also be
                ' applied to sector times.
                If Not myCarProfileManager.AllowFirstLapAsBest Then
                    aWhereStringWithParams.WhereString = aWhereStringWithParams.WhereString & " AND LapTable.LapNumber > 1"
                End If

            Case "TrapSpeed"
                ' Same positional layout as SectorTime with the speed-trap name last, but no
                ' empty-WHERE check and no lap-1 exclusion.
                If aParamManager.NumberOfParameters = 3 Then
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SessionID", 0, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "CarID", 1, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SpeedTrapName", 2, aParamManager) Then Return False
                ElseIf aParamManager.NumberOfParameters = 4 Then
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SessionID", 0, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "CarID", 1, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "DriverID", 2, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SpeedTrapName", 3, aParamManager) Then Return False
                ElseIf aParamManager.NumberOfParameters = 5 Then
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SessionID", 0, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "CarID", 1, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "DriverID", 2, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "StintID", 3, aParamManager) Then Return False
                    If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "SpeedTrapName", 4, aParamManager) Then Return False
                End If
            ' Only session and car filters apply; both are qualified because the table expression
            ' joins Stint and PitStopTable.
            Case "RunningPitTime_Lap"
                If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "LapTable.SessionID", 0, aParamManager) Then Return False
                If Not AddFunctionParametersToWhereStatement(aWhereStringWithParams, "LapTable.CarID", 1, aParamManager) Then Return False

            ' Unlisted function names fail loudly, not with an empty WHERE.
            Case Else
                Throw New System.NotImplementedException("The function " & aFunctionName & "is not properly implemented yet")
        End Select
        Return True
    End Function


    ''' <summary>
    ''' Fills the three lists in parallel, so index i in each describes the same result column.
    ''' Compound functions get aliases col0…colN in the array order, and ReceiveData reads
    ''' DataStruct by those positions, so inserting or reordering a column here shifts every later
    ''' index there.
    ''' </summary>
    Private Sub SetColumnLists(ByVal aListOfColumnNames As List(Of String), ByVal aListOfColumnTypes As List(Of Type), ByVal aListOfColumnAlias As List(Of String), ByVal aFunctionName As String, ByVal aParamManager As ParameterManager)
        Select Case aFunctionName
            Case "Lap"
                Dim lColumnNames() As String = {"LapTable.LapNumber", "LapTable.Laptime", "LapTable.ElapsedTime", "LapTable.CarID", "LapTable.DriverID"}
                Dim lColumnTypes() As Type = {GetType(Integer), GetType(Double), GetType(Double), GetType(String), GetType(String)}
                For i As Integer = 0 To lColumnNames.Count - 1
                    aListOfColumnNames.Add(lColumnNames(i))
                    aListOfColumnAlias.Add("col" & i)
                    aListOfColumnTypes.Add(lColumnTypes(i))
                Next
            Case "OutLap"
                ' Same as Lap plus the stint start time and number at positions 5 and 6, which
                ' ReceiveData uses to derive OutLapTime.
                Dim lColumnNames() As String = {"LapTable.LapNumber", "LapTable.Laptime", "LapTable.ElapsedTime", "LapTable.CarID", "LapTable.DriverID", "Stint.StartTime", "Stint.StintNumber"}
                Dim lColumnTypes() As Type = {GetType(Integer), GetType(Double), GetType(Double), GetType(String), GetType(String), GetType(Double), GetType(Integer)}
                For i As Integer = 0 To lColumnNames.Count - 1
                    aListOfColumnNames.Add(lColumnNames(i))
                    aListOfColumnAlias.Add("col" & i)
                    aListOfColumnTypes.Add(lColumnTypes(i))
                Next
            Case "InLap"
                ' Position 5 holds the stint end time here, and ReceiveData uses it to derive
                ' InLapTime.
                Dim lColumnNames() As String = {"LapTable.LapNumber", "LapTable.Laptime", "LapTable.ElapsedTime", "LapTable.CarID", "LapTable.DriverID", "Stint.EndTime", "Stint.StintNumber"}
                Dim lColumnTypes() As Type = {GetType(Integer), GetType(Double), GetType(Double), GetType(String), GetType(String), GetType(Double), GetType(Integer)}
                For i As Integer = 0 To lColumnNames.Count - 1
                    aListOfColumnNames.Add(lColumnNames(i))
                    aListOfColumnAlias.Add("col" & i)
                    aListOfColumnTypes.Add(lColumnTypes(i))
                Next
            Case "Stint"
                Dim lColumnNames() As String = {"Stint.StintID", "Stint.StartTime", "Stint.EndTime", "Stint.TotalNumberOfLaps", "Stint.CarID", "Stint.DriverID", "Stint.SanitizedAverageLapTime"}
                Dim lColumnTypes() As Type = {GetType(String), GetType(Double), GetType(Double), GetType(Integer), GetType(String), GetType(String), GetType(Double)}
                For i As Integer = 0 To lColumnNames.Count - 1
                    aListOfColumnNames.Add(lColumnNames(i))
                    aListOfColumnAlias.Add("col" & i)
                    aListOfColumnTypes.Add(lColumnTypes(i))
                Next
            Case "RollingLapTime"
                ' ReceiveData reads position 0 as lap number, 1 as car, 2 as driver, 3 and 4 as
                ' in/out flags, 5 as sector time and 8 as the 0-based sector index.
                Dim lColumnNames() As String = {"LapTable.LapNumber", "LapTable.CarID", "LapTable.DriverID", "LapTable.InLap", "LapTable.OutLap", "LapSectorTable.SectorTime", "TrackSectorTable.SectorStartTimeline", "TrackSectorTable.SectorEndTimeline", "TrackSectorTable.SectorIndex"}
                Dim lColumnTypes() As Type = {GetType(Integer), GetType(String), GetType(String), GetType(Boolean), GetType(Boolean), GetType(Double), GetType(String), GetType(String), GetType(Integer)}
                For i As Integer = 0 To lColumnNames.Count - 1
                    aListOfColumnNames.Add(lColumnNames(i))
                    aListOfColumnAlias.Add("col" & i)
                    aListOfColumnTypes.Add(lColumnTypes(i))
                Next
            ' Single-value functions always produce exactly two columns, "ID" first and "Value"
            ' second; ReceiveData takes DataStruct(1) as the value.
            Case Else
                'For standard functions, the column names, types and alias are always the same.
                aListOfColumnNames.Add(GetIDColumnNameFromFunctionName(aFunctionName, aParamManager, myAliasDictionary))
                aListOfColumnAlias.Add("ID")
                aListOfColumnTypes.Add(myIDType)
                aListOfColumnNames.Add(GetValueColumnNameFromFunctionName(aFunctionName, aParamManager, myAliasDictionary))
                aListOfColumnAlias.Add("Value")
                aListOfColumnTypes.Add(myValueType)
        End Select
    End Sub

    Private Function AddFunctionParametersToWhereStatement(ByVal aWhereStringWithParams As WhereStringWithParams, ByVal aColumnName As String, ByVal aParameterIndex As Integer, ByVal aParamManager As ParameterManager) As Boolean
        If Not aParamManager.ParameterIndexIsDefined(aParameterIndex) Then Return True
        ' Values are resolved through the instance's parameter manager and alias dictionary, so
        ' one parameter can expand to a list of values.
        Dim lValueArray() As String = BaseFunctionEvaluator.GetParameterValue(aParameterIndex, myParameterManager, myAliasDictionary)
        If lValueArray Is Nothing OrElse lValueArray.Count = 0 Then
            Return False
        ElseIf lValueArray.Count = 1 Then
            If aWhereStringWithParams.WhereString.Length > 0 Then
                aWhereStringWithParams.WhereString &= " AND "

            End If
            ' Each value is bound as a named parameter called "@a" plus a number from the shared
            ' random object, so the value text itself never enters the SQL string.
            Dim lParamName = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
            Dim lParamValue As String = lValueArray(0)
            aWhereStringWithParams.ListOfParams.Add(New GenericParameter(lParamName, lParamValue))
            aWhereStringWithParams.WhereString &= aColumnName & "=" & lParamName
        Else
            If aWhereStringWithParams.WhereString.Length > 0 Then
                aWhereStringWithParams.WhereString &= " AND "
            End If
            aWhereStringWithParams.WhereString &= "("
            ' All but the last value get a trailing " OR ". Three values give "(col=@a1 OR col=@a2
            ' OR col=@a3)" with three parameters added.
            For ii As Integer = 0 To lValueArray.Count - 2
                Dim lParamName = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
                Dim lParamValue As String = lValueArray(ii)
                aWhereStringWithParams.ListOfParams.Add(New GenericParameter(lParamName, lParamValue))
                aWhereStringWithParams.WhereString &= aColumnName & "=" & lParamName & " OR "
            Next

            Dim lLastParamName = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
            Dim lLastParamValue As String = lValueArray(lValueArray.Count - 1)
            aWhereStringWithParams.ListOfParams.Add(New GenericParameter(lLastParamName, lLastParamValue))

            aWhereStringWithParams.WhereString &= aColumnName & "=" & lLastParamName
            aWhereStringWithParams.WhereString &= ")"
        End If
        Return True
    End Function

    Private Sub AddTimeRangeConditionToWhereStatement(ByVal aWhereStringWithParams As WhereStringWithParams, ByVal aColumnName As String, ByVal aParameterIndex As Integer, ByVal aParamManager As ParameterManager)
        Dim lParam As BaseParameterElement = myParameterManager.GetParameterByIndex(aParameterIndex)
        If TypeOf (lParam) Is ExpressionParameter Then

        ElseIf TypeOf (lParam) Is AliasParameter Then
            Dim lAliasParam As AliasParameter = lParam
            Dim lAliasValue As String = lAliasParam.AliasValue

            Dim lValueArray() As String = {""}
            If Not myAliasDictionary.TryGetValue(lAliasValue, lValueArray) Then Exit Sub
            If lValueArray.Count = 0 Then Exit Sub
            If lValueArray(0) = "" Then Exit Sub

            Dim lStringSplitArray() As String = lValueArray(0).Split(",")
            If lStringSplitArray.Count = 2 Then
                If aWhereStringWithParams.WhereString.Length > 0 Then
                    aWhereStringWithParams.WhereString &= " AND "
                End If
                Dim lStartParamName = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
                Dim lEndParamName = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
                aWhereStringWithParams.ListOfParams.Add(New GenericParameter(lStartParamName, lStringSplitArray(0)))
                aWhereStringWithParams.ListOfParams.Add(New GenericParameter(lEndParamName, lStringSplitArray(1)))
                aWhereStringWithParams.WhereString &= "(" & aColumnName & " > " & lStartParamName & " AND " & aColumnName & " < " & lEndParamName & ")"
            End If
        Else

        End If
    End Sub

    ''' <summary>
    ''' Returns the FROM expression, including joins, for the function. The WHERE, column and ORDER
    ''' BY strings refer to tables by these names, so a new function needs matching cases in each
    ''' method.
    ''' </summary>
    Private Function GetTableNameFromFunctionName(ByVal aFunctionName As String) As String
        Select Case aFunctionName
            Case "LapTime", "ElapsedTime", "DriverName", "LapNumber", "OverallPosition", "ClassPosition", "NumberOfCarsPassed", "Lap"
                Return "LapTable"
            Case "SectorTime"
                ' The inner join keeps only laps that have sector rows, one row per lap and
                ' sector.
                Return "LapTable INNER JOIN LapSectorTable ON LapTable.LapID = LapSectorTable.LapID"
            Case "OutLap", "InLap"
                Return "LapTable INNER JOIN Stint ON LapTable.StintID = Stint.StintID"
            Case "TrapSpeed"
                Return "LapTable INNER JOIN SpeedTrapTable ON LapTable.LapID = SpeedTrapTable.LapID"
            Case "RunningPitTime_Lap"
                ' The left join keeps laps with no matching pit stop. A pit stop matches when its
                ' PitStopIndex equals the stint number for the same car and session.
                Return "LapTable JOIN Stint ON (LapTable.StintID = Stint.StintID) LEFT JOIN PitStopTable a ON (Stint.StintNumber = a.PitStopIndex AND a.CarID = Stint.CarID AND a.SessionID = Stint.SessionID)"
            Case "NumberOfLapsStint", "StintNumber", "Stint"
                Return "Stint"
            Case "RollingLapTime"
                ' Chains session to track to laps to lap sectors, then pairs each lap sector with
                ' the track's sector definition by sector name, which supplies SectorIndex and
                ' SectorType.
                Return "SessionTable JOIN TrackTable ON (SessionTable.TrackID = TrackTable.TrackID) JOIN LapTable ON (SessionTable.ID = LapTable.SessionID) JOIN LapSectorTable ON (LapTable.LapID = LapSectorTable.LapID) JOIN TrackSectorTable ON (TrackTable.TrackID = TrackSectorTable.TrackID AND TrackSectorTable.SectorName = LapSectorTable.SectorName) "
            Case Else
                Throw New System.NotImplementedException("The function " & aFunctionName & " is not properly implemented yet")
        End Select
    End Function

    ''' <summary>
    ''' Lap-based results come in race-time order and stint-based ones in stint order, which the
    ''' lap-number gap check in ReceiveData and the callers rely on.
    ''' </summary>
    Private Function GetOrderByStatement(ByVal aFunctionName As String, ByVal aParamManager As ParameterManager, ByVal anAliasDictionary As Dictionary(Of String, String())) As String
        Select Case aFunctionName
            Case "LapTime", "ElapsedTime", "DriverName", "LapNumber", "OverallPosition", "ClassPosition", "SectorTime", "TrapSpeed", "NumberOfCarsPassed", "Lap"
                Return "LapTable.ElapsedTime ASC"
            Case "NumberOfLapsStint", "StintNumber", "Stint", "OutLap", "InLap"
                Return "Stint.StintNumber ASC"
            Case "RollingLapTime"
                ' RollingLapTime needs rows grouped by session and car, then in lap and sector
                ' order, because ReceiveData accumulates sector times row by row and detects lap
                ' changes from the previous row.
                Return "SessionTable.ID ASC, LapTable.CarID ASC, LapTable.LapNumber ASC, TrackSectorTable.SectorIndex ASC"
            Case Else
                Throw New System.NotImplementedException("The function " & aFunctionName & " is not properly implemented yet")
        End Select
    End Function

    ''' <summary>
    ''' Used only for functions in the Case Else branch of SetColumnLists; lap-based ones key on lap
    ''' number and stint-based ones on stint number.
    ''' </summary>
    Private Function GetIDColumnNameFromFunctionName(ByVal aFunctionName As String, ByVal aParamManager As ParameterManager, ByVal anAliasDictionary As Dictionary(Of String, String())) As String
        Select Case aFunctionName
            Case "LapTime", "ElapsedTime", "DriverName", "LapNumber", "OverallPosition", "ClassPosition", "SectorTime", "TrapSpeed", "NumberOfCarsPassed", "OutLap"
                Return "LapTable.LapNumber"
            Case "NumberOfLapsStint", "StintNumber"
                Return "Stint.StintNumber"
            Case Else
                Throw New System.NotImplementedException("The function " & aFunctionName & " is not properly implemented yet")
        End Select
    End Function

    ''' <summary>
    ''' Returns unqualified column names, which resolve against whichever table
    ''' GetTableNameFromFunctionName joined in for the function.
    ''' </summary>
    Private Function GetValueColumnNameFromFunctionName(ByVal aFunctionName As String, ByVal aParamManager As ParameterManager, ByVal anAliasDictionary As Dictionary(Of String, String())) As String
        Select Case aFunctionName
            Case "LapTime"
                Return "Laptime"
            Case "ElapsedTime"
                Return "ElapsedTime"
            Case "DriverName"
                Return "DriverID"
            Case "LapNumber"
                Return "LapNumber"
            Case "OverallPosition"
                Return "Position"
            Case "ClassPosition"
                Return "PositionInClass"
            Case "SectorTime"
                Return "SectorTime"
            Case "TrapSpeed"
                Return "Speed"
            Case "NumberOfLapsStint"
                Return "TotalNumberOfLaps"
            Case "StintNumber"
                Return "StintNumber"
            Case "NumberOfCarsPassed"
                Return "NumberOfCarsPassed"
            Case Else
                Throw New System.NotImplementedException("The function " & aFunctionName & "is not properly implemented yet")
        End Select
    End Function

    ''' <summary>
    ''' Compound functions report IReportReturnDataPoint as their value type because ReceiveData
    ''' builds multi-valued points for them and not single values.
    ''' </summary>
    Private Function GetValueColumnTypeFromFunctionName(ByVal aFunctionName As String) As Type
        Select Case aFunctionName
            Case "LapTime", "ElapsedTime", "SectorTime", "RunningPitTime_Lap", "StintSanitizedAverage_Lap", "TrapSpeed", "SessionStartTime"
                Return GetType(Double)
            Case "DriverName", "OverallWinner", "ClassWinner", "WinnerFromSelection"
                Return GetType(String)
            Case "LapNumber", "OverallPosition", "ClassPosition", "OverallFinishingPosition", "ClassFinishingPosition", "NumberOfLapsStint_Lap", "NumberOfLapsStint", "NumberOfCarsPassed", "StintNumber", "NumberOfCarsOnTrack"
                Return GetType(Integer)
            Case "Lap", "Stint", "OutLap", "InLap", "RollingLapTime", "PitStop"
                Return GetType(IReportReturnDataPoint)
            Case Else
                Throw New System.NotImplementedException("The function " & aFunctionName & "is not properly implemented yet")

        End Select
    End Function

#End Region

#Region " Protected Functions from BaseEvaluator "

    ''' <summary>
    ''' Gets an element by index..  If the function is declared to return a single element, it can only return the first element; otherwise, it will return all elements.
    ''' </summary>
    ''' <param name="anIndex"></param>
    ''' <returns></returns>
    Public Overrides Function GetElementByIndex(anIndex As Integer) As IReportReturnDataPoint
        ' When myFunctionReturnType is Scalar the function yields a single value, so the index is
        ' ignored and the first point is returned, or Nothing if there is none. Otherwise the
        ' index goes straight to the list, and an index outside 0 to NumberOfElements - 1
        ' throws ArgumentOutOfRangeException.
        If myFunctionReturnType = BeldeVel.ReportGeneration.Globals.eFunctionReturnType.Scalar Then
            If myData.Count = 0 Then
                Return Nothing
            Else
                Return myData(0)
            End If
        Else
            Return myData(anIndex)
        End If
    End Function

    ''' <summary>
    ''' Zero until a successful result arrives, and unchanged by a failed result.
    ''' </summary>
    Public Overrides Function NumberOfElements() As Integer
        Return myData.Count
    End Function

#End Region

#Region "Interface Implementation of ISelectStatementReceiver interface"

    Public Sub HandleRecipientDeregistration() Implements ISelectStatementReceiver.HandleRecipientDeregistration
        'intentionnaly does nothing.
    End Sub

    ''' <summary>
    ''' Called by the database container with the select result. Results are column-major:
    ''' DataStruct(column)(row), with columns in SetColumnLists order.
    ''' </summary>
    Public Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean Implements ISelectStatementReceiver.ReceiveData
        ' On failure the previous contents of myData are kept; the evaluator is still marked ready
        ' so waiters are released, and True is returned.
        If Not message.IsSuccessful Then
            myEvaluatorReady = True
            RaiseEvaluatorReadyChanged()
            Return True
        End If

        ' Each successful result replaces the data points completely.
        myData.Clear()
        If myFunctionName = "RollingLapTime" Then
            'This calculation has to be done in code.
            'Additionally, each point has to be separated.
            'The way to do this, is to create and keep a buffer that contains as many doubles as there are sectors.
            'How many sectors are there ?
            'Assume that the information comes in a specific order, namely, they are ordered by Lap order.

            'Assume that the sectorIndex is 0-based
            'The Running Sector Time is calculated for a given lap, only AFTER the last sector for that lap is read.
            'When the last sector is read, empty all remaining sector buffer, and add the point to myData.
            'Else keep filling in the sector buffer with the sector time.

            Dim lNumberOfSectors As Integer
            ' Parameter 0 must resolve to at least one session. Otherwise the result is
            ' answered with False and the evaluator is marked ready with no data.
            Dim lValueArray() As String = BaseFunctionEvaluator.GetParameterValue(0, myParameterManager, myAliasDictionary)
            If lValueArray Is Nothing OrElse lValueArray.Count = 0 Then
                myEvaluatorReady = True
                RaiseEvaluatorReadyChanged()
                Return False
            Else
                ' Only the first resolved session value is used to find the track and count its
                ' sectors, even if parameter 0 resolves to several sessions. The context is
                ' disposed before the rows are processed.
                Using lContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
                    Dim lValue As String = lValueArray(0)
                    ' Counts type-0 track sectors of the session's track, which sets the length of
                    ' a full rolling window.
                    Dim lSubQuery = (From sectors In lContext.TrackSectorTables Join tracks In lContext.TrackTables On sectors.TrackID Equals tracks.TrackID Join sessions In lContext.SessionTables On tracks.TrackID Equals sessions.TrackID Where sessions.ID = lValue And sectors.SectorType = 0)
                    lNumberOfSectors = lSubQuery.Count
                    ' For a track without type-0 sectors this returns with myData empty and
                    ' the evaluator marked ready.
                    If lNumberOfSectors = 0 Then
                        myEvaluatorReady = True
                        RaiseEvaluatorReadyChanged()
                        Return True
                    End If
                End Using
                ' For each sector slot k, sectorbuffer(k) sums the most recent sector times and
                ' sectorIDbuffer(k) counts how many were added since slot k was last reset.
                Dim sectorbuffer(0 To lNumberOfSectors - 1) As Double
                Dim sectorIDbuffer(0 To lNumberOfSectors - 1) As Integer
                For i As Integer = 0 To lNumberOfSectors - 1
                    sectorbuffer(i) = 0
                    sectorIDbuffer(i) = 0
                Next
                ' Previous row's lap and car, compared with each row to tell a continuing lap from
                ' a break in the sequence.
                Dim lastLapNumber As Integer = 0
                Dim lastCarID As String = ""
                ' Row count comes from column 0; every column has one entry per row.
                For i As Integer = 0 To message.DataStruct(0).Count - 1
                    Dim lapNumber As Integer = message.DataStruct(0)(i)
                    Dim inLap As Boolean = message.DataStruct(3)(i)
                    Dim outLap As Boolean = message.DataStruct(4)(i)
                    Dim carID As String = message.DataStruct(1)(i)
                    Dim driverID As String = message.DataStruct(2)(i)
                    Dim sectorID As Integer = message.DataStruct(8)(i)

                    ' A row for a new car clears every window, and that row's own sector time is
                    ' not added.
                    If Not (i = 0 OrElse carID = lastCarID) Then
                        'different driver, reset everything.
                        For j As Integer = 0 To lNumberOfSectors - 1
                            sectorbuffer(j) = 0
                            sectorIDbuffer(j) = 0
                        Next
                    ElseIf inLap OrElse outLap Then
                        'reset the rolling time
                        For j As Integer = 0 To lNumberOfSectors - 1
                            ' An in- or out-lap row clears every window and its time is not added,
                            ' so no rolling time spans a pit lap.
                            sectorbuffer(j) = 0
                            sectorIDbuffer(j) = 0
                        Next
                    ElseIf i = 0 OrElse (sectorID = 0 AndAlso lapNumber - 1 = lastLapNumber) OrElse lastLapNumber = lapNumber Then
                        'Continuing with the same lap.
                        Dim sectorTime As Double = message.DataStruct(5)(i)
                        ' Every slot gets the sector time. The slot matching this sector's index
                        ' emits a point once it holds N sectors, then restarts. With 3 sectors and
                        ' times 30, 40, 50 for lap 2 followed by 31 for lap 3 sector 0, slot 2
                        ' emits 120 after sector 2 and slot 0 emits 121 (40+50+31) after the next
                        ' sector 0.
                        For k As Integer = 0 To lNumberOfSectors - 1
                            sectorbuffer(k) += sectorTime
                            sectorIDbuffer(k) += 1
                            If k = sectorID Then
                                ' The count check means a point is produced only when all N
                                ' consecutive sectors since that slot last restarted were
                                ' accumulated without a break.
                                If sectorIDbuffer(k) = lNumberOfSectors Then
                                    Dim returnPointValue As New BasicReportReturnDataType
                                    Dim lRollingTime As Double = sectorbuffer(k)
                                    returnPointValue.Values.Add("RollingLapTime", lRollingTime)
                                    myData.Add(returnPointValue)
                                End If
                                ' Restarting the slot here makes its next window begin with the
                                ' following sector.
                                sectorbuffer(k) = 0
                                sectorIDbuffer(k) = 0
                            End If
                        Next
                    Else
                        'new lap (not first lap), but the sector0 is missing.
                        For j As Integer = 0 To lNumberOfSectors - 1
                            ' Reached when a new lap does not start at sector 0 right after the
                            ' previous lap; all windows restart, so times across the gap are not
                            ' combined.
                            sectorbuffer(j) = 0
                            sectorIDbuffer(j) = 0
                        Next
                    End If
                    ' Updated for every row, including reset rows, so the next row compares
                    ' against this one.
                    lastLapNumber = lapNumber
                    lastCarID = carID
                Next
            End If
        Else


            For i As Integer = 0 To message.DataStruct(0).Count - 1
                Select Case myFunctionName
                    ' These functions also record lap-number gaps; DataStruct(0) is the ID column,
                    ' which holds LapTable.LapNumber for them.
                    Case "LapTime", "OverallPosition", "ClassPosition"

                        ' Rows come in elapsed-time order, so a jump of more than one lap means
                        ' laps are missing. For laps 3, 4, 7 the third row records index 2, the
                        ' position the lap-7 point is about to take in myData.
                        If i > 0 Then
                            Dim LapNumber As Integer = message.DataStruct(0)(i)
                            Dim LastLapNumber As Integer = message.DataStruct(0)(i - 1)

                            Dim diff As Integer = LapNumber - LastLapNumber
                            If diff > 1 Then
                                myListOfAddedEmptyPoints.Add(myData.Count)
                            End If
                        End If
                        ' Column 1 is the "Value" column from the Case Else branch of
                        ' SetColumnLists.
                        Dim returnPointValue As New SingleValueReportReturnDataType(message.DataStruct(1)(i))
                        myData.Add(returnPointValue)
                    Case "Lap"
                        'Here we create and add a new point.
                        Dim lLapNumber As Integer = message.DataStruct(0)(i)
                        Dim lLapTime As Double = message.DataStruct(1)(i)
                        Dim lLapTimelime As Double = message.DataStruct(2)(i)
                        Dim lCarID As String = message.DataStruct(3)(i)
                        Dim lDriverID As String = message.DataStruct(4)(i)

                        Dim returnPointValue As New BasicReportReturnDataType
                        returnPointValue.Values.Add("LapNumber", lLapNumber)
                        returnPointValue.Values.Add("LapTime", lLapTime)
                        returnPointValue.Values.Add("ElapsedTime", lLapTimelime)
                        returnPointValue.Values.Add("CarID", lCarID)
                        returnPointValue.Values.Add("DriverID", lDriverID)
                        myData.Add(returnPointValue)
                    Case "Stint"
                        Dim lStintID As String = message.DataStruct(0)(i)
                        Dim lStartTime As Double = message.DataStruct(1)(i)
                        Dim lEndTime As Double = message.DataStruct(2)(i)
                        Dim lNumberOfLaps As Integer = message.DataStruct(3)(i)
                        Dim lCarID As String = message.DataStruct(4)(i)
                        Dim lDriverID As String = message.DataStruct(5)(i)
                        Dim lSanitizedAverageLapTime As Double = message.DataStruct(6)(i)

                        Dim returnPointValue As New BasicReportReturnDataType
                        returnPointValue.Values.Add("StintID", lStintID)
                        returnPointValue.Values.Add("StartTime", lStartTime)
                        returnPointValue.Values.Add("EndTime", lEndTime)
                        returnPointValue.Values.Add("TotalNumberOfLaps", lNumberOfLaps)
                        returnPointValue.Values.Add("CarID", lCarID)
                        returnPointValue.Values.Add("DriverID", lDriverID)
                        returnPointValue.Values.Add("SanitizedAverageLapTime", lSanitizedAverageLapTime)
                        myData.Add(returnPointValue)
                    Case "OutLap"
                        Dim lLapNumber As Integer = message.DataStruct(0)(i)
                        Dim lLapTime As Double = message.DataStruct(1)(i)
                        Dim lLapTimelime As Double = message.DataStruct(2)(i)
                        Dim lCarID As String = message.DataStruct(3)(i)
                        Dim lDriverID As String = message.DataStruct(4)(i)
                        Dim lStintStartTime As Double = message.DataStruct(5)(i)
                        Dim lStintNumber As Integer = message.DataStruct(6)(i)
                        Dim returnPointValue As New BasicReportReturnDataType
                        returnPointValue.Values.Add("LapNumber", lLapNumber)
                        returnPointValue.Values.Add("Laptime", lLapTime)
                        returnPointValue.Values.Add("ElapsedTime", lLapTimelime)
                        returnPointValue.Values.Add("CarID", lCarID)
                        returnPointValue.Values.Add("DriverID", lDriverID)
                        returnPointValue.Values.Add("StintStartTime", lStintStartTime)
                        ' OutLapTime is lap end minus stint start: ElapsedTime 3725.4 and stint
                        ' start 3600 give 125.4.
                        returnPointValue.Values.Add("OutLapTime", lLapTimelime - lStintStartTime)
                        returnPointValue.Values.Add("StintNumber", lStintNumber)
                        myData.Add(returnPointValue)
                    Case "InLap"
                        Dim lLapNumber As Integer = message.DataStruct(0)(i)
                        Dim lLapTime As Double = message.DataStruct(1)(i)
                        Dim lLapTimelime As Double = message.DataStruct(2)(i)
                        Dim lCarID As String = message.DataStruct(3)(i)
                        Dim lDriverID As String = message.DataStruct(4)(i)
                        Dim lStintEndTime As Double = message.DataStruct(5)(i)
                        Dim lStintNumber As Integer = message.DataStruct(6)(i)
                        Dim returnPointValue As New BasicReportReturnDataType
                        returnPointValue.Values.Add("LapNumber", lLapNumber)
                        returnPointValue.Values.Add("Laptime", lLapTime)
                        returnPointValue.Values.Add("ElapsedTime", lLapTimelime)
                        returnPointValue.Values.Add("CarID", lCarID)
                        returnPointValue.Values.Add("DriverID", lDriverID)
                        returnPointValue.Values.Add("StintEndTime", lStintEndTime)
                        ' Lap start is ElapsedTime minus LapTime, so InLapTime runs from lap start
                        ' to stint end: ElapsedTime 5000, LapTime 95 and stint end 4990 give 4990
                        ' − 4905 = 85.
                        returnPointValue.Values.Add("InLapTime", lStintEndTime - (lLapTimelime - lLapTime))
                        returnPointValue.Values.Add("StintNumber", lStintNumber)
                        myData.Add(returnPointValue)
                    Case Else
                        ' Single-value functions wrap the "Value" column of each row in its own
                        ' point.
                        Dim returnPointValue As New SingleValueReportReturnDataType(message.DataStruct(1)(i))
                        myData.Add(returnPointValue)
                End Select
            Next
        End If
        ' Readiness is raised only after myData is fully rebuilt, so handlers see the complete
        ' list.
        myEvaluatorReady = True
        RaiseEvaluatorReadyChanged()
        Return True
    End Function

    ''' <summary>
    ''' Exposes the instance's own list, not a copy.
    ''' </summary>
    Public ReadOnly Property TransactionIDList As List(Of Guid) Implements ISelectStatementReceiver.TransactionIDList
        Get
            Return myTransactionIDList
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns the live list of gap positions, so later results add to what callers already hold.
    ''' </summary>
    Public Overrides Function GetEmptyPointListAdded() As List(Of Integer)
        Return myListOfAddedEmptyPoints
    End Function

    Public Overrides Function GetValueType() As System.Type
        'This function returns the type of the value column.
        Return myValueType
    End Function

    ''' <summary>
    ''' False from construction until ReceiveData handles a result or InitializeEvaluator finds that
    ''' no query could be built.
    ''' </summary>
    Public Overrides ReadOnly Property EvaluatorReady() As Boolean
        Get
            Return myEvaluatorReady
        End Get
    End Property

    ''' <summary>
    ''' Same value for the whole lifetime of the instance, matching the client ID in every message
    ''' it submits.
    ''' </summary>
    Public ReadOnly Property ClientID As Guid Implements ISelectStatementReceiver.ClientID
        Get
            Return myClientID
        End Get
    End Property


    ''' <summary>
    ''' Returns once the select is submitted; the data arrives later through ReceiveData, so callers
    ''' must wait for EvaluatorReady or its change event, not for this task.
    ''' </summary>
    Public Overrides Async Function InitializeEvaluator() As Task
        'On the datatabase side, the query is essentially built to always compare to a session ID.
        'hence, we need to find this session ID.

        'Parameter 0 is alway the session ID
        'parameter 1 is always the carID
        Dim lSQLMessage As DB_SubmitSelectMessage = GenerateSQLStatement(myAliasDictionary)
        ' No query could be built, for example a filter parameter resolved to no value; the
        ' evaluator becomes ready at once with no data points.
        If lSQLMessage Is Nothing Then
            myEvaluatorReady = True
            RaiseEvaluatorReadyChanged()
        Else
            ' Registers this instance as receiver, so the container's result comes back through
            ' ReceiveData.
            myDBContainer.SubmitSelectStatement(lSQLMessage, Me)
        End If
    End Function

End Class
