Imports BrivoVik.Desktop
Imports Xunit

''' <summary>
''' The program's start behind the licence check: the licence library's stand-in refuses, so the
''' start ends at the licence window and goes no further.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Searches aForm and every nested container for controls named aName. Single throws when there
    ''' is none or more than one, so a renamed control fails the test at this point.
    ''' </summary>
    Private Shared Function FindControl(Of T As Control)(aForm As Form, aName As String) As T
        Return DirectCast(aForm.Controls.Find(aName, True).Single(), T)
    End Function

    <Fact>
    Public Sub StartWithoutLicenceEndsAtTheLicenceWindowAndDoesNotCreateMain()
        ' The list collects each licence window seen, and its length must end at one. myValidShown
        ' starts True, so the later False assertion only passes if a window actually reported an
        ' invalid licence.
        Dim myLicenceWindows As New List(Of LicenseForm)
        Dim myStatusShown As String = Nothing
        Dim myValidShown As Boolean = True
        Dim myOtherFormsShown As New List(Of String)

        ' Main runs its own message loop, so the test can only watch forms from Application.Idle,
        ' which fires on passes of that loop. Each new licence window has its status label and
        ' LicenseValid read, then is closed so the start can go on. Any other visible form is
        ' noted by type name.
        Dim myIdle As EventHandler =
            Sub(sender, e)
                For Each myForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If TypeOf myForm Is LicenseForm Then
                        ' Idle fires again and again, so Contains keeps a window seen on several
                        ' passes from being recorded twice.
                        If Not myLicenceWindows.Contains(myForm) Then
                            myLicenceWindows.Add(DirectCast(myForm, LicenseForm))
                            myStatusShown = FindControl(Of Label)(myForm, "lbl_LicenseStatus").Text
                            myValidShown = DirectCast(myForm, LicenseForm).LicenseValid
                            myForm.Close()
                        End If
                    ElseIf myForm.Visible Then
                        myOtherFormsShown.Add(myForm.GetType().Name)
                    End If
                Next
            End Sub

        AddHandler Application.Idle, myIdle
        Try
            ' Runs the program's real entry point on the test thread with no arguments. It returns
            ' once the start stops after the licence window.
            MainModule.Main(New String() {})
        Finally
            ' Removed in Finally so the handler never reacts to forms in later tests, even when
            ' Main throws.
            RemoveHandler Application.Idle, myIdle
        End Try

        Assert.Single(myLicenceWindows)
        Assert.False(myValidShown)
        Assert.Equal("Could not connect to license server to activate demo.", myStatusShown)
        Assert.Empty(myOtherFormsShown)
        ' The splash screen, plug-ins and Main come only after a valid licence.
        Assert.DoesNotContain(Application.OpenForms.Cast(Of Form), Function(f) TypeOf f Is SplashScreen OrElse f.Visible)
        ' Even when refused, the start has already created the licence object and the user
        ' options.
        Assert.NotNull(MainModule.ClientLicense)
        Assert.NotNull(UserOptions.GetInstance())
    End Sub

    <Fact>
    Public Sub LicenceWindowRefusesAKeyAndARefresh()
        MainModule.ClientLicense = New Desaware.MachineLicense40.ClientLicense
        ' GetCertificateInfo turns the fresh licence's VerifyLicense(False) result into a status,
        ' expected to be Unlicensed. The form is then built with that status.
        Dim myStatus As CertificateInfo.LicenseStatus = CertificateInfo.GetCertificateInfo(True, MainModule.ClientLicense.VerifyLicense(False), MainModule.ClientLicense)
        Assert.Equal(CertificateInfo.LicenseStatus.Unlicensed, myStatus)

        Using myForm As New LicenseForm(myStatus, MainModule.ClientLicense)
            ' Shown so that the form's buttons can be selected; PerformClick raises Click only on
            ' a button that can be selected.
            myForm.Show()
            ' A code in key form that is not accepted, so the status must begin with "Invalid
            ' license code".
            FindControl(Of TextBox)(myForm, "tb_InstallationCode").Text = "ABCD-1234-EFGH-5678"
            FindControl(Of Button)(myForm, "btn_ActivateLicense").PerformClick()
            Assert.False(myForm.LicenseValid)
            Assert.StartsWith("Invalid license code", myForm.LicenseStatus)

            ' Refresh reports the same connection failure the start shows, and leaves the licence
            ' invalid.
            FindControl(Of Button)(myForm, "btn_RefreshLicense").PerformClick()
            Assert.False(myForm.LicenseValid)
            Assert.Equal("Could not connect to license server to activate demo.", myForm.LicenseStatus)
        End Using
    End Sub

End Class
