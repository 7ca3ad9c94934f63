Partial Public Class CarProjectItem

    ''' <summary>
    ''' The category text of a car message that leaves the car's category as it is (the marker
    ''' that HandleCarUIUpdateMessage and the car items pass over).
    ''' </summary>
    Public Const NO_CALCULATION_REQUIRED As String = Global.BrivoVik.Core.Globals.IGNORE_FIELD_STRING

End Class
