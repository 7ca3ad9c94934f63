''' <summary>
''' Travels with a select statement of the UIUpdateMessageManager as its routing tag, so that the
''' result is turned into the right update messages and sent to the control that asked for it.
''' </summary>
Public Class UIRoutingObject

    Public Enum QueryTypeEnum
        LapsAllCars
        LapsAndSectors
        LapsAndSectorsAllCars
        SpeedTraps
        SpeedTrapsAllCars
        PitStops
        Stints
        StintTyresForAllCars
        LapNumericTags
        StintNumericTags
        RaceControlMessages
        SessionNotes
        TLWs
        YellowFlagSegments
    End Enum

    Public ReadOnly Property QueryType As QueryTypeEnum
    Public ReadOnly Property TargetControlID As Guid
    Public ReadOnly Property UseBulkMessage As Boolean
    Public ReadOnly Property RoutingId As Guid

    Public Sub New(aQueryType As QueryTypeEnum, aTargetControlID As Guid, aUseBulkMessage As Boolean, aRoutingId As Guid)
        QueryType = aQueryType
        TargetControlID = aTargetControlID
        UseBulkMessage = aUseBulkMessage
        RoutingId = aRoutingId
    End Sub

End Class
