Imports BeldeVel.ReportGeneration.Globals

Public Class StintNode
    Inherits BaseNode

    ''' <summary>
    ''' Stint-level node that stores the given ID array as its Values.
    ''' </summary>
    Public Sub New(aStintAlias As String, aStintIDs() As String)
        MyBase.New(aStintAlias, aStintIDs, eItemLevel.Stint)

    End Sub


End Class
