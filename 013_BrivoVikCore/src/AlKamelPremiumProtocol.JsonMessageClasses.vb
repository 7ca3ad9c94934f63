' Plain data containers with only auto-properties and no logic; the partial class declared here
' adds no members. RootAlKamelTimingMessage nests timing, then analysis, then three string-keyed
' dictionaries of per-car laps, pit-ins and pit-outs, so every level must be non-Nothing before
' walking down. Each lap in turn holds dictionaries of sectors, loop sectors and sections.
Partial Public Class AlKamelPremiumProtocol

End Class


Public Class AlKamelLoginMessage

    Public Property user As String
    Public Property password As String
    ''' <summary>
    ''' These four defaults are set at construction and stay unless overwritten, while user and
    ''' password start as Nothing.
    ''' </summary>
    Public Property app As String = "AppName"
    Public Property app_ver As String = "1.0.0"
    Public Property protocol As String = "AKS V2 Protocol"
    Public Property protocol_ver As String = "1.0.0"

End Class

Public Class AlKamelLoginReplyMessage

    Public Property name As String
    Public Property ver As String
    Public Property min_ver As String
    ''' <summary>
    ''' pingRate and timeout are strings, so any numeric use needs parsing by the caller.
    ''' </summary>
    Public Property pingRate As String
    Public Property timeout As String

End Class

Public Class AlKamelErrorReplyMessage

    Public Property reason As String
    Public Property advice As String

End Class

Public Class RootAlKamelTimingMessage
    Public Property timing As AlKamelTimingMessage
End Class

Public Class AlKamelTimingMessage
    Public Property analysis As AlKamelAnalysisObject
End Class

Public Class AlKamelAnalysisObject
    ''' <summary>
    ''' Each value here wraps a second dictionary, so reaching one lap takes two lookups: a string
    ''' key, then an Integer key.
    ''' </summary>
    Public Property laps As Dictionary(Of String, AlKamelCarLapsAnalysisObject)
    Public Property pitIn As Dictionary(Of String, AlKamelCarPitInsAnalysisObject)
    Public Property pitOut As Dictionary(Of String, AlKamelCarPitOutsAnalysisObject)
End Class

Public Class AlKamelCarLapsAnalysisObject
    Public Property laps As Dictionary(Of Integer, AlKamelLapAnalysisObject)
End Class

Public Class AlKamelCarPitInsAnalysisObject
    Public Property participant As String
    Public Property pits As Dictionary(Of String, AlKamelPitInAnalysisObject)
End Class

Public Class AlKamelCarPitOutsAnalysisObject
    Public Property participant As String
    Public Property pits As Dictionary(Of String, AlKamelPitOutAnalysisObject)
End Class

Public Class AlKamelLapAnalysisObject
    Public Property driver As Integer
    Public Property lapNum As Integer
    Public Property sectors As Dictionary(Of String, AlKamelSectorAnalysisObject)
    ''' <summary>
    ''' loopSectors uses Integer keys, while sectors and sections use string keys.
    ''' </summary>
    Public Property loopSectors As Dictionary(Of Integer, AlKamelLoopAnalysisObject)
    Public Property sections As Dictionary(Of String, AlKamelSectionAnalysisObject)
    ''' <summary>
    ''' These are Long, but sector, loop and section times are Integer.
    ''' </summary>
    Public Property startTime As Long
    Public Property time As Long
    Public Property topSpeed As Double
End Class

Public Class AlKamelSectorAnalysisObject
    Public Property flag As String
    Public Property isValid As Boolean
    Public Property number As Integer
    Public Property time As Integer
End Class

Public Class AlKamelLoopAnalysisObject
    Public Property dayTime As Long
    Public Property number As Integer
    Public Property time As Integer
End Class

Public Class AlKamelSectionAnalysisObject
    Public Property dayTime As Long
    Public Property isValid As Boolean
    Public Property name As String
    Public Property speed As Double
    Public Property time As Integer
End Class

Public Class AlKamelPitInAnalysisObject
    Public Property dayTime As Long
    Public Property driver As Integer
    Public Property lapNumber As Integer
    Public Property transponderCode As String
    ''' <summary>
    ''' A transponder has both a string code and a separate Integer index.
    ''' </summary>
    Public Property transponderIndex As Integer
End Class
