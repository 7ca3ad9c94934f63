Imports BeldeVel.Core.NETStandard.Helpers

''' <summary>
''' Keeps the myNumberOfBestItemsToKeep best values seen for a subject, best first by Direction. The
''' last element of myXBestItems is therefore the worst value kept.
''' </summary>
Public Class XBestAverage
    Inherits AbstractBaseAverge(Of Integer)
    Public myXBestItems As New List(Of Double) 'Is now arranged how should be, i.e if fastest first will be in ascending order.  If slowest first will be in descending order.
    ''' <summary>
    ''' Records the value most recently pushed out of the kept list.
    ''' </summary>
    Private myLastRemovedItem As Double = Double.MinValue
    Private myQuantityFunctionEvaluator As BaseFunctionEvaluator = Nothing

    Private myXBestItemsSample As New Meta.Numerics.Statistics.Sample

    Private myNumberOfBestItemsToKeep As Integer

    Private myBlockInLap As Boolean
    Private myBlockOutLap As Boolean

    Public Event AverageUpdateRequired(componentName As String, newAverage As Double, worstValue As Double)

    Public Sub New(
            aComponentName As String,
            aXBestItems As Integer,
            anIdColumnName As String,
            aValueColumnName As String,
            aTableName As String,
            aSubjectId As String(),
            aSubjectIdColumn As String(),
            aDbInbox As SelectResultInbox,
            aDirection As ComponentModel.ListSortDirection,
            aBlockInLap As Boolean,
            aBlockOutLap As Boolean)

        MyBase.New(aComponentName,
                    anIdColumnName,
                    aValueColumnName,
                    aTableName,
                    aSubjectId,
                    aSubjectIdColumn,
                    aDbInbox,
                    aDirection)

        myNumberOfBestItemsToKeep = aXBestItems
        myBlockInLap = aBlockInLap
        myBlockOutLap = aBlockOutLap
    End Sub

    Public Overrides Sub Reset()
        MyBase.Reset()

        myXBestItems.Clear()
        myXBestItemsSample.Clear()
    End Sub

    Public ReadOnly Property NumberOfItemsInCalculation As Integer
        Get
            Return myXBestItemsSample.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, so callers see later changes.
    ''' </summary>
    Public ReadOnly Property BestXList As List(Of Double)
        Get
            Return myXBestItems
        End Get
    End Property

    ''' <summary>
    ''' Worst kept value, or -1 when nothing is kept.
    ''' </summary>
    Public Function GetLastItemInCollection() As Double
        If myXBestItems.Count > 0 Then
            Return myXBestItems(myXBestItems.Count - 1)
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Returns the new Average when the lap changed the kept set. Otherwise it returns
    ''' Double.MaxValue, which covers a held lap, a lap no better than the worst kept, or a count of
    ''' zero or less.
    ''' </summary>
    Public Function UpdateXBestAverage(
            anID As Integer,
            aValue As Double) As Double

        ' Full list: a lap replaces the worst kept value only if it is strictly better. Ties
        ' change nothing.
        If myNumberOfBestItemsToKeep > 0 AndAlso
               Not myXBestItems.Count < myNumberOfBestItemsToKeep And
               Not myWaitingForDatabase Then
            'We know that we have a 10 best lap times and that our worst bests has 9 laps in it already.
            'So if our last lap is faster or the same as our 10th best lap...
            'Then we only need to worry about the 9 lap case...
            If (Direction = ComponentModel.ListSortDirection.Ascending AndAlso aValue < myXBestItems(myXBestItems.Count - 1)) OrElse
               (Direction = ComponentModel.ListSortDirection.Descending AndAlso aValue > myXBestItems(myXBestItems.Count - 1)) Then

                'we know our new best value is lower than the value of the last element in our collection...So remove this element.
                myXBestItemsSample.Remove(myXBestItems(myXBestItems.Count - 1))

                myLastRemovedItem = myXBestItems(myXBestItems.Count - 1)
                myXBestItems.RemoveAt(myXBestItems.Count - 1)

                'Then update with the faster one and recalculate average x best.
                myXBestItems.Add(aValue)
                myXBestItemsSample.Add(aValue)

                ' The list is re-sorted best first after every insert, which keeps the worst value
                ' last.
                myXBestItems.Sort()

                If Direction = ComponentModel.ListSortDirection.Descending Then myXBestItems.Reverse()

                CalculateXBestLapsAverage(myXBestItemsSample)

                Return Average
            End If
        ElseIf myNumberOfBestItemsToKeep > 0 AndAlso Not myWaitingForDatabase Then
            'If here, then we have a 10 best lap times but we do not have 10 laps in our 10 best list yet.
            'So we just add the current item to our list and then sort.
            myXBestItems.Add(aValue)
            myXBestItemsSample.Add(aValue)

            myXBestItems.Sort()

            If Direction = ComponentModel.ListSortDirection.Descending Then myXBestItems.Reverse()

            CalculateXBestLapsAverage(myXBestItemsSample)

            Return Average
        ElseIf myNumberOfBestItemsToKeep > 0 AndAlso myWaitingForDatabase Then
            'If here, then we have are waiting for a database call to get the 10 best lap times.
            'But we already have a lap. Need to hold that so that we may add it to the list when information returns from database.
            Dim cleanValue As XBestItemStructure(Of Integer)

            cleanValue = New XBestItemStructure(Of Integer)()

            cleanValue.ItemID = anID
            cleanValue.ItemValue = aValue

            'The information is added to a list so that we check if it is better.
            myDatabaseHoldingList.Add(cleanValue)

            'Just return a high value so that nothing knows about the update, the calculation will be done later.
            'When the database result is received it will process this data.
            Return Double.MaxValue
        End If

        Return Double.MaxValue
    End Function

    Public Sub UpdateNumberOfBestLapsToKeep(newNumber As Integer)
        'If the number is less than our current number to keep then we don't need to get new information from the database,
        'If it is bigger we do.
        If newNumber < myNumberOfBestItemsToKeep Then
            'Reducing the number to keep, do not need new information just remove the worst items from the sample.
            For i As Integer = 0 To myXBestItems.Count - newNumber - 1
                ' Drops the worst value Count - newNumber times. For example, 10 kept and
                ' newNumber 7 removes three. If fewer than newNumber are kept, nothing is removed.
                myXBestItemsSample.Remove(myXBestItems(myXBestItems.Count - 1))

                myLastRemovedItem = myXBestItems(myXBestItems.Count - 1)
                myXBestItems.RemoveAt(myXBestItems.Count - 1)
            Next

            myNumberOfBestItemsToKeep = newNumber
            CalculateXBestLapsAverage(myXBestItemsSample)
            RaiseEvent AverageUpdateRequired(myComponentName, Average, WorstValue)
        ElseIf newNumber <> myNumberOfBestItemsToKeep Then
            'Increasing the number to keep, need new information from database.
            If myNumberOfBestItemsToKeep > 0 Then CreateDatabaseRead(newNumber)
            ' ReceiveData trims to myNumberOfBestItemsToKeep, so this must hold the new count by
            ' the time the result is handled. When the old count was 0, no read is made.
            myNumberOfBestItemsToKeep = newNumber
        End If
    End Sub

    ''' <summary>
    ''' Values strictly below aBestLap are discarded from both held and kept laps. The comparison
    ''' ignores Direction.
    ''' </summary>
    Public Sub RemoveLapsFasterThanBest(aBestLap As Double)
        Dim numberRemoved As Integer = 0

        For i As Integer = myDatabaseHoldingList.Count - 1 To 0 Step -1
            If myDatabaseHoldingList(i).ItemValue < aBestLap Then
                myDatabaseHoldingList.RemoveAt(i)
            End If
        Next

        For i As Integer = myXBestItems.Count - 1 To 0 Step -1
            If myXBestItems(i) < aBestLap Then
                numberRemoved = numberRemoved + 1
                myXBestItems.RemoveAt(i)
            End If
        Next

        If numberRemoved > 0 Then
            ' A reload refills the gaps and rebuilds the sample, which this loop does not touch.
            CreateDatabaseRead(myNumberOfBestItemsToKeep)
        End If
    End Sub

    Public Sub RefreshCalculation()
        CreateDatabaseRead(myNumberOfBestItemsToKeep)
    End Sub

    ''' <summary>
    ''' aNumberOfLaps limits the rows returned. The kept list is emptied at once, but the sample
    ''' keeps its old values until the result arrives.
    ''' </summary>
    Private Sub CreateDatabaseRead(aNumberOfLaps As Integer)

        If myWaitingForDatabase Then
            'Must cancel messages already sent as the window size will increase.
            For Each guid In myTransactionIDList
                'Want to clear messages from the input queue.
                'If they are empty then it will just be ignored.
                myDbInbox.CancelSelectSubmissionMessage(guid)
            Next

            myTransactionIDList.Clear()
        End If

        myXBestItems.Clear()

        Dim guidTrans As Guid = Guid.NewGuid()
        Dim sqlWhereClause As String = ""
        Dim sqlParameterList As List(Of GenericParameter) = New List(Of GenericParameter)

        ' Subject columns and values are paired by index, and there must be at least one of each.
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

        ' Only laps with one of these TrackStatus codes are read.
        sqlWhereClause &= " AND (LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Green) &
            " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Yellow) &
            " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.Checkered) &
            " OR LapTable.TrackStatus = " & CInt(Definitions.Enums.eTrackStatus.VirtualSafetyCar) &
            ")"

        'Would like to get rid of first laps.  These are sometime the fastest laps and shouldn't be counted.
        sqlWhereClause &= " AND LapTable.LapNumber > 1"

        If myBlockInLap Then sqlWhereClause &= " AND LapTable.InLap = 0"
        If myBlockOutLap Then sqlWhereClause &= " AND LapTable.OutLap = 0"
        ' Pit laps are excluded whenever in laps or out laps are blocked.
        If myBlockInLap OrElse myBlockOutLap Then sqlWhereClause &= " AND LapTable.Pit = 0"

        ' Rows are ordered by value in Direction, so the limit returns the best laps.
        Dim selectMessage As New DB_SubmitSelectMessage(
            myClientID,
            guidTrans,
            myTableName,
            {myIdColumnName, myValueColumnName},
            {GetType(Integer), GetType(Double)},
            sqlWhereClause & " AND " + myValueColumnName.ToString() & " > 0",
            Me,
            aNumberOfLaps,
            myValueColumnName + " " & IIf(Direction = Global.System.ComponentModel.ListSortDirection.Ascending, "ASC", "DESC"),
            sqlParameterList)

        myTransactionIDList.Add(guidTrans)

        myDbInbox.SubmitSelectStatement(Me, selectMessage)

        myWaitingForDatabase = True
    End Sub

    ''' <summary>
    ''' Always returns True.
    ''' </summary>
    Public Overrides Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean
        ' On failure the wait ends and the held laps alone are merged into the kept list.

        ' A result that arrives when no read is pending and nothing is held is ignored.
        If Not myWaitingForDatabase AndAlso myDatabaseHoldingList.Count = 0 Then
            Return True
        End If

        'Now if the new value in the list is better than the currently stored value then
        'add that from the database with the better value.
        'This way we should always get the most up to date first laps in our best X.
        If message.IsSuccessful Then
            For i As Integer = myDatabaseHoldingList.Count - 1 To 0 Step -1
                ' Held laps already in the result are dropped, so each lap is counted once.
                For j As Integer = 0 To message.DataStruct(0).Count - 1
                    If message.DataStruct(0)(j) = myDatabaseHoldingList(i).ItemID Then
                        myDatabaseHoldingList.RemoveAt(i)
                        Exit For
                    End If
                Next
            Next
        End If

        myXBestItems.Clear()
        If message.IsSuccessful Then myXBestItems.AddRange(message.DataStruct(1))

        For i As Integer = 0 To myDatabaseHoldingList.Count - 1
            myXBestItems.Add(myDatabaseHoldingList(i).ItemValue)
        Next

        myDatabaseHoldingList.Clear()

        myXBestItems.Sort()
        If Direction = Global.System.ComponentModel.ListSortDirection.Descending Then myXBestItems.Reverse()

        ' The merged list is cut back to the requested count by dropping the worst values.
        While (myXBestItems.Count > myNumberOfBestItemsToKeep)
            If myXBestItems.Count > 0 Then
                myLastRemovedItem = myXBestItems(myXBestItems.Count - 1)
                myXBestItems.RemoveAt(myXBestItems.Count - 1)
            End If
        End While

        myXBestItemsSample.Clear()
        ' The sample is rebuilt from the trimmed list so that it matches myXBestItems.
        myXBestItemsSample.Add(myXBestItems)

        myWaitingForDatabase = False

        FinishXBestLaps()

        Return True
    End Function

    Private Sub FinishXBestLaps()
        CalculateXBestLapsAverage(myXBestItemsSample)

        RaiseEvent AverageUpdateRequired(myComponentName, Average, WorstValue)
    End Sub

    ''' <summary>
    ''' Below the requested count this returns Double.MaxValue without calling SetAverage, so
    ''' Average keeps its previous value. Example: Ascending, 89.5, 89.8, 90.1 with 3 requested
    ''' gives a mean of 89.8 and a worst value of 90.1.
    ''' </summary>
    Protected Overrides Function CalculateXBestLapsAverage(aSample As Meta.Numerics.Statistics.Sample) As Double
        If aSample.Count < myNumberOfBestItemsToKeep Then
            Return Double.MaxValue
        Else
            Dim tempMean As Double = aSample.Mean
            Dim worstValue As Double

            If Direction = Global.System.ComponentModel.ListSortDirection.Ascending Then
                worstValue = aSample.Max()
            Else
                worstValue = aSample.Min()
            End If

            SetAverage(tempMean, worstValue)

            Return tempMean
        End If
    End Function

    Public Overrides Function ToString() As String
        Dim tempString As String

        tempString = ""
        tempString = tempString & "===============" & myComponentName & "===============" & vbNewLine
        tempString = tempString & "Average: " & Average & vbNewLine
        tempString = tempString & "Num Items (Requested): " & myNumberOfBestItemsToKeep & vbNewLine
        tempString = tempString & "Num Items (Actual): " & NumberOfItemsInCalculation & vbNewLine

        For Each lapTime In myXBestItems
            tempString = tempString & lapTime.ToString("0.000") & " "
        Next

        tempString = tempString & vbNewLine
        tempString = tempString & "==============================================" & vbNewLine & vbNewLine

        Return tempString
    End Function

End Class
