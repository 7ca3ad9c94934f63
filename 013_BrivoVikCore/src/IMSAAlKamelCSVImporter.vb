' Registered importer that reuses AlKamelCSVImporter, with its constructor setting IsNorthAmerica
' to True.
Imports BrivoVik.Core.Definitions.DataImport.Implementation

<DataImporter("{3C18935B-7B0A-48C7-B68F-816ED972B2BF}", "Al Kamel North America", "1.0.0")>
Public Class IMSAAlKamelCSVImporter
    Inherits AlKamelCSVImporter

    Public Sub New()
        IsNorthAmerica = True
    End Sub
End Class
