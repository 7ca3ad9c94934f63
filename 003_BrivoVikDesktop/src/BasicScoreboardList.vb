' Builds a binding list of UIScoreboardDataContainer rows whose template container is filled with
' sector, speed-trap and non-track entries. Both constructors pass "Position" to the base list and
' then call SetTemplateDataContainer. That method reads three counts from the UserOptions
' singleton and adds five entries for each counted item. It then stores the container as the base
' TemplateDataContainer, so the counts are read only while the list is being constructed.
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class BasicScoreboardList
    Inherits AdvBindingList(Of UIScoreboardDataContainer)

    Public Sub New(ByVal container As UIScoreboardDataContainer, ByVal customItemType As Type)
        ' customItemType goes to the base as its third argument, with Nothing as the second; the
        ' other constructor uses the base form that takes only the property name.
        MyBase.New("Position", Nothing, customItemType)
        SetTemplateDataContainer(container)
    End Sub

    Public Sub New(ByVal container As UIScoreboardDataContainer)
        MyBase.New("Position")
        SetTemplateDataContainer(container)
    End Sub

    Private Sub SetTemplateDataContainer(ByVal container As UIScoreboardDataContainer)
        'add in the individual sectors
        Dim lTemplate As UIScoreboardDataContainer = container
        ' Each sector number adds five entries that share the label "S" & index and the zero-based
        ' position index - 1, one entry per eSectorTypes value. For example, a count of 2 adds ten
        ' entries: five for S1 at position 0 and five for S2 at position 1. A count of zero or
        ' less adds nothing.
        For index As Integer = 1 To UserOptions.GetInstance.NumberOfTemplateSectors
            lTemplate.SectorsAndSpeedTraps.AddNewSector("S" & index, index - 1, Core.Definitions.Enums.eSectorTypes.SectorTime, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("S" & index, index - 1, Core.Definitions.Enums.eSectorTypes.SectorLapBestLap, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("S" & index, index - 1, Core.Definitions.Enums.eSectorTypes.SectorRunNumberOnLap, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("S" & index, index - 1, Core.Definitions.Enums.eSectorTypes.SectorTimeOfReceiptHour, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("S" & index, index - 1, Core.Definitions.Enums.eSectorTypes.SectorTimeOfReceiptOfTimeLastStatusChange, False)
        Next index

        'speed traps
        For index As Integer = 1 To UserOptions.GetInstance.NumberOfTemplateSpeedTraps
            ' Speed traps follow the same pattern, giving five entries per trap labelled "Spd " &
            ' index at position index - 1; a count of 3 adds fifteen entries.
            lTemplate.SectorsAndSpeedTraps.AddNewSector("Spd " & index, index - 1, Core.Definitions.Enums.eSectorTypes.SpeedTrapLapBest, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("Spd " & index, index - 1, Core.Definitions.Enums.eSectorTypes.SpeedTrapLapLast, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("Spd " & index, index - 1, Core.Definitions.Enums.eSectorTypes.SpeedTrapOutlapBest, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("Spd " & index, index - 1, Core.Definitions.Enums.eSectorTypes.SpeedTrapOutlapLast, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("Spd " & index, index - 1, Core.Definitions.Enums.eSectorTypes.SpeedTrapTimingLineOfFinishLine, False)
        Next index

        'non tracks
        For index As Integer = 1 To UserOptions.GetInstance.NumberOfTemplateNonTrackSectors
            ' Non-track items also add five entries each, labelled "Non Track " & index, with
            ' their own zero-based positions.
            lTemplate.SectorsAndSpeedTraps.AddNewSector("Non Track " & index, index - 1, Core.Definitions.Enums.eSectorTypes.NonTrackTime, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("Non Track " & index, index - 1, Core.Definitions.Enums.eSectorTypes.NonTrackCount, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("Non Track " & index, index - 1, Core.Definitions.Enums.eSectorTypes.NonTrackRunNumberOnLap, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("Non Track " & index, index - 1, Core.Definitions.Enums.eSectorTypes.NonTrackTimeOfReceiptHour, False)
            lTemplate.SectorsAndSpeedTraps.AddNewSector("Non Track " & index, index - 1, Core.Definitions.Enums.eSectorTypes.NonTrackTimeOfReceiptOfTimeLastStatusChange, False)
        Next index

        ' The base template is assigned only after all three loops have finished, so the base
        ' receives the container with every entry already added.
        MyBase.TemplateDataContainer = lTemplate

    End Sub

End Class
