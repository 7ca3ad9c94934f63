Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Interfaces

Public Class DataImportFactory

    Public Shared Property DataImporterDefinitions As New Dictionary(Of Guid, DataImporterDefinition)

    ''' <summary>
    ''' The entry-list importers (BaseEntryListImporter with DataImporterAttribute), filled with the
    ''' data importers; Import Entry List offers these.
    ''' </summary>
    Public Shared Property EntryListImporterDefinitions As New Dictionary(Of Guid, DataImporterDefinition)

    Public Shared Function GetEntryListImporter(anImporterID As Guid) As BaseEntryListImporter
        Dim myDefinition As DataImporterDefinition = Nothing

        If EntryListImporterDefinitions.TryGetValue(anImporterID, myDefinition) Then
            Return CType(Activator.CreateInstance(myDefinition.InterfaceType), BaseEntryListImporter)
        End If

        Return Nothing
    End Function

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

    ''' <summary>
    ''' Fills DataImporterDefinitions from the types that carry DataImporterAttribute and implement
    ''' IDataImporter: the program's start passes this assembly's types, then each plug-in's
    ''' GetDataImporters. One instance of each is made to read the files it asks for; an importer
    ''' with an ID already listed replaces the earlier one.
    ''' </summary>
    Public Shared Sub LoadDataImporterDefinitions(aTypes As IEnumerable(Of Type))
        For Each myType As Type In aTypes
            If Not myType.IsAbstract AndAlso GetType(BaseEntryListImporter).IsAssignableFrom(myType) Then
                Dim myEntryListAttribute = CType(Attribute.GetCustomAttribute(myType, GetType(DataImporterAttribute), False), DataImporterAttribute)
                If myEntryListAttribute IsNot Nothing Then
                    EntryListImporterDefinitions(myEntryListAttribute.ID) = New DataImporterDefinition With {.ID = myEntryListAttribute.ID, .Name = myEntryListAttribute.Name, .InterfaceType = myType}
                End If
                Continue For
            End If

            If myType.IsAbstract OrElse Not GetType(IDataImporter).IsAssignableFrom(myType) Then
                Continue For
            End If

            Dim myAttribute = CType(Attribute.GetCustomAttribute(myType, GetType(DataImporterAttribute), False), DataImporterAttribute)
            If myAttribute Is Nothing Then
                Continue For
            End If

            Dim myImporter = CType(Activator.CreateInstance(myType), IDataImporter)
            DataImporterDefinitions(myAttribute.ID) = New DataImporterDefinition With {
                .ID = myAttribute.ID,
                .Name = myAttribute.Name,
                .InterfaceType = myType,
                .ProtocolImportDescriptionsTimedSession = myImporter.ProtocolImportDescriptionsTimedSession,
                .ProtocolImportDescriptionsRaceSession = myImporter.ProtocolImportDescriptionsRaceSession}
        Next
    End Sub
End Class
