''' <summary>
''' Vertical axis drawn on the left with its label rotated -90 degrees; the range runs from the
''' graph height down to 0, so larger values plot higher on a screen where y grows downward.
''' </summary>
Public Class JSONChartYAxis
    Inherits JSONChartAxis


    Public Sub New(aLabelText As String, aGraphHeight As Integer)
        MyBase.New(New JSONChartAxisLabel(aLabelText, 0, 6, "0.71em", "rotate(-90)"), "y axis")

        range(0) = aGraphHeight
        range(1) = 0

        translate = ""
        orient = "left"
    End Sub

    ''' <summary>
    ''' Same as the constructor above, but also hands a fixed minimum and maximum to the base axis.
    ''' </summary>
    Public Sub New(aLabelText As String, aGraphHeight As Integer, aMinY As Double, aMaxY As Double)
        MyBase.New(New JSONChartAxisLabel(aLabelText, 0, 6, "0.71em", "rotate(-90)"), "y axis", aMinY, aMaxY)

        range(0) = aGraphHeight
        range(1) = 0

        translate = ""
        orient = "left"
    End Sub
End Class
