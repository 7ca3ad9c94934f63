' Holds page height limits for each orientation, which cap and scroll table elements, plus enums
' for element sizing and column types.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Data.Common

Public Module ReportingConstants
    Public TOTAL_USABLE_PAGE_HEIGHT_PORTRAIT As Integer = 986
    Public TOTAL_USABLE_PAGE_HEIGHT_LANDSCAPE As Integer = 739

    Public Enum ReportElementDimensionMode
        Fill
        Fixed
    End Enum
    Public Enum ColumnTypeEnum
        [String_]
        [Number]
        [Image]
    End Enum
End Module
