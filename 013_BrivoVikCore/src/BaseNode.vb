Imports BeldeVel.ReportGeneration.Globals

''' <summary>
''' Tree node holding an alias, an array of ID values and a level. Parent links are set only through
''' AddChild. Values keeps the caller's array reference, because arrays are not copied on
''' assignment.
''' </summary>
Public MustInherit Class BaseNode
    Private myAliasID As String
    Private myValues() As String
    Private myLevel As eItemLevel
    Public Property Parent As BaseNode
    Public Property Children As New List(Of BaseNode)
    Public ReadOnly Property AliasID As String
        Get
            Return myAliasID
        End Get
    End Property
    Public ReadOnly Property Values() As String()
        Get
            Return myValues
        End Get
    End Property

    Public ReadOnly Property Level As eItemLevel
        Get
            Return myLevel
        End Get
    End Property

    Public Sub New(anAliasID As String, aValues() As String, aLevel As eItemLevel)
        myAliasID = anAliasID
        myValues = aValues
        myLevel = aLevel
    End Sub

    ''' <summary>
    ''' Sets the back-reference before appending, so the child can walk up to this node. The child
    ''' is not removed from the Children of any earlier parent.
    ''' </summary>
    Public Sub AddChild(aNode As BaseNode)
        aNode.Parent = Me

        Children.Add(aNode)
    End Sub

    ''' <summary>
    ''' Scans direct children only. A match needs both the same alias and the same values as judged
    ''' by StringArrayComparer.Compare, so two children sharing one alias but holding different IDs
    ''' are told apart.
    ''' </summary>
    Public Function ChildrenContainsByID(anAliasID As String, anId As String()) As Boolean

        For Each xChild As BaseNode In Me.Children
            If xChild.AliasID = anAliasID AndAlso BeldeVel.Core.NETStandard.Helpers.StringArrayComparer.Compare(xChild.Values, anId) Then
                Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' Factory for the level-specific subclasses. Only Car, Driver and Stint are mapped, so
    ''' Session, Category or any other level yields Nothing and callers must check for it.
    ''' </summary>
    Public Shared Function GetNewNode(aLevel As eItemLevel, anAlias As String, aValues() As String) As BaseNode
        Select Case aLevel
            Case eItemLevel.Car
                Return New CarNode(anAlias, aValues)
            Case eItemLevel.Driver
                Return New DriverNode(anAlias, aValues)
            Case eItemLevel.Stint
                Return New StintNode(anAlias, aValues)
        End Select
        Return Nothing
    End Function

End Class
