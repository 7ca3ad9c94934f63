''' <summary>
''' Entry control for per-category car values of type Double that gives the base class its "Avg Lap
''' Time" label and description. Text counts as valid only if Double.TryParse succeeds. Text that
''' cannot be parsed becomes 0, while the default value is Double.MaxValue.
''' </summary>
Public Class AverageLapTimeManualParameterEntryControl
    Inherits CategoryCarValuesForTrackStrategyParameters(Of Double)

    Public Sub New()
        MyBase.New("Avg Lap Time", "Average Lap Time For a Stint")

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Protected Overrides Function ParseValue(aStringValue As String) As Double
        Dim lTemp As Double
        If (Double.TryParse(aStringValue, lTemp)) Then
            Return lTemp
        End If
        Return 0
    End Function
    Protected Overrides Function GetDefaultValue() As Double
        Return Double.MaxValue
    End Function
    Protected Overrides Function StringValueIsValid(aValue As String) As Boolean
        Dim lTemp As Double
        Return Double.TryParse(aValue, lTemp)
    End Function
End Class
