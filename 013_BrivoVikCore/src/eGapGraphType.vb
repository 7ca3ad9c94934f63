Imports System.ComponentModel.DataAnnotations

''' <summary>
''' What the gaps of a gap graph are measured against. Stands here rather than in 005 because the
''' gap data of the scoreboard (IGapData) are built on it; 005's copy stays out of its build.
''' </summary>
Public Enum eGapGraphType
    <Display(Name:="Reference Car")>
    CarAsReference
    <Display(Name:="Reference Time")>
    ReferenceLapTime
    <Display(Name:="Automatic Virtual Leader")>
    AutomaticVirtualLeader
End Enum
