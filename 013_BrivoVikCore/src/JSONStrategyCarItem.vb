''' <summary>
''' One car in a strategy chart, holding its ID, a colour string and its stints; the stint list
''' starts empty.
''' </summary>
Public Class JSONStrategyCarItem
    Public Property carID As String
    Public Property colour As String
    Public Property stints As New List(Of JSONStintItem)

    Public Sub New(aCarID As String, aColour As String)
        carID = aCarID
        colour = aColour
    End Sub
End Class
