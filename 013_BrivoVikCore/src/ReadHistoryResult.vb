''' <summary>
''' Defines small holders for read-history results and for created or modified custom objects. It
''' also defines a container that pairs a message with its elapsed time and a sort rank based on the
''' message's type.
''' </summary>
Public Class ReadHistoryResult
    Public Sub New(messages As List(Of Object))
        Me.Messages = messages
    End Sub

    Public Property Messages As List(Of Object)

End Class

Public Class CreatedCustomObject
    Public Sub New(customObject As Object)
        Me.CustomObject = customObject
    End Sub

    Public Property CustomObject As Object

End Class

Public Class ModifiedCustomObject
    Public Sub New(customObject As Object)
        Me.CustomObject = customObject
    End Sub

    Public Property CustomObject As Object

End Class

Public Class TimeStampedMessageContainer

    ''' <summary>
    ''' Message is typed Object, so any value is accepted. Nothing fails both TypeOf checks.
    ''' </summary>
    Public Sub New(elapsedTime As TimeSpan, message As Object)
        _ElapsedTime = elapsedTime
        _Message = message
        ' Lap gets rank 1 and LineCrossing gets rank 2. Any other type keeps the Integer default
        ' of 0, so it would sort first when ordered ascending by SortValue.
        If TypeOf message Is IndyCarSchema.Types.Lap Then
            _SortValue = 1
        ElseIf TypeOf message Is IndyCarSchema.Types.LineCrossing Then
            _SortValue = 2
        End If
    End Sub
    Public ReadOnly Property ElapsedTime As TimeSpan
    Public ReadOnly Property Message As Object
    Public ReadOnly Property SortValue As Integer

End Class
