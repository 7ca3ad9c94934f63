Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.ReportGeneration
Imports Meta.Numerics.Extended
Imports Meta.Numerics.Statistics


''' <summary>
''' Extends the abstract class known as <see cref="AbstractBaseAvergeMC"/> to find and calculate 
'''the average for the X fastest or slowest items selected in a data set
''' </summary>
Public Class XBestAverageMC
    Inherits AbstractBaseAvergeMC(Of Integer)
#Region " Properties and Member Variables "

    ''' <summary>
    ''' myXBestItems and myXBestItemsSample are meant to hold the same values; adds and
    ''' evictions touch both, and ReceiveData rebuilds the Sample from the list.
    ''' </summary>
    Public myXBestItems As New List(Of Double)
    Private myLastRemovedItem As Double = Double.MinValue
    Dim myQuantityFunctionEvaluator As BaseFunctionEvaluator = Nothing

    ''' <summary>
    ''' A Sample object containing all items which are considered the X best
    ''' </summary>
    Private myXBestItemsSample As New Sample

    ''' <summary>
    ''' Number of items to consider as a "Best"
    ''' </summary>
    Private myNumberOfBestItemsToKeep As Integer

#Region " Events "
    ''' <summary>
    ''' Occurs when a new average is calculated
    ''' </summary>
    Public Event AverageUpdateRequired(componentName As String, newAverage As Double)
#End Region

    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Sort sequence for the data.  Ascending being fastest to slowest.
    ''' </summary>
    Private myDirection As ComponentModel.ListSortDirection = ComponentModel.ListSortDirection.Ascending

#End Region

