Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.4.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property LastUsedBasicGraphXAxis() As Integer
            Get
                Return CType(Me("LastUsedBasicGraphXAxis"),Integer)
            End Get
            Set
                Me("LastUsedBasicGraphXAxis") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property LastUsedBasicGraphYAxis() As Integer
            Get
                Return CType(Me("LastUsedBasicGraphYAxis"),Integer)
            End Get
            Set
                Me("LastUsedBasicGraphYAxis") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property SeparatePlotsForEachDriver() As Boolean
            Get
                Return CType(Me("SeparatePlotsForEachDriver"),Boolean)
            End Get
            Set
                Me("SeparatePlotsForEachDriver") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property MRU_ProjectPath() As String
            Get
                Return CType(Me("MRU_ProjectPath"),String)
            End Get
            Set
                Me("MRU_ProjectPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property CarProjectItemSortMode() As Integer
            Get
                Return CType(Me("CarProjectItemSortMode"),Integer)
            End Get
            Set
                Me("CarProjectItemSortMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.0.0.0")>  _
        Public Property SettingsVersion() As String
            Get
                Return CType(Me("SettingsVersion"),String)
            End Get
            Set
                Me("SettingsVersion") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property WECQualiSortEnabled() As Boolean
            Get
                Return CType(Me("WECQualiSortEnabled"),Boolean)
            End Get
            Set
                Me("WECQualiSortEnabled") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property AutoRaceMode() As Boolean
            Get
                Return CType(Me("AutoRaceMode"),Boolean)
            End Get
            Set
                Me("AutoRaceMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property RaceMode() As Boolean
            Get
                Return CType(Me("RaceMode"),Boolean)
            End Get
            Set
                Me("RaceMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property LastUsedStintGraphXAxis() As Integer
            Get
                Return CType(Me("LastUsedStintGraphXAxis"),Integer)
            End Get
            Set
                Me("LastUsedStintGraphXAxis") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property LastUsedStintGraphYAxis() As Integer
            Get
                Return CType(Me("LastUsedStintGraphYAxis"),Integer)
            End Get
            Set
                Me("LastUsedStintGraphYAxis") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property MRU_ProjectCreationDirectory() As String
            Get
                Return CType(Me("MRU_ProjectCreationDirectory"),String)
            End Get
            Set
                Me("MRU_ProjectCreationDirectory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property MRU_ProjectTemplateName() As String
            Get
                Return CType(Me("MRU_ProjectTemplateName"),String)
            End Get
            Set
                Me("MRU_ProjectTemplateName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property EnableSmartColumnNameCompletion() As Boolean
            Get
                Return CType(Me("EnableSmartColumnNameCompletion"),Boolean)
            End Get
            Set
                Me("EnableSmartColumnNameCompletion") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("5419")>  _
        Public Property SingleSectorTrackLength() As Double
            Get
                Return CType(Me("SingleSectorTrackLength"),Double)
            End Get
            Set
                Me("SingleSectorTrackLength") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("6")>  _
        Public Property SessionLength() As Double
            Get
                Return CType(Me("SessionLength"),Double)
            End Get
            Set
                Me("SessionLength") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property YellowFlagFuelConsumptionScalingFactor() As Double
            Get
                Return CType(Me("YellowFlagFuelConsumptionScalingFactor"),Double)
            End Get
            Set
                Me("YellowFlagFuelConsumptionScalingFactor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property CarFollowingOnTrackMapEnabled() As Boolean
            Get
                Return CType(Me("CarFollowingOnTrackMapEnabled"),Boolean)
            End Get
            Set
                Me("CarFollowingOnTrackMapEnabled") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("24")>  _
        Public Property CarToFollowOnTrackMap() As String
            Get
                Return CType(Me("CarToFollowOnTrackMap"),String)
            End Get
            Set
                Me("CarToFollowOnTrackMap") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property TimeLostForFuelOnlyPitstop() As Double
            Get
                Return CType(Me("TimeLostForFuelOnlyPitstop"),Double)
            End Get
            Set
                Me("TimeLostForFuelOnlyPitstop") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property TimeLostForFuelAndTyresPitstop() As Double
            Get
                Return CType(Me("TimeLostForFuelAndTyresPitstop"),Double)
            End Get
            Set
                Me("TimeLostForFuelAndTyresPitstop") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property SessionDefinedByDistance() As Boolean
            Get
                Return CType(Me("SessionDefinedByDistance"),Boolean)
            End Get
            Set
                Me("SessionDefinedByDistance") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("394")>  _
        Public Property NumberOfLapsInDistanceLimitedSession() As Integer
            Get
                Return CType(Me("NumberOfLapsInDistanceLimitedSession"),Integer)
            End Get
            Set
                Me("NumberOfLapsInDistanceLimitedSession") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("3")>  _
        Public Property NumberOfTemplateSectors() As Integer
            Get
                Return CType(Me("NumberOfTemplateSectors"),Integer)
            End Get
            Set
                Me("NumberOfTemplateSectors") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property NumberOfTemplateSpeedTraps() As Integer
            Get
                Return CType(Me("NumberOfTemplateSpeedTraps"),Integer)
            End Get
            Set
                Me("NumberOfTemplateSpeedTraps") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
        Public Property NumberOfTemplateNonTrackSectors() As Integer
            Get
                Return CType(Me("NumberOfTemplateNonTrackSectors"),Integer)
            End Get
            Set
                Me("NumberOfTemplateNonTrackSectors") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property CleanShutdown() As Boolean
            Get
                Return CType(Me("CleanShutdown"),Boolean)
            End Get
            Set
                Me("CleanShutdown") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property TimeLostCarsOnTrackMapEnabled() As Boolean
            Get
                Return CType(Me("TimeLostCarsOnTrackMapEnabled"),Boolean)
            End Get
            Set
                Me("TimeLostCarsOnTrackMapEnabled") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("C:\Users\Developer\Documents\GitHub\HTMLReports\dist")>  _
        Public Property ReportingLibrarySourcePath() As String
            Get
                Return CType(Me("ReportingLibrarySourcePath"),String)
            End Get
            Set
                Me("ReportingLibrarySourcePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property GP2GP3LastSectorAnalysisFile() As String
            Get
                Return CType(Me("GP2GP3LastSectorAnalysisFile"),String)
            End Get
            Set
                Me("GP2GP3LastSectorAnalysisFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property GP2GP3LastRaceHistoryFile() As String
            Get
                Return CType(Me("GP2GP3LastRaceHistoryFile"),String)
            End Get
            Set
                Me("GP2GP3LastRaceHistoryFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property BESLastSectorAnalysisFile() As String
            Get
                Return CType(Me("BESLastSectorAnalysisFile"),String)
            End Get
            Set
                Me("BESLastSectorAnalysisFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property BESLastPitStopFile() As String
            Get
                Return CType(Me("BESLastPitStopFile"),String)
            End Get
            Set
                Me("BESLastPitStopFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ELMSGTCUseCustomStopTime() As Boolean
            Get
                Return CType(Me("ELMSGTCUseCustomStopTime"),Boolean)
            End Get
            Set
                Me("ELMSGTCUseCustomStopTime") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("60")>  _
        Public Property ELMSGTCCustomStopTime() As String
            Get
                Return CType(Me("ELMSGTCCustomStopTime"),String)
            End Get
            Set
                Me("ELMSGTCCustomStopTime") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property SortScoreboardAtSectors() As Boolean
            Get
                Return CType(Me("SortScoreboardAtSectors"),Boolean)
            End Get
            Set
                Me("SortScoreboardAtSectors") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property MovingAverageDefaultLapsBefore() As Integer
            Get
                Return CType(Me("MovingAverageDefaultLapsBefore"),Integer)
            End Get
            Set
                Me("MovingAverageDefaultLapsBefore") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property MovingAverageDefaultLapsAfter() As Integer
            Get
                Return CType(Me("MovingAverageDefaultLapsAfter"),Integer)
            End Get
            Set
                Me("MovingAverageDefaultLapsAfter") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("%^&*&^%")>  _
        Public Property DefaultGapTrackMapReferenceCar() As String
            Get
                Return CType(Me("DefaultGapTrackMapReferenceCar"),String)
            End Get
            Set
                Me("DefaultGapTrackMapReferenceCar") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property DefaultCustomReportLogoPath() As String
            Get
                Return CType(Me("DefaultCustomReportLogoPath"),String)
            End Get
            Set
                Me("DefaultCustomReportLogoPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property SelectedProtocolForImport() As String
            Get
                Return CType(Me("SelectedProtocolForImport"),String)
            End Get
            Set
                Me("SelectedProtocolForImport") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property IsRaceForImport() As Boolean
            Get
                Return CType(Me("IsRaceForImport"),Boolean)
            End Get
            Set
                Me("IsRaceForImport") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property XBestNumberOfLaps() As Integer
            Get
                Return CType(Me("XBestNumberOfLaps"),Integer)
            End Get
            Set
                Me("XBestNumberOfLaps") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("20")>  _
        Public Property XPercentBestLaps() As Integer
            Get
                Return CType(Me("XPercentBestLaps"),Integer)
            End Get
            Set
                Me("XPercentBestLaps") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("20")>  _
        Public Property MovingLaptimeAverageWindowSize() As Integer
            Get
                Return CType(Me("MovingLaptimeAverageWindowSize"),Integer)
            End Get
            Set
                Me("MovingLaptimeAverageWindowSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("7")>  _
        Public Property MovingAverageXBestLaps() As Integer
            Get
                Return CType(Me("MovingAverageXBestLaps"),Integer)
            End Get
            Set
                Me("MovingAverageXBestLaps") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("8080")>  _
        Public Property HTTPServerPortNumber() As Integer
            Get
                Return CType(Me("HTTPServerPortNumber"),Integer)
            End Get
            Set
                Me("HTTPServerPortNumber") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("8081")>  _
        Public Property SignalRServerPortNumber() As Integer
            Get
                Return CType(Me("SignalRServerPortNumber"),Integer)
            End Get
            Set
                Me("SignalRServerPortNumber") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastLayoutProjectPath() As String
            Get
                Return CType(Me("LastLayoutProjectPath"),String)
            End Get
            Set
                Me("LastLayoutProjectPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastLayoutName() As String
            Get
                Return CType(Me("LastLayoutName"),String)
            End Get
            Set
                Me("LastLayoutName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("15")>  _
        Public Property MinimumNumberOfLapsInRaceStint() As Integer
            Get
                Return CType(Me("MinimumNumberOfLapsInRaceStint"),Integer)
            End Get
            Set
                Me("MinimumNumberOfLapsInRaceStint") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property SelectedProtocolForBulkImport() As String
            Get
                Return CType(Me("SelectedProtocolForBulkImport"),String)
            End Get
            Set
                Me("SelectedProtocolForBulkImport") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property IsRaceForBulkImport() As Boolean
            Get
                Return CType(Me("IsRaceForBulkImport"),Boolean)
            End Get
            Set
                Me("IsRaceForBulkImport") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property MergeSessionsDuringBulkImport() As Boolean
            Get
                Return CType(Me("MergeSessionsDuringBulkImport"),Boolean)
            End Get
            Set
                Me("MergeSessionsDuringBulkImport") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("5")>  _
        Public Property CleanFunctionThreshold() As Double
            Get
                Return CType(Me("CleanFunctionThreshold"),Double)
            End Get
            Set
                Me("CleanFunctionThreshold") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property TSServerEnabled() As Boolean
            Get
                Return CType(Me("TSServerEnabled"),Boolean)
            End Get
            Set
                Me("TSServerEnabled") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("24689")>  _
        Public Property TSServerListeningPort() As Integer
            Get
                Return CType(Me("TSServerListeningPort"),Integer)
            End Get
            Set
                Me("TSServerListeningPort") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("5,10")>  _
        Public Property BestXQuantitiesForReporting() As String
            Get
                Return CType(Me("BestXQuantitiesForReporting"),String)
            End Get
            Set
                Me("BestXQuantitiesForReporting") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property AutoCheckForUpdates() As Boolean
            Get
                Return CType(Me("AutoCheckForUpdates"),Boolean)
            End Get
            Set
                Me("AutoCheckForUpdates") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property AllowCheckForOneDriveConflict() As Boolean
            Get
                Return CType(Me("AllowCheckForOneDriveConflict"),Boolean)
            End Get
            Set
                Me("AllowCheckForOneDriveConflict") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("20")>  _
        Public Property BestXPercentQuantitiesForReporting() As String
            Get
                Return CType(Me("BestXPercentQuantitiesForReporting"),String)
            End Get
            Set
                Me("BestXPercentQuantitiesForReporting") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property AutoReportLogs() As Boolean
            Get
                Return CType(Me("AutoReportLogs"),Boolean)
            End Get
            Set
                Me("AutoReportLogs") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property AskIfCanAutoReportLogs() As Boolean
            Get
                Return CType(Me("AskIfCanAutoReportLogs"),Boolean)
            End Get
            Set
                Me("AskIfCanAutoReportLogs") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property TimeZoneOffset() As Integer
            Get
                Return CType(Me("TimeZoneOffset"),Integer)
            End Get
            Set
                Me("TimeZoneOffset") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("65")>  _
        Public Property FixedStintLength() As Double
            Get
                Return CType(Me("FixedStintLength"),Double)
            End Get
            Set
                Me("FixedStintLength") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property UseBlancpainDrivingTimeRules() As Boolean
            Get
                Return CType(Me("UseBlancpainDrivingTimeRules"),Boolean)
            End Get
            Set
                Me("UseBlancpainDrivingTimeRules") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DrivingTimeStopsAtSessionDuration() As Boolean
            Get
                Return CType(Me("DrivingTimeStopsAtSessionDuration"),Boolean)
            End Get
            Set
                Me("DrivingTimeStopsAtSessionDuration") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property UseNewProjectWizard() As Boolean
            Get
                Return CType(Me("UseNewProjectWizard"),Boolean)
            End Get
            Set
                Me("UseNewProjectWizard") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastUsedCarSelectionForGraph() As String
            Get
                Return CType(Me("LastUsedCarSelectionForGraph"),String)
            End Get
            Set
                Me("LastUsedCarSelectionForGraph") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastUsedReferenceCarForGapGraph() As String
            Get
                Return CType(Me("LastUsedReferenceCarForGapGraph"),String)
            End Get
            Set
                Me("LastUsedReferenceCarForGapGraph") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ConfirmBeforeClosingWorksheet() As Boolean
            Get
                Return CType(Me("ConfirmBeforeClosingWorksheet"),Boolean)
            End Get
            Set
                Me("ConfirmBeforeClosingWorksheet") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property LastUsedIsReferenceLapTimeMode() As Boolean
            Get
                Return CType(Me("LastUsedIsReferenceLapTimeMode"),Boolean)
            End Get
            Set
                Me("LastUsedIsReferenceLapTimeMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property LastUsedReferenceLapTime() As Double
            Get
                Return CType(Me("LastUsedReferenceLapTime"),Double)
            End Get
            Set
                Me("LastUsedReferenceLapTime") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property LastUsedGapGraphMode() As Integer
            Get
                Return CType(Me("LastUsedGapGraphMode"),Integer)
            End Get
            Set
                Me("LastUsedGapGraphMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastUsedReferenceCategoryForGapGraph() As String
            Get
                Return CType(Me("LastUsedReferenceCategoryForGapGraph"),String)
            End Get
            Set
                Me("LastUsedReferenceCategoryForGapGraph") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("00000000-0000-0000-0000-000000000000")>  _
        Public Property SelectedDataImporterID() As Global.System.Guid
            Get
                Return CType(Me("SelectedDataImporterID"),Global.System.Guid)
            End Get
            Set
                Me("SelectedDataImporterID") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ReportTemplateLibraryPath2017() As String
            Get
                Return CType(Me("ReportTemplateLibraryPath2017"),String)
            End Get
            Set
                Me("ReportTemplateLibraryPath2017") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property PredictedStrategyType() As Integer
            Get
                Return CType(Me("PredictedStrategyType"),Integer)
            End Get
            Set
                Me("PredictedStrategyType") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property RaceLengthMode() As Integer
            Get
                Return CType(Me("RaceLengthMode"),Integer)
            End Get
            Set
                Me("RaceLengthMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("17:43")>  _
        Public Property RaceFinishTimeOfDay() As String
            Get
                Return CType(Me("RaceFinishTimeOfDay"),String)
            End Get
            Set
                Me("RaceFinishTimeOfDay") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property UseTimeOfDayForTimedSession() As Boolean
            Get
                Return CType(Me("UseTimeOfDayForTimedSession"),Boolean)
            End Get
            Set
                Me("UseTimeOfDayForTimedSession") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ExtraLapAfterTimeCertain() As Boolean
            Get
                Return CType(Me("ExtraLapAfterTimeCertain"),Boolean)
            End Get
            Set
                Me("ExtraLapAfterTimeCertain") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property EnforcedNumberOfPitstopsEnabled() As Boolean
            Get
                Return CType(Me("EnforcedNumberOfPitstopsEnabled"),Boolean)
            End Get
            Set
                Me("EnforcedNumberOfPitstopsEnabled") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property EnforcedNumberOfPitstops() As Integer
            Get
                Return CType(Me("EnforcedNumberOfPitstops"),Integer)
            End Get
            Set
                Me("EnforcedNumberOfPitstops") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DisableRaceProjectCalculations() As Boolean
            Get
                Return CType(Me("DisableRaceProjectCalculations"),Boolean)
            End Get
            Set
                Me("DisableRaceProjectCalculations") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property PitStopLengthMode() As Integer
            Get
                Return CType(Me("PitStopLengthMode"),Integer)
            End Get
            Set
                Me("PitStopLengthMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property RaceFinishMode() As Integer
            Get
                Return CType(Me("RaceFinishMode"),Integer)
            End Get
            Set
                Me("RaceFinishMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property LiveExcelExportAddNTSOptions() As Integer
            Get
                Return CType(Me("LiveExcelExportAddNTSOptions"),Integer)
            End Get
            Set
                Me("LiveExcelExportAddNTSOptions") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property LapTimeAsSpeed() As Boolean
            Get
                Return CType(Me("LapTimeAsSpeed"),Boolean)
            End Get
            Set
                Me("LapTimeAsSpeed") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ResetLastSectorEveryLap() As Boolean
            Get
                Return CType(Me("ResetLastSectorEveryLap"),Boolean)
            End Get
            Set
                Me("ResetLastSectorEveryLap") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1.1")>  _
        Public Property TowCalculatorSlowSectorThreshold() As Double
            Get
                Return CType(Me("TowCalculatorSlowSectorThreshold"),Double)
            End Get
            Set
                Me("TowCalculatorSlowSectorThreshold") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("8")>  _
        Public Property TowCalculatorNoTowGap() As Double
            Get
                Return CType(Me("TowCalculatorNoTowGap"),Double)
            End Get
            Set
                Me("TowCalculatorNoTowGap") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property TowCalculatorAditionalSectors() As Integer
            Get
                Return CType(Me("TowCalculatorAditionalSectors"),Integer)
            End Get
            Set
                Me("TowCalculatorAditionalSectors") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property EnableTowCalculator() As Boolean
            Get
                Return CType(Me("EnableTowCalculator"),Boolean)
            End Get
            Set
                Me("EnableTowCalculator") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ForceCarsToPitInAddSfAndPitOut() As Boolean
            Get
                Return CType(Me("ForceCarsToPitInAddSfAndPitOut"),Boolean)
            End Get
            Set
                Me("ForceCarsToPitInAddSfAndPitOut") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property SecondaryCarToFollowOnTrackMap() As String
            Get
                Return CType(Me("SecondaryCarToFollowOnTrackMap"),String)
            End Get
            Set
                Me("SecondaryCarToFollowOnTrackMap") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property ExtraTime() As Double
            Get
                Return CType(Me("ExtraTime"),Double)
            End Get
            Set
                Me("ExtraTime") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastReplaySeriesName() As String
            Get
                Return CType(Me("LastReplaySeriesName"),String)
            End Get
            Set
                Me("LastReplaySeriesName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastReplayYear() As String
            Get
                Return CType(Me("LastReplayYear"),String)
            End Get
            Set
                Me("LastReplayYear") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastReplayEvent() As String
            Get
                Return CType(Me("LastReplayEvent"),String)
            End Get
            Set
                Me("LastReplayEvent") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastReplaySession() As String
            Get
                Return CType(Me("LastReplaySession"),String)
            End Get
            Set
                Me("LastReplaySession") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastReplayProtocol() As String
            Get
                Return CType(Me("LastReplayProtocol"),String)
            End Get
            Set
                Me("LastReplayProtocol") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property LastReplayName() As String
            Get
                Return CType(Me("LastReplayName"),String)
            End Get
            Set
                Me("LastReplayName") = value
            End Set
        End Property
    End Class
End Namespace
