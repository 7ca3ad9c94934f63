''' <summary>
''' The kind of series a SeriesTagObject tags. Every tag starts as Normal.
''' </summary>
Public Enum eSeriesTagType
    Normal
End Enum
