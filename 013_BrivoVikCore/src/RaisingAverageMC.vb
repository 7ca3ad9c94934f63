' Computes a cumulative average over values ordered by size, so that plot point k is the mean of
' the first k values in the sort order. Every incoming item is stored in an all-items list. Only
' items that pass the enabled X filter (on the id) and Y filter (on the value) enter the sorted
' list that drives the points. AddNewItem inserts one item and recomputes the points only from
' that item's sorted position onward. Changing a limit or a filter switch rebuilds every point
' through UpdateFilteredResults and pushes them to the series. Items that arrive while a database
' read is pending go to the base holding list instead.
Imports OxyPlot
Imports OxyPlot.Axes

Public Class RaisingAverageMC
    Inherits BaseMathSeriesMC

#Region " Internal Functions "
    ''' <summary>
    ''' Orders items by ItemValue alone. Descending swaps the arguments so larger values come first.
    ''' Items with equal values compare as equal, and List.Sort is unstable, so their relative order
    ''' is not fixed.
    ''' </summary>
    Private Class RaisingAverageSorter
        Implements IComparer(Of BaseMathSeriesMC.RaisingAverageItem)

        Private myDirection As ComponentModel.ListSortDirection

        Public Sub New(aDirection As ComponentModel.ListSortDirection)
            myDirection = aDirection
        End Sub
        Public Function Compare(x As BaseMathSeriesMC.RaisingAverageItem, y As BaseMathSeriesMC.RaisingAverageItem) As Integer Implements IComparer(Of BaseMathSeriesMC.RaisingAverageItem).Compare
            Dim retval As Integer
            If myDirection = ComponentModel.ListSortDirection.Ascending Then
                retval = x.ItemValue.CompareTo(y.ItemValue)
            Else
                retval = y.ItemValue.CompareTo(x.ItemValue)
            End If
            Return retval
        End Function
    End Class
#End Region

#Region " Properties and Member Variables "
    ''' <summary>
    ''' Read each time a sort is built. Setting Direction does not re-sort anything; the new order
    ''' takes effect at the next AddNewItem, filter rebuild or RemoveLapsFasterThanBest.
    ''' </summary>
    Protected myDirection As ComponentModel.ListSortDirection

    ''' <summary>
    ''' Holds every accepted item, including ones the filters reject, so that relaxing a filter
    ''' later can bring them back.
    ''' </summary>
    Private myListOfAllItems As New List(Of RaisingAverageItem)
    ''' <summary>
    ''' Holds only the items that pass the filters, in sort order. Position i matches point i in
    ''' myListOfPostProcessedValues.
    ''' </summary>
    Private mySortedListOfItems As New List(Of RaisingAverageItem)

    Public Property Direction As ComponentModel.ListSortDirection
        Get
            Return myDirection
        End Get
        Set(ByVal value As ComponentModel.ListSortDirection)
            myDirection = value
        End Set
    End Property

    Private myXUpperLimit As Double = 10000
    ''' <summary>
    ''' Gets or sets the X Upper Limit.
    ''' </summary>
    Public Property XUpperLimit As Double
        Get
            Return myXUpperLimit
        End Get
        Set(ByVal value As Double)
            ' The limit is compared against ItemID. A rebuild runs only when the value actually
            ' changes and the X filter is on.
            If value <> myXUpperLimit Then
                myXUpperLimit = value
                If myXFilterEnabled Then
                    UpdateFilteredResults()
                End If
            End If
        End Set
    End Property

    Private myXLowerLimit As Double = 1
    Public Property XLowerLimit As Double
        Get
            Return myXLowerLimit
        End Get
        Set(ByVal value As Double)
            If value <> myXLowerLimit Then
                myXLowerLimit = value
                If myXFilterEnabled Then
                    UpdateFilteredResults()
                End If
            End If
        End Set
    End Property

    Private myXFilterEnabled As Boolean = False
    Public Property XFilterEnabled As Boolean
        Get
            Return myXFilterEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Switching either filter on or off always rebuilds, even when the limits have not
            ' changed.
            If value <> myXFilterEnabled Then
                myXFilterEnabled = value
                UpdateFilteredResults()
            End If
        End Set
    End Property

    Private myYUpperLimit As Double = 10000
    Public Property YUpperLimit As Double
        Get
            Return myYUpperLimit
        End Get
        Set(ByVal value As Double)
            If value <> myYUpperLimit Then
                myYUpperLimit = value
                If myYFilterEnabled Then
                    UpdateFilteredResults()
                End If
            End If
        End Set
    End Property

    Private myYLowerLimit As Double = 1
    Public Property YLowerLimit As Double
        Get
            Return myYLowerLimit
        End Get
        Set(ByVal value As Double)
            If value <> myYLowerLimit Then
                myYLowerLimit = value
                If myYFilterEnabled Then
                    UpdateFilteredResults()
                End If
            End If
        End Set
    End Property

    Private myYFilterEnabled As Boolean = False
    Public Property YFilterEnabled As Boolean
        Get
            Return myYFilterEnabled
        End Get
        Set(ByVal value As Boolean)
            If value <> myYFilterEnabled Then
                myYFilterEnabled = value
                UpdateFilteredResults()
            End If
        End Set
    End Property

