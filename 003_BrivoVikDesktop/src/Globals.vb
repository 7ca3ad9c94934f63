' Holds application-wide values: per-user and machine-wide data folders, the settings file path,
' version values, the culture's CSV separator and a helper that rejects unusable times.
Imports System.IO

Public Module Globals

    Public APP_DATA_FOLDER As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\ZENDARIX Timing\"
    Public PROGRAM_DATA_FOLDER As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZENDARIX Development\ZENDARIX Timing\"

    Public STRATEGY_TOOLS_SETTINGS_FILE_PATH As String = Path.Combine(APP_DATA_FOLDER, "Parameters.xml")

    Public CURRENT_VERSION_NUMBER As String = "0.9"
    Public VERSION_NUMBER_CHECK_STRICT_MODE As Boolean = True

    ''' <summary>
    ''' Follows the current culture, which can be a semicolon where the comma is the decimal mark.
    ''' </summary>
    Public ReadOnly CSVSeparator As String = Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
    Public Enum CarProjectItemSortMode
        NoSort = 0
        TyreManufacturer
        Category
    End Enum


    ''' <summary>
    ''' True for a time that is no real value: NaN, infinite, negative, zero or Double.MaxValue (not known).
    ''' </summary>
    Public Function IsInvalidTime(ByVal aTime As Double) As Boolean
        ' Zero is rejected in addition to whatever the extension's own check excludes.
        Return Not BeldeVel.Core.NETStandard.Extensions.DoubleExtensions.IsValid(aTime) OrElse aTime = 0
    End Function

End Module
