' Turns a multiloop timing feed into competitor, class and driver messages for one series. It
' builds on GenericMultiloopProtocol by overriding the time precision, the protocol id and the
' rules that pick speed traps and pit lane lines out of the section definitions. Each entry record
' also updates the shared id lookup and car list that later messages use.
Imports BrivoVik.Core.Communication.MessageHandlers
Imports BrivoVik.Core.Communication.MessageParsers
Imports BrivoVik.Core.Communication.MessageParsers.MultiloopProtocols
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums

<TSMessageParser("{5F6E0578-C6B1-446A-8A33-9B4F8C822230}", "Porsche Carrera Cup Brazil Timing Protocol", "1.0.0")>
Public Class PorscheCarreraCupBrazilMultiloopProtocol
    Inherits GenericMultiloopProtocol

    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions)

        ' Distances from this feed are not in miles.
        myIsInMiles = False
    End Sub

    Protected Overrides Property TIME_PRECISION As Integer = 1000

    Protected Overrides Property PROTOCOL_ID As Guid = Guid.Parse("{5F6E0578-C6B1-446A-8A33-9B4F8C822230}")

    Protected Overrides Function GetSpeedTrapsFromSections(sections As List(Of RawSectionDefinition)) As IEnumerable(Of RawSectionDefinition)
        ' The "SS" prefix match is case-sensitive, and the sequence is lazy, so it is filtered
        ' only when enumerated.
        Return sections.Where(Function(x) x.SectionName.StartsWith("SS"))
    End Function

    Protected Overrides Sub ProcessPitLaneFromSections(sections As List(Of RawSectionDefinition))
        ' Only the first section named "pt", in any letter case, is used; if there is none, the
        ' pit in and pit out line names keep their earlier values.
        Dim pitlaneEntry = sections.FirstOrDefault(Function(x) x.SectionName.ToLower = "pt")
        If pitlaneEntry IsNot Nothing Then
            myPitInLineName = pitlaneEntry.SectionStartTimelineName
            myPitOutLineName = pitlaneEntry.SectionEndTimelineName
        End If
    End Sub

    Protected Overrides Function HandleEntryMessage(aMessage As String, splitMessage As String()) As BaseTimingMessage()
        Dim CarId As String = splitMessage(4)
        Dim DriverName As String = splitMessage(6)
        Dim Category As String = splitMessage(9)
        Dim CarClass As String = ""
        Dim TeamName As String = "Porsche"
        Dim RCVID As String = splitMessage(2)

        If myUseNumberAndClass Then
            CarId = CarId & "-" & Category
        End If
        ' Stored after the class suffix is added, so later lookups by field 2 return the suffixed
        ' id.
        myCarsUniqueIdLookUp(RCVID) = CarId

        ' The default is applied after the id was built, so with number and class enabled, car
        ' "12" with an empty category becomes "12-" but is still filed under class "CAR".
        If String.IsNullOrEmpty(Category) Then
            Category = "CAR"
        End If
        Dim aCompMessage As New CompetitorMessage(CarId, CarId, 1, 10, Category, CarClass, TeamName)
        Dim aClassMessage As New ClassInformationMessage(Category, Category)
        Dim aDriverMessage As New DriverMessage("", DriverName, CarId, True)

        ' A repeated entry for the same id keeps the existing Car.
        If Not myListOfCars.ContainsKey(CarId) Then
            myListOfCars.Add(CarId, New Car(CarId))
        End If

        ' The raw text goes first, and the class message comes before the competitor that refers
        ' to it.
        Return {New RawTextMessage(aMessage), aClassMessage, aCompMessage, aDriverMessage}
    End Function

End Class
