''' <summary>
''' The kind of entry an HTML scrape parser gives a car in CompetitorMessage.Status.
''' </summary>
Public Enum eTeamCategory
    EntrySportsCar
End Enum
