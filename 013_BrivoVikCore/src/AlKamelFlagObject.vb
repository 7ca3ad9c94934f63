''' <summary>
''' One entry of the Al Kamel premium feed's flags map, read from JSON: the flag type text and the
''' day time in milliseconds at which it was shown.
''' </summary>
Public Class AlKamelFlagObject
    Public Property type As String
    Public Property time As Double
End Class
