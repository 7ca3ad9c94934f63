''' <summary>
''' Carries one transaction GUID, fixed in the constructor and exposed only through a read-only
''' property.
''' </summary>
Public Class DB_CancelSelectSubmission
    Private myTransactionID As Guid

    Public ReadOnly Property TransactionID As Guid
        Get
            Return myTransactionID
        End Get
    End Property

    Public Sub New(ByVal aTransactionID As Guid)
        myTransactionID = aTransactionID
    End Sub
End Class
