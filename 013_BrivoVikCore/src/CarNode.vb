Imports BeldeVel.ReportGeneration.Globals

Public Class CarNode
    Inherits BaseNode
    ''' <summary>
    ''' Wraps the single car ID in a one-element array, so Values has the same shape as with the
    ''' array constructor.
    ''' </summary>
    Public Sub New(aCarAlias As String, aCarID As String)
        MyBase.New(aCarAlias, {aCarID}, eItemLevel.Car)


    End Sub

    Public Sub New(aCarAlias As String, aCarIDs() As String)
        MyBase.New(aCarAlias, aCarIDs, eItemLevel.Car)
    End Sub

End Class
