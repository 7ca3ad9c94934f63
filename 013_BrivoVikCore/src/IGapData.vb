''' <summary>
''' Keeps per-lap elapsed times for the cars of a gap graph and the reference that the gaps are
''' measured against. CarGapDataItem stores one lap-indexed list per car series, fills lap gaps with
''' -1 placeholders, and reads them back by lap number or as the latest real lap.
''' ScoreboardGapDataItem holds the graph's reference mode: a car, a fixed lap time or a category
''' with a leader's average lap time. Its Set functions return True whenever the mode or the value
''' changed, which signals that the graph needs a reset.
''' </summary>
Public Class IndividualGapDataPoint
    ''' <summary>
    ''' A value of -1 here marks a placeholder that AddNewLap created for a lap with no data yet.
    ''' </summary>
    Public LapNumber As Integer
    Public ElapsedTime As Double
    ''' <summary>
    ''' The two-argument constructor leaves this at 0, and placeholders carry -1.
    ''' </summary>
    Public BestLapTime As Double

    Public Sub New(aLapNumber As Integer, anElapsedTime As Double)
        LapNumber = aLapNumber
        ElapsedTime = anElapsedTime
    End Sub

    Public Sub New(aLapNumber As Integer, anElapsedTime As Double, aBestLapTime As Double)
        LapNumber = aLapNumber
        ElapsedTime = anElapsedTime
        BestLapTime = aBestLapTime
    End Sub

End Class

Public Class CarGapDataItem

    Private myGraphID As Guid
    Private mySeriesID As Guid
    ''' <summary>
    ''' The element at index i always belongs to lap i + 1.
    ''' </summary>
    Private myListOfGapDataPoints As List(Of IndividualGapDataPoint)

    Public Property IsReferenceCar As Boolean

    Public ReadOnly Property GraphID As Guid
        Get
            GraphID = myGraphID
        End Get
    End Property

    Public ReadOnly Property SeriesID As Guid
        Get
            SeriesID = mySeriesID
        End Get
    End Property

    ''' <summary>
    ''' This constructor sets no graph or series id, and IsReferenceCar stays False.
    ''' </summary>
    Public Sub New()
        myListOfGapDataPoints = New List(Of IndividualGapDataPoint)
    End Sub

    Public Sub New(aGraphID As Guid, aSeriesID As Guid, aIsReferenceCar As Boolean)
        myListOfGapDataPoints = New List(Of IndividualGapDataPoint)
        myGraphID = aGraphID
        mySeriesID = aSeriesID
        Me.IsReferenceCar = aIsReferenceCar
    End Sub

    Public Sub AddNewLap(lapNumber As Integer, elapsedTime As Double)

        ' Grows the list until Count >= lapNumber, padding with -1 placeholders. For example,
        ' AddNewLap(3, t) on an empty list makes 3 entries: laps 1 and 2 are placeholders and
        ' lap 3 is at index 2. A lapNumber of 0 or less would index below 0 and throw.
        While myListOfGapDataPoints.Count < lapNumber
            myListOfGapDataPoints.Add(New IndividualGapDataPoint(-1, -1, -1))
        End While

        ' Calling again for the same lap overwrites its time and leaves BestLapTime unchanged.
        myListOfGapDataPoints(lapNumber - 1).ElapsedTime = elapsedTime
        myListOfGapDataPoints(lapNumber - 1).LapNumber = lapNumber
    End Sub

    Public Function GetLapData(lapNumber As Integer) As Double

        ' A lap past the end returns -1, and a lapNumber of 0 or less throws. For example, after
        ' AddNewLap(3, t) on an empty list, GetLapData(2) is -1, GetLapData(3) is t and
        ' GetLapData(4) is -1. A real elapsed time of -1 cannot be told apart from a missing lap.
        If lapNumber > myListOfGapDataPoints.Count Then
            Return -1
        End If

        If myListOfGapDataPoints(lapNumber - 1).ElapsedTime = -1 Then
            Return -1
        End If

        Return myListOfGapDataPoints(lapNumber - 1).ElapsedTime
    End Function

    ''' <summary>
    ''' Counts placeholders too, so after AddNewLap(3, t) on an empty list this returns 3.
    ''' </summary>
    Public Function NumberOfLapsInList() As Integer
        Return myListOfGapDataPoints.Count
    End Function

    ''' <summary>
    ''' Only the lap list is cleared; the ids and IsReferenceCar are kept.
    ''' </summary>
    Public Sub Reset()
        myListOfGapDataPoints.Clear()
    End Sub

    Public Function GetLastLap() As IndividualGapDataPoint
        If myListOfGapDataPoints.Count = 0 Then
            Return Nothing
        End If
        ' The search runs backward and skips any entry whose time is not above 0. For example,
        ' entries [t1, -1, -1] return lap 1. The returned object is the list element itself, so
        ' changes made to it show up in the list.
        For i As Integer = myListOfGapDataPoints.Count - 1 To 0 Step -1
            If myListOfGapDataPoints(i).ElapsedTime > 0 Then
                Return myListOfGapDataPoints(i)
            End If
        Next
        Return Nothing
    End Function
