''' <summary>
''' Keeps two module-level lookups between display names and the five stint graph types.
''' InitialiseStintGraphTypeModule fills them through PopulateStintGraphingDictionary, and
''' ClearBasicGraphingDictionaries empties them. Because the fills use Dictionary.Add, populating
''' twice without clearing in between throws on the first duplicate key. The enum members take
''' values 0 to 4, consistent with NUMBER_OF_STINT_GRAPH_TYPES = 5. Each display name maps to
''' exactly one type and back, for example "Laptime Degradation" to Degradation and Degradation back
''' to "Laptime Degradation".
''' </summary>
Public Module StintGraphTypeModule
    Public StintGraphDictionary As New Dictionary(Of String, StintGraphTypes)
    Public StintGraphDictionary_GraphType_To_String As New Dictionary(Of StintGraphTypes, String)

    Public Enum StintGraphTypes
        StintNumber
        NumberOfLaps
        Degradation
        SanitizedAverage
        ActualAverage
    End Enum
    Public Const NUMBER_OF_STINT_GRAPH_TYPES As Integer = 5

    Public Sub InitialiseStintGraphTypeModule()
        PopulateStintGraphingDictionary()
    End Sub


    Public Sub PopulateStintGraphingDictionary()
        StintGraphDictionary.Add("Stint Number", StintGraphTypes.StintNumber)
        StintGraphDictionary.Add("Number of Laps in Stint", StintGraphTypes.NumberOfLaps)
        StintGraphDictionary.Add("Laptime Degradation", StintGraphTypes.Degradation)
        StintGraphDictionary.Add("Sanitized Average Laptime", StintGraphTypes.SanitizedAverage)
        StintGraphDictionary.Add("Average Laptime", StintGraphTypes.ActualAverage)

        StintGraphDictionary_GraphType_To_String.Add(StintGraphTypes.StintNumber, "Stint Number")
        StintGraphDictionary_GraphType_To_String.Add(StintGraphTypes.NumberOfLaps, "Number of Laps in Stint")
        StintGraphDictionary_GraphType_To_String.Add(StintGraphTypes.Degradation, "Laptime Degradation")
        StintGraphDictionary_GraphType_To_String.Add(StintGraphTypes.SanitizedAverage, "Sanitized Average Laptime")
        StintGraphDictionary_GraphType_To_String.Add(StintGraphTypes.ActualAverage, "Average Laptime")
    End Sub


    Public Sub ClearBasicGraphingDictionaries()
        StintGraphDictionary.Clear()
        StintGraphDictionary_GraphType_To_String.Clear()
    End Sub
End Module
