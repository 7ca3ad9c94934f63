' Wraps a list of track temperature readings. The list reference is stored unchanged.
Imports IndyCarSchema.Types
Public Class TrackTemperatureInformation
    Public Sub New(trackTemperatures As List(Of TrackTemperature))
        Me.TrackTemperatures = trackTemperatures
    End Sub

    Public Property TrackTemperatures As List(Of TrackTemperature)
End Class
