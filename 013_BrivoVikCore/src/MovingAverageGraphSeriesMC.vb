' Computes a moving average over raw values indexed by one-based ID, where each output is the mean
' of the known values from LapsBefore positions earlier to LapsAfter positions later. Both window
' sizes are read from the StatisticsSettingsContainer at construction, and the properties can
' change them; a change clears and rebuilds the whole processed list. AddNewItem stores a value,
' padding gaps with Double.MaxValue placeholders, and recomputes only the outputs whose window
' contains that value. When both sizes are zero, no averages are produced.
Imports BeldeVel.ReportGeneration
Imports OxyPlot.Series

Public Class MovingAverageGraphSeriesMC
    Inherits BaseMathSeriesMC


    Private myLapsBefore As Integer
    Private myLapsAfter As Integer

    Private myRawValues As New List(Of DataPoint)

    Public Property LapsBefore() As Integer
        Get
            Return myLapsBefore
        End Get
        Set(ByVal value As Integer)
            ' Setting the same value does nothing. A new value clears every output first, so
            ' positions whose window no longer fits are not left with stale averages.
            If myLapsBefore <> value Then
                myLapsBefore = value
                myListOfPostProcessedValues.Clear()
                UpdateProcessedResults()
            End If
        End Set
    End Property

    Public Property LapsAfter() As Integer
        Get
            Return myLapsAfter
        End Get
        Set(ByVal value As Integer)
            If myLapsAfter <> value Then
                myLapsAfter = value
                myListOfPostProcessedValues.Clear()
                UpdateProcessedResults()
            End If
        End Set
    End Property

    Sub New(ByVal aFunctionName As String, ByVal aParamManager As ParameterManager, ByVal anAliasDictionary As Dictionary(Of String, String()), ByVal aDBContainer As ReportDatabaseClassContainer, ByVal aStatsSettingsContainer As StatisticsSettingsContainer)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)
        ' Window sizes are read after the base constructor has run, which may already have
        ' submitted the first select.
        myLapsAfter = aStatsSettingsContainer.MovingAverageLapsAfter
        myLapsBefore = aStatsSettingsContainer.MovingAverageLapsBefore
    End Sub

    Public Sub New(ByVal aComponentName As String, ByVal anIdColumnName As String, ByVal aValueColumnName As String, ByVal aTableName As String, ByVal aSubjectId() As String, ByVal aSubjectIdColumn() As String, ByVal aDbInbox As SelectResultInbox, ByVal aSeries As LineSeries, ByVal aGraphID As Guid, ByVal aDriverId As String, ByVal aYAxisType As Integer, ByVal aStatsSettingsContainer As StatisticsSettingsContainer)
        MyBase.New(aComponentName, anIdColumnName, aValueColumnName, aTableName, aSubjectId, aSubjectIdColumn, aDbInbox, aSeries, aGraphID, aDriverId, aYAxisType)
        myLapsAfter = aStatsSettingsContainer.MovingAverageLapsAfter
        myLapsBefore = aStatsSettingsContainer.MovingAverageLapsBefore
    End Sub

    Public Overloads Overrides Sub AddNewItem(ByVal anId As Integer, ByVal aValue As Double)
        Dim aNewItem As New RaisingAverageItem
        aNewItem.ItemID = anId
        aNewItem.ItemValue = aValue
        If myWaitingForDatabase Then
            myDatabaseHoldingList.Add(aNewItem)
        Else
            Do While myRawValues.Count < anId
                myRawValues.Add(New DataPoint(myRawValues.Count, Double.MaxValue))
            Loop
            myRawValues(anId - 1).Y = aValue
            ' A value at raw index k feeds outputs k - LapsAfter to k + LapsBefore, which is why
            ' the start below subtracts LapsAfter and the end adds LapsBefore.
            If myLapsBefore > 0 OrElse myLapsAfter > 0 Then
                ' Only laps near the new value are recomputed, clamped to the raw list. Example:
                ' anId 2, LapsBefore 3 and LapsAfter 1 with 5 raw values gives indices 0 to 4.
                Dim aStartIndex As Integer = Math.Max(anId - 1 - myLapsAfter, 0)
                Dim aEndIndex As Integer = Math.Min(anId - 1 + myLapsBefore, myRawValues.Count - 1)
                UpdateProcessedResults(aStartIndex, aEndIndex)
            End If
        End If
    End Sub

    Private Overloads Sub UpdateProcessedResults()
        If myLapsBefore > 0 OrElse myLapsAfter > 0 Then
            UpdateProcessedResults(0, myRawValues.Count - 1)
        End If
    End Sub

    ''' <summary>
    ''' For each raw index that has a value, the window runs from LapsBefore earlier, clamped at 0,
    ''' to LapsAfter later, and placeholders inside it are left out of the mean. Example: LapsBefore
    ''' 1, LapsAfter 1 and raw values 10, 20, 30 give 15 at index 0 and 20 at index 1, while index 2
    ''' gets no output yet.
    ''' </summary>
    Private Overloads Sub UpdateProcessedResults(ByVal aStartIndex As Integer, ByVal anEndIndex As Integer)
        For aRawIndex = aStartIndex To anEndIndex
            If myRawValues(aRawIndex).Y <> Double.MaxValue Then
                'We have a value for this index
                Dim aFirstIndex As Integer = Math.Max(aRawIndex - myLapsBefore, 0)
                Dim aLastIndex As Integer = aRawIndex + myLapsAfter
                ' An output whose window reaches past the last raw value is skipped, so the last
                ' LapsAfter positions stay empty until later values arrive.
                If aLastIndex < myRawValues.Count Then
                    Dim aValueSum As Double = 0.0
                    Dim aValueCount As Integer = 0
                    For i As Integer = aFirstIndex To aLastIndex
                        If myRawValues(i).Y <> Double.MaxValue Then
                            aValueSum += myRawValues(i).Y
                            aValueCount += 1
                        End If
                    Next i
                    ' Pads with placeholders so that index aRawIndex exists; the X values are
                    ' one-based positions.
                    Do While myListOfPostProcessedValues.Count <= aRawIndex
                        myListOfPostProcessedValues.Add(New DataPoint(myListOfPostProcessedValues.Count + 1, Double.MaxValue))
                    Loop
                    If aValueCount > 0 Then
                        myListOfPostProcessedValues(aRawIndex).Y = aValueSum / aValueCount
                        UpdateNeeded = True
                    End If
                End If
            End If
        Next
    End Sub


    Public Overrides Sub RemoveLapsFasterThanBest(newBestLap As Double)
        'Raising average calculations are not affected by different best laps

    End Sub

    Public Overrides Overloads Sub Reset()
        MyBase.Reset()
        ' Clearing the raw values too means later items are averaged without the old data.
        myRawValues.Clear()
    End Sub

    Public Overrides Function GetValueType() As Type
        Return GetType(Double)
    End Function
End Class
