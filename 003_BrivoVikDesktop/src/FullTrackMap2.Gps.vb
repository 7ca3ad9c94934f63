Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Partial Public Class FullTrackMap2

    ''' <summary>
    ''' Keeps the GPS position of the car or safety car the message is for; the next paint in GPS
    ''' mode draws it there. Points not flagged as GPS-valid and unknown cars are ignored.
    ''' </summary>
    Private Sub HandleGpsUIUpdateMessage(aGpsMessage As GpsUIUpdateMessage)
        If Not aGpsMessage.Validity.HasFlag(eGpsPointValidity.GPS) Then Exit Sub

        Dim aCar As FullTrackMapCar2 = GetCar(aGpsMessage.ItemID)
        If aCar Is Nothing Then
            aCar = myListOfSafetyCars.FirstOrDefault(Function(c) c.CarID = aGpsMessage.ItemID)
        End If
        If aCar Is Nothing Then Exit Sub

        aCar.UpdateLatLongPositions(aGpsMessage.Latitude, aGpsMessage.Longitude)
    End Sub

End Class
