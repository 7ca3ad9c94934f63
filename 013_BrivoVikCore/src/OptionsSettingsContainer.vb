' Two plain settings holders: one carries flags that switch driving-time calculation rules, the
' other carries display and calculation options for speed units, projected lap time, sector-based
' track placement and colouring by car make or team.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Enums


Public Class DrivingTimeCalculationSettingsContainer

    Public Property GTWCEPitStopRules As Boolean = False

    Public Property DrivingTimeStopsAtSessionDuration As Boolean = False

End Class


Public Class OptionsSettingsContainer

    Public Property SpeedUnits As eSpeedUnits = eSpeedUnits.Kph
    Public Property ProjectedLapTimeCalculationMode As Definitions.Enums.eProjectedLapCalculationMode = eProjectedLapCalculationMode.ProjectedLapFromAverageOfAllPreviousLaps

    Public Property ForceCarsOnTrackAtSectors = False
    Public Property CarMakesOrTeamsColours As New Dictionary(Of String, String)
    Public Property DefaultColouringMode As eDefaultColouringMode = eDefaultColouringMode.CarMakeOrTeam




End Class
