' Carries the outcome of a select back to the requesting client, identified by client ID and
' transaction ID. The two-argument constructor marks a failure and leaves the rows and column
' names as Nothing. The full constructor fills the rows, column names and routing tag. Check
' IsSuccessful before reading DataStruct or DataNameList.
Imports System.Collections

Public Class DB_SelectStatementResultMessage

    Private myClientID As Guid
    Private myIsSuccessful As Boolean
    Private myTransactionID As Guid
    Private myDataStruct As ArrayList
    Private myDataNameList As String()

    ''' <summary>
    ''' The only member that can change after construction. The class passes it through without
    ''' reading it.
    ''' </summary>
    Private _RoutingTagObject As Object
    Public Property RoutingTagObject As Object
        Get
            Return _RoutingTagObject
        End Get
        Set(value As Object)
            _RoutingTagObject = value
        End Set
    End Property

    Public ReadOnly Property IsSuccessful As Boolean
        Get
            Return myIsSuccessful
        End Get
    End Property

    Public ReadOnly Property TransactionID As Guid
        Get
            Return myTransactionID
        End Get
    End Property

    Public ReadOnly Property DataStruct As ArrayList
        Get
            Return myDataStruct
        End Get
    End Property

    Public ReadOnly Property DataNameList As String()
        Get
            Return myDataNameList
        End Get
    End Property

    Public ReadOnly Property ClientID As Guid
        Get
            Return myClientID
        End Get
    End Property

    ''' <summary>
    ''' Failure form: DataStruct, DataNameList and RoutingTagObject remain Nothing.
    ''' </summary>
    Public Sub New(aClientID As Guid, aTransactionID As Guid)
        myClientID = aClientID
        myTransactionID = aTransactionID
        myIsSuccessful = False
    End Sub

    Public Sub New(aClientID As Guid, aIsSuccessful As Boolean, aTransactionID As Guid, aDataStruct As ArrayList, aDataNameList As String(), aRoutingTagObject As Object)
        myClientID = aClientID
        myIsSuccessful = aIsSuccessful
        myTransactionID = aTransactionID
        myDataStruct = aDataStruct
        myDataNameList = aDataNameList
        Me.RoutingTagObject = aRoutingTagObject
    End Sub

End Class
