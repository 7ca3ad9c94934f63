' Keeps a rolling window of the most recent lap values and averages the best few of them. It
' reports each new average through AverageUpdateRequired. UpdateMovingLaptimeAverage feeds each
' new lap into the window queue and rebuilds the best list from it, but while a database read is
' outstanding it parks laps in the inherited holding list instead. Growing the window through
' UpdateMovingLaptimeAverageQuantities or RefreshCalculation discards the window and submits a
' select to the database inbox. ReceiveData later refills the queue from the result plus the
' parked laps and clears the waiting flag. Direction decides whether the lowest (Ascending) or
' highest (Descending) values count as best.
Imports BeldeVel.Core.NETStandard.Helpers

Public Class MovingAverage
    Inherits AbstractBaseAverge(Of Integer)

    ''' <summary>
    ''' Window of recent lap values, with the oldest at the front; once full, its length is kept at
    ''' or below myTotalWindowSize.
    ''' </summary>
    Private myQueue As New Queue(Of Double)
    ''' <summary>
    ''' Best myBestWindowSize values of the window, rebuilt by sorting a copy of myQueue; this is
    ''' the list passed to CalculateXBestLapsAverage.
    ''' </summary>
    Private myList As New List(Of Double)
    ''' <summary>
    ''' mySample and myHoldingQueue are only cleared, by Reset, within this class.
    ''' </summary>
    Private mySample As New Meta.Numerics.Statistics.Sample
    Private myHoldingQueue As New Queue(Of Double)

    Private myTotalWindowSize As Integer
    Private myBestWindowSize As Integer

    'really should have another event that says the database update was performed
    'in principle at the moment this is okay but not over the long term.
    Public Event AverageUpdateRequired(componentName As String, newAverage As Double)

    ''' <summary>
    ''' Orders held laps by ItemID from highest to lowest, so ReceiveData enqueues higher IDs first;
    ''' for example IDs 3, 7, 5 sort to 7, 5, 3.
    ''' </summary>
    Private Class MovingAvgSort
        Implements IComparer(Of XBestItemStructure(Of Integer))

        Public Function Compare(x As XBestItemStructure(Of Integer), y As XBestItemStructure(Of Integer)) As Integer Implements IComparer(Of XBestItemStructure(Of Integer)).Compare
            If x.ItemID > y.ItemID Then
                Return -1
            ElseIf x.ItemID < y.ItemID Then
                Return 1
            End If

            Return 0
        End Function
    End Class

    Public Sub New(
        aComponentName As String,
        aTotalWindowSize As Integer,
        aBestWindowSize As Integer,
        anIdColumnName As String,
        aValueColumnName As String,
        aTableName As String,
        aSubjectId As String(),
        aSubjectIdColumn As String(),
        aDbInbox As SelectResultInbox,
        aDirection As ComponentModel.ListSortDirection)

        MyBase.New(aComponentName, anIdColumnName, aValueColumnName, aTableName, aSubjectId, aSubjectIdColumn, aDbInbox, aDirection)

        myTotalWindowSize = aTotalWindowSize
        myBestWindowSize = aBestWindowSize
    End Sub

    Public Overrides Sub Reset()
        MyBase.Reset()

        myQueue.Clear()
        myList.Clear()
        mySample.Clear()
        myHoldingQueue.Clear()
    End Sub

    Public Function UpdateMovingLaptimeAverage(
        anID As Integer,
        aValue As Double) As Double

        ' Full-window path: the queue already holds myTotalWindowSize laps, so each new lap pushes
        ' the oldest one out.
        If myQueue.Count >= myTotalWindowSize And Not myWaitingForDatabase Then
            Dim tempValue As Double
            Dim itemIsInWorkingSet As Boolean = False

            myQueue.Enqueue(aValue)

            ' Normally evicts exactly one value. List.Remove drops only the first equal entry, so
            ' a duplicated best value keeps its other copy. Zero values are never looked up, and
            ' the flag reflects only the last eviction.
            While (myQueue.Count > myTotalWindowSize)
                If myQueue.Count > 0 Then
                    tempValue = myQueue.Dequeue

                    If tempValue <> 0 Then
                        itemIsInWorkingSet = myList.Remove(tempValue)
                    End If
                End If
            End While

            ' The best list is rebuilt from the whole window only when an evicted value was in it,
            ' it is not at its target size or the new lap beats its worst value.
            If itemIsInWorkingSet Or myList.Count <> myBestWindowSize OrElse (myList.Count > 0 AndAlso If(Me.Direction = ComponentModel.ListSortDirection.Descending, aValue > myList.Min, aValue < myList.Max)) Then
                ' Example, Ascending with window 5 and best 3: queue 90, 88, 92, 91, 89 holds best
                ' 88, 89, 90. Adding 87 evicts 90, which was in the list, so the sorted copy 87,
                ' 88, 89, 91, 92 yields best 87, 88, 89.
                Dim tempListToSort As List(Of Double) = myQueue.ToList
                tempListToSort.Sort()

                If Me.Direction = ComponentModel.ListSortDirection.Descending Then
                    tempListToSort.Reverse()
                End If

                myList.Clear()

                ' Copies at most myBestWindowSize values; a window shorter than that leaves the
                ' list short rather than failing.
                For j As Integer = 0 To myBestWindowSize - 1
                    If j < tempListToSort.Count Then
                        myList.Add(tempListToSort(j))
                    End If
                Next
            End If

            CalculateXBestLapsAverage(myList)

            Return Average
        ElseIf Not myWaitingForDatabase Then 'If the queue has not got enough data in it yet then add without updating things.
            myQueue.Enqueue(aValue)

            ' Once the best list is at its target size, later additions re-sort the whole queue;
            ' before that, values are appended without sorting.
            If myList.Count >= myBestWindowSize Then
                Dim tempListToSort As List(Of Double) = myQueue.ToList
                tempListToSort.Sort()

                If Direction = ComponentModel.ListSortDirection.Descending Then
                    tempListToSort.Reverse()
                End If

                myList.Clear()

                For ind As Integer = 0 To myBestWindowSize - 1
                    If ind < tempListToSort.Count Then
                        myList.Add(tempListToSort.Item(ind))
                    End If
                Next
            Else
                myList.Add(aValue)
            End If

            CalculateXBestLapsAverage(myList)

            Return Average
        ElseIf myWaitingForDatabase Then
            'Not getting enough value in the moving average due to database.
            'So just save this so that it can be added later.
            Dim cleanValue As XBestItemStructure(Of Integer)

            ' The lap ID is kept so ReceiveData can drop held laps that the database result
            ' already contains.
            cleanValue = New XBestItemStructure(Of Integer)()

            cleanValue.ItemID = anID
            cleanValue.ItemValue = aValue

            myDatabaseHoldingList.Add(cleanValue)

            ' -1 tells the caller that no average was computed for this lap.
            Return -1
        End If

        Return -1
    End Function

    Public Sub RefreshCalculation()
        ' Zeroing both sizes before re-applying the saved ones makes any positive window count as
        ' growth, so the call takes the full database reload branch. With a saved window of 0 it
        ' takes the unchanged-size branch instead.
        Dim tempBest = myBestWindowSize
        Dim tempWindow = myTotalWindowSize

        myBestWindowSize = 0
        myTotalWindowSize = 0

        UpdateMovingLaptimeAverageQuantities(tempWindow, tempBest)
    End Sub

    Public Sub UpdateMovingLaptimeAverageQuantities(
        newTotalWindowSize As Integer,
        newBestWindowSize As Integer)

        ' The new best size applies to every branch below, including the rebuilds in the shrink
        ' and unchanged cases.
        myBestWindowSize = newBestWindowSize

        If newTotalWindowSize < myTotalWindowSize Then
            myTotalWindowSize = newTotalWindowSize

            Dim tempValue As Double
            Dim itemIsInWorkingSet As Boolean = False

            ' Shrink path: trims the oldest values until the queue fits the smaller window.
            While (myQueue.Count > myTotalWindowSize)
                If myQueue.Count > 0 Then
                    tempValue = myQueue.Dequeue

                    If tempValue <> 0 Then
                        itemIsInWorkingSet = myList.Remove(tempValue)
                    End If
                End If
            End While

            If itemIsInWorkingSet Or myList.Count <> myBestWindowSize Then
                Dim tempListToSort As List(Of Double) = myQueue.ToList
                tempListToSort.Sort()

                If Me.Direction = ComponentModel.ListSortDirection.Descending Then
                    tempListToSort.Reverse()
                End If

                myList.Clear()

                For j As Integer = 0 To myBestWindowSize - 1
                    If j < tempListToSort.Count Then
                        myList.Add(tempListToSort(j))
                    End If
                Next
            End If
        ElseIf newTotalWindowSize = myTotalWindowSize Then 'The window size is unchanged so we have a smaller list...
            'Sort the queue as a list and add the best items to the list.
            'If the list already contains that number then we have a repeat and so can just return.
            If myList.Count = myBestWindowSize Then
                ' Returning here also skips the recalculation and the AverageUpdateRequired event
                ' at the end of the method.
                Return
            End If

            'if not then we want to recalculate.
            Dim tempListToSort As List(Of Double) = myQueue.ToList
            tempListToSort.Sort()

            If Me.Direction = ComponentModel.ListSortDirection.Descending Then
                tempListToSort.Reverse()
            End If

            myList.Clear()

            For j As Integer = 0 To myBestWindowSize - 1
                If j < tempListToSort.Count Then
                    myList.Add(tempListToSort(j))
                End If
            Next
        Else
            'Must cancel messages already sent as the window size will increase.
            If myWaitingForDatabase Then
                ' Pending selects are cancelled and forgotten so that only the new, larger request
                ' is tracked.
                For Each guid In myTransactionIDList
                    myDbInbox.CancelSelectSubmissionMessage(guid)
                Next

                myTransactionIDList.Clear()
            End If

            ' The window is rebuilt entirely from the database result, so existing values are
            ' dropped; laps arriving meanwhile go to the holding list.
            myQueue.Clear()
            myList.Clear()

            'Send message to database to completely update the panel.
            Dim guidTrans As Guid = Guid.NewGuid
            Dim sqlWhereClause As String = ""
            Dim sqlParameterList As List(Of GenericParameter) = New List(Of GenericParameter)

            ' Every subject column but the last is joined with a trailing AND, and the last is
            ' appended without one. So at least one subject column is needed, and mySubjectId must
            ' have an entry per column. Parameter names are @a plus a number from the shared
            ' random generator.
            For j As Integer = 0 To mySubjectIdColumn.Count - 2
                Dim sqlParamName As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
                Dim sqlParamValue As String = (mySubjectId(j).ToString)

                sqlParameterList.Add(New GenericParameter(sqlParamName, sqlParamValue))

                sqlWhereClause += mySubjectIdColumn(j).ToString & "=" & sqlParamName & " AND "
            Next

            Dim sqlParamName2 As String = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
            Dim sqlParamValue2 As String = (mySubjectId(mySubjectIdColumn.Count - 1).ToString)

            sqlParameterList.Add(New GenericParameter(sqlParamName2, sqlParamValue2))

            sqlWhereClause &= mySubjectIdColumn(mySubjectIdColumn.Count - 1).ToString & "=" & sqlParamName2

            ' Only laps under the listed track statuses that are not pit, in or out laps are read;
            ' the value must also be above zero.
            sqlWhereClause &= " AND (LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Green) &
                " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Yellow) &
                " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Checkered) &
                " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.VirtualSafetyCar) &
                ") AND (LapTable.Pit = 0 AND LapTable.InLap = 0 AND LapTable.OutLap = 0)"

            ' Asks for at most newTotalWindowSize rows, newest lap first, returning the ID and
            ' value columns as Integer and Double.
            Dim selectMessage As New DB_SubmitSelectMessage(
                    myClientID,
                    guidTrans,
                    myTableName,
                    {myIdColumnName, myValueColumnName},
                    {GetType(Integer), GetType(Double)},
                    sqlWhereClause & " AND " + myValueColumnName.ToString() & " > 0",
                    Me,
                    newTotalWindowSize,
                    "LapNumber DESC",
                    sqlParameterList)

            myTransactionIDList.Add(guidTrans)

            myDbInbox.SubmitSelectStatement(Me, selectMessage)

            ' Returns before the average is recomputed; ReceiveData raises AverageUpdateRequired
            ' when the result arrives.
            myWaitingForDatabase = True
            myBestWindowSize = newBestWindowSize
            myTotalWindowSize = newTotalWindowSize

            Return
        End If

        ' Reached after the shrink or rebuild paths; the average is recomputed from the best list
        ' and reported.
        myTotalWindowSize = newTotalWindowSize
        CalculateXBestLapsAverage(myList)

        RaiseEvent AverageUpdateRequired(myComponentName, Average)
    End Sub

    Public Overrides Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean
        ' A failed read (also one that finds no rows) counts as an empty result, so the held laps
        ' alone are merged and the wait ends.
        Dim lIDs As IList = If(message.IsSuccessful, message.DataStruct(0), New List(Of Integer))
        Dim lValues As IList = If(message.IsSuccessful, message.DataStruct(1), New List(Of Double))

        Dim tempList As List(Of Double)

        ' Held laps whose ID is already in the result are dropped so they are not counted twice.
        For i As Integer = myDatabaseHoldingList.Count - 1 To 0 Step -1
            For j As Integer = 0 To lIDs.Count - 1
                If lIDs(j) = myDatabaseHoldingList(i).ItemID Then
                    myDatabaseHoldingList.RemoveAt(i)
                    Exit For
                End If
            Next
        Next

        myDatabaseHoldingList.Sort(New MovingAvgSort)

        'Going to allow all data from database to now be entered into the moving average.
        For i As Integer = lValues.Count - 1 To 0 Step -1
            myQueue.Enqueue(lValues(i))
        Next

        For Each dataItem In myDatabaseHoldingList
            myQueue.Enqueue(dataItem.ItemValue)
        Next

        ' Trims from the front if results plus held laps exceed the window; no removal from the
        ' best list is needed because it is rebuilt afterwards.
        While (myQueue.Count > myTotalWindowSize)
            If myQueue.Count > 0 Then
                myQueue.Dequeue()
            End If
        End While

        tempList = myQueue.ToList
        tempList.Sort()
        If (Me.Direction = Global.System.ComponentModel.ListSortDirection.Descending) Then tempList.Reverse

        myList.Clear()

        For ind As Integer = 0 To myBestWindowSize - 1
            If ind < tempList.Count Then
                myList.Add(tempList.Item(ind))
            End If
        Next

        CalculateXBestLapsAverage(myList)

        ' Clearing the flag lets UpdateMovingLaptimeAverage use the queue again instead of parking
        ' laps.
        myWaitingForDatabase = False
        RaiseEvent AverageUpdateRequired(myComponentName, Average)

        Return True
    End Function

End Class
