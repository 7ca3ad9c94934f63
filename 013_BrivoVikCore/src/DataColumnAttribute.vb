''' <summary>
''' Marks a property with a column name and a .NET type. The constructor sets both values, and both
''' stay writable through the properties.
''' </summary>
<System.AttributeUsage(AttributeTargets.Property)>
Public Class DataColumnAttribute
    Inherits System.Attribute


    Private _ColumnName As String
    Public Property ColumnName() As String
        Get
            Return _ColumnName
        End Get
        Set(ByVal Value As String)
            _ColumnName = Value
        End Set
    End Property

    Private _ColumnType As Type
    Public Property ColumnType() As Type
        Get
            Return _ColumnType
        End Get
        Set(ByVal Value As Type)
            _ColumnType = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigns through the public properties rather than the backing fields, so a Nothing argument
    ''' is stored as is.
    ''' </summary>
    Sub New(ByVal name As String, ByVal type As Type)
        ColumnName = name
        ColumnType = type
    End Sub

End Class
