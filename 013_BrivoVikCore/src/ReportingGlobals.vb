''' <summary>
''' Values that the report pages and their profiles share.
''' </summary>
Public Module ReportingGlobals

    Public Enum PageOrientation
        None
        Portrait
        Landscape
    End Enum

End Module
