''' <summary>
''' Unit in which speeds (speed traps, sector speeds) are shown.
''' </summary>
Public Enum eSpeedUnits
    Kph
    Mph
End Enum