End Class

Public Class ScoreboardGapDataItem

    Private myGraphID As Guid
    Private myReferenceCarID As String
    Private myReferenceLapTime As Double
    Private myGapGraphType As eGapGraphType
    Private myReferenceCategory As String

    Public ReadOnly Property GraphID As Guid
        Get
            GraphID = myGraphID
        End Get
    End Property

    Public ReadOnly Property ReferenceCarID As String
        Get
            ReferenceCarID = myReferenceCarID
        End Get
    End Property

    Public ReadOnly Property ReferenceLapTime As Double
        Get
            ReferenceLapTime = myReferenceLapTime
        End Get
    End Property

    Public ReadOnly Property GapGraphType As eGapGraphType
        Get
            GapGraphType = myGapGraphType
        End Get
    End Property

    Public ReadOnly Property ReferenceCategoryID As String
        Get
            ReferenceCategoryID = myReferenceCategory
        End Get
    End Property

    ''' <summary>
    ''' For ReferenceLapTime, the string is stored as ReferenceCarID. For AutomaticVirtualLeader, it
    ''' is stored as ReferenceCategoryID. Any other type stores neither, and ReferenceLapTime starts
    ''' at 0 in every case.
    ''' </summary>
    Public Sub New(aGraphID As Guid, aReferenceString As String, aGraphType As eGapGraphType)
        myGraphID = aGraphID
        myGapGraphType = aGraphType

        Select Case myGapGraphType
            Case eGapGraphType.ReferenceLapTime
                myReferenceCarID = aReferenceString
            Case eGapGraphType.AutomaticVirtualLeader
                myReferenceCategory = aReferenceString
        End Select

    End Sub

    Public Sub New(aGraphID As Guid, aReferenceCarID As String)

        myGraphID = aGraphID
        myReferenceCarID = aReferenceCarID
        myGapGraphType = eGapGraphType.CarAsReference

    End Sub

    Public Function SetNewReferenceCarID(aReferenceCarID As String) As Boolean

        ' The result is True if the mode switched or the id changed. For example, switching from
        ' ReferenceLapTime with the same stored id returns True once, and repeating that call
        ' returns False.
        Dim myGraphNeedsReset As Boolean = myGapGraphType <> eGapGraphType.CarAsReference
        myGapGraphType = eGapGraphType.CarAsReference

        If Not aReferenceCarID = myReferenceCarID Then
            myReferenceCarID = aReferenceCarID
            Return True
        End If
        Return myGraphNeedsReset
    End Function

    Public Function SetNewReferenceLapTime(aReferenceLapTime As Double) As Boolean
        Dim myGraphNeedsReset As Boolean = Not (myGapGraphType = eGapGraphType.ReferenceLapTime)
        myGapGraphType = eGapGraphType.ReferenceLapTime

        ' Exact Double equality decides the change, so 90.0 and 90.0000001 count as different
        ' values.
        If Not aReferenceLapTime = myReferenceLapTime Then
            myReferenceLapTime = aReferenceLapTime
            Return True
        End If
        Return myGraphNeedsReset
    End Function

    ''' <summary>
    ''' The mode is not changed and no reset flag is returned.
    ''' </summary>
    Public Sub UpdateReferenceCategory(aNewCategoryID As String)

        myReferenceCategory = aNewCategoryID
    End Sub

    Public Function SetNewLeaderAverageLapTime(anAverageLapTime As Double) As Boolean

        Dim myGraphNeedsReset As Boolean = Not (myGapGraphType = eGapGraphType.AutomaticVirtualLeader)
        myGapGraphType = eGapGraphType.AutomaticVirtualLeader

        ' This shares its stored value with SetNewReferenceLapTime. Moving from a 90.0 reference
        ' lap to a 90.0 leader average keeps the value but still returns True, because the mode
        ' changed.
        If Not anAverageLapTime = myReferenceLapTime Then
            myReferenceLapTime = anAverageLapTime
            Return True
        End If
        Return myGraphNeedsReset

    End Function


End Class
