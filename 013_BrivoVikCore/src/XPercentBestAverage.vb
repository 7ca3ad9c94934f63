' Keeps a running average over the best given percentage of lap values for one subject, and
' recalculates it as laps arrive. Kept values sit in a list ordered best-first and are mirrored in
' a Meta.Numerics Sample, which feeds the calculation. When the required count grows past what is
' held, or a refresh is asked for, any pending select is cancelled and the database inbox is asked
' for the best rows. Laps that arrive meanwhile are parked in the base holding list. ReceiveData
' merges both sets, trims them to the required count and raises AverageUpdateRequired. Direction
' decides whether smaller (Ascending) or larger values count as best.
Imports System.ComponentModel
Imports BeldeVel.Core.NETStandard.Helpers
Imports Meta.Numerics.Statistics

Public Class XPercentBestAverage
    Inherits AbstractBaseAverge(Of Integer)
    ''' <summary>
    ''' Kept values, best first: ascending for Ascending, reversed for Descending, so the last entry
    ''' is always the worst one kept.
    ''' </summary>
    Public myXPercentBestItems As New List(Of Double)
    ''' <summary>
    ''' Holds the same values as the list and must be changed alongside it, because the average and
    ''' NumberOfItemsInCalculation are read from it.
    ''' </summary>
    Private myXPercentBestItemsSample As New Sample


    Private myPercentOfBestItemsToKeep As Integer
    ''' <summary>
    ''' Required number of kept laps, derived from the percentage. It starts at 0, so the first
    ''' update with a positive count takes the seeding branch.
    ''' </summary>
    Private myPercentOfBestLapsToKeep_NumberOfLaps As Integer
    ''' <summary>
    ''' Reports the component name, the base Average after recalculation and how many values went
    ''' into it.
    ''' </summary>
    Public Event AverageUpdateRequired(ByVal componentName As String, ByVal newAverage As Double, ByVal numberOfItemsInAverage As Integer)

    ''' <summary>
    ''' Only the percentage and the in/out-lap flags are stored here. Everything else goes to the
    ''' base class, which owns the query fields, the inbox, Direction and the holding list.
    ''' </summary>
    Public Sub New(aComponentName As String, ByVal aXPercentBestItems As Integer, ByVal anIdColumnName As String, ByVal aValueColumnName As String, ByVal aTableName As String, ByVal aSubjectId() As String, ByVal aSubjectIdColumn() As String, ByVal aDbInbox As SelectResultInbox, ByVal aDirection As ComponentModel.ListSortDirection, aBlockInLap As Boolean, aBlockOutLap As Boolean)
        MyBase.New(aComponentName, anIdColumnName, aValueColumnName, aTableName, aSubjectId, aSubjectIdColumn, aDbInbox, aDirection)
        myPercentOfBestItemsToKeep = aXPercentBestItems
        myBlockInLap = aBlockInLap
        myBlockOutLap = aBlockOutLap
    End Sub

    Private myBlockInLap As Boolean
    Private myBlockOutLap As Boolean

    Public ReadOnly Property NumberOfItemsInCalculation As Integer
        Get
            Return myXPercentBestItemsSample.Count
        End Get
    End Property

    Public Overrides Sub Reset()
        MyBase.Reset()
        myXPercentBestItems.Clear()
        ' A fresh Sample is created rather than cleared, and the target is set back to 0 so the
        ' next update seeds again.
        myXPercentBestItemsSample = New Sample
        myPercentOfBestLapsToKeep_NumberOfLaps = 0
    End Sub

    ''' <summary>
    ''' Clamps out-of-range percentages, then floors, with a minimum of one lap. For example, 7 laps
    ''' at 25% gives floor(1.75) = 1, 3 laps at 10% gives 0 and then 1, and 0 laps at 50% also gives
    ''' 1.
    ''' </summary>
    Private Function NumberOfLapsForPercentage(ByVal totalNumberOfLaps As Integer, ByVal percentage As Integer) As Integer
        If percentage > 100 Then
            Return totalNumberOfLaps
        ElseIf percentage < 0 Then
            Return 0
        Else
            Dim lapCount As Integer = CInt(Math.Floor(totalNumberOfLaps * (percentage / 100.0)))
            If lapCount <= 0 Then
                Return 1
            Else
                Return lapCount
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the new average when it can be computed now, the value itself when seeding, and
    ''' Double.MaxValue whenever this call produced no average. Example at 50%: the first lap of 2
    ''' total seeds with target 1, and the next call with 2 total compares against the kept lap. At
    ''' 4 total the target becomes 2, which exceeds both the held count and the old target, so a
    ''' database read starts.
    ''' </summary>
    Public Function UpdateXPercentBestLapsAverage(ByVal anID As Integer, ByVal aValue As Double, aTotalItems As Integer) As Double

        'Need to see if we already calculated enough laps, if so then sort the next time, and then calculate
        'If we need more laps, then get them from the database

        Dim NumberOfLaps As Integer = NumberOfLapsForPercentage(aTotalItems, myPercentOfBestItemsToKeep)
        ' Fast path: the list is full and the required count has not changed, so only the worst
        ' kept value can be displaced.
        If myXPercentBestItems.Count = myPercentOfBestLapsToKeep_NumberOfLaps And NumberOfLaps = myPercentOfBestLapsToKeep_NumberOfLaps Then
            If myXPercentBestItems.Count > 0 Then
                ' The new value must be strictly better than the last (worst) entry. Equal or
                ' worse values fall through to Double.MaxValue.
                If (aValue < myXPercentBestItems(myXPercentBestItems.Count - 1) AndAlso Direction = ComponentModel.ListSortDirection.Ascending) OrElse (aValue > myXPercentBestItems(myXPercentBestItems.Count - 1) AndAlso Direction = ComponentModel.ListSortDirection.Descending) Then

                    ' The worst value is swapped out of the Sample and the list together, then the
                    ' list is re-sorted to restore best-first order.
                    myXPercentBestItemsSample.Remove(myXPercentBestItems(myXPercentBestItems.Count - 1))
                    myXPercentBestItems.RemoveAt(myXPercentBestItems.Count - 1)
                    myXPercentBestItemsSample.Add(aValue)
                    myXPercentBestItems.Add(aValue)

                    myXPercentBestItems.Sort()
                    If Direction = ComponentModel.ListSortDirection.Descending Then myXPercentBestItems.Reverse()

                    Return CalculateXBestLapsAverage(myXPercentBestItemsSample)
                End If
            End If
        ElseIf myXPercentBestItems.Count = 0 And NumberOfLaps > 0 And Not myWaitingForDatabase Then
            myPercentOfBestLapsToKeep_NumberOfLaps = NumberOfLaps
            myXPercentBestItemsSample.Add(aValue)
            myXPercentBestItems.Add(aValue)
            Return aValue
        ElseIf NumberOfLaps > myXPercentBestItems.Count And NumberOfLaps > myPercentOfBestLapsToKeep_NumberOfLaps Then
            myPercentOfBestLapsToKeep_NumberOfLaps = NumberOfLaps

            ' Outstanding selects are cancelled so that only the newest transaction stays listed.
            If myWaitingForDatabase Then
                For Each item As Guid In myTransactionIDList
                    myDbInbox.CancelSelectSubmissionMessage(item)
                Next
                myTransactionIDList.Clear()
            End If

            myWaitingForDatabase = True
            Dim aTransactionID As Guid = Guid.NewGuid
            Dim WhereStatement As String = ""
            Dim GenericParameterList As New List(Of GenericParameter)

            ' Every subject column except the last is joined with AND. Each value is bound through
            ' a parameter named "@a" plus a random number, so mySubjectIdColumn needs at least one
            ' entry and mySubjectId at least as many.
            For i As Integer = 0 To mySubjectIdColumn.Count - 2
                Dim Parameter As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
                Dim Value As String = mySubjectId(i).ToString
                GenericParameterList.Add(New GenericParameter(Parameter, Value))

                WhereStatement &= mySubjectIdColumn(i).ToString & "=" & Parameter & " AND "
            Next
            Dim Parameter0 As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
            Dim Value0 As String = mySubjectId(mySubjectIdColumn.Count - 1).ToString
            GenericParameterList.Add(New GenericParameter(Parameter0, Value0))

            WhereStatement &= mySubjectIdColumn(mySubjectIdColumn.Count - 1).ToString & "=" & Parameter0

            ' Keeps only laps run under the listed track statuses and drops lap 1.
            WhereStatement += " AND (LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Green) & " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Yellow) & " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Checkered) & " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.VirtualSafetyCar) & ") AND LapTable.LapNumber > 1"
            If myBlockInLap = True Then WhereStatement = WhereStatement & " AND LapTable.InLap = 0"
            If myBlockOutLap = True Then WhereStatement = WhereStatement & " AND LapTable.OutLap = 0"
            ' Pit laps are excluded whenever either the in-lap or the out-lap filter is on.
            If myBlockInLap = True OrElse myBlockOutLap = True Then WhereStatement = WhereStatement & " AND LapTable.Pit = 0"

            ' Rows with a value of 0 or less are excluded. The order is ASC when Direction is
            ' Ascending (0) and DESC otherwise. The required lap count is passed with the request.
            Dim NewMessage As New DB_SubmitSelectMessage(myClientID, aTransactionID, myTableName, New String() {myIdColumnName, myValueColumnName}, New Type() {GetType(Integer), GetType(Double)}, WhereStatement & " AND " & myValueColumnName.ToString() & " > 0", Me, myPercentOfBestLapsToKeep_NumberOfLaps, myValueColumnName & " " & If(CInt(Direction) = 0, "ASC", "DESC"), GenericParameterList)
            myTransactionIDList.Add(aTransactionID)

            myDbInbox.SubmitSelectStatement(Me, NewMessage)

            ' The lap that triggered the read is parked so ReceiveData can merge it if the
            ' database rows do not include it.
            Dim newItem As XBestItemStructure(Of Integer) = Nothing
            newItem.ItemID = anID
            newItem.ItemValue = aValue

            myDatabaseHoldingList.Add(newItem)

            Return Double.MaxValue

        ElseIf myWaitingForDatabase Then

            ' While a read is pending, each new lap is parked and no average is returned.
            Dim newItem As XBestItemStructure(Of Integer) = Nothing
            newItem.ItemID = anID
            newItem.ItemValue = aValue

            myDatabaseHoldingList.Add(newItem)

            Return Double.MaxValue
        End If

        Return Double.MaxValue
    End Function
    ''' <summary>
    ''' Shrinking trims in memory; growing needs a database read.
    ''' </summary>
    Public Sub UpdatePercentageForXPercentBestLaps(ByVal newPercentage As Integer, aTotalItems As Integer)

        myPercentOfBestItemsToKeep = newPercentage
        Dim NumberOfLaps As Integer = NumberOfLapsForPercentage(aTotalItems, newPercentage)

        ' Because the list is best-first, dropping from the end removes the worst laps. Example:
        ' 20 laps going from 25% to 10% moves the target from 5 to 2, and three values are
        ' removed. If fewer values than the new count are held, the loop does not run.
        If NumberOfLaps < myPercentOfBestLapsToKeep_NumberOfLaps Then
            'Remove all extra laps
            For i As Integer = 0 To myXPercentBestItems.Count - NumberOfLaps - 1
                myXPercentBestItemsSample.Remove(myXPercentBestItems(myXPercentBestItems.Count - 1))
                myXPercentBestItems.RemoveAt(myXPercentBestItems.Count - 1)
            Next
            myPercentOfBestLapsToKeep_NumberOfLaps = NumberOfLaps
            FinishXPercentBestLaps()
        ElseIf NumberOfLaps > myPercentOfBestLapsToKeep_NumberOfLaps Then
            'Request database for these laps
            CreateDatabaseRead(NumberOfLaps)
            ' ReceiveData trims the merged list to this field.
            myPercentOfBestLapsToKeep_NumberOfLaps = NumberOfLaps
        End If

    End Sub

    ''' <summary>
    ''' Values below aBestLap are dropped from both the parked and the kept laps. A new read is
    ''' started only if kept laps were removed, and that read clears the list and Sample together.
    ''' </summary>
    Public Sub RemoveLapsFasterThanBest(ByVal aBestLap As Double)
        Dim RemovedLapsCount As Integer = 0
        For i As Integer = myDatabaseHoldingList.Count - 1 To 0 Step -1
            If myDatabaseHoldingList.Item(i).ItemValue < aBestLap Then
                myDatabaseHoldingList.RemoveAt(i)
            End If
        Next
        For i As Integer = myXPercentBestItems.Count - 1 To 0 Step -1
            If myXPercentBestItems.Item(i) < aBestLap Then
                RemovedLapsCount += 1
                myXPercentBestItems.RemoveAt(i)
            End If
        Next
        If RemovedLapsCount > 0 Then
            CreateDatabaseRead(myPercentOfBestLapsToKeep_NumberOfLaps)
        End If

    End Sub

    ''' <summary>
    '''     This method is required anytime the percentage of laps is duplicated and tracked as a 'count'.
    '''     Since the percentage is always used, there were bugs linking the percentage to the lap count.
    '''     Instead, we only track the percentage completed and count from it (instead of from both)
    '''     This allows the system to recalculate anytime so it is not out-of-sync.
    '''     If this method is not called, the data is only ever 'additive', meaning it can't be un-done.
    ''' </summary>
    Public Sub RefreshCalculation(ByVal aNumberOfLapsCompleted As Integer)
        ' Unlike UpdateTotalLapCountIfNeeded, this can lower the target, and it always starts a
        ' full reread.
        myPercentOfBestLapsToKeep_NumberOfLaps = NumberOfLapsForPercentage(aNumberOfLapsCompleted, myPercentOfBestItemsToKeep)
        CreateDatabaseRead(myPercentOfBestLapsToKeep_NumberOfLaps)
    End Sub

    Public Sub UpdateTotalLapCountIfNeeded(ByVal aTotalItems As Integer)

        ' Acts only when the required count grows; a smaller count leaves the state untouched.
        Dim num As Integer = NumberOfLapsForPercentage(aTotalItems, myPercentOfBestItemsToKeep)
        If num > myPercentOfBestLapsToKeep_NumberOfLaps Then
            myPercentOfBestLapsToKeep_NumberOfLaps = num
            CreateDatabaseRead(num)
        End If
    End Sub

    ''' <summary>
    ''' Starts from a clean state. Pending selects are cancelled, and the list, Sample and holding
    ''' list are emptied, so until results arrive the average works on nothing held.
    ''' </summary>
    Private Sub CreateDatabaseRead(ByVal aNumberOfLaps As Integer)

        If myWaitingForDatabase Then
            For Each item As Guid In myTransactionIDList
                myDbInbox.CancelSelectSubmissionMessage(item)
            Next
            myTransactionIDList.Clear()
        End If

        myWaitingForDatabase = True
        myXPercentBestItems.Clear()
        myXPercentBestItemsSample.Clear()
        myDatabaseHoldingList.Clear()

        Dim aTransactionID As Guid = Guid.NewGuid
        Dim WhereStatement As String = ""
        Dim GenericParameterList As New List(Of GenericParameter)

        For i As Integer = 0 To mySubjectIdColumn.Count - 2
            Dim Parameter As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
            Dim Value As String = mySubjectId(i).ToString
            GenericParameterList.Add(New GenericParameter(Parameter, Value))

            WhereStatement &= mySubjectIdColumn(i).ToString & "=" & Parameter & " AND "
        Next
        Dim Parameter0 As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next()
        Dim Value0 As String = mySubjectId(mySubjectIdColumn.Count - 1).ToString
        GenericParameterList.Add(New GenericParameter(Parameter0, Value0))

        WhereStatement &= mySubjectIdColumn(mySubjectIdColumn.Count - 1).ToString & "=" & Parameter0

        WhereStatement += " AND (LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Green) & " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Yellow) & " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Checkered) & " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.VirtualSafetyCar) & ") AND LapTable.LapNumber > 1"
        If myBlockInLap = True Then WhereStatement = WhereStatement & " AND LapTable.InLap = 0"
        If myBlockOutLap = True Then WhereStatement = WhereStatement & " AND LapTable.OutLap = 0"
        If myBlockInLap = True OrElse myBlockOutLap = True Then WhereStatement = WhereStatement & " AND LapTable.Pit = 0"


        ' The WHERE clause is built the same way as in UpdateXPercentBestLapsAverage, with the lap
        ' count passed straight through.
        Dim NewMessage As New DB_SubmitSelectMessage(myClientID, aTransactionID, myTableName, New String() {myIdColumnName, myValueColumnName}, New Type() {GetType(Integer), GetType(Double)}, WhereStatement & " AND " & myValueColumnName.ToString() & " > 0", Me, aNumberOfLaps, myValueColumnName & " " & If(CInt(Direction) = 0, "ASC", "DESC"), GenericParameterList)
        myTransactionIDList.Add(aTransactionID)

        myDbInbox.SubmitSelectStatement(Me, NewMessage)

    End Sub

    ''' <summary>
    ''' Returning True marks the message as consumed.
    ''' </summary>
    Public Overrides Function ReceiveData(ByVal message As DB_SelectStatementResultMessage) As Boolean
        'Return False means that the message is not consumed yet

        ' On failure (also a read that finds no rows) the kept laps stay as they were and the
        ' held laps are merged into them.
        Dim IDList As List(Of Integer) = If(message.IsSuccessful, message.DataStruct(0), New List(Of Integer))
        ' On success, column 0 holds the IDs and column 1 the values. On failure, a copy of the
        ' current kept list is used, so the replacement below leaves it intact.
        Dim XPercentBestLaps As List(Of Double) = If(message.IsSuccessful, message.DataStruct(1), New List(Of Double)(myXPercentBestItems))

        ' Parked laps whose ID came back from the database are dropped so they are not counted
        ' twice. Walking backwards keeps the indexes valid while removing.
        For i As Integer = myDatabaseHoldingList.Count - 1 To 0 Step -1
            For ii As Integer = 0 To IDList.Count - 1
                If IDList.Item(ii) = myDatabaseHoldingList.Item(i).ItemID Then
                    myDatabaseHoldingList.RemoveAt(i)
                    Exit For
                End If
            Next
        Next

        myXPercentBestItems.Clear()
        myXPercentBestItems.AddRange(XPercentBestLaps)  'This is already a copy

        'Add these last laps to that list
        For i As Integer = 0 To myDatabaseHoldingList.Count - 1
            myXPercentBestItems.Add(myDatabaseHoldingList.Item(i).ItemValue)
        Next

        myXPercentBestItems.Sort()
        If Direction = ComponentModel.ListSortDirection.Descending Then myXPercentBestItems.Reverse()

        ' Trims from the worst end down to the required count. The holding list is not emptied
        ' here.
        While myXPercentBestItems.Count > myPercentOfBestLapsToKeep_NumberOfLaps
            If myXPercentBestItems.Count > 0 Then myXPercentBestItems.RemoveAt(myXPercentBestItems.Count - 1)
        End While

        myXPercentBestItemsSample.Clear()
        ' The Sample is rebuilt from the trimmed list so the two match exactly.
        myXPercentBestItemsSample.Add(myXPercentBestItems)

        ' The flag is cleared before recalculating so the next update takes the normal paths.
        myWaitingForDatabase = False
        FinishXPercentBestLaps()

        Return True

    End Function

    Private Sub FinishXPercentBestLaps()
        ' The return value is not used; the event reads the base Average property after the
        ' calculation.
        CalculateXBestLapsAverage(myXPercentBestItemsSample)
        RaiseEvent AverageUpdateRequired(myComponentName, Average, myXPercentBestItems.Count)
    End Sub

    Public Overrides Function ToString() As String
        Dim retStr As String = ""
        retStr &= "===============" & myComponentName & "===============" & vbCrLf
        retStr &= "Average: " & Average & vbCrLf
        ' Requested is the target count, and Actual is the Sample size, which is lower while a
        ' read is pending or too few laps exist.
        retStr &= "Num Items (Requested): " & myPercentOfBestLapsToKeep_NumberOfLaps & vbCrLf
        retStr &= "Num Items (Actual): " & NumberOfItemsInCalculation & vbCrLf
        For Each item As Double In myXPercentBestItems
            retStr &= item.ToString("0.000") & " "
        Next
        retStr &= vbCrLf
        retStr &= "==============================================" & vbCrLf & vbCrLf
        Return retStr
    End Function

    ''' <summary>
    ''' Drops parked laps so the next ReceiveData merges only database rows.
    ''' </summary>
    Public Sub ClearHoldingList()
        myDatabaseHoldingList.Clear()
    End Sub

End Class
