' Holds track timing setup and manually entered cars as observable collections: start/finish lines
' (normal and in-pit), pit in/out lines, sectors and speed traps.
Imports BeldeVel.Core.NETStandard.Extensions

Public Class X2ConfigDefinition2    
    Public Property StartFinishLines As HHObservableCollection(Of String) = New HHObservableCollection(Of String)()
    Public Property InPitStartFinishLines As HHObservableCollection(Of String) = New HHObservableCollection(Of String)()
 
    Public Property Sectors As HHObservableCollection(Of SectorDefinition) = New HHObservableCollection(Of SectorDefinition)()
    Public Property PitInTimeLines As HHObservableCollection(Of String) = New HHObservableCollection(Of String)()
    Public Property PitOutTimeLines As HHObservableCollection(Of String) = New HHObservableCollection(Of String)()
    ''' <summary>
    ''' These two have no initializer, so they stay Nothing until assigned and callers must check
    ''' before use.
    ''' </summary>
    Public Property AdditionalSectors As HHObservableCollection(Of SectorDefinition)
    Public Property SpeedTraps As HHObservableCollection(Of SpeedTrapDefinition)
    Public Property ManualCarDefinitions As HHObservableCollection(Of CarDefinition) = New HHObservableCollection(Of CarDefinition)()
    ''' <summary>
    ''' Appends a default-constructed car; the list exists from construction unless reassigned.
    ''' </summary>
    Public Sub AddCar()
        ManualCarDefinitions.Add(New CarDefinition())
    End Sub
End Class
