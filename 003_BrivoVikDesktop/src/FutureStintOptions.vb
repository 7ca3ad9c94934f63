' Declares an empty class with no members or behaviour.
Imports BrivoVik.StrategySimulation.StrategiesManagement

Public Class FutureStintOptions

End Class
