''' <summary>
''' Attribute for classes holding one table name in a public, writable field.
''' </summary>
<System.AttributeUsage(AttributeTargets.Class)>
Public Class DataTableAttribute
    Inherits System.Attribute


    Public TableName As String

    Sub New(ByVal containerName As String)
        Me.TableName = containerName
    End Sub

End Class
