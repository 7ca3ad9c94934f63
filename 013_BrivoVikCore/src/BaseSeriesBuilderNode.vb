Imports BeldeVel.ReportGeneration.Charting
Imports BeldeVel.ReportGeneration.Globals

''' <summary>
''' Tree node whose aliases and values are kept as two parallel lists: index i of VariableAliases
''' pairs with index i of VariableValues.
''' </summary>
Public Class BaseSeriesBuilderNode
    Private myVariableAlias As List(Of String)
    Private myVariableValues As List(Of String())
    Private myLevel As eItemLevel

    Public ReadOnly Property VariableValues As List(Of String())
        Get
            Return myVariableValues
        End Get
    End Property
    Public ReadOnly Property VariableAliases As List(Of String)
        Get
            Return myVariableAlias
        End Get
    End Property

    Public ReadOnly Property Level As eItemLevel
        Get
            Return myLevel
        End Get
    End Property

    Public Property Parent As BaseSeriesBuilderNode
    Public Property Children As New List(Of BaseSeriesBuilderNode)


    ''' <summary>
    ''' Single-variable form that wraps the alias and value array into fresh one-element lists. For
    ''' example, ({"7"}, "car", Car) gives aliases ["car"] and values [{"7"}].
    ''' </summary>
    Public Sub New(aVariableValue() As String, aVariableAlias As String, aLevel As eItemLevel)
        MyBase.New()
        myVariableValues = New List(Of String())
        myVariableValues.Add(aVariableValue)
        myVariableAlias = New List(Of String)
        myVariableAlias.Add(aVariableAlias)
        myLevel = aLevel
    End Sub

    ''' <summary>
    ''' Keeps the caller's lists themselves, so later changes the caller makes to them show through
    ''' this node.
    ''' </summary>
    Public Sub New(aVariableValues As List(Of String()), aVariableAliases As List(Of String), aLevel As eItemLevel)
        MyBase.New()
        myVariableValues = aVariableValues
        myVariableAlias = aVariableAliases
        myLevel = aLevel
    End Sub

    ''' <summary>
    ''' Sets Parent before appending, the same way BaseNode.AddChild does.
    ''' </summary>
    Public Sub AddChild(aNode As BaseSeriesBuilderNode)
        aNode.Parent = Me
        Children.Add(aNode)
    End Sub
End Class
