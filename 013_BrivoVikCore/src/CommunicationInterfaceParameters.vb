' Two plain holder classes bundle the parameters for opening a communication interface, one for
' live socket connections and one for replaying a session from a database. Each constructor copies
' its arguments one-for-one into public fields and does no validation, so Nothing, an empty list
' or an empty Guid is kept exactly as passed.
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Interfaces

''' <summary>
''' Groups the socket endpoints, the protocol Guid, the interface options and a callback. The fields
''' stay writable after construction, so any holder of the instance can change them.
''' </summary>
Public Class NetworkConnectionInformationClass
    Public ConnectionSettings As List(Of SocketConnectionInformation)
    Public ProtocolID As Guid
    Public CommunicationInterfaceOptions As CommunicationInterfaceOptions
    Public ConnectionCompletedAction As Action

    ''' <summary>
    ''' The list is stored by reference, not copied, so later changes to the caller's list also show
    ''' up in ConnectionSettings.
    ''' </summary>
    Public Sub New(aConnectionSettings As List(Of BeldeVel.Core.NETStandard.Communication.SocketConnectionInformation),
                   aProtocolID As Guid,
                   aCommunicationInterfaceOptions As CommunicationInterfaceOptions,
                   aConnectionCompletedAction As Action)
        ConnectionSettings = aConnectionSettings
        ProtocolID = aProtocolID
        CommunicationInterfaceOptions = aCommunicationInterfaceOptions
        ConnectionCompletedAction = aConnectionCompletedAction
    End Sub
End Class
''' <summary>
''' Has no socket list; it names a database by name, connection string and engine string, along with
''' a replay type and a session Guid.
''' </summary>
Public Class NetworkConnectionInformation_ForDatabaseReplay
    Public DatabaseName As String
    Public DatabaseConnectionString As String
    Public ProtocolID As Guid
    Public ReplayType As Globals.ReplayType
    Public SessionID As Guid
    Public CommunicationInterfaceOptions As CommunicationInterfaceOptions
    Public DatabaseEngine As String

    Public Sub New(aDatabaseName As String,
                   aConnectionString As String,
                   aProtocolID As Guid,
                   aReplayType As Globals.ReplayType,
                   aSessionID As Guid,
                   aCommunicationInterfaceOptions As CommunicationInterfaceOptions,
                   aDatabaseEngine As String)
        DatabaseName = aDatabaseName
        DatabaseConnectionString = aConnectionString
        ProtocolID = aProtocolID
        ReplayType = aReplayType
        SessionID = aSessionID
        CommunicationInterfaceOptions = aCommunicationInterfaceOptions
        DatabaseEngine = aDatabaseEngine
    End Sub
End Class
