Imports Newtonsoft.Json

Public MustInherit Class AbstractJSONChartDataPoint

    ''' <summary>
    ''' Serialised as e. Zero means a real point; any other value means an empty one that line-chart
    ''' scans skip.
    ''' </summary>
    <JsonProperty(PropertyName:="e")>
    Public Property isEmpty As Integer = 0

    ''' <summary>
    ''' Serialised as a.
    ''' </summary>
    <JsonProperty(PropertyName:="a")>
    Public Property additionalData As New Dictionary(Of String, Object)

    Public MustOverride ReadOnly Property x As Object
    Public MustOverride ReadOnly Property y As Object

    ''' <summary>
    ''' any data other than x and y can be added to this collection and will be included in the JSON as it is serialised
    ''' the data is added to the property bag with the key and val provided by the following lines
    ''' </summary>
    ''' <param name="aKey">the key for the item in the property bag</param>
    ''' <param name="aVal">the value for that key - can be anything that is serialisable by Newtonsoft</param>
    Public Sub AddAdditionalData(aKey As String, aVal As Object)
        ' Dictionary.Add throws on a duplicate or Nothing key, so each key can be added only once
        ' per point.
        additionalData.Add(aKey, aVal)
    End Sub

End Class
