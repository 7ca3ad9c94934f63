' Behaves as PropertyGridCollection, except that its ToString yields no text.
Imports BrivoVik.Core

Public Class SilentPropertyGridCollection
    Inherits PropertyGridCollection

    Public Overrides Function ToString() As String
        Return ""
    End Function

End Class
