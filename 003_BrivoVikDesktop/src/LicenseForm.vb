' Shows the machine's license state in a label bound to LicenseStatus, and lets the user activate
' a license code or re-check the current license. The constructor stores the status and license
' client it is given, binds the label, then calls HandleLicenseStatusUpdate at once, so an
' unlicensed machine tries a demo install as soon as the form is built. Each handler sets
' LicenseStatus and raises PropertyChanged so the binding redraws the label. LicenseValid is
' public and is not read within this class.
Imports System.ComponentModel
Imports BeldeVel.Core.NETStandard.Logging
Imports INotifyPropertyChanged = System.ComponentModel.INotifyPropertyChanged

Public Class LicenseForm
    Inherits WinFormsControls.BaseHHForm
    Implements INotifyPropertyChanged

    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))
    Private myClientLicense As Desaware.MachineLicense40.ClientLicense
    Private myLicenseStatus As CertificateInfo.LicenseStatus
    ''' <summary>
    ''' An auto-property does not raise PropertyChanged by itself, so each assignment below is
    ''' followed by a RaiseEvent with the same name; without it the bound label would keep its old
    ''' text.
    ''' </summary>
    Public Property LicenseStatus As String = ""
    ''' <summary>
    ''' Starts False and is set True only on activation success, Licensed, Demo or a successful demo
    ''' install; other outcomes either set it False or leave it unchanged.
    ''' </summary>
    Public Property LicenseValid As Boolean = False
    Public Sub New(aLicenseStatus As CertificateInfo.LicenseStatus, aClientLicense As Desaware.MachineLicense40.ClientLicense)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ShowInTaskbar = True

        myClientLicense = aClientLicense
        myLicenseStatus = aLicenseStatus

        ' The binding finds the property by the name "LicenseStatus", so renaming the property
        ' means changing this string and every PropertyChangedEventArgs string too.
        lbl_LicenseStatus.DataBindings.Add(New Binding("Text", Me, "LicenseStatus"))

        ' Runs after the binding is added so the first message reaches the label.
        HandleLicenseStatusUpdate()

    End Sub

    Private Sub btn_ActivateLicense_Click(sender As Object, e As EventArgs) Handles btn_ActivateLicense.Click

        DirectCast(Me, Control).Cursor = Cursors.WaitCursor

        ' Now verify the license is OK on the users machine.  Clean it as necessary

        Dim res As Desaware.MachineLicense40.InstallErrorResults = Desaware.MachineLicense40.InstallErrorResults.ProductNotInstalled

        ' The ProductNotInstalled default is always overwritten here.
        res = myClientLicense.InstallLicense(tb_InstallationCode.Text, CType(1, Desaware.MachineLicense40.InstallationModes))

        ' Only Success and InvalidProductLicense change the message; any other result leaves the
        ' label and LicenseValid as they were.
        Select Case res

            Case Desaware.MachineLicense40.InstallErrorResults.Success

                ' myLicenseStatus is not updated here, so a later refresh recomputes it from
                ' scratch.
                LicenseValid = True
                LicenseStatus = "License successfully activated."
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseStatus"))

            Case Desaware.MachineLicense40.InstallErrorResults.InvalidProductLicense
                LicenseStatus = "Invalid license code (hint: you can copy-paste your entire code into the form)."
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseStatus"))

        End Select

        DirectCast(Me, Control).Cursor = Cursors.Arrow

    End Sub

    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Updates and verifies through MainModule.ClientLicense, turns the result into a status with
    ''' myClientLicense, then redraws; a status that is still Unlicensed makes
    ''' HandleLicenseStatusUpdate try the demo install again.
    ''' </summary>
    Private Sub btn_RefreshLicense_Click(sender As Object, e As EventArgs) Handles btn_RefreshLicense.Click

        DirectCast(Me, Control).Cursor = Cursors.WaitCursor

        ' Now verify the license is OK on the users machine.  Clean it as necessary
        MainModule.ClientLicense.UpdateLicense(False)

        Dim res As Desaware.MachineLicense40.ValidationStatus
        res = MainModule.ClientLicense.VerifyLicense(False)

        myLicenseStatus = CertificateInfo.GetCertificateInfo(False, res, myClientLicense)

        HandleLicenseStatusUpdate()
        DirectCast(Me, Control).Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Maps myLicenseStatus to a message and a LicenseValid value; a status not listed leaves both
    ''' unchanged.
    ''' </summary>
    Private Sub HandleLicenseStatusUpdate()

        Select Case myLicenseStatus

            Case CertificateInfo.LicenseStatus.Licensed

                LicenseStatus = "This license is valid."
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseStatus"))
                LicenseValid = True

            Case CertificateInfo.LicenseStatus.Unlicensed

                ' Install the demo
                Dim res As Desaware.MachineLicense40.InstallErrorResults = Desaware.MachineLicense40.InstallErrorResults.ProductNotInstalled

                res = myClientLicense.InstallDemo(CType(0, Desaware.MachineLicense40.InstallationModes))

                ' Ensure settings are updated so VerifyLicense works
                MainModule.ClientLicense.UpdateLicense(False)

                MainModule.ClientLicense.VerifyLicense(False)

                Select Case res
                    Case Desaware.MachineLicense40.InstallErrorResults.Success
                        ' Because & binds looser than +, the addition runs first:
                        ' DemoDaysRemaining 4 gives "you have 5 days remaining", and 0 gives 1.
                        LicenseStatus = "Demo initialised, you have " & myClientLicense.DemoDaysRemaining + 1 & " days remaining."
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseStatus"))
                        LicenseValid = True

                    ' LicenseValid is not set here, so it keeps whatever value it already had.
                    Case Desaware.MachineLicense40.InstallErrorResults.DemoExpired
                        LicenseStatus = "Your demo has expired."
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseStatus"))

                    Case Desaware.MachineLicense40.InstallErrorResults.WebServiceNotAvailable
                        LicenseStatus = "Could not connect to license server to activate demo."
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseStatus"))

                    Case Else
                        LicenseStatus = "Failed to initialise demo.  Please contact support."
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseStatus"))
                End Select

            Case CertificateInfo.LicenseStatus.Demo

                LicenseStatus = "You have " & myClientLicense.DemoDaysRemaining + 1 & " days remaining in the demo."
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseStatus"))
                LicenseValid = True

            Case CertificateInfo.LicenseStatus.LicenseDisabled

                LicenseStatus = "This license has been disabled."
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseStatus"))
                LicenseValid = False

            Case CertificateInfo.LicenseStatus.LicenseExpired

                LicenseStatus = "This license has expired."
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LicenseStatus"))
                LicenseValid = False

        End Select

    End Sub

    Private Sub btn_Close_Click(sender As Object, e As EventArgs) Handles btn_Close.Click
        Me.Close()
    End Sub

End Class
