''' <summary>
''' Adapts the inherited per-category-and-car entry control to Integer stint lengths by giving it
''' labels, integer parsing, validation and a default.
''' </summary>
Public Class StintLengthManualParameterEntryControl
    Inherits CategoryCarValuesForTrackStrategyParameters(Of Integer)

    Public Sub New()
        MyBase.New("Stint Length", "Number of Laps in Stint")

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Rejects 0, which ParseValue returns for text it cannot read. It also rejects
    ''' Integer.MaxValue, which GetDefaultValue returns, so both unparseable text and the untouched
    ''' default count as invalid.
    ''' </summary>
    Protected Overrides Function IsValueValid(aValue As Integer) As Boolean
        If aValue = 0 Then Return False
        If aValue = Integer.MaxValue Then Return False
        Return True
    End Function

    Protected Overrides Function ParseValue(aStringValue As String) As Integer
        Dim result As Integer
        If (Integer.TryParse(aStringValue, result)) Then
            Return result
        End If
        Return 0
    End Function

    Protected Overrides Function GetDefaultValue() As Integer
        Return Integer.MaxValue
    End Function

    ''' <summary>
    ''' Integer parsing is required, so "12.5" fails even though it is a number.
    ''' </summary>
    Protected Overrides Function StringValueIsValid(ByVal aValue As String) As Boolean
        Dim result As Integer
        If Integer.TryParse(aValue, result) = False Then
            Return False
        End If
        Return True
    End Function
End Class
