' Builds the track information message for the X2 source from the loaded configuration, turning
' its configured sectors and speed traps into track entries with a rough nominal length.
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Public Module X2Helpers
    Public Function GetTrackMessage(anX2Config As X2ConfigDefinition2) As Messages.AdvTrackInformationMessage
        Dim SectorList As New List(Of SectorInfo)
        Dim SpeedtrapList As New List(Of SpeedTrapInfo)
        ' Sectors and Speedtraps are configured automatically
        If Not anX2Config.Sectors Is Nothing Then
            For i As Integer = 0 To anX2Config.Sectors.Count - 1
                ' Each sector keeps its configured start and end time lines and a nominal 1000.
                ' The last sector gets True in the fifth flag and the first gets True in the
                ' sixth, so a single sector gets both.
                SectorList.Add(New SectorInfo(anX2Config.Sectors(i).SectorName, anX2Config.Sectors(i).StartTimeLine, anX2Config.Sectors(i).EndTimeLine, 1000, i = anX2Config.Sectors.Count - 1, i = 0))
            Next
        End If
        If Not anX2Config.SpeedTraps Is Nothing Then
            For i As Integer = 0 To anX2Config.SpeedTraps.Count - 1
                ' Speed traps are numbered by their position in the configured list.
                SpeedtrapList.Add(New SpeedTrapInfo(anX2Config.SpeedTraps(i).SpeedTrapName, i))
            Next
        End If
        ' For the Track Length, we compute a very rough nominal space for every sector of about 1000 meters
        Dim trackLength As Double = 3000
        If Not anX2Config.Sectors Is Nothing Then
            ' Four sectors give 4000; with no sector list the default of 3000 stays, and an empty
            ' list gives 0.
            trackLength = anX2Config.Sectors.Count * 1000
        End If
        Dim pitEntryLine As String = String.Empty
        If Not anX2Config.InPitStartFinishLines Is Nothing AndAlso anX2Config.InPitStartFinishLines.Count > 0 Then
            ' Only the first in-pit start/finish line is passed, and the value stays empty when
            ' there is none.
            pitEntryLine = anX2Config.InPitStartFinishLines(0)
        End If
        Return New Messages.AdvTrackInformationMessage(SectorList, New List(Of SectorInfo), New List(Of SectorInfo), SpeedtrapList, New List(Of SectorInfo), "X2 Track", trackLength, 10, pitEntryLine, False)
    End Function
End Module
