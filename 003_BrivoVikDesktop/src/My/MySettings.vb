Imports System.Configuration

Namespace My

    ''' <summary>
    ''' The settings' own code beside the designer's. Mono's settings provider writes every setting
    ''' on Save, and one still at its default value (never set) is written with an empty value: on
    ''' the next start a text setting loads as "" instead of its default (ELMSGTCCustomStopTime's
    ''' "" then fails to convert in UserOptions.LoadSettings).
    ''' </summary>
    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Each setting still at its default takes that value before the save, so it is written
        ''' with its value.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each myValue As SettingsPropertyValue In PropertyValues
                Dim myCurrentValue As Object = myValue.PropertyValue
                If myValue.UsingDefaultValue Then myValue.PropertyValue = myCurrentValue
            Next
        End Sub

    End Class

End Namespace