#Region " New Functions "

    Public Sub New(aFunctionName As String, aParamManager As ParameterManager, anAliasDictionary As Dictionary(Of String, String()), aDBContainer As ReportDatabaseClassContainer, aDirection As ComponentModel.ListSortDirection)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)
        myDirection = aDirection
        Dim myParameter = myParameterManager.GetParameterByIndex(1)

        ' Parameter 1 supplies N: an expression supplies it later through its evaluator's
        ' ready event, while an alias fixes it once here.
        If TypeOf (myParameter) Is ExpressionParameter Then
            Dim myExpressionParameter As ExpressionParameter = myParameter
            myQuantityFunctionEvaluator = myExpressionParameter.FunctionEvaluator
            AddHandler myQuantityFunctionEvaluator.EvaluatorReadyChanged, AddressOf Me.HandleQuantityFunctionEvaluatorChanged
        ElseIf TypeOf (myParameter) Is AliasParameter Then
            Dim myAliasParameter As AliasParameter = myParameter
            Dim aliasString As String = myAliasParameter.AliasValue
            Dim aliasResult As String() = Nothing
            If anAliasDictionary.TryGetValue(aliasString, aliasResult) AndAlso aliasResult IsNot Nothing AndAlso aliasResult.Count > 0 Then
                myNumberOfBestItemsToKeep = CInt(aliasResult(0))
            End If
        End If
    End Sub

    Public Overrides Sub Reset()
        MyBase.Reset()
        myXBestItems.Clear()
        myXBestItemsSample.Clear()
    End Sub

    ''' <summary>
    ''' Returns the number of items considered part of the average
    ''' </summary>
    Public ReadOnly Property NumberOfItemsInCalculation() As Integer
        Get
            Return myXBestItemsSample.Count
        End Get
    End Property

    Public ReadOnly Property BestXList As List(Of Double)
        Get
            Return myXBestItems
        End Get
    End Property

#End Region

#Region " Add Functions "

    ''' <summary>
    ''' Gives the worst kept value, or -1 when nothing is held.
    ''' </summary>
    Public Function GetLastItemInCollection() As Double
        If myXBestItems.Count > 0 Then
            Return myXBestItems(myXBestItems.Count - 1)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns the new average, or Double.MaxValue when the value did not enter, was queued,
    ''' fewer than N values are held, or N is not positive.
    ''' </summary>
    Public Function UpdateXBestAverage(anID As Integer, aValue As Double) As Double
        ' This block deals with removing the last best value and replacing it with the new best valu.  Used when we've processed the initial
        ' data intake and we have an accurate count on our "Best Values"
        If myNumberOfBestItemsToKeep > 0 AndAlso myXBestItems.Count >= myNumberOfBestItemsToKeep And Not myWaitingForDatabase Then
            ' When the list is full, a value enters only if it beats the worst kept value (the
            ' last element), which is then evicted; ties do not enter. Example: N=3, kept 80,
            ' 81, 83, new 82 gives 80, 81, 82 with average 81.
            If (aValue < myXBestItems(myXBestItems.Count - 1) AndAlso myDirection = ComponentModel.ListSortDirection.Ascending) OrElse (aValue > myXBestItems(myXBestItems.Count - 1) AndAlso myDirection = ComponentModel.ListSortDirection.Descending) Then
                myXBestItemsSample.Remove(myXBestItems(myXBestItems.Count - 1))
                myLastRemovedItem = myXBestItems(myXBestItems.Count - 1)
                myXBestItems.RemoveAt(myXBestItems.Count - 1)
                myXBestItems.Add(aValue)
                myXBestItemsSample.Add(aValue)
                ' Sorting and then reversing for descending keeps the best first either way,
                ' so Count - 1 is always the worst kept value.
                myXBestItems.Sort()
                If myDirection = ComponentModel.ListSortDirection.Descending Then
                    myXBestItems.Reverse()
                End If
                myAverage = CalculateXBestLapsAverage(myXBestItemsSample)
                Return myAverage
            End If
            Return Double.MaxValue
        ElseIf myNumberOfBestItemsToKeep > 0 AndAlso Not myWaitingForDatabase Then
            ' Need to add a new item to the list because we haven't reached our max number of best items to keep (not waiting for database).
            ' this is typically after we have processed the database info and we're now viewing items as they come in.

            myXBestItems.Add(aValue)
            ' Below N every value is kept, and CalculateXBestLapsAverage yields
            ' Double.MaxValue until N values exist.
            myXBestItemsSample.Add(aValue)
            myXBestItems.Sort()
            If myDirection = ComponentModel.ListSortDirection.Descending Then
                myXBestItems.Reverse()
            End If
            myAverage = CalculateXBestLapsAverage(myXBestItemsSample)
            Return myAverage
        ElseIf myNumberOfBestItemsToKeep > 0 AndAlso myWaitingForDatabase Then
            ' We are waiting for a database read to be complete.  Add this value to a queue to be processed when the data arrives.

            Dim newItem As XBestItemStructure(Of Integer) = Nothing
            newItem.ItemID = anID
            newItem.ItemValue = aValue
            myDatabaseHoldingList.Add(newItem)
            Return Double.MaxValue
        End If
        Return Double.MaxValue
    End Function

    ''' <summary>
    ''' Shrinking trims the worst values locally and announces the average without a read.
    ''' Growing needs laps that are not held, so it requests N from the database again.
    ''' </summary>
    Public Sub UpdateNumberOfBestLapsToKeep(ByVal newNumber As Integer)
        If newNumber < myNumberOfBestItemsToKeep Then
            ' If the newCount is smaller than the existing count, then remove the excess laps from the
            ' Sample and the LapHistory
            For index As Integer = 0 To (myXBestItems.Count - newNumber) - 1
                myXBestItemsSample.Remove(myXBestItems(myXBestItems.Count - 1))
                myLastRemovedItem = myXBestItems(myXBestItems.Count - 1)
                myXBestItems.RemoveAt(myXBestItems.Count - 1)
            Next

            myNumberOfBestItemsToKeep = newNumber
            Dim newAverage = CalculateXBestLapsAverage(myXBestItemsSample)
            ' The previous average is kept when fewer than N values remain or the mean is not
            ' positive, and the event fires either way.
            If newAverage < Double.MaxValue And newAverage > 0 Then
                myAverage = newAverage
            End If
            RaiseEvent AverageUpdateRequired(myComponentName, myAverage)

        ElseIf newNumber <> myNumberOfBestItemsToKeep Then
            ' Only need to call the create database read if we are watching for at least one lap, otherwise, there is 
            ' no real need to call this routine.
            If myNumberOfBestItemsToKeep > 0 Then
                CreateDatabaseRead(newNumber)
            End If

            myNumberOfBestItemsToKeep = newNumber
        End If
    End Sub

    ''' <summary>
    ''' Laps below the new best leave the queue and the kept list. If any kept lap went, the
    ''' list is refilled from the database to get N valid laps again.
    ''' </summary>
    Public Sub RemoveLapsFasterThanBest(aBestLap As Double)
        Dim nbrFound As Integer = 0
        For i As Integer = myDatabaseHoldingList.Count - 1 To 0 Step -1
            If myDatabaseHoldingList(i).ItemValue < aBestLap Then
                myDatabaseHoldingList.RemoveAt(i)
            End If
        Next
        For i As Integer = myXBestItems.Count - 1 To 0 Step -1
            If myXBestItems(i) < aBestLap Then
                nbrFound += 1
                myXBestItems.RemoveAt(i)
            End If
        Next

        If nbrFound > 0 Then
            CreateDatabaseRead(myNumberOfBestItemsToKeep)
        End If
    End Sub

    Public Sub RefreshCalculation()
        CreateDatabaseRead(myNumberOfBestItemsToKeep)
    End Sub

    ''' <summary>
    ''' Pending reads are cancelled before a new one starts. The kept list is emptied and
    ''' ReceiveData refills it.
    ''' </summary>
    Private Sub CreateDatabaseRead(ByVal aNumberOfLaps As Integer)
        If myWaitingForDatabase Then
            For Each transactionID In myTransactionIDList
                myDbInbox.CancelSelectSubmissionMessage(transactionID)
            Next
            myTransactionIDList.Clear()
        End If

        myXBestItems.Clear()

        Dim newTransactionID = Guid.NewGuid()
        Dim whereClause As String = ""
        Dim quotedValForWhereClause As List(Of GenericParameter) = New List(Of GenericParameter)
        ' Every subject column but the last is followed by AND, and the last is appended on
        ' its own, so there must be at least one column and a matching id for each. Ids are
        ' passed as named parameters with random aliases.
        For index As Integer = 0 To mySubjectIdColumn.Count - 2
            Dim aliasStr = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
            Dim quotedVal As String = mySubjectId(index).ToString
            quotedValForWhereClause.Add(New GenericParameter(aliasStr, quotedVal))
            whereClause &= mySubjectIdColumn(index).ToString & "=" & aliasStr & " AND "
        Next
        Dim aliasStr2 = "@a" & RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next
        Dim quotedVal2 As String = mySubjectId(mySubjectIdColumn.Count - 1).ToString
        quotedValForWhereClause.Add(New GenericParameter(aliasStr2, quotedVal2))
        whereClause &= mySubjectIdColumn(mySubjectIdColumn.Count - 1).ToString & "=" & aliasStr2

        ''' Add Valid Laps filter to give X Best of the selection
        whereClause &= " AND (LapTable.TrackStatus = " & Definitions.Enums.eTrackStatus.Green &
                             " OR LapTable.TrackStatus = " & Definitions.Enums.eTrackStatus.Yellow &
                             " OR LapTable.TrackStatus = " & Definitions.Enums.eTrackStatus.Yellow &
                             " OR LapTable.TrackStatus = " & Definitions.Enums.eTrackStatus.RedNotStopped & ")" &
                             " AND (LapTable.Pit = 0 AND LapTable.InLap = 0 AND LapTable.OutLap = 0) AND LapTable.LapNumber > 1"

        Dim selectMessage As New DB_SubmitSelectMessage(myClientID, newTransactionID, myTableName, {myIdColumnName, myValueColumnName}, {GetType(Integer), GetType(Double)}, whereClause &
                                                        " AND " & myValueColumnName.ToString & " > 0", Me, aNumberOfLaps, myValueColumnName, quotedValForWhereClause)
        myTransactionIDList.Add(newTransactionID)
        myDbInbox.SubmitSelectStatement(Me, selectMessage)

        ' Set after submitting, so new values from UpdateXBestAverage queue until the result
        ' arrives.
        myWaitingForDatabase = True
    End Sub

    ''' <summary>
    ''' A failed read (also one that finds no rows) merges the queued values alone into the
    ''' kept list. The result is True on every path.
    ''' </summary>
    Public Overrides Function ReceiveData(message As DB_SelectStatementResultMessage) As Boolean
        If myWaitingForDatabase OrElse myDatabaseHoldingList.Count > 0 Then
            ' remove any laps in the holding list that appear in the database results.
            ' Also need to remove them from the myXBestItems list, but we can do that 
            ' if we just add all of the database results and then add in the local holding
            ' list results.
            If message.IsSuccessful Then
                For i As Integer = myDatabaseHoldingList.Count - 1 To 0 Step -1
                    ' DataStruct(0) holds ids and DataStruct(1) values, in the order of the
                    ' selected columns. Queued laps already in the result are removed so that they
                    ' are not counted twice.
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
            ' add all of the results in the holding list.
            For i As Integer = 0 To myDatabaseHoldingList.Count - 1
                myXBestItems.Add(myDatabaseHoldingList(i).ItemValue)
            Next
            myDatabaseHoldingList.Clear()
            myXBestItems.Sort()
            If myDirection = ComponentModel.ListSortDirection.Descending Then
                myXBestItems.Reverse()
            End If


            ' it is possible to read in more than the count of the best laps that we need to keep.
            ' if we land in that situation, make sure that we trim the list to match the number of best
            ' items we need to keep.
            While myXBestItems.Count > myNumberOfBestItemsToKeep
                If myXBestItems.Count > 0 Then
                    myLastRemovedItem = myXBestItems(myXBestItems.Count - 1)
                    myXBestItems.RemoveAt(myXBestItems.Count - 1)
                End If
            End While

            ' Link the Sample object to the dataset so that we can add to it and calculate the correct average.
            myXBestItemsSample.Clear()
            ' The Sample is rebuilt from the trimmed list so that the average uses exactly the
            ' kept values.
            myXBestItemsSample.Add(myXBestItems)

            ' Indicate that we are no longer waiting on the database read
            myWaitingForDatabase = False
            FinishXBestLaps()

            Return True
        End If
        Return True
    End Function

    Protected Overrides Function CalculateXBestLapsAverage(ByVal aSample As Sample) As Double
        ' Never returns a partial mean: with N=5 and 3 values the result is Double.MaxValue.
        Return If(aSample.Count = 0 OrElse aSample.Count < myNumberOfBestItemsToKeep, Double.MaxValue, aSample.Mean)
    End Function

    Private Sub FinishXBestLaps()
        Dim newAverage = CalculateXBestLapsAverage(myXBestItemsSample)
        If newAverage < Double.MaxValue And newAverage > 0 Then
            myAverage = newAverage
        End If

        ' Now fire the custom event telling everyone we have new averages
        RaiseEvent AverageUpdateRequired(myComponentName, myAverage)
    End Sub

#End Region

    Protected Overrides Sub HandleEvaluatorReadyChanged()
        If myFunctionEvaluator.EvaluatorReady Then

            ' It doesn't matter that we will call this routine twice on startup or refresh, since the first initialization is
            ' required to determine the correct "best values to keep", the second initialization must be done after we have 
            ' this information.  We don't know when the "best values to keep" or the "function evaluator" will be initialized
            ' first, so we need to add the initialization routine to the ready changed event.  This is called only once for each
            ' event that is ready to initialzie.  If we call this routine once, then we need to call it a second time as a result
            ' of the second setting being ready to initialize.
            If myQuantityFunctionEvaluator Is Nothing OrElse myQuantityFunctionEvaluator.EvaluatorReady Then
                myXBestItems.Clear()
                myXBestItemsSample.Clear()
                myDatabaseHoldingList.Clear()

                myFunctionEvaluator.NumberOfElements()
                For index = 0 To myFunctionEvaluator.NumberOfElements - 1
                    Dim currElement = myFunctionEvaluator.GetElementByIndex(index)
                    If currElement IsNot Nothing Then
                        If currElement.Empty = False Then
                            ' The element position plus 1 serves as the lap id.
                            UpdateXBestAverage(index + 1, CDbl(currElement.ScalarValue))
                        End If
                    End If
                Next
                RaiseEvaluatorReadyChanged()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the value of the EvaluatorReady property on the Function Evaluator.
    ''' </summary>
    Public Overrides ReadOnly Property EvaluatorReady As Boolean
        Get
            ' With a quantity evaluator, both evaluators must be ready.
            If myQuantityFunctionEvaluator IsNot Nothing Then
                Return myFunctionEvaluator.EvaluatorReady And myQuantityFunctionEvaluator.EvaluatorReady
            Else
                Return myFunctionEvaluator.EvaluatorReady
            End If
        End Get
    End Property

    Private Sub HandleQuantityFunctionEvaluatorChanged()
        ' N comes from the first quantity element. Values between 0 and 0.5 become 1, so a
        ' small positive quantity still keeps one lap. Otherwise CInt rounds, for example 2.7
        ' to 3 and 2.5 to 2.
        If myQuantityFunctionEvaluator.EvaluatorReady AndAlso myQuantityFunctionEvaluator.NumberOfElements > 0 Then
            Dim tempCount As Double = CDbl(myQuantityFunctionEvaluator.GetElementByIndex(0).ScalarValue)
            If tempCount > 0 AndAlso tempCount < 0.5 Then
                myNumberOfBestItemsToKeep = 1
            Else
                myNumberOfBestItemsToKeep = CInt(tempCount)
            End If
            ' Reloads only when the value evaluator is also ready; otherwise
            ' HandleEvaluatorReadyChanged reloads once it is.
            If myFunctionEvaluator.EvaluatorReady Then
                myXBestItems.Clear()
                myXBestItemsSample.Clear()
                myDatabaseHoldingList.Clear()

                myFunctionEvaluator.NumberOfElements()
                For index = 0 To myFunctionEvaluator.NumberOfElements - 1
                    Dim currElement = myFunctionEvaluator.GetElementByIndex(index)
                    If currElement IsNot Nothing Then
                        If currElement.Empty = False Then
                            UpdateXBestAverage(index + 1, CDbl(currElement.ScalarValue))
                        End If
                    End If
                Next
                RaiseEvaluatorReadyChanged()
            End If
        End If
    End Sub

    Public Overrides Async Function InitializeEvaluator() As Task
        Await Task.WhenAll(MyBase.InitializeEvaluator(), If(myQuantityFunctionEvaluator IsNot Nothing, myQuantityFunctionEvaluator.InitializeEvaluator(), Task.CompletedTask))
    End Function

End Class
