''' <summary>
''' Kind of line crossing a car record holds; Unknown marks a crossing not yet set.
''' </summary>
Public Enum eCrossingType
    Unknown = 0
End Enum
