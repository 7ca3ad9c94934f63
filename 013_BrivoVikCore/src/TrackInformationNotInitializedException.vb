''' <summary>
''' Exception type that only passes its message to the base Exception.
''' </summary>
Public Class TrackInformationNotInitializedException
   Inherits Exception

   Public Sub New(ByVal message As String)
      MyBase.New(message)
   End Sub

End Class
