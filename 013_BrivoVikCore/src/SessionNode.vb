Imports BeldeVel.ReportGeneration.Globals

Public Class SessionNode
    Inherits BaseNode
    ''' <summary>
    ''' Session-level node that stores the given ID array as its Values.
    ''' </summary>
    Public Sub New(aSessionAlias As String, aSessionID() As String)
        MyBase.New(aSessionAlias, aSessionID, eItemLevel.Session)
    End Sub

End Class
