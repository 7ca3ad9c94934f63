' Adapts the generic multiloop protocol for a feed that reports in kilometres, with its own
' protocol ID and a time precision of 1000. It takes the pit-in and pit-out lines from a section
' named "pt". It turns slash-separated driver names into driver messages, using the base class's
' car list and its HasDriverBeenSet flag so that entry drivers are sent at most once per car.
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages

Public Class BaseBrazilMultiloopProtocol
    Inherits GenericMultiloopProtocol

    Protected Overrides Property TIME_PRECISION As Integer = 1000
    Protected Overrides Property PROTOCOL_ID As Guid = Guid.Parse("{30BA2D29-1536-46BB-8FE2-8DDA05609DCC}")
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions)
        myIsInMiles = False
    End Sub

    Protected Overrides Sub ProcessPitLaneFromSections(sections As List(Of RawSectionDefinition))
        ' Matching ignores case by lowering the name, and only the first match is used; if there
        ' is no "pt" section, the existing pit line names stay as they are.
        Dim possiblePitLine = sections.FirstOrDefault(Function(x) x.SectionName.ToLower() = "pt")
        If possiblePitLine IsNot Nothing Then
            myPitInLineName = possiblePitLine.SectionStartTimelineName
            myPitOutLineName = possiblePitLine.SectionEndTimelineName
        End If
    End Sub

    Protected Overrides Function GetExtraMessagesForLineCrossing(splitMessage() As String, carId As String) As List(Of BaseTimingMessage)
        Dim toReturn = New List(Of BaseTimingMessage)

        ' Field 25 exists only when there are 26 or more fields, and only the first name is sent,
        ' flagged True: for "Ana/Bia" only "Ana" is sent.
        If splitMessage.Length >= 26 Then
            Dim possibleExtraDriverNames As String() = splitMessage(25).Split("/")
            If possibleExtraDriverNames.Any Then
                toReturn.Add(New DriverMessage("", possibleExtraDriverNames(0), carId, True))
            End If
        End If

        Return toReturn
    End Function

    Protected Overrides Function GetEntryDriverMessage(driverName As String, carID As String) As List(Of BaseTimingMessage)
        Dim toReturn = New List(Of BaseTimingMessage)

        ' An unknown car, or one whose drivers were already sent, gets an empty list.
        If Not myListOfCars.ContainsKey(carID) OrElse myListOfCars(carID).HasDriverBeenSet Then
            Return toReturn
        End If

        Dim possibleExtraDriverNames As String() = driverName.Split("/")
        Dim firstRun = True
        ' Only the first name is flagged True: "Ana/Bia" gives Ana True and Bia False.
        For Each p In possibleExtraDriverNames
            toReturn.Add(New DriverMessage("", p, carID, firstRun))
            firstRun = False
        Next

        myListOfCars(carID).HasDriverBeenSet = True

        Return toReturn
    End Function
End Class
