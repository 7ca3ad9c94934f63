' Bundles a report's structure definition, its UI content selection and its chapter into one
' holder whose three properties are all set by the single constructor.
Imports BeldeVel.ReportGeneration

Public Class ReportDataDefinition

    Public Property StructureDefinition As ReportDefinition
    Public Property ContentSelection As BrivoVikReportUIInterface

    Public Property ReportChapter As ReportChapter

    Public Sub New(aStructureDefinition As ReportDefinition, aContentSelection As BrivoVikReportUIInterface,
                   aReportChapter As ReportChapter)
        StructureDefinition = aStructureDefinition
        ContentSelection = aContentSelection
        Me.ReportChapter = aReportChapter
    End Sub

End Class
