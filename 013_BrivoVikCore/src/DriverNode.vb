Imports BeldeVel.ReportGeneration.Globals

Public Class DriverNode
    Inherits BaseNode
    ''' <summary>
    ''' Wraps the single driver ID in a one-element array, so Values matches the array constructor's
    ''' shape.
    ''' </summary>
    Public Sub New(aDriverAlias As String, aDriverID As String)
        MyBase.New(aDriverAlias, {aDriverID}, eItemLevel.Driver)
    End Sub

    Public Sub New(aDriverAlias As String, aDriverIDs() As String)
        MyBase.New(aDriverAlias, aDriverIDs, eItemLevel.Driver)
    End Sub
End Class
