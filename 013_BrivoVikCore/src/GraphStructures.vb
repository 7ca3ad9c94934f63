''' <summary>
''' Carries single graph points and series commands between producers and the graph. XYPoint is a
''' plain coordinate pair. BasicGraphPoint pairs a point or command with the Guid of the series it
''' targets. The constructor overload chosen decides the message: clear the series, report a best
''' lap, append a point, or insert, update or blank a point.
''' </summary>
Public Class XYPoint
    Public Property X As Double
    Public Property Y As Double
    ''' <summary>
    ''' No constructor sets this flag, and it is separate from BasicGraphPoint.IsEmptyPoint.
    ''' </summary>
    Public Property IsEmpty As Boolean = False

    Public Sub New(anX As Double, aY As Double)

        X = anX
        Y = aY

    End Sub

End Class

Public Class BasicGraphPoint

    Private myPoint As XYPoint
    Private mySeriesID As Guid
    Private myInsertAtBeginning As Boolean = False
    Private myPointTagObject As PointTagObject
    Private myUpdatePoint As Boolean = False
    Private myIsEmptyPoint As Boolean = False
    Private myBestLap As Double

    Public Property ForceClearSeries As Boolean

    Public ReadOnly Property BestLap As Double
        Get
            BestLap = myBestLap
        End Get
    End Property

    Public ReadOnly Property Point As XYPoint
        Get
            Point = myPoint
        End Get
    End Property

    Public ReadOnly Property SeriesID As Guid
        Get
            SeriesID = mySeriesID
        End Get
    End Property

    Public ReadOnly Property InsertAtBeginning As Boolean
        Get
            InsertAtBeginning = myInsertAtBeginning
        End Get
    End Property

    Public ReadOnly Property UpdatePoint As Boolean
        Get
            UpdatePoint = myUpdatePoint
        End Get
    End Property

    Public ReadOnly Property PointTagObject As PointTagObject
        Get
            PointTagObject = myPointTagObject
        End Get
    End Property

    Public ReadOnly Property IsEmptyPoint As Boolean
        Get
            Return myIsEmptyPoint
        End Get
    End Property

    ''' <summary>
    ''' Clear-series message: Point stays Nothing, and BestLap stays 0.
    ''' </summary>
    Public Sub New(aForceClearSeries As Boolean, anId As Guid)
        mySeriesID = anId
        ForceClearSeries = aForceClearSeries
    End Sub

    ''' <summary>
    ''' Best-lap message: Point stays Nothing, and ForceClearSeries stays False.
    ''' </summary>
    Public Sub New(aBestLap As Double, anId As Guid)
        mySeriesID = anId
        myBestLap = aBestLap
    End Sub

    ''' <summary>
    ''' Plain append: InsertAtBeginning, UpdatePoint and IsEmptyPoint all stay False.
    ''' </summary>
    Public Sub New(aPoint As XYPoint, anId As Guid, aPointTagObject As PointTagObject)
        myPoint = aPoint
        mySeriesID = anId
        myInsertAtBeginning = False
        myPointTagObject = aPointTagObject
    End Sub

    Public Sub New(aPoint As XYPoint, anId As Guid, aPointTagObject As PointTagObject, insertPointAtBeginning As Boolean, aShouldUpdateExistingPoint As Boolean)
        myPoint = aPoint
        mySeriesID = anId
        myInsertAtBeginning = insertPointAtBeginning
        myUpdatePoint = aShouldUpdateExistingPoint
        myPointTagObject = aPointTagObject
    End Sub

    ''' <summary>
    ''' This is the only constructor that sets IsEmptyPoint. It leaves the XYPoint's own IsEmpty
    ''' flag untouched.
    ''' </summary>
    Public Sub New(aPoint As XYPoint, anId As Guid, aPointTagObject As PointTagObject, insertPointAtBeginning As Boolean, aShouldUpdateExistingPoint As Boolean, aIsEmptyPoint As Boolean)
        myPoint = aPoint
        mySeriesID = anId
        myInsertAtBeginning = insertPointAtBeginning
        myUpdatePoint = aShouldUpdateExistingPoint
        myPointTagObject = aPointTagObject
        myIsEmptyPoint = aIsEmptyPoint
    End Sub

End Class
