''' <summary>
''' Carries whether report creation succeeded, defaulting to success with an empty user message.
''' </summary>
Public Class ReportCreationReturnMessage
    Public Property Successful As Boolean = True
    Public Property MessageToUser As String = ""

    Public Sub New()

    End Sub

End Class
