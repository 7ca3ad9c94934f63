Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces

Public Class DataImportFactory

    Public Shared Property DataImporterDefinitions As New Dictionary(Of Guid, DataImporterDefinition)

    ''' <summary>
    ''' Returns Nothing for an unknown ID. Otherwise it creates a new instance on each call, which
    ''' needs a public parameterless constructor on InterfaceType.
    ''' </summary>
    Public Shared Function GetDataImporter(anImporterID As Guid) As IDataImporter
        Dim myDataImporterDefinition As DataImporterDefinition = Nothing

        If DataImporterDefinitions.TryGetValue(anImporterID, myDataImporterDefinition) Then
            Return CType(Activator.CreateInstance(myDataImporterDefinition.InterfaceType), IDataImporter)
        End If

        Return Nothing
    End Function
End Class
