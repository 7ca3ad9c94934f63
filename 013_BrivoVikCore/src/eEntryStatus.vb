''' <summary>
''' The entry state an HTML scrape parser gives a car in CompetitorMessage.Status.
''' </summary>
Public Enum eEntryStatus
    Active
End Enum
