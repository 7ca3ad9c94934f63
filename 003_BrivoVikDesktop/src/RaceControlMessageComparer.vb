''' <summary>
''' Orders race control messages newest first and puts Nothing entries after all real messages.
''' </summary>
Public Class RaceControlMessageComparer
    Implements IComparer(Of RaceControlMessage)

    Public Function Compare(x As RaceControlMessage, y As RaceControlMessage) As Integer Implements IComparer(Of RaceControlMessage).Compare
        If x Is Nothing AndAlso y Is Nothing Then Return 0
        If x Is Nothing Then Return 1
        If y Is Nothing Then Return -1
        ' Comparing y against x reverses the natural order, so a 10:05 message sorts before a
        ' 10:00 one.
        Return y.MessageTime.Value.CompareTo(x.MessageTime.Value)

    End Function
End Class
