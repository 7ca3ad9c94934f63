''' <summary>
''' Which rows of the bests scoreboard a best updates, compared by value against eBestType:
''' at or below None (stint bests and less) nothing, from Single (a driver's best) the driver's
''' row, from All (the car's best and above) also the combined "All Drivers" row.
''' </summary>
Public Enum eBestCategory
    None = 0
    [Single] = 1
    All = 2
End Enum
