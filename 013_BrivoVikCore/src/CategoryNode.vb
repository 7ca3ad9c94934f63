Imports BeldeVel.ReportGeneration.Globals

Public Class CategoryNode
    Inherits BaseNode

    ''' <summary>
    ''' Wraps the single category ID in a one-element array, giving Values the same shape as the
    ''' array constructor.
    ''' </summary>
    Public Sub New(aCategoryAlias As String, aCategoryID As String)
        MyBase.New(aCategoryAlias, {aCategoryID}, eItemLevel.Category)
    End Sub

    Public Sub New(aCategoryAlias As String, aCategoryIDs() As String)
        MyBase.New(aCategoryAlias, aCategoryIDs, eItemLevel.Category)
    End Sub

End Class
