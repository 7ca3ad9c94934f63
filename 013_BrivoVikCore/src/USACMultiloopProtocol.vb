' Turns USAC multiloop driver and entry records, already split into fields, into timing messages.
' Entry records register a car under its entry id, storing the transponder field decoded from hex.
' Driver records find that car by the decoded transponder, so an entry record must arrive before a
' driver record can be matched. Both handlers always return the raw text first.
Imports System.Net.Sockets
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.Linq

<TSMessageParser("{81FF9946-462C-4426-943E-16F4298A709F}", "USAC Multiloop Timing Protocol", "1.0.0")>
Public Class USACMultiloopProtocol
    Inherits GenericMultiloopProtocol

    Protected Overrides Property TIME_PRECISION As Integer = 1000
    Protected Overrides Property PROTOCOL_ID As Guid = Guid.Parse("{81FF9946-462C-4426-943E-16F4298A709F}")

    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions)

    End Sub

    Protected Overrides Function HandleDriverMessage(ByVal aMessage As String, ByVal splitMessage As String()) As BaseTimingMessage()
        ' The transponder field is hexadecimal, e.g. "1A" becomes 26, matching the value stored as
        ' EntryID by HandleEntryMessage.
        Dim transponderNumber As String = Convert.ToInt32(splitMessage(2), 16)

        Dim driverId As String = splitMessage(5)

        Dim theCar As Car = myListOfCars.Values.FirstOrDefault(Function(x) x.EntryID = transponderNumber)

        If theCar Is Nothing Then
            ' An unknown transponder yields only the raw text and no driver message.
            Return {New RawTextMessage(aMessage)}
        Else
            Dim entryid As String = theCar.CarID
            ' Skipping duplicates keeps each driver id once per car.
            If Not theCar.ListOfDrivers.Contains(driverId) Then
                theCar.ListOfDrivers.Add(driverId)
            End If

            Dim dm As New DriverMessage("", driverId, entryid, True)

            Return {New RawTextMessage(aMessage), dm}
        End If
    End Function


    Protected Overrides Function HandleEntryMessage(aMessage As String, splitMessage As String()) As BaseTimingMessage()
        Dim transponderNumber As Integer = Convert.ToInt32(splitMessage(2), 16)
        Dim entryid As String = splitMessage(4)
        Dim transpid As String = splitMessage(2)
        Dim driverId As String = splitMessage(6)
        Dim driverName As String = splitMessage(9)
        Dim carclass As String = splitMessage(14)
        Dim vehicleType As String = splitMessage(13)

        If myUseNumberAndClass Then
            ' For example entry "12" with field 9 "X" becomes "12-X", which is the key used for
            ' the lookup and the car list.
            entryid += "-" + driverName
        End If



        ' Keyed by the undecoded hex text of the transponder.
        myCarsUniqueIdLookUp(transpid) = entryid

        Dim cm As New CompetitorMessage(entryid, entryid, 1, 10, driverName, carclass, vehicleType)

        Dim classInfoMessage As New ClassInformationMessage(driverName, driverName)
        Dim dm As New DriverMessage("", driverId, entryid, True)

        ' A repeated entry record keeps the existing car and its drivers.
        If Not myListOfCars.ContainsKey(entryid) Then
            Dim newCar As New Car(entryid)
            newCar.EntryID = transponderNumber
            myListOfCars.Add(entryid, newCar)
        End If

        ' A driver message is only sent while the car has no recorded drivers.
        If myListOfCars(entryid).ListOfDrivers.Any Then
            Return {New GalveZa.Core.Definitions.Communication.Messages.RawTextMessage(aMessage), classInfoMessage, cm}
        Else
            Return {New GalveZa.Core.Definitions.Communication.Messages.RawTextMessage(aMessage), classInfoMessage, cm, dm}
        End If
    End Function

End Class
