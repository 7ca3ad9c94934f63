Imports System.IO
Imports BeldeVel.Core.NETCore.Helpers
Imports BrivoVik.Core
Imports BrivoVik.Desktop.Definitions.PlugInFramework

''' <summary>
''' The rest of MainModule's start: the plug-ins from the folder beside the program, the protocol
''' and importer registries filled from TSMessageParserAttribute, DataImporterAttribute and the
''' plug-ins, then Main, which runs until its last workbook closes; its settings are saved after.
''' </summary>
Partial Public Module MainModule

    Public ReadOnly PLUGIN_FOLDER As String = Path.Combine(Application.StartupPath, "PlugIns")

    Private Sub StartProgram(aSplashScreen As SplashScreen, aProjectPath As String)
        Dim myKnownPlugins As Dictionary(Of Guid, PlugInInformation) = LoadPlugIns()
        FillRegistries(myKnownPlugins)
        aSplashScreen.Close()

        Dim myMain As New Global.BrivoVik.Desktop.Main(myKnownPlugins, aProjectPath)
        ' Main ends the message loop (Application.Exit) when its last workbook closes.
        Application.Run()
        myMain.SaveSettings()
    End Sub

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
    ''' importers; the protocol registry in RegisterMessageParsers.
    ''' </summary>
    Private Sub FillRegistries(aKnownPlugins As Dictionary(Of Guid, PlugInInformation))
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

End Module
