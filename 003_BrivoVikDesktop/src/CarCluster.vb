''' <summary>
''' Represents a cluster of cars for rendering purposes on the circle track map.
''' </summary>
Public Class CarCluster
    ''' <summary>
    ''' List of cars in the cluster
    ''' </summary>
    Public Property Cars As List(Of CircleTrackMapCar)

    ''' <summary>
    ''' The angle offset to apply to the cluster (used for spacing)
    ''' </summary>
    Public Property AngleOffset As Double

    ''' <summary>
    ''' Starts with an empty list and no offset, so cars can be added at once without a null check.
    ''' </summary>
    Public Sub New()
        Cars = New List(Of CircleTrackMapCar)()
        AngleOffset = 0
    End Sub


End Class
