''' <summary>
''' Holds an importer's ID, name, the type to instantiate and its file descriptions for each session
''' type.
''' </summary>
Public Class DataImporterDefinition
    Public Property ID As Guid
    Public Property Name As String
    Public Property InterfaceType As Type
    Public Property ProtocolImportDescriptionsTimedSession As Object()
    Public Property ProtocolImportDescriptionsRaceSession As Object()
End Class
