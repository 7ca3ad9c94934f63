''' <summary>
''' Immutable pair of a lap-time average and the number of laps it covers, set once in the
''' constructor and read through properties; WECQualifyingItemSorter orders these pairs.
''' </summary>
Public Class WECQualifyingCalculationItem

#Region "Fields"
    Private myNumberOfLapsInAverage As Integer
    Private myAverage As Double
#End Region

#Region "Properties"
    Public ReadOnly Property NumberOfLapsInAverage As Integer
        Get
            Return myNumberOfLapsInAverage
        End Get
    End Property

    Public ReadOnly Property Average As Double
        Get
            Return myAverage
        End Get
    End Property
#End Region

#Region "C_tors"
    Public Sub New(aNumberOfLapsInAverage As Integer, anAverage As Double)
        myNumberOfLapsInAverage = aNumberOfLapsInAverage
        myAverage = anAverage
    End Sub
#End Region

End Class
