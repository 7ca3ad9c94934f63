''' <summary>
''' A display that can hand its best-sector scoreboard to a report.
''' </summary>
Public Interface IBestSectorScoreboardProvider
    Function GetJSONBestSectorScoreboard() As JSONBestSectorScoreboard
End Interface
