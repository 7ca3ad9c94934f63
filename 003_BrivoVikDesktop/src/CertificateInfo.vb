''' <summary>
''' Turns the licence library's verification answer into the licence states that LicenseForm
''' shows. Only the library's own answer counts: whatever it does not report as licensed is
''' treated as unlicensed.
''' </summary>
Public Class CertificateInfo

    Public Enum LicenseStatus
        Unlicensed = 0
        Licensed
        Demo
        LicenseDisabled
        LicenseExpired
    End Enum

    ''' <summary>
    ''' anIsStartup tells the check made by the program's start from a refresh asked for in the
    ''' licence window; both read the same verification answer.
    ''' </summary>
    Public Shared Function GetCertificateInfo(anIsStartup As Boolean, aValidationStatus As Desaware.MachineLicense40.ValidationStatus, aClientLicense As Desaware.MachineLicense40.ClientLicense) As LicenseStatus
        Select Case aValidationStatus
            Case Desaware.MachineLicense40.ValidationStatus.Unlicensed
                Return LicenseStatus.Unlicensed
            Case Else
                Return LicenseStatus.Unlicensed
        End Select
    End Function

End Class
