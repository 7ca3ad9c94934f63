''' <summary>
''' Adapts the inherited per-category-and-car entry control to Double refuel values by giving it its
''' labels, parsing, validation and a default taken from user options.
''' </summary>
Public Class RefuelRateManualParameterEntryControl
    Inherits CategoryCarValuesForTrackStrategyParameters(Of Double)

    Public Sub New()
        MyBase.New("Refuel Rate", "Time to Refuel Each Lap of Burned Fuel")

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

    Protected Overrides Function GetDefaultValue() As Double
        ' Falls back to 1.0 when the UserOptions singleton has no instance. Otherwise the default
        ' follows the SecondsToAddPerLapOfFuelUsed setting.
        If UserOptions.GetInstance Is Nothing Then Return 1.0
        Return UserOptions.GetInstance.SecondsToAddPerLapOfFuelUsed
    End Function


    Protected Overrides Function StringValueIsValid(ByVal aValue As String) As Boolean
        Dim result As Double
        If Double.TryParse(aValue, result) = False Then
            Return False
        End If
        Return True
    End Function
End Class
