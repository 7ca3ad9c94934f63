''' <summary>
''' Holds a category identifier and its colour, both as strings.
''' </summary>
Public Class CategoryProfileItem

    Public Property CategoryID As String
    Public Property CategoryColour As String
End Class
