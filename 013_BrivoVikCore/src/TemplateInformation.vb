''' <summary>
''' Pairs a template's Guid identifier with its options value.
''' </summary>
Public Class TemplateInformation
    Public Property TemplateID As Guid
    Public Property TemplateOptions
    
End Class
