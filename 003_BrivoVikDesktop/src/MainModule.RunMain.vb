''' <summary>
''' The rest of MainModule's start: Main, created once the licence check has passed and the
''' plug-ins and registries are loaded; it runs until its last workbook closes, then its settings
''' are saved.
''' </summary>
Partial Public Module MainModule

    Private Sub RunMain(aKnownPlugins As Dictionary(Of Guid, PlugInInformation), aProjectPath As String)
        Dim myMain As New Global.BrivoVik.Desktop.Main(aKnownPlugins, aProjectPath)
        ' Main ends the message loop (Application.Exit) when its last workbook closes.
        Application.Run()
        myMain.SaveSettings()
    End Sub

End Module
