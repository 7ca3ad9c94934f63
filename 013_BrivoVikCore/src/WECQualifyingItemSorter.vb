''' <summary>
''' Orders qualifying items so more laps in the average come first, then the lower average; e.g. 3
''' laps at 101.0 sort before 2 laps at 99.0.
''' </summary>
Public Class WECQualifyingItemSorter
    Implements Collections.Generic.IComparer(Of BrivoVik.Core.WECQualifyingCalculationItem)

#Region "Implement interface"
    Public Function Compare(x As WECQualifyingCalculationItem, y As WECQualifyingCalculationItem) As Integer Implements Collections.Generic.IComparer(Of WECQualifyingCalculationItem).Compare
        If x.NumberOfLapsInAverage > y.NumberOfLapsInAverage Then
            Return -1
        ElseIf x.NumberOfLapsInAverage < y.NumberOfLapsInAverage Then
            Return 1
        Else
            Return x.Average.CompareTo(y.Average)
        End If
    End Function
#End Region

End Class
