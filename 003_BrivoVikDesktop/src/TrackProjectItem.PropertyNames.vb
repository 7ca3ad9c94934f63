Imports System.ComponentModel

Partial Public Class TrackProjectItem

    ''' <summary>
    ''' The change notices the track item raises through NotifyPropertyChanged, made once.
    ''' </summary>
    Private NotInheritable Class PropertyNames
        Public Shared ReadOnly PitStopThresholdTimesEnabled As New PropertyChangedEventArgs("PitStopThresholdTimesEnabled")
        Public Shared ReadOnly InMemoryId As New PropertyChangedEventArgs("InMemoryID")
        Public Shared ReadOnly UpdatedSinceOpen As New PropertyChangedEventArgs("UpdatedSinceOpen")
        Public Shared ReadOnly IsAddedToProject As New PropertyChangedEventArgs("IsAddedToProject")
    End Class

End Class
