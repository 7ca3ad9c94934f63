Imports System.IO
Imports System.Threading
Imports BeldeVel.Core.NETCore.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core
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

    Public ReadOnly PLUGIN_FOLDER As String = Path.Combine(Application.StartupPath, "PlugIns")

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

            Dim myKnownPlugins As Dictionary(Of Guid, PlugInInformation)
            Using mySplashScreen As New SplashScreen(Application.ProductVersion)
                mySplashScreen.Show()
                Application.DoEvents()

                myKnownPlugins = LoadPlugIns()
                FillRegistries(myKnownPlugins)
            End Using

            RunMain(myKnownPlugins, myStartupOptions.ProjectFilePath)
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
    ''' Every subfolder of the plug-in folder is one plug-in, loaded through PluginFrameworkHelpers;
    ''' the enabled ones bring their ribbon tabs.
    ''' </summary>
    Private Function LoadPlugIns() As Dictionary(Of Guid, PlugInInformation)
        Dim myKnownPlugins As New Dictionary(Of Guid, PlugInInformation)
        Dim myPlugins As ICollection(Of IBrivoVikPlugin) = PluginFrameworkHelpers.LoadPlugins(Of IBrivoVikPlugin)(PLUGIN_FOLDER, Function(p) p.PluginID.ToString(), PluginFrameworkHelpers.GetDefaultTargetVersionNumbers(Globals.CURRENT_VERSION_NUMBER), Globals.VERSION_NUMBER_CHECK_STRICT_MODE)
        For Each myPlugin As IBrivoVikPlugin In myPlugins
            If myKnownPlugins.ContainsKey(myPlugin.PluginID) Then Continue For
            Dim myInformation As New PlugInInformation(myPlugin.Name, myPlugin.GetType().Assembly.GetName().Version.ToString(), True, myPlugin.PluginID) With {.Plugin = myPlugin}
            myKnownPlugins.Add(myPlugin.PluginID, myInformation)
            Dim myTabs As List(Of HHRibbonTab) = myPlugin.GetRibbonTabs()
            If myTabs IsNot Nothing Then CustomRibbonTabs.AddRange(myTabs)
        Next
        Return myKnownPlugins
    End Function

    ''' <summary>
    ''' The importer registry from the core's DataImporterAttribute classes and the plug-ins'
    ''' importers; the protocol registry in RegisterMessageParsers; the timing message serializer
    ''' that the timing server and its clients use.
    ''' </summary>
    Private Sub FillRegistries(aKnownPlugins As Dictionary(Of Guid, PlugInInformation))
        MessageSerialization.Initialize()
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
        For Each myInformation As PlugInInformation In aKnownPlugins.Values
            Dim myImporters As List(Of Type) = myInformation.Plugin.GetDataImporters()
            If myImporters IsNot Nothing Then DataImportFactory.LoadDataImporterDefinitions(myImporters)
        Next
        RegisterMessageParsers(aKnownPlugins)
    End Sub

    Private Sub RegisterMessageParsers(aKnownPlugins As Dictionary(Of Guid, PlugInInformation))
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(CommunicationInterfaceFactory).Assembly)
        CommunicationInterfaceFactory.RegisterMessageParsers(GetType(BrivoVik.Core.CS.CommunicationInterfaces.MessageParsers.SwissTimingKafkaMessageParser).Assembly)
        For Each myInformation As PlugInInformation In aKnownPlugins.Values
            Dim myParsers As List(Of MessageParserDefinition) = myInformation.Plugin.GetMessageParsers()
            If myParsers Is Nothing Then Continue For
            For Each myParser As MessageParserDefinition In myParsers
                CommunicationInterfaceFactory.RegisterMessageParsers(myParser.Type.Assembly)
                ' The plug-in's own creator builds its parser.
                For Each myDefinition As CommunicationInterfaceDefinition In CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values
                    If myDefinition.InterfaceType Is myParser.Type AndAlso myParser.MessageParserCreator IsNot Nothing Then
                        myDefinition.MessageParserCreator = myParser.MessageParserCreator
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Creates Main, which runs until its last workbook closes, then saves Main's settings
    ''' (its body: MainModule.RunMain.vb).
    ''' </summary>
    Partial Private Sub RunMain(aKnownPlugins As Dictionary(Of Guid, PlugInInformation), aProjectPath As String)
    End Sub

End Module
