''' <summary>
''' Holds the display and analysis settings for one graph series of one car and driver: visibility
''' flags, axis limits and filters, moving-window and moving-average options, raising-average
''' options and distribution-analysis options. The single constructor takes every setting
''' positionally and copies each one into its property, with no checks on ranges or on how the
''' values relate to each other. The properties stay publicly settable afterwards.
''' </summary>
Public Class GraphLoadItem

    Public Property CarID As String
    Public Property DriverID As String
    Public Property BasicSeriesVisible As Boolean
    Public Property BestFitSeriesVisible As Boolean
    ''' <summary>
    ''' The constructor always assigns this from isRaisingAvgSeriesVisible, so the True initializer
    ''' holds only until construction finishes.
    ''' </summary>
    Public Property RaisingAverageSeriesVisible As Boolean = True
    ''' <summary>
    ''' Holds a System.Type value as passed in. It may be Nothing, because the constructor does no
    ''' check.
    ''' </summary>
    Public Property GraphSeriesType As Type
    Public Property SeriesName As String
    ''' <summary>
    ''' The upper and lower limits are stored as given. Nothing here requires the upper limit to
    ''' exceed the lower one.
    ''' </summary>
    Public Property XUpperLimit As Double
    Public Property XLowerLimit As Double
    Public Property YUpperLimit As Double
    Public Property YLowerLimit As Double
    Public Property XDataPointFilterEnabled As Boolean
    Public Property YDataPointFilterEnabled As Boolean
    ''' <summary>
    ''' Stored without a range check, so zero or negative window sizes are kept as they are.
    ''' </summary>
    Public Property MovingXWindow As Integer
    Public Property MovingXWindowEnabled As Boolean
    ''' <summary>
    ''' Uses the framework's Ascending/Descending enumeration, copied from the constructor's
    ''' aDirection argument.
    ''' </summary>
    Public Property RaisingAverageSortDirection As System.ComponentModel.ListSortDirection
    Public Property MovingAverageVisible As Boolean
    Public Property MovingAverageLapsBefore As Integer
    Public Property MovingAverageLapsAfter As Integer
    ''' <summary>
    ''' These are Integer while the X and Y limits above are Double. A fractional limit would need
    ''' rounding before it reaches this constructor.
    ''' </summary>
    Public Property RaisingAverageXUpperLimit As Integer
    Public Property RaisingAverageXLowerLimit As Integer
    Public Property RaisingAverageXFilterEnabled As Boolean
    Public Property RaisingAverageXAxisAsPercent As Boolean
    Public Property RaisingAverageCalculateAverage As Boolean
    Public Property ShowBasicGraphSeriesAsScatter As Boolean
    Public Property ShowPointsOnBasicGraphSeries As Boolean
    Public Property ShowPointsOnRaisingAverageGraphSeries As Boolean
    Public Property ShowPointsOnMovingAverageGraphSeries As Boolean
    Public Property DistributionSeriesVisible As Boolean
    Public Property TheoreticalDistributionSeriesVisible As Boolean
    Public Property DistributionAnalysisBinSize As Double
    Public Property DistributionAnalysisAutoCorrectSkew As Boolean
    Public Property DistributionAnalysisSkewThreshold As Double
    Public Property DistributionAnalysisShowDataNormalized As Boolean
    Public Property RaisingAverageMatchesBestXCalculation As Boolean
    Public Property BreakLineBetweenNullPoints As Boolean

    ''' <summary>
    ''' The parameter order differs from the property order: the raising-average show-points flag
    ''' comes sixth, the scatter flag comes before the distribution options and the break-line flag
    ''' comes last. Callers must therefore match this exact positional order. Many adjacent
    ''' parameters share the type Boolean or Double, so a swapped argument still compiles.
    ''' </summary>
    Public Sub New(aCarID As String, aDriverID As String, isBasicSeriesVisible As Boolean, isBestFitSeriesVisible As Boolean,
                   isRaisingAvgSeriesVisible As Boolean, aShowPointsOnRaisingAverageGraphSeries As Boolean,
                   aGraphSeriesType As Type,
                   aSeriesName As String,
                   aXUpperLimit As Double,
                   aXLowerLimit As Double,
                   aYUpperLimit As Double,
                   aYLowerLimit As Double,
                   aXDataPointFilterEnabled As Boolean,
                   aYDataPointFilterEnabled As Boolean,
                   aMovingXWindow As Integer,
                   aMovingXWindowEnabled As Boolean,
                   aDirection As System.ComponentModel.ListSortDirection,
                   aMovingAverageVisible As Boolean,
                   aShowPointsOnMovingAverageGraphSeries As Boolean,
                   aMovingAverageLapsBefore As Integer,
                   aMovingAverageLapsAfter As Integer,
                   aRaisingAverageXUpperLimit As Integer,
                   aRaisingAverageXLowerLimit As Integer,
                   aRaisingAverageXFilterEnabled As Boolean,
                   aRaisingAverageXAxisAsPercent As Boolean,
                   aShowBasicGraphSeriesAsScatter As Boolean,
                   aDistributionSeriesVisible As Double,
                   aTheoreticalDistributionSeriesVisible As Double,
                   aDistributionAnalysisBinSize As Double,
                   aDistributionAnalysisAutoCorrectSkew As Boolean,
                   aDistributionAnalysisSkewThreshold As Double,
                   aDistributionAnalysisShowDataNormalized As Boolean,
                   aRaisingAverageCalculateAverage As Boolean,
                   aShowPointsOnBasicGraphSeries As Boolean,
                   aRaisingAverageMatchesBestXCalculation As Boolean, aBreakLineBetweenNullPoints As Boolean)
        ' The assignments are independent of one another, so their order has no effect. Strings
        ' and the Type may be Nothing.
        Me.CarID = aCarID
        Me.DriverID = aDriverID
        Me.BasicSeriesVisible = isBasicSeriesVisible
        Me.BestFitSeriesVisible = isBestFitSeriesVisible
        Me.RaisingAverageSeriesVisible = isRaisingAvgSeriesVisible
        Me.ShowPointsOnRaisingAverageGraphSeries = aShowPointsOnRaisingAverageGraphSeries
        Me.GraphSeriesType = aGraphSeriesType
        Me.SeriesName = aSeriesName
        Me.XUpperLimit = aXUpperLimit
        Me.XLowerLimit = aXLowerLimit
        Me.YUpperLimit = aYUpperLimit
        Me.YLowerLimit = aYLowerLimit
        Me.BreakLineBetweenNullPoints = aBreakLineBetweenNullPoints
        Me.XDataPointFilterEnabled = aXDataPointFilterEnabled
        Me.YDataPointFilterEnabled = aYDataPointFilterEnabled
        Me.MovingXWindow = aMovingXWindow
        Me.MovingXWindowEnabled = aMovingXWindowEnabled
        Me.RaisingAverageSortDirection = aDirection
        Me.MovingAverageVisible = aMovingAverageVisible
        Me.ShowPointsOnMovingAverageGraphSeries = aShowPointsOnMovingAverageGraphSeries
        Me.MovingAverageLapsBefore = aMovingAverageLapsBefore
        Me.MovingAverageLapsAfter = aMovingAverageLapsAfter
        Me.RaisingAverageXUpperLimit = aRaisingAverageXUpperLimit
        Me.RaisingAverageXLowerLimit = aRaisingAverageXLowerLimit
        Me.RaisingAverageXFilterEnabled = aRaisingAverageXFilterEnabled
        Me.RaisingAverageXAxisAsPercent = aRaisingAverageXAxisAsPercent
        Me.RaisingAverageCalculateAverage = aRaisingAverageCalculateAverage
        Me.ShowBasicGraphSeriesAsScatter = aShowBasicGraphSeriesAsScatter
        Me.ShowPointsOnBasicGraphSeries = aShowPointsOnBasicGraphSeries
        ' The two distribution-visibility arguments arrive as Double, and VB evaluates Not (0 = x)
        ' here. For example, 0.0 gives False, while 1.0 and -2.5 both give True. NaN also gives
        ' True, because 0 = NaN is False.
        Me.DistributionSeriesVisible = Not 0 = aDistributionSeriesVisible
        Me.TheoreticalDistributionSeriesVisible = Not 0 = aTheoreticalDistributionSeriesVisible
        Me.DistributionAnalysisBinSize = aDistributionAnalysisBinSize
        Me.DistributionAnalysisAutoCorrectSkew = aDistributionAnalysisAutoCorrectSkew
        Me.DistributionAnalysisSkewThreshold = aDistributionAnalysisSkewThreshold
        Me.DistributionAnalysisShowDataNormalized = aDistributionAnalysisShowDataNormalized
        Me.RaisingAverageMatchesBestXCalculation = aRaisingAverageMatchesBestXCalculation

    End Sub

End Class
