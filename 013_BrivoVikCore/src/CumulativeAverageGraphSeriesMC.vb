' Computes a running average, where each output position holds the mean of all known raw values up
' to and including it. AddNewItem writes a value into myRawValues at its one-based ID and pads
' gaps with Double.MaxValue placeholders, and the whole processed list is then recomputed.
Imports BeldeVel.ReportGeneration
Imports OxyPlot.Series

Public Class CumulativeAverageGraphSeriesMC
    Inherits BaseMathSeriesMC

    Private myRawValues As New List(Of DataPoint)

    Sub New(ByVal aFunctionName As String, ByVal aParamManager As ParameterManager, ByVal anAliasDictionary As Dictionary(Of String, String()), ByVal aDBContainer As ReportDatabaseClassContainer, ByVal aStatsSettingsContainer As StatisticsSettingsContainer)
        MyBase.New(aFunctionName, aParamManager, anAliasDictionary, aDBContainer)
    End Sub

    Public Sub New(ByVal aComponentName As String, ByVal anIdColumnName As String, ByVal aValueColumnName As String, ByVal aTableName As String, ByVal aSubjectId() As String, ByVal aSubjectIdColumn() As String, ByVal aDbInbox As SelectResultInbox, ByVal aSeries As LineSeries, ByVal aGraphID As Guid, ByVal aDriverId As String, ByVal aYAxisType As Integer, ByVal aStatsSettingsContainer As StatisticsSettingsContainer)
        MyBase.New(aComponentName, anIdColumnName, aValueColumnName, aTableName, aSubjectId, aSubjectIdColumn, aDbInbox, aSeries, aGraphID, aDriverId, aYAxisType)
    End Sub

    Public Overloads Overrides Sub AddNewItem(ByVal anId As Integer, ByVal aValue As Double)
        Dim aNewItem As New RaisingAverageItem
        aNewItem.ItemID = anId
        aNewItem.ItemValue = aValue
        If myWaitingForDatabase Then
            myDatabaseHoldingList.Add(aNewItem)
        Else
            ' Pads so that index anId - 1 exists, and anId must be at least 1. Example: anId 3 on
            ' an empty list adds placeholders at 0, 1 and 2, then sets index 2.
            Do While myRawValues.Count < anId
                myRawValues.Add(New DataPoint(myRawValues.Count, Double.MaxValue))
            Loop
            myRawValues(anId - 1).Y = aValue
            UpdateProcessedResults(0)
        End If
    End Sub

    Private Overloads Sub UpdateProcessedResults()
        UpdateProcessedResults(0)
    End Sub

    ''' <summary>
    ''' Always scans from index 0, so every position is recomputed. Placeholders are neither counted
    ''' nor given an output. Example: raw values 4, missing, 6 give 4, Double.MaxValue, 5.
    ''' </summary>
    Private Overloads Sub UpdateProcessedResults(ByVal aStartIndex As Integer)
        Dim aValueCount As Integer = 0
        Dim aValueSum As Double = 0.0
        For aRawIndex = 0 To myRawValues.Count - 1
            If myRawValues(aRawIndex).Y <> Double.MaxValue Then
                aValueCount += 1
                aValueSum += myRawValues(aRawIndex).Y
                Do While myListOfPostProcessedValues.Count <= aRawIndex
                    myListOfPostProcessedValues.Add(New DataPoint(myListOfPostProcessedValues.Count + 1, Double.MaxValue))
                Loop
                If aValueCount > 0 Then
                    myListOfPostProcessedValues(aRawIndex).Y = aValueSum / aValueCount
                    UpdateNeeded = True
                End If
            End If
        Next
    End Sub

    Public Overrides Sub RemoveLapsFasterThanBest(newBestLap As Double)
        'Raising average calculations are not affected by different best laps

    End Sub

    Public Overrides Overloads Sub Reset()
        MyBase.Reset()
        ' Clearing the raw values too makes later items start a fresh average.
        myRawValues.Clear()
    End Sub

    Public Overrides Function GetValueType() As Type
        Return GetType(Double)
    End Function
End Class
