''' <summary>
''' Adapts the inherited per-category-and-car entry control to Double degradation values by giving
''' it its labels, parsing, validation and default.
''' </summary>
Public Class LapTimeDegradationManualParameterEntryControl
    Inherits CategoryCarValuesForTrackStrategyParameters(Of Double)

    Public Sub New()
        MyBase.New("Lap Time Degradation", "Average Lap Time Degradation For a Stint")

        ' This call is required by the designer.
        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Text that will not parse becomes 0, so "abc" loads as 0.
    ''' </summary>
    Protected Overrides Function ParseValue(aStringValue As String) As Double
        Dim result As Double
        If (Double.TryParse(aStringValue, result)) Then

            Return result
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Double.MaxValue is the value supplied as the default.
    ''' </summary>
    Protected Overrides Function GetDefaultValue() As Double
        Return Double.MaxValue
    End Function

    Protected Overrides Function StringValueIsValid(ByVal aValue As String) As Boolean
        Dim result As Double
        If Double.TryParse(aValue, result) = False Then
            Return False
        End If
        Return True
    End Function
End Class
