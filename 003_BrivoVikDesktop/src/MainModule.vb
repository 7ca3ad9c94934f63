Imports System.Threading
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports CommandLine

''' <summary>
''' The program's start: command-line options, user options, the licence check, the splash screen,
''' the plug-ins from the folder beside the program and the protocol and importer registries, then
''' Main, which runs until its last workbook closes. The shared members are the ones the rest of
''' the program reads.
''' </summary>
Partial Public Module MainModule

    Private logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' The UI thread's context, set once the first form exists; Nothing means "already on the UI".
    ''' </summary>
    Public UISyncContext As SynchronizationContext

    ''' <summary>
    ''' A never shown form whose handle lets background threads Invoke onto the UI thread.
    ''' </summary>
    Public FORM_FOR_INVOKE As Form

    Public ClientLicense As Desaware.MachineLicense40.ClientLicense

    ''' <summary>
    ''' The ribbon tabs of the enabled plug-ins, added to every new workbook.
    ''' </summary>
    Public CustomRibbonTabs As New List(Of HHRibbonTab)

    <STAThread>
    Public Sub Main(args As String())
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim myStartupOptions As New StartupOptions
        Parser.Default.ParseArguments(Of StartupOptions)(args).WithParsed(Sub(o) myStartupOptions = o)

        Dim myIsFirstInstance As Boolean = True
        Using myInstanceMutex As New Mutex(True, "BrivoVikDesktop", myIsFirstInstance)
            If Not myIsFirstInstance AndAlso Not myStartupOptions.AllowParallelInstances Then
                MessageBox.Show("The software is already running.", "BrivoVik", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            UserOptions.Initialize(UserOptions.UserOptionsMode.Local)

            FORM_FOR_INVOKE = New FormForInvoke
            FORM_FOR_INVOKE.Show()
            UISyncContext = SynchronizationContext.Current

            If Not CheckLicense() Then
                logger.InfoExt("{5C0E3B57-4F0B-4D5B-9A77-0F7C2D1E6A41}", "No valid license: the software closes.")
                Exit Sub
            End If

            Using mySplashScreen As New SplashScreen(Application.ProductVersion)
                mySplashScreen.Show()
                Application.DoEvents()

                StartProgram(mySplashScreen, myStartupOptions.ProjectFilePath)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Verifies the machine's licence and shows the licence window unless it is valid; True only
    ''' when the window ends with a valid licence.
    ''' </summary>
    Public Function CheckLicense() As Boolean
        ClientLicense = New Desaware.MachineLicense40.ClientLicense
        ClientLicense.UpdateLicense(False)
        Dim myValidationStatus As Desaware.MachineLicense40.ValidationStatus = ClientLicense.VerifyLicense(False)
        Dim myLicenseStatus As CertificateInfo.LicenseStatus = CertificateInfo.GetCertificateInfo(True, myValidationStatus, ClientLicense)

        Using myLicenseForm As New LicenseForm(myLicenseStatus, ClientLicense)
            If myLicenseStatus = CertificateInfo.LicenseStatus.Licensed AndAlso myLicenseForm.LicenseValid Then
                Return True
            End If
            myLicenseForm.StartPosition = FormStartPosition.CenterScreen
            myLicenseForm.ShowDialog()
            Return myLicenseForm.LicenseValid
        End Using
    End Function

    ''' <summary>
    ''' Loads the plug-ins, fills the protocol and importer registries, closes the splash screen
    ''' and runs Main until its last workbook closes (MainModule.2.vb: waits on the plug-in
    ''' interface, CommunicationInterfaceFactory and Main in the build).
    ''' </summary>
    Partial Private Sub StartProgram(aSplashScreen As SplashScreen, aProjectPath As String)
    End Sub

End Module
