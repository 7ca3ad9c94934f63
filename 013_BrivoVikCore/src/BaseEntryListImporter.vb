''' <summary>
''' Base type for importers that turn a file path into timing messages.
''' </summary>
Public MustInherit Class BaseEntryListImporter
    Public MustOverride Function Importfile(aFilePath As String) As List(Of GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage)
End Class