#End Region

#Region " New Functions "
    Public Sub New(aFunctionName As String, aParamManager As ParameterManager, anAliasDictionary As Dictionary(Of String, String()), aDBContainer As ReportDatabaseClassContainer)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)
        ' Parameter 1 selects the order. Only the exact text "desc" gives Descending; a missing,
        ' empty or any other value gives Ascending.
        Dim paramValue As String() = GetParameterValue(1, myParameterManager, myAliasDictionary)

        If paramValue Is Nothing OrElse paramValue.Count() < 1 Then
            myDirection = ComponentModel.ListSortDirection.Ascending
        Else
            If paramValue(0) = "desc" Then
                myDirection = ComponentModel.ListSortDirection.Descending
            Else
                myDirection = ComponentModel.ListSortDirection.Ascending
            End If
        End If
    End Sub
    Public Sub New(aComponentName As String, anIdColumnName As String, aValueColumnName As String, aTableName As String, aSubjectId As String(), aSubjectIdColumn As String(), aDbInbox As SelectResultInbox, aSeries As OxyPlot.Series.LineSeries, aGraphID As Guid, aDriverId As String, aYAxisType As Integer)
        MyBase.New(aComponentName, anIdColumnName, aValueColumnName, aTableName, aSubjectId, aSubjectIdColumn, aDbInbox, aSeries, aGraphID, aDriverId, aYAxisType)
        ' Maps the base's yAxisType to an order. A type with no entry in the map falls back to
        ' Ascending.
        If Not RaisingAverageGraphTypeModule.RaisingAverageGraphEnumerationToDirection.TryGetValue(yAxisType, myDirection) Then
            myDirection = ComponentModel.ListSortDirection.Ascending
        End If
    End Sub

    Public Overrides Sub UpdateDatabaseParameters(aValueColumnName As String, aTableName As String, aSubjectId As List(Of String), aSubjectIdColumn As List(Of String))
        Dim newDirection As ComponentModel.ListSortDirection
        ' Unlike the constructor, a yAxisType with no entry in the map keeps the current order
        ' rather than resetting it.
        If RaisingAverageGraphTypeModule.RaisingAverageGraphEnumerationToDirection.TryGetValue(yAxisType, newDirection) Then
            Me.myDirection = newDirection
        End If
        MyBase.UpdateDatabaseParameters(aValueColumnName, aTableName, aSubjectId, aSubjectIdColumn)
    End Sub
    Public Overrides Sub AddNewItem(anId As Integer, aValue As Double)
        ' Double.MaxValue is treated as "no value", and the item is dropped entirely.
        If aValue = Double.MaxValue Then
            Return
        End If

        Dim newItem As RaisingAverageItem = Nothing
        newItem.ItemID = anId
        newItem.ItemValue = aValue

        ' While a read is pending, the item is queued only. It touches neither list and no
        ' average.
        If myWaitingForDatabase Then
            myDatabaseHoldingList.Add(newItem)
            Return
        End If

        ' Filtered-out items are still kept in the all-items list but return before any average is
        ' recomputed, so the plotted points stay unchanged.
        If myXFilterEnabled AndAlso myYFilterEnabled Then
            If anId >= myXLowerLimit AndAlso anId <= myXUpperLimit AndAlso aValue >= myYLowerLimit AndAlso aValue <= myYUpperLimit Then
                myListOfAllItems.Add(newItem)
                mySortedListOfItems.Add(newItem)
            Else
                myListOfAllItems.Add(newItem)
                Return
            End If
        ElseIf myYFilterEnabled Then
            If aValue >= myYLowerLimit AndAlso aValue <= myYUpperLimit Then
                myListOfAllItems.Add(newItem)
                mySortedListOfItems.Add(newItem)
            Else
                myListOfAllItems.Add(newItem)
                Return
            End If
        ElseIf myXFilterEnabled Then
            If anId >= myXLowerLimit AndAlso anId <= myXUpperLimit Then
                myListOfAllItems.Add(newItem)
                mySortedListOfItems.Add(newItem)
            Else
                myListOfAllItems.Add(newItem)
                Return
            End If
        Else
            myListOfAllItems.Add(newItem)
            mySortedListOfItems.Add(newItem)
        End If

        ' After the full re-sort, the new item's position is found by matching both id and value.
        ' If an identical pair exists earlier, that earlier index is taken; recomputation then
        ' merely starts sooner and the results are the same.
        mySortedListOfItems.Sort(New RaisingAverageSorter(myDirection))
        Dim newIdIndex As Integer
        For index As Integer = 0 To mySortedListOfItems.Count - 1
            If mySortedListOfItems(index).ItemID = anId And mySortedListOfItems(index).ItemValue = aValue Then
                newIdIndex = index
                Exit For
            End If
        Next


        Dim currentAverage As Double
        Dim currentNumberOfItems As Integer
        ' Position 0 means the new item now leads the order, so its average is its own value.
        ' Recomputation then continues from index 1 with a count of 1.
        If newIdIndex = 0 Then
            currentAverage = aValue
            currentNumberOfItems = 1
            If myListOfPostProcessedValues.Count < 1 Then
                myListOfPostProcessedValues.Add(New DataPoint(myListOfPostProcessedValues.Count + 1, aValue))
            Else
                myListOfPostProcessedValues(0).Y = aValue
            End If
            newIdIndex = 1
        Else
            ' Points before the new position are unchanged, because the items ahead of it did not
            ' move. The point just before it is therefore a valid starting mean over newIdIndex
            ' items.
            currentAverage = myListOfPostProcessedValues(newIdIndex - 1).Y
            currentNumberOfItems = newIdIndex
        End If
        For index As Integer = newIdIndex To mySortedListOfItems.Count - 1
            ' Extends the mean by one value. Example: a mean of 10 over 2 items plus a value of 13
            ' gives (10*2+13)/3 = 11.
            currentAverage = ((currentAverage * currentNumberOfItems) + mySortedListOfItems(index).ItemValue) / (currentNumberOfItems + 1)
            currentNumberOfItems = currentNumberOfItems + 1
            ' Grows the point list to the sorted count, using 1-based positions as X. The
            ' placeholder Y is overwritten on the next line.
            While myListOfPostProcessedValues.Count < mySortedListOfItems.Count
                myListOfPostProcessedValues.Add(New DataPoint(myListOfPostProcessedValues.Count + 1, currentAverage))
            End While
            myListOfPostProcessedValues(index).Y = currentAverage
        Next

        ' Only flags the change. Unlike UpdateFilteredResults, this method does not call
        ' UpdateGraphSeries itself.
        UpdateNeeded = True
    End Sub

    ''' <summary>
    ''' Rebuilds from scratch: re-filters all items, sorts them, recomputes every cumulative mean
    ''' and then redraws.
    ''' </summary>
    Private Sub UpdateFilteredResults()
        mySortedListOfItems.Clear()
        For Each item In myListOfAllItems
            If myXFilterEnabled AndAlso myYFilterEnabled Then
                If item.ItemID >= myXLowerLimit AndAlso item.ItemID <= myXUpperLimit AndAlso item.ItemValue >= myYLowerLimit AndAlso item.ItemValue <= myYUpperLimit Then
                    mySortedListOfItems.Add(item)
                End If
            ElseIf myYFilterEnabled Then
                If item.ItemValue >= myYLowerLimit AndAlso item.ItemValue <= myYUpperLimit Then
                    mySortedListOfItems.Add(item)
                End If
            ElseIf myXFilterEnabled Then
                If item.ItemID >= myXLowerLimit AndAlso item.ItemID <= myXUpperLimit Then
                    mySortedListOfItems.Add(item)
                End If
            Else
                mySortedListOfItems.Add(item)
            End If
        Next
        mySortedListOfItems.Sort(New RaisingAverageSorter(myDirection))
        myListOfPostProcessedValues.Clear()
        Dim currentAverage As Double
        Dim currentNumberOfItems As Integer
        For Each sortedItem In mySortedListOfItems
            ' The count starts at 0, so the first step yields the first value itself, for example
            ' (0*0+7)/1 = 7.
            currentAverage = ((currentAverage * currentNumberOfItems) + sortedItem.ItemValue) / (currentNumberOfItems + 1)
            currentNumberOfItems = currentNumberOfItems + 1
            myListOfPostProcessedValues.Add(New DataPoint(myListOfPostProcessedValues.Count + 1, currentAverage))
        Next
        Me.UpdateGraphSeries()
    End Sub

    ''' <summary>
    ''' Removes items below the threshold from both lists, whatever the sort direction, then
    ''' recomputes every point in the same way as the rebuild. The holding list is left as is, and
    ''' this method neither redraws nor sets UpdateNeeded.
    ''' </summary>
    Public Overrides Sub RemoveLapsFasterThanBest(newBestLap As Double)
        Dim currentAverage As Double
        Dim currentNumberOfItems As Integer
        For index As Integer = myListOfAllItems.Count - 1 To 0 Step -1
            If myListOfAllItems(index).ItemValue < newBestLap Then
                myListOfAllItems.RemoveAt(index)
            End If
        Next

        For index As Integer = mySortedListOfItems.Count - 1 To 0 Step -1
            If mySortedListOfItems(index).ItemValue < newBestLap Then
                mySortedListOfItems.RemoveAt(index)
            End If
        Next
        mySortedListOfItems.Sort(New RaisingAverageSorter(myDirection))
        myListOfPostProcessedValues.Clear()
        For Each item In mySortedListOfItems
            currentAverage = ((currentAverage * currentNumberOfItems) + item.ItemValue) / (currentNumberOfItems + 1)
            currentNumberOfItems = currentNumberOfItems + 1
            myListOfPostProcessedValues.Add(New DataPoint(myListOfPostProcessedValues.Count + 1, currentAverage))
        Next
    End Sub

    ''' <summary>
    ''' Empties both item lists after the base reset, so later adds start from an empty order.
    ''' </summary>
    Public Overrides Sub Reset()
        MyBase.Reset()
        myListOfAllItems.Clear()
        mySortedListOfItems.Clear()
    End Sub

    ''' <summary>
    ''' Item values are reported as Double.
    ''' </summary>
    Public Overrides Function GetValueType() As Type
        Return GetType(Double)
    End Function

#End Region
End Class
