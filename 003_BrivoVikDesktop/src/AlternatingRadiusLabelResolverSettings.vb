''' <summary>
''' Pairs a display name with an enum value, and stores a radius-level count.
''' </summary>
Public Class GapTypeComboBoxItem

    Public Property Name As String
    Public Property Value As [Enum]


End Class


Public Class AlternatingRadiusLabelResolverSettings

    Public Property RadiusLevels As Integer = 4

End Class
