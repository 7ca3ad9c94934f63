Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Globalization
Imports System.IO.IsolatedStorage
Imports System.Security.AccessControl
Imports System.Security.Permissions
Imports DevComponents.DotNetBar
Imports BeldeVel.Core.WinForms.Helpers
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Notifications
Imports BrivoVik.WinFormsControls

''' <summary>
''' Single shared set of user options, shown in a property grid through the Category, DisplayName,
''' Browsable, TypeConverter and Editor attributes. Values live in one of three places: private
''' fields, copied to and from My.Settings only by LoadSettings and SaveSettings; My.Settings
''' itself, written as soon as the property is set; or WinFormsControlsUserOptions, shared with the
''' controls library. Setters return early when the value is unchanged, so events fire only on a
''' real change.
''' </summary>
Public Class UserOptions
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only by the XBestLapsQuantity setter, after the field already holds the new value,
    ''' with that accepted value as its argument. A rejected value of zero or below never reaches
    ''' handlers, because the setter exits before this point.
    ''' </summary>
    Public Event UpdateXBestNumberOfLaps(newNumberOfLaps As Integer)
    ''' <summary>
    ''' Raised only by the XPercentBestLapsPercentage setter, carrying the percentage it has just
    ''' stored. NewOptionsUIUpdateMessageRequired always follows it, so a handler attached to both
    ''' events runs twice for one change.
    ''' </summary>
    Public Event UpdateXPercentBestNumberOfLapsPercentage(newPercentage As Integer)
    Public Event LaptimeDisplayFormatChanged()
    ''' <summary>
    ''' Raised by both moving-average setters. The first argument is the window size and the second
    ''' the number of best laps. Both are read from the fields after the store, so a handler never
    ''' sees the old value of the option that just changed.
    ''' </summary>
    Public Event UpdateMovingLaptimeAverage(newWindowSize As Integer, numberOfLapsInAverage As Integer)
    Public Event ChampionshipFilterEnabledChanged()
    Public Event ChampionshipFilterStringChanged()
    ''' <summary>
    ''' A general refresh request with no data. It is raised after the lap-time-as-speed,
    ''' last-sector reset, X-best, X% and moving-average setters store a change, so handlers must
    ''' read the current values back from this instance.
    ''' </summary>
    Public Event NewOptionsUIUpdateMessageRequired()
    ''' <summary>
    ''' Raised by the track-map options, including the pit stop time losses and the refuel options
    ''' kept in WinFormsControlsUserOptions. It carries no data, so a handler must re-read every
    ''' track-map value it uses.
    ''' </summary>
    Public Event NewTrackOptionsUIUpdateMessageRequired()
    ''' <summary>
    ''' Raised by the two driving-time setters. Each change builds a new container from My.Settings,
    ''' so every raise hands out its own object holding both flags.
    ''' </summary>
    Public Event UpdateDrivingTimeCalculationSettings(aDrivingTimeCalculationSettingsContainer As DrivingTimeCalculationSettingsContainer)
    ''' <summary>
    ''' Raised by the setters whose values live in WinFormsControlsUserOptions and affect shared
    ''' displays. RaiseEventUpdateOptionsSettingsContainer also raises it for callers outside the
    ''' class.
    ''' </summary>
    Public Event UpdateOptionsSettingsContainer()

    ''' <summary>
    ''' Raised only by LapTimesAsSpeeds, just before NewOptionsUIUpdateMessageRequired, so handlers
    ''' of this event run before the general refresh.
    ''' </summary>
    Public Event UpdateLapTimeAsSpeedSettings()

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' One logger shared by every instance. Passing the ExtendedLogger type gives access to
    ''' InfoExt, which the session setters use to log each change together with its new value.
    ''' </summary>
    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Local reads and writes My.Settings and settings files. Server ignores both and uses fixed
    ''' values.
    ''' </summary>
    Public Enum UserOptionsMode

        Local = 0
        Server = 1

    End Enum

    ''' <summary>
    ''' Shared, so the mode applies to whichever instance exists. It holds Local, the zero member,
    ''' until Initialize assigns it. LoadSettings, SaveSettings and LoadSettingsFile all branch on
    ''' it.
    ''' </summary>
    Private Shared myUserOptionsMode As UserOptionsMode
    ''' <summary>
    ''' The instance that GetInstance returns. Each Initialize call replaces it, and nothing else in
    ''' the class writes to it.
    ''' </summary>
    Private Shared myInstance As UserOptions

    ''' <summary>
    ''' Must be called before GetInstance, and the mode must be stored before construction because
    ''' the constructor's LoadSettings branches on it. Calling it again builds a fresh instance;
    ''' handlers attached to the previous instance stay on that instance.
    ''' </summary>
    Public Shared Sub Initialize(ByVal aMode As UserOptionsMode)

        myUserOptionsMode = aMode
        ' Building the instance runs LoadSettings, so the options are already populated by the
        ' time GetInstance can return them.
        myInstance = New UserOptions

    End Sub

    ''' <summary>
    ''' Returns Nothing until Initialize has been called.
    ''' </summary>
    Public Shared Function GetInstance() As UserOptions

        Return myInstance

    End Function

    ''' <summary>
    ''' The string names a group of options, not a single property: "RaceFinishCalculation",
    ''' "TowCalculator", "SortScoreboardAtSectors" or "FormulaE". Listeners only see this text, so
    ''' the spellings must stay exactly as they are.
    ''' </summary>
    Public Event UserOptionChanged(ByVal sender As UserOptions, ByVal anOptionChanged As String)

    ''' <summary>
    ''' Private so that instances only come from Initialize. MultiSessionImport is not persisted
    ''' anywhere and always starts False.
    ''' </summary>
    Private Sub New()
        MultiSessionImport = False
        ' LoadSettings runs before the new instance is stored in myInstance, so no handler can be
        ' attached yet. Any UserOptionChanged raised here by the SessionLength or ExtraTime
        ' setters reaches no listener.
        LoadSettings()
    End Sub

    ''' <summary>
    ''' Overwrites the file with a single "Parameters" root holding one child element per option.
    ''' CloseOutput makes disposing the writer close the file. Values are read through the
    ''' properties, so settings kept in My.Settings and in WinFormsControlsUserOptions are included
    ''' as well as the fields.
    ''' </summary>
    Public Sub SaveSettingsFile(ByVal settingsFilePath As String)

        ' Indent puts each option on its own line, so saved files can be read and compared by
        ' hand. XmlDocument.Load drops that whitespace again by default, so it never shows up as
        ' child nodes in LoadFromXML.
        Dim xmlSettings As New Xml.XmlWriterSettings()
        xmlSettings.Indent = True
        xmlSettings.CloseOutput = True

        ' XmlWriter.Create with a path creates or truncates the file at once, before any option
        ' value has been gathered. If building the document then throws, the previous contents of
        ' the file are already gone.
        Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(settingsFilePath, xmlSettings)

            ' The whole document is built in memory first and written in a single WriteTo call at
            ' the end.
            Dim a_XmlDoc As New Xml.XmlDocument

            ' CreateElement only makes a detached node owned by a_XmlDoc. SaveToXML creates every
            ' child through element.OwnerDocument, so all the children belong to this same
            ' document and can be appended without import.
            Dim element As Xml.XmlElement = a_XmlDoc.CreateElement("Parameters")
            SaveToXML(element)

            ' The root is attached only after all its children are in place. Nothing is written
            ' until WriteTo, so this order does not change the file.
            a_XmlDoc.AppendChild(element)

            ' WriteTo pushes the whole tree through the writer. The output is flushed when the
            ' Using block disposes the writer.
            a_XmlDoc.WriteTo(writer)

        End Using

    End Sub

    ''' <summary>
    ''' Refreshes this instance from the source that belongs to the current mode. The constructor
    ''' calls it once. A later call on the live instance reloads the field-backed values without
    ''' events, except for the two property assignments below, which can notify listeners.
    ''' </summary>
    Public Sub LoadSettings()
        Select Case myUserOptionsMode
            Case UserOptionsMode.Local


                ' Most values are written straight into the backing fields, so no change events
                ' are raised and the setters' range checks do not apply to values coming from
                ' My.Settings.
                myELMSGTCUseCustomStopTime = My.Settings.ELMSGTCUseCustomStopTime
                myELMSGTCCustomStopTime = My.Settings.ELMSGTCCustomStopTime
                ' My.Settings.FixedStintLength backs the FixedStintLengthMinutes property. The XML
                ' element uses the same FixedStintLength name.
                myFixedStintLength = My.Settings.FixedStintLength
                myCarToFollowOnTrackMap = My.Settings.CarToFollowOnTrackMap
                myTimeLostCarsOnTrackMapEnabled = My.Settings.TimeLostCarsOnTrackMapEnabled
                myTimeLostForFuelOnlyPitstop = My.Settings.TimeLostForFuelOnlyPitstop
                myTimeLostForFuelAndTyresPitstop = My.Settings.TimeLostForFuelAndTyresPitstop
                myCarFollowingOnTrackMapEnabled = My.Settings.CarFollowingOnTrackMapEnabled
                mySortScoreboardAtSectors = My.Settings.SortScoreboardAtSectors
                ' SessionLength and ExtraTime go through their properties, unlike the field writes
                ' around them. A stored value of 0 or less, or a negative extra time, is therefore
                ' ignored and the previous value kept. When LoadSettings is called on a live
                ' instance, these two can raise UserOptionChanged.
                SessionLength = My.Settings.SessionLength
                ExtraTime = My.Settings.ExtraTime
                ' These settings are stored as integers and cast back to their enums. An integer
                ' with no matching enum member is kept as is.
                myPredictedStrategyType = CType(My.Settings.PredictedStrategyType, eStintLengthLimit)
                myRaceLengthMode = CType(My.Settings.RaceLengthMode, eRaceLengthMode)
                ' The time of day is copied as text without the HH:mm check that the
                ' RaceFinishTimeOfDay setter applies, so whatever My.Settings holds becomes the
                ' finish time.
                _raceFinishTimeOfDay = My.Settings.RaceFinishTimeOfDay
                _useTimeOfDayForTimedSession = My.Settings.UseTimeOfDayForTimedSession
                _extraLapAfterTimeCertain = My.Settings.ExtraLapAfterTimeCertain
                ' The longer My.Settings name NumberOfLapsInDistanceLimitedSession backs
                ' NumberOfLapsInSession. SaveSettings and the XML file both use the longer name
                ' too.
                myNumberOfLapsInSession = My.Settings.NumberOfLapsInDistanceLimitedSession
                myEnforcedNumberOfPitstopsEnabled = My.Settings.EnforcedNumberOfPitstopsEnabled
                myEnforcedNumberOfPitstops = My.Settings.EnforcedNumberOfPitstops
                ' XBestNumberOfLaps backs XBestLapsQuantity, and XPercentBestLaps on the next line
                ' backs XPercentBestLapsPercentage. The same names are used as XML element names.
                myXBestLapsQuantity = My.Settings.XBestNumberOfLaps
                myXPercentBestLapsPercentage = My.Settings.XPercentBestLaps
                myMovingLaptimeAverageWindowSize = My.Settings.MovingLaptimeAverageWindowSize
                ' MovingAverageXBestLaps backs MovingLaptimeAverageXBestLaps. The window size and
                ' the best-laps count are loaded separately, and nothing here compares one with
                ' the other.
                myMovingLaptimeAverageXBestLaps = My.Settings.MovingAverageXBestLaps

                ' An empty library path is replaced by the default template library under
                ' PROGRAM_DATA_FOLDER. The default is written into My.Settings itself, so later
                ' reads see it.
                If My.Settings.ReportTemplateLibraryPath2017 = "" Then
                    ' The path is built by plain concatenation with no separator added, so
                    ' PROGRAM_DATA_FOLDER must end with a backslash for the result to point inside
                    ' that folder. LoadFromXML builds the same path for an empty element.
                    My.Settings.ReportTemplateLibraryPath2017 = PROGRAM_DATA_FOLDER & "Default Report Definitions\Templates\DefaultTemplateLibrary.tlib"
                End If

                ' The setting holds a one-shot value. When it differs from the marker string, it
                ' is copied into GapMapReferenceCar and then overwritten with the marker. Later
                ' loads find the marker and leave GapMapReferenceCar alone, so the copy happens
                ' only once and a later change to the reference car is not undone at start-up.
                If My.Settings.DefaultGapTrackMapReferenceCar = "%^&*&^%" Then 'Load from UserOptions if not default value of %^&*&^% which means had not already been loaded in
                Else
                    ' Setting the property writes WinFormsControlsUserOptions.DefaultReferenceCar,
                    ' so the one-shot copy lands in the storage shared with the controls library,
                    ' not in a field of this class.
                    GapMapReferenceCar = My.Settings.DefaultGapTrackMapReferenceCar
                    ' Only the in-memory My.Settings changes here. The marker lasts across runs
                    ' only once My.Settings is saved, and no method in this class saves it.
                    My.Settings.DefaultGapTrackMapReferenceCar = "%^&*&^%"
                End If

            ' Server mode never reads My.Settings and uses these fixed values. Fields not listed
            ' here keep whatever value they already had, which on first construction is the type
            ' default or the field initializer.
            Case UserOptionsMode.Server

                myELMSGTCUseCustomStopTime = False
                myELMSGTCCustomStopTime = 60
                ' The fixed 65-minute stint is written straight to the field, like the other
                ' server values, so the setter's low-value check is not involved.
                myFixedStintLength = 65
                ' The server follows car 24, held in the same comma-separated text form a user
                ' would type, here with a single entry.
                myCarToFollowOnTrackMap = "24"
                myTimeLostCarsOnTrackMapEnabled = False
                myTimeLostForFuelOnlyPitstop = 60
                myTimeLostForFuelAndTyresPitstop = 90
                myCarFollowingOnTrackMapEnabled = False
                ' Unlike the field writes around it, this and ExtraTime go through their setters.
                ' On a live instance that holds a different length, the assignment raises
                ' UserOptionChanged with the race finish tag.
                SessionLength = 6
                ' Zero passes the ExtraTime check, which only refuses negative values, so this
                ' assignment takes effect.
                ExtraTime = 0
                ' Ten laps for a distance-limited session. The X-best count and X% percentage
                ' below are also 10, and the moving average uses a window of 20 with its 7 best.
                myNumberOfLapsInSession = 10
                myXBestLapsQuantity = 10
                myXPercentBestLapsPercentage = 10
                myMovingLaptimeAverageWindowSize = 20
                myMovingLaptimeAverageXBestLaps = 7


        End Select

    End Sub

    ''' <summary>
    ''' Copies only the field-backed values into My.Settings. Properties that store straight into
    ''' My.Settings are already there. Nothing here calls My.Settings.Save, and Server mode copies
    ''' nothing.
    ''' </summary>
    Public Sub SaveSettings()

        Select Case myUserOptionsMode
            Case UserOptionsMode.Local

                My.Settings.ELMSGTCUseCustomStopTime = myELMSGTCUseCustomStopTime
                My.Settings.ELMSGTCCustomStopTime = myELMSGTCCustomStopTime
                My.Settings.FixedStintLength = myFixedStintLength
                ' CarToFollowOnTrackMap is field-backed, so a change only reaches My.Settings
                ' here. SecondaryCarToFollowOnTrackMap is written to My.Settings as soon as it is
                ' set.
                My.Settings.CarToFollowOnTrackMap = myCarToFollowOnTrackMap 'UI also updated via GridUpdateTrackMapGroupBoxTrackMapSelectedCars
                My.Settings.TimeLostCarsOnTrackMapEnabled = myTimeLostCarsOnTrackMapEnabled
                My.Settings.TimeLostForFuelOnlyPitstop = myTimeLostForFuelOnlyPitstop
                My.Settings.TimeLostForFuelAndTyresPitstop = myTimeLostForFuelAndTyresPitstop
                My.Settings.CarFollowingOnTrackMapEnabled = myCarFollowingOnTrackMapEnabled
                My.Settings.SortScoreboardAtSectors = mySortScoreboardAtSectors
                ' SessionLength and ExtraTime are read through their getters, which return the
                ' fields directly, so these two lines match the plain field copies around them.
                My.Settings.SessionLength = SessionLength
                My.Settings.ExtraTime = ExtraTime
                ' The enum is stored as its underlying integer. LoadSettings turns it back with
                ' CType.
                My.Settings.RaceLengthMode = myRaceLengthMode
                My.Settings.RaceFinishTimeOfDay = _raceFinishTimeOfDay
                My.Settings.UseTimeOfDayForTimedSession = _useTimeOfDayForTimedSession
                My.Settings.ExtraLapAfterTimeCertain = _extraLapAfterTimeCertain

                ' This is also stored as an integer and cast back on load, so renumbering
                ' eStintLengthLimit members would change the meaning of values already saved in
                ' My.Settings.
                My.Settings.PredictedStrategyType = myPredictedStrategyType
                My.Settings.EnforcedNumberOfPitstopsEnabled = myEnforcedNumberOfPitstopsEnabled
                My.Settings.EnforcedNumberOfPitstops = myEnforcedNumberOfPitstops
                ' The reverse of the load mapping: the field behind NumberOfLapsInSession goes to
                ' the longer My.Settings name.
                My.Settings.NumberOfLapsInDistanceLimitedSession = myNumberOfLapsInSession

                ' These fields hold what LoadSettings read, the Server values or what the checked
                ' setters accepted. A value below 1 can only be written back here if it came from
                ' My.Settings in the first place.
                My.Settings.XBestNumberOfLaps = myXBestLapsQuantity
                My.Settings.XPercentBestLaps = myXPercentBestLapsPercentage
                My.Settings.MovingLaptimeAverageWindowSize = myMovingLaptimeAverageWindowSize
                My.Settings.MovingAverageXBestLaps = myMovingLaptimeAverageXBestLaps

        End Select

    End Sub

    ''' <summary>
    ''' XmlDocument.Load throws on a missing file or malformed XML. A file without a "Parameters"
    ''' root changes nothing. In Server mode the file is not read at all, and the fixed server
    ''' values are applied instead.
    ''' </summary>
    Public Sub LoadSettingsFile(ByVal settingsFilePath As String)

        Select Case myUserOptionsMode
            Case UserOptionsMode.Local

                Dim a_XmlDoc As New Xml.XmlDocument
                a_XmlDoc.Load(settingsFilePath)

                Dim element As Xml.XmlNode
                ' An XPath name with no slash, evaluated from the document node, matches only a
                ' root element named exactly Parameters. A root with any other name gives Nothing.
                element = a_XmlDoc.SelectSingleNode("Parameters")

                If element Is Nothing Then
                    Exit Sub
                End If

                ' Unlike LoadSettings, this path never touches My.Settings directly. Values reach
                ' it only through the properties that store there.
                LoadFromXML(element)

            Case UserOptionsMode.Server

                ' These are the same fixed values as in the Server branch of LoadSettings. If one
                ' list changes, the other has to be kept in step, or the two entry points give
                ' different server settings.
                myELMSGTCUseCustomStopTime = False
                myELMSGTCCustomStopTime = 60
                myFixedStintLength = 65
                myCarToFollowOnTrackMap = "24"
                myTimeLostCarsOnTrackMapEnabled = False
                myTimeLostForFuelOnlyPitstop = 60
                myTimeLostForFuelAndTyresPitstop = 90
                myCarFollowingOnTrackMapEnabled = False
                ' This goes through the setter, as in LoadSettings. On an instance that already
                ' holds 6, nothing is raised.
                SessionLength = 6
                ExtraTime = 0
                myNumberOfLapsInSession = 10
                myXBestLapsQuantity = 10
                myXPercentBestLapsPercentage = 10
                myMovingLaptimeAverageWindowSize = 20
                myMovingLaptimeAverageXBestLaps = 7


        End Select

    End Sub

    ''' <summary>
    ''' Appends one child element per option to element, creating every node through
    ''' element.OwnerDocument. WriteToXML is given the element name, the value and the parent.
    ''' Booleans, integers and strings are passed as they are. Doubles are converted with
    ''' ToStringInvariant, colours with ToArgb and the font with FontConverter before being handed
    ''' over.
    ''' </summary>
    Private Sub SaveToXML(ByVal element As Xml.XmlElement)

        ' LoadFromXML reads this element with Integer.Parse. It loads back only if WriteToXML
        ' writes the enum as its number and not its member name. The same holds for every enum
        ' option written here without CInt.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "RaceFinishMode", RaceFinishMode, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "PitStopLengthMode", PitStopLengthMode, element)
        ' Boolean options are read back with Boolean.Parse. It accepts True or False in any letter
        ' case, with surrounding spaces, and throws on anything else, such as 1 or yes.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "AskIfCanAutoReportLogs", AskIfCanAutoReportLogs, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "AutoReportLogs", AutoReportLogs, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "AllowCheckForNewVersions", AllowCheckForNewVersions, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "AllowCheckForOneDriveConflict", AllowCheckForOneDriveConflict, element)

        ' This property stores straight into My.Settings, so the element holds the value that is
        ' already there.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "MergeSessionsDuringBulkImport", MergeSessionsDuringBulkImport, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "ConfirmBeforeClosingWorksheet", ConfirmBeforeClosingWorksheet, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "UseBlancpainDrivingTimeRules", UseBlancpainDrivingTimeRules, element)
        ' Like RaceFinishMode, this is read back with Integer.Parse.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "ProjectedLapTimeCalculationMode", ProjectedLapTimeCalculationMode, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "DefaultColouringMode", DefaultColouringMode, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "ForceCarsOnTrackAtSectors", ForceCarsOnTrackAtSectors, element)

        ' On load this goes through LapTimesAsSpeeds, so a different value in a file raises both
        ' of that property's events.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "LapTimesAsSpeeds", LapTimesAsSpeeds, element)
        ' Loading a different scheme raises UpdateOptionsSettingsContainer through the setter.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "UnitsScheme", UnitsScheme, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "UseNewProjectWizard", UseNewProjectWizard, element)

        ' When loaded, a port outside 1 to 65535 shows "Invalid port number", and the current port
        ' stays.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "HTTPServerListeningPortNumber", HTTPServerListeningPortNumber, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "MovingAverageDefaultLapsAfter", MovingAverageDefaultLapsAfter, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "MovingAverageDefaultLapsBefore", MovingAverageDefaultLapsBefore, element)

        ' Saved as the raw comma-separated text. On load, the text runs through the same integer
        ' check as an edit in the grid, so a list that fails shows a message and is not applied.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "BestXQuantitiesForReporting", BestXQuantitiesForReporting, element)
        ' An integer percentage, stored with no range check.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "CleanFunctionThreshold", CleanFunctionThreshold, element)
        ' The property is a single Integer, so only one X% value is saved and restored.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "BestXPercentQuantitiesForReporting", BestXPercentQuantitiesForReporting, element)

        ' The logo path is stored as text. The file it names is neither checked nor copied.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "DefaultCustomReportLogoPath", DefaultCustomReportLogoPath, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "MinimumNumberOfLapsInRaceStint", MinimumNumberOfLapsInRaceStint, element)

        ' Colours are stored as the signed 32-bit ARGB value, so alpha is kept. For example,
        ' opaque red (0xFFFF0000) is written as -65536. A colour's name is not kept, so a named
        ' colour comes back as a plain ARGB colour.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "BestTimeOverallColour", BestTimeOverallColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "BestTimeForCarColour", BestTimeForCarColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "BestTimeForDriverColour", BestTimeForDriverColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "BestTimeInClassColour", BestTimeInClassColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "BestTimeForStintColour", BestTimeForStintColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "SlowerProjectedTimeColour", SlowerProjectedTimeColour.ToArgb.ToString, element)

        ' The element names are the file format. LoadFromXML matches them exactly, and several
        ' differ from the property names: ELMSGTCCustomStopTime for CustomGTCStopTime,
        ' FixedStintLength for FixedStintLengthMinutes, XBestNumberOfLaps for XBestLapsQuantity.
        ' Renaming any of these strings stops older files from loading that value.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "ELMSGTCCustomStopTime", CustomGTCStopTime.ToStringInvariant, element)

        ' The element shares the FixedStintLength name with My.Settings. On load, a value of 2 or
        ' less other than -1 shows the low-value message during the load.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "FixedStintLength", FixedStintLengthMinutes.ToStringInvariant, element)

        ' This option is field-backed and read through its property, so the file holds the current
        ' list even if SaveSettings has not yet copied it to My.Settings.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "CarToFollowOnTrackMap", CarToFollowOnTrackMap, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "SecondaryCarToFollowOnTrackMap", SecondaryCarToFollowOnTrackMap, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "TimeLostCarsOnTrackMapEnabled", TimeLostCarsOnTrackMapEnabled, element)
        ' Doubles are written with the invariant culture to match the invariant parse in
        ' LoadFromXML. 1.5 is always written as "1.5", never "1,5", whatever the machine's
        ' regional settings are.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "TimeLostForFuelOnlyPitstop", TimeLostForFuelOnlyPitstop.ToStringInvariant, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "TimeLostForFuelAndTyresPitstop", TimeLostForFuelAndTyresPitstop.ToStringInvariant, element)
        ' Read from WinFormsControlsUserOptions through the property and formatted with the
        ' invariant culture, like the other doubles.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "SecondsToAddPerLapOfFuelUsed", SecondsToAddPerLapOfFuelUsed.ToStringInvariant, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "RefuelCompensatedPitTimesEnabled", RefuelCompensatedPitTimesEnabled, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "TimeForTyreAndDriverChange", TimeForTyreAndDriverChange.ToStringInvariant, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "CarFollowingOnTrackMapEnabled", CarFollowingOnTrackMapEnabled, element)

        ' Field-backed. On load, a different value raises UserOptionChanged with the
        ' SortScoreboardAtSectors tag.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "SortScoreboardAtSectors", SortScoreboardAtSectors, element)

        ' The session length is written in hours with invariant formatting, so 6 becomes "6" and
        ' 2.5 becomes "2.5".
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "SessionLength", SessionLength.ToStringInvariant, element)
        ' Extra time is in seconds, while MaximumExtratime on the next line is in minutes. The
        ' file holds both units side by side, and any tool reading these elements has to keep them
        ' apart.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "ExtraTime", ExtraTime.ToStringInvariant, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "MaximumExtratime", MaximumExtratime.ToStringInvariant, element)
        ' Enums are written as their underlying integer. Renaming an enum member keeps files
        ' readable, but renumbering the members changes the meaning of saved files.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "PredictedStrategyType", CInt(PredictedStrategyType), element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "RaceLengthMode", CInt(RaceLengthMode), element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "UseTimeOfDayForTimedSession", UseTimeOfDayForTimedSession, element)
        ' The HH:mm text is written as held. On load it is checked again with TryParseExact, so
        ' text that fails shows a message and does not throw.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "RaceFinishTimeOfDay", RaceFinishTimeOfDay, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "ExtraLapAfterTimeCertain", ExtraLapAfterTimeCertain, element)

        ' Saved under the distance-limited name used in My.Settings, not under the property name
        ' NumberOfLapsInSession.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "NumberOfLapsInDistanceLimitedSession", NumberOfLapsInSession, element)
        ' On load, a different value logs the change and raises the race finish tag.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "DisableRaceProjectCalculations", DisableRaceProjectCalculations, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "EnforcedNumberOfPitstopsEnabled", EnforcedNumberOfPitstopsEnabled, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "EnforcedNumberOfPitstops", EnforcedNumberOfPitstops, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "XBestNumberOfLaps", XBestLapsQuantity, element)
        ' XPercentBestLaps backs XPercentBestLapsPercentage. A loaded value of zero or below shows
        ' the greater-than-zero message.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "XPercentBestLaps", XPercentBestLapsPercentage, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "MovingLaptimeAverageWindowSize", MovingLaptimeAverageWindowSize, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "MovingAverageXBestLaps", MovingLaptimeAverageXBestLaps, element)

        ' This uses the My.Settings name of the one-shot import and writes the current reference
        ' car. LoadFromXML skips the marker text if an element holds it.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "DefaultGapTrackMapReferenceCar", GapMapReferenceCar, element)

        ' Saved under the 2017 key shared with My.Settings. An empty value loads back as the
        ' default template library path.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "ReportTemplateLibraryPath2017", ReportTemplateLibraryPath, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "DefaultScoreboardAutosizeColumns", DefaultScoreboardAutosizeColumns, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "DefaultScoreboardBlackBackground", DefaultScoreboardBlackBackground, element)
        ' The scoreboard defaults are read from and written to WinFormsControlsUserOptions. None
        ' of their setters raises an event, so loading them updates the storage silently.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "DefaultScoreboardDisplaySeconds", DefaultScoreboardDisplaySeconds, element)
        ' The font is written as an invariant string, so files can be read back by FontConverter
        ' on machines with other cultures.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "DefaultScoreboardFont", New FontConverter().ConvertToInvariantString(DefaultScoreboardFont), element)

        ' Tyre colours use the same signed ARGB text as the best-time colours above.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "NewTyreColour", NewTyreColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "UnchangedTyreColour", UnchangedTyreColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "UsedInPreviousSessionTyreColour", UsedInPreviousSessionTyreColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "UsedTyreColour", UsedTyreColour.ToArgb.ToString, element)

        ' The "Fomula" spelling is part of the element name and must match the Case labels in
        ' LoadFromXML exactly.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "FomulaEAttackModeLength", FomulaEAttackModeLength, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "FomulaENumberOfActivations", FomulaENumberOfActivations, element)
        ' On load, a different default power or power mode raises UserOptionChanged with the
        ' FormulaE tag. The attack mode length and number of activations load with no event.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "FormulaEDefaultPower", FormulaEDefaultPower, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "FormulaEPowerMode", FormulaEPowerMode, element)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "GlobalInvertHeatMap", GlobalInvertHeatMap, element)

        ' The slow zone colour below is written only under its current name, though LoadFromXML
        ' also accepts the older Code120 name.
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "TrackStatusYellowColour", TrackStatusYellowColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "TrackStatusFCYColour", TrackStatusFCYColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "TrackStatusVSCColour", TrackStatusVSCColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "TrackStatusPrepareForFCYColour", TrackStatusPrepareForFCYColour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "TrackStatusCode60Colour", TrackStatusCode60Colour.ToArgb.ToString, element)
        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "TrackStatusSlowZoneColour", TrackStatusSlowZoneColour.ToArgb.ToString, element)

        ' Each entry becomes <Colour Key="..." Value="..."/> under a single
        ' CustomCarMakesOrTeamsColours element. LoadFromXML reads this same shape back.
        Dim colourList As Xml.XmlElement = element.OwnerDocument.CreateElement("CustomCarMakesOrTeamsColours")
        ' A For Each over Nothing throws a NullReferenceException, so the shared dictionary must
        ' exist before saving.
        For Each carMakeAndColor As KeyValuePair(Of String, String) In CustomCarMakesOrTeamsColours
            Dim carMakeElement As Xml.XmlElement = element.OwnerDocument.CreateElement("Colour")
            ' SetAttribute escapes quotes, ampersands and angle brackets in the output, so any key
            ' or value text comes back unchanged through GetAttribute.
            carMakeElement.SetAttribute("Key", carMakeAndColor.Key)
            carMakeElement.SetAttribute("Value", carMakeAndColor.Value)

            colourList.AppendChild(carMakeElement)
        Next
        ' The position among the sibling elements does not matter, because LoadFromXML finds this
        ' element by name from the Parameters element.
        element.AppendChild(colourList)

        XMLHelperFunctions.WriteToXML(element.OwnerDocument, "DefaultColouringMode", DefaultColouringMode, element)

    End Sub

    ''' <summary>
    ''' Applies each known child element through its public property, so the setters' checks,
    ''' message boxes and events all run during a load. Unknown element names are ignored, and the
    ''' order of elements does not matter. A value that fails to parse throws, which stops the load
    ''' part way; values already applied stay applied.
    ''' </summary>
    Private Sub LoadFromXML(ByVal element As Xml.XmlElement)

        ' The loop variable is typed XmlElement, so every child node is cast. A comment node
        ' inside Parameters would fail that cast and throw. Whitespace is not a problem, because
        ' XmlDocument.Load drops it by default.
        For Each oElement As Xml.XmlElement In element.ChildNodes

            Dim subElement As Xml.XmlElement
            Select Case oElement.Name

                Case "RaceFinishMode"

                    ' Integer.Parse uses the current culture and throws a FormatException on empty
                    ' or non-numeric text. The integer is then converted to the enum without
                    ' checking that it names a member.
                    RaceFinishMode = Integer.Parse(oElement.InnerText)

                Case "PitStopLengthMode"

                    PitStopLengthMode = Integer.Parse(oElement.InnerText)

                Case "AskIfCanAutoReportLogs"

                    AskIfCanAutoReportLogs = Boolean.Parse(oElement.InnerText)

                Case "AutoReportLogs"

                    ' The setter only stores the value in My.Settings. No event follows.
                    AutoReportLogs = Boolean.Parse(oElement.InnerText)

                Case "AllowCheckForNewVersions"

                    AllowCheckForNewVersions = Boolean.Parse(oElement.InnerText)

                Case "AllowCheckForOneDriveConflict"

                    AllowCheckForOneDriveConflict = Boolean.Parse(oElement.InnerText)

                Case "MergeSessionsDuringBulkImport"

                    MergeSessionsDuringBulkImport = Boolean.Parse(oElement.InnerText)

                Case "ConfirmBeforeClosingWorksheet"

                    ConfirmBeforeClosingWorksheet = Boolean.Parse(oElement.InnerText)

                Case "UseBlancpainDrivingTimeRules"

                    ' This goes through the pit-stop rules setter, which raises
                    ' UpdateDrivingTimeCalculationSettings with both driving-time flags when the
                    ' value differs.
                    UseBlancpainDrivingTimeRules = Boolean.Parse(oElement.InnerText)

                Case "ForceCarsOnTrackAtSectors"

                    ' A different value raises UpdateOptionsSettingsContainer after the shared
                    ' storage is updated.
                    ForceCarsOnTrackAtSectors = Boolean.Parse(oElement.InnerText)

                Case "ProjectedLapTimeCalculationMode"

                    ProjectedLapTimeCalculationMode = Integer.Parse(oElement.InnerText)

                Case "DefaultColouringMode"

                    DefaultColouringMode = Integer.Parse(oElement.InnerText)

                Case "LapTimesAsSpeeds"

                    LapTimesAsSpeeds = Boolean.Parse(oElement.InnerText)

                Case "UnitsScheme"

                    UnitsScheme = Integer.Parse(oElement.InnerText)

                    Exit Select

                Case "UseNewProjectWizard"

                    UseNewProjectWizard = Boolean.Parse(oElement.InnerText)

                Case "HTTPServerListeningPortNumber"

                    HTTPServerListeningPortNumber = Integer.Parse(oElement.InnerText)

                Case "MovingAverageDefaultLapsAfter"

                    ' No range check is made. Any integer, including a negative one, is stored in
                    ' My.Settings.
                    MovingAverageDefaultLapsAfter = Integer.Parse(oElement.InnerText)

                Case "MovingAverageDefaultLapsBefore"

                    MovingAverageDefaultLapsBefore = Integer.Parse(oElement.InnerText)

                Case "BestXQuantitiesForReporting"

                    BestXQuantitiesForReporting = oElement.InnerText

                Case "CleanFunctionThreshold"

                    CleanFunctionThreshold = Integer.Parse(oElement.InnerText)

                Case "BestXPercentQuantitiesForReporting"

                    BestXPercentQuantitiesForReporting = Integer.Parse(oElement.InnerText)

                Case "DefaultCustomReportLogoPath"

                    ' The path is applied as text, so a logo file that no longer exists does not
                    ' stop the load.
                    DefaultCustomReportLogoPath = oElement.InnerText

                Case "MinimumNumberOfLapsInRaceStint"

                    MinimumNumberOfLapsInRaceStint = Integer.Parse(oElement.InnerText)

                Case "BestTimeOverallColour"

                    ' GetColourFromARGB reads back the ARGB text that SaveToXML writes. Each
                    ' colour property then compares the result and stores it in
                    ' WinFormsControlsUserOptions without raising an event.
                    BestTimeOverallColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "BestTimeForCarColour"

                    BestTimeForCarColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "BestTimeForDriverColour"

                    BestTimeForDriverColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "BestTimeInClassColour"

                    BestTimeInClassColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "BestTimeForStintColour"

                    BestTimeForStintColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "SlowerProjectedTimeColour"

                    SlowerProjectedTimeColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "ELMSGTCCustomStopTime"

                    ' The invariant parse matches ToStringInvariant on save, so "60.5" loads as
                    ' 60.5 seconds on any machine. The enforced stop time has no range check and
                    ' raises the race finish tag.
                    CustomGTCStopTime = Double.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "FixedStintLength"
                    ' A saved value of 2 or less, other than -1, shows the low-value message
                    ' during the load and keeps the current stint length.
                    FixedStintLengthMinutes = Double.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "CarToFollowOnTrackMap"

                    ' Ordinal comparison. Text that differs, even only in spaces, raises
                    ' NewTrackOptionsUIUpdateMessageRequired.
                    CarToFollowOnTrackMap = oElement.InnerText

                Case "SecondaryCarToFollowOnTrackMap"

                    ' The setter stores this straight into My.Settings before raising the
                    ' track-map event.
                    SecondaryCarToFollowOnTrackMap = oElement.InnerText

                Case "TimeLostCarsOnTrackMapEnabled"

                    TimeLostCarsOnTrackMapEnabled = Boolean.Parse(oElement.InnerText)

                Case "TimeLostForFuelOnlyPitstop"

                    TimeLostForFuelOnlyPitstop = Double.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "TimeLostForFuelAndTyresPitstop"

                    TimeLostForFuelAndTyresPitstop = Double.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "SecondsToAddPerLapOfFuelUsed"

                    ' Stored in WinFormsControlsUserOptions. A different value raises the
                    ' track-map event.
                    SecondsToAddPerLapOfFuelUsed = Double.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "RefuelCompensatedPitTimesEnabled"

                    RefuelCompensatedPitTimesEnabled = Boolean.Parse(oElement.InnerText)

                Case "TimeForTyreAndDriverChange"

                    TimeForTyreAndDriverChange = Double.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "CarFollowingOnTrackMapEnabled"

                    CarFollowingOnTrackMapEnabled = Boolean.Parse(oElement.InnerText)

                Case "SortScoreboardAtSectors"

                    SortScoreboardAtSectors = Boolean.Parse(oElement.InnerText)

                Case "SessionLength"

                    ' A value of 0 or below is ignored without an exception, so a file with a
                    ' SessionLength of 0 keeps the current length and goes on loading.
                    SessionLength = Double.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "ExtraTime"

                    ' A negative extra time is also ignored. Zero is applied.
                    ExtraTime = Double.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "MaximumExtratime"

                    ' Written to WinFormsControlsUserOptions with no event.
                    MaximumExtratime = Double.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "PredictedStrategyType"

                    ' The invariant integer parse feeds the enum property, whose setter logs the
                    ' change before storing it.
                    PredictedStrategyType = Integer.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "RaceLengthMode"

                    ' The setter stores the mode, raises UserOptionChanged and only then logs the
                    ' change.
                    RaceLengthMode = Integer.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "RaceFinishTimeOfDay"
                    ' Text that is not exactly HH:mm shows a message during the load and keeps the
                    ' previous time. It does not throw.
                    RaceFinishTimeOfDay = oElement.InnerText

                Case "UseTimeOfDayForTimedSession"
                    UseTimeOfDayForTimedSession = Boolean.Parse(oElement.InnerText)

                Case "ExtraLapAfterTimeCertain"
                    ExtraLapAfterTimeCertain = Boolean.Parse(oElement.InnerText)


                Case "NumberOfLapsInDistanceLimitedSession"

                    ' The setter logs the lap count before storing it. Zero and negative counts
                    ' are accepted.
                    NumberOfLapsInSession = Integer.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "DisableRaceProjectCalculations"

                    DisableRaceProjectCalculations = Boolean.Parse(oElement.InnerText)

                Case "EnforcedNumberOfPitstopsEnabled"

                    EnforcedNumberOfPitstopsEnabled = Boolean.Parse(oElement.InnerText)

                Case "EnforcedNumberOfPitstops"

                    EnforcedNumberOfPitstops = Integer.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "XBestNumberOfLaps"

                    ' XBestNumberOfLaps backs XBestLapsQuantity. A loaded value of zero or below
                    ' shows the greater-than-zero message and is not applied.
                    XBestLapsQuantity = Integer.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "XPercentBestLaps"

                    XPercentBestLapsPercentage = Integer.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "MovingLaptimeAverageWindowSize"

                    ' The window and best-laps elements are applied one at a time. Each raises
                    ' UpdateMovingLaptimeAverage with the pair as it stands after that step. If a
                    ' file changes a window of 20 with 7 best to 10 with 5, handlers first receive
                    ' 10 and 7, then 10 and 5.
                    MovingLaptimeAverageWindowSize = Integer.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "MovingAverageXBestLaps"

                    MovingLaptimeAverageXBestLaps = Integer.Parse(oElement.InnerText, CultureInfo.InvariantCulture)

                Case "DefaultGapTrackMapReferenceCar"

                    ' A file written after the one-shot copy can still hold the marker string.
                    ' That value is skipped so the marker never becomes the reference car. Any
                    ' other text, including an empty string, is applied.
                    If oElement.InnerText = "%^&*&^%" Then

                    Else

                        ' This goes through GapMapReferenceCar, which compares ordinally and
                        ' stores in WinFormsControlsUserOptions.DefaultReferenceCar.
                        GapMapReferenceCar = oElement.InnerText

                    End If

                Case "ReportTemplateLibraryPath2017"

                    ' An empty element sets the path to the default library under
                    ' PROGRAM_DATA_FOLDER. Non-empty text in this element is applied as the path.
                    If (oElement.InnerText = "") Then
                        ' The same default that LoadSettings builds, written through the property
                        ' into My.Settings.
                        ReportTemplateLibraryPath = PROGRAM_DATA_FOLDER & "Default Report Definitions\Templates\DefaultTemplateLibrary.tlib"
                    Else
                        ReportTemplateLibraryPath = oElement.InnerText
                    End If

                Case "DefaultScoreboardAutosizeColumns"

                    DefaultScoreboardAutosizeColumns = Boolean.Parse(oElement.InnerText)


                Case "DefaultScoreboardBlackBackground"
                    DefaultScoreboardBlackBackground = Boolean.Parse(oElement.InnerText)

                Case "DefaultScoreboardDisplaySeconds"
                    DefaultScoreboardDisplaySeconds = Boolean.Parse(oElement.InnerText)

                Case "DefaultScoreboardFont"
                    ' ConvertFromInvariantString parses the text that ConvertToInvariantString
                    ' wrote on save. The result is cast to Font, and the property's Equals check
                    ' skips a font with the same description.
                    DefaultScoreboardFont = CType(New FontConverter().ConvertFromInvariantString(oElement.InnerText), Font)

                Case "NewTyreColour"

                    NewTyreColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "UnchangedTyreColour"

                    UnchangedTyreColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "UsedInPreviousSessionTyreColour"

                    UsedInPreviousSessionTyreColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "UsedTyreColour"

                    UsedTyreColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "FomulaEAttackModeLength"

                    ' Attack mode values are stored with no event.
                    FomulaEAttackModeLength = Integer.Parse(oElement.InnerText)

                Case "FomulaENumberOfActivations"

                    FomulaENumberOfActivations = Integer.Parse(oElement.InnerText)

                Case "FormulaEPowerMode"

                    ' A different power mode raises UserOptionChanged with the FormulaE tag.
                    FormulaEPowerMode = Integer.Parse(oElement.InnerText)

                Case "FormulaEDefaultPower"

                    FormulaEDefaultPower = Integer.Parse(oElement.InnerText)

                Case "GlobalInvertHeatMap"

                    GlobalInvertHeatMap = Boolean.Parse(oElement.InnerText)

                Case "TrackStatusYellowColour"

                    TrackStatusYellowColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "TrackStatusFCYColour"

                    TrackStatusFCYColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "TrackStatusVSCColour"

                    TrackStatusVSCColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "TrackStatusPrepareForFCYColour"

                    TrackStatusPrepareForFCYColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)

                Case "TrackStatusCode60Colour"

                    TrackStatusCode60Colour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)
                ' Both element names feed the same colour, so files that still carry the older
                ' name load into the slow zone colour. If both elements are present, the one that
                ' comes later in the file wins.
                Case "TrackStatusSlowZoneColour", "TrackStatusCode120Colour"
                    TrackStatusSlowZoneColour = ColorFunctionsWinForms.GetColourFromARGB(oElement.InnerText)
            End Select

            ' SelectSingleNode searches the children of the Parameters element, not of the current
            ' child, so the colour section is found wherever it sits among its siblings.
            subElement = CType(element.SelectSingleNode("CustomCarMakesOrTeamsColours"), Xml.XmlElement)
            If subElement IsNot Nothing Then
                Dim carMakesColourDict As SerializableStringDictionary = New SerializableStringDictionary()
                ' Every child is cast to XmlElement. The element name is not checked, only the Key
                ' and Value attributes, so any child carrying both is taken as a colour entry.
                For Each child As Xml.XmlElement In subElement.ChildNodes
                    ' Entries missing either attribute are skipped. A repeated key keeps the last
                    ' value.
                    If Not child.HasAttribute("Key") OrElse Not child.HasAttribute("Value") Then
                        Continue For
                    End If

                    ' GetAttribute returns the raw text. The colour value stays a string here and
                    ' is not converted.
                    Dim make As String = child.GetAttribute("Key")
                    Dim colour As String = child.GetAttribute("Value")
                    carMakesColourDict(make) = colour
                Next

                ' The whole dictionary is replaced, not merged. If the file has no colour section,
                ' the current colours are kept.
                CustomCarMakesOrTeamsColours = carMakesColourDict
            End If

        Next

    End Sub

    ''' <summary>
    ''' Lets callers outside the class raise the same notification the
    ''' WinFormsControlsUserOptions-backed setters raise.
    ''' </summary>
    Public Sub RaiseEventUpdateOptionsSettingsContainer()
        ' Raised with no arguments, so handlers read the current settings back from this instance.
        RaiseEvent UpdateOptionsSettingsContainer()
    End Sub

    ''' <summary>
    ''' Setting this raises UpdateOptionsSettingsContainer unless Equals reports the new dictionary
    ''' equal to the current one.
    ''' </summary>
    <ComponentModel.Category("General")>
    <ComponentModel.DisplayName("Car Makes/Teams Colours")>
    <ComponentModel.Editor(GetType(ColoursUiEditor), GetType(UITypeEditor))>
    Public Property CustomCarMakesOrTeamsColours As SerializableStringDictionary

        Get
            ' The getter reads the dictionary straight from WinFormsControlsUserOptions. A
            ' dictionary loaded from a file, which goes through the setter, is therefore seen by
            ' the controls library at once.
            Return WinFormsControlsUserOptions.CustomCarMakesOrTeamsColours
        End Get
        Set(ByVal aValue As SerializableStringDictionary)

            ' Object.Equals returns True when both references are the same or both are Nothing.
            ' Otherwise it uses the dictionary's own Equals.
            If Equals(CustomCarMakesOrTeamsColours, aValue) Then
                Exit Property
            End If

            WinFormsControlsUserOptions.CustomCarMakesOrTeamsColours = aValue
            ' Raised after the store, so handlers already see the new dictionary through the
            ' getter.
            RaiseEvent UpdateOptionsSettingsContainer()

        End Set

    End Property

    <ComponentModel.Category("General")>
    <ComponentModel.DisplayName("Default Colouring Mode")>
    <ComponentModel.TypeConverter(GetType(EnumTypeConverter))>
    Public Property DefaultColouringMode As eDefaultColouringMode
        Get
            ' Kept in WinFormsControlsUserOptions, which is shared with the controls library.
            Return WinFormsControlsUserOptions.DefaultColouringMode
        End Get
        Set(aValue As eDefaultColouringMode)
            If DefaultColouringMode = aValue Then Exit Property
            WinFormsControlsUserOptions.DefaultColouringMode = aValue

            ' The container event fires only after the new mode is stored.
            RaiseEvent UpdateOptionsSettingsContainer()

        End Set
    End Property


    ''' <summary>
    ''' A change raises both UpdateLapTimeAsSpeedSettings and NewOptionsUIUpdateMessageRequired.
    ''' </summary>
    <ComponentModel.Category("General")>
    <ComponentModel.DisplayName("Show lap time as average speed")>
    Public Property LapTimesAsSpeeds As Boolean
        Get
            ' Read from My.Settings on every access. There is no field, so a change made to
            ' My.Settings elsewhere is seen here at once.
            Return My.Settings.LapTimeAsSpeed
        End Get
        Set(ByVal aValue As Boolean)

            If LapTimesAsSpeeds = aValue Then
                Exit Property
            End If

            If Not (aValue = My.Settings.LapTimeAsSpeed) Then
                My.Settings.LapTimeAsSpeed = aValue

                RaiseEvent UpdateLapTimeAsSpeedSettings()
                RaiseEvent NewOptionsUIUpdateMessageRequired()


            End If


        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Reset last sectors every lap")>
    Public Property ResetLastSectorEveryLap As Boolean
        Get
            Return My.Settings.ResetLastSectorEveryLap
        End Get
        Set(ByVal aValue As Boolean)

            If ResetLastSectorEveryLap = aValue Then
                Exit Property
            End If

            If Not (aValue = My.Settings.ResetLastSectorEveryLap) Then
                My.Settings.ResetLastSectorEveryLap = aValue

                ' Only the general refresh is raised. Unlike LapTimesAsSpeeds, no option-specific
                ' event exists for this setting.
                RaiseEvent NewOptionsUIUpdateMessageRequired()

            End If

        End Set
    End Property

    ''' <summary>
    ''' Stored only. Unlike the other tow calculator settings, a change raises no event.
    ''' </summary>
    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Tow calculator enabled")>
    Public Property EnableTowCalculator As Boolean
        Get
            Return My.Settings.EnableTowCalculator
        End Get
        Set(ByVal aValue As Boolean)

            If EnableTowCalculator = aValue Then
                Exit Property
            End If

            If Not (aValue = My.Settings.EnableTowCalculator) Then
                My.Settings.EnableTowCalculator = aValue

            End If


        End Set
    End Property

    ''' <summary>
    ''' The three tow calculator values below share the "TowCalculator" tag, so a listener cannot
    ''' tell which of them changed.
    ''' </summary>
    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Tow calculator slow sectors threshold")>
    Public Property TowCalculatorSlowSectorThreshold As Double
        Get
            Return My.Settings.TowCalculatorSlowSectorThreshold
        End Get
        Set(ByVal aValue As Double)

            If TowCalculatorSlowSectorThreshold = aValue Then
                Exit Property
            End If

            If Not (aValue = My.Settings.TowCalculatorSlowSectorThreshold) Then
                My.Settings.TowCalculatorSlowSectorThreshold = aValue

                RaiseEvent UserOptionChanged(Me, "TowCalculator")
            End If


        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Tow calculator no tow gap")>
    Public Property TowCalculatorNoTowGap As Double
        Get
            Return My.Settings.TowCalculatorNoTowGap
        End Get
        Set(ByVal aValue As Double)

            If TowCalculatorNoTowGap = aValue Then
                Exit Property
            End If

            If Not (aValue = My.Settings.TowCalculatorNoTowGap) Then
                My.Settings.TowCalculatorNoTowGap = aValue

                RaiseEvent UserOptionChanged(Me, "TowCalculator")
            End If


        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Tow calculator extra sectors")>
    Public Property TowCalculatorAditionalSectors As Integer
        Get
            Return My.Settings.TowCalculatorAditionalSectors
        End Get
        Set(ByVal aValue As Integer)

            If TowCalculatorAditionalSectors = aValue Then
                Exit Property
            End If

            If Not (aValue = My.Settings.TowCalculatorAditionalSectors) Then
                My.Settings.TowCalculatorAditionalSectors = aValue

                RaiseEvent UserOptionChanged(Me, "TowCalculator")
            End If


        End Set
    End Property

    ''' <summary>
    ''' Properties backed by WinFormsControlsUserOptions that affect shared displays raise
    ''' UpdateOptionsSettingsContainer so the container can be rebuilt.
    ''' </summary>
    <ComponentModel.Category("General")>
    <ComponentModel.DisplayName("Units Scheme")>
    <ComponentModel.TypeConverter(GetType(EnumTypeConverter))>
    Public Property UnitsScheme As eUnitsScheme
        Get
            ' Read from WinFormsControlsUserOptions on every access, so this class and the
            ' controls library always report the same scheme.
            Return WinFormsControlsUserOptions.UnitsScheme
        End Get
        Set(aValue As eUnitsScheme)
            If UnitsScheme = aValue Then Exit Property
            WinFormsControlsUserOptions.UnitsScheme = aValue
            RaiseEvent UpdateOptionsSettingsContainer()

        End Set
    End Property

    <ComponentModel.Category("General")>
    <ComponentModel.DisplayName("Projected Lap Time Mode")>
    <ComponentModel.TypeConverter(GetType(EnumTypeConverter))>
    Public Property ProjectedLapTimeCalculationMode As eProjectedLapCalculationMode
        Get
            Return WinFormsControlsUserOptions.ProjectedLapTimeCalculationMode
        End Get
        Set(aValue As eProjectedLapCalculationMode)
            If ProjectedLapTimeCalculationMode = aValue Then Exit Property
            WinFormsControlsUserOptions.ProjectedLapTimeCalculationMode = aValue

            ' The value is stored first and the container event raised afterwards, in the same
            ' order as the other setters backed by shared storage.
            RaiseEvent UpdateOptionsSettingsContainer()

        End Set
    End Property

    ''' <summary>
    ''' Stored only. No event is raised.
    ''' </summary>
    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Invert Heat Map")>
    Public Property GlobalInvertHeatMap As Boolean
        Get
            Return WinFormsControlsUserOptions.GlobalInvertHeatMap
        End Get
        Set(aValue As Boolean)
            If GlobalInvertHeatMap = aValue Then Exit Property
            WinFormsControlsUserOptions.GlobalInvertHeatMap = aValue
        End Set
    End Property


    <ComponentModel.Category("General")>
    <ComponentModel.DisplayName("Force Cars On Track At Sectors")>
    Public Property ForceCarsOnTrackAtSectors As Boolean
        Get
            Return WinFormsControlsUserOptions.ForceCarsOnTrackAtSectors
        End Get
        Set(aValue As Boolean)
            If ForceCarsOnTrackAtSectors = aValue Then Exit Property
            WinFormsControlsUserOptions.ForceCarsOnTrackAtSectors = aValue

            RaiseEvent UpdateOptionsSettingsContainer()

        End Set
    End Property


    ''' <summary>
    ''' Loaded from My.Settings.XBestNumberOfLaps, or set to 10 in Server mode. After that it
    ''' changes only through the checked setter.
    ''' </summary>
    Private myXBestLapsQuantity As Integer

    ''' <summary>
    ''' Values of zero or below are rejected with a message box, and the old value is kept with no
    ''' event. Because LoadFromXML goes through this setter, a bad value in a file also shows the
    ''' message.
    ''' </summary>
    <ComponentModel.Category("Variable average calculation settings")>
    <ComponentModel.DisplayName("X best laps quantity")>
    Public Property XBestLapsQuantity As Integer

        Get
            Return myXBestLapsQuantity
        End Get

        Set(ByVal value As Integer)
            ' The equality test runs before the range check. Assigning the value already held
            ' never shows the message, even when that value is 0 from My.Settings.
            If Not (myXBestLapsQuantity = value) Then
                ' For example, 5 is stored and announced, while 0 or -3 shows the message and
                ' keeps the old quantity.
                If value <= 0 Then
                    MessageBox.Show("The value for the X best laps quantity must be an integer greater than zero.")
                    Exit Property
                End If
                myXBestLapsQuantity = value

                RaiseEvent UpdateXBestNumberOfLaps(value)
                RaiseEvent NewOptionsUIUpdateMessageRequired()
            End If

        End Set

    End Property


    ''' <summary>
    ''' Loaded from My.Settings.XPercentBestLaps, or set to 10 in Server mode.
    ''' </summary>
    Private myXPercentBestLapsPercentage As Integer

    ''' <summary>
    ''' The same zero-or-below check and message as XBestLapsQuantity.
    ''' </summary>
    <ComponentModel.Category("Variable average calculation settings")>
    <ComponentModel.DisplayName("X% best laps percentage")>
    Public Property XPercentBestLapsPercentage As Integer

        Get
            Return myXPercentBestLapsPercentage
        End Get

        Set(ByVal value As Integer)
            If Not (myXPercentBestLapsPercentage = value) Then
                ' Only the lower bound is checked, so a value such as 150 is accepted.
                If value <= 0 Then
                    MessageBox.Show("The value for the X% best laps percentage must be an integer greater than zero.")
                    Exit Property
                End If
                myXPercentBestLapsPercentage = value

                RaiseEvent UpdateXPercentBestNumberOfLapsPercentage(value)
                RaiseEvent NewOptionsUIUpdateMessageRequired()
            End If

        End Set

    End Property


    ''' <summary>
    ''' Loaded from My.Settings.MovingLaptimeAverageWindowSize, or set to 20 in Server mode. Its
    ''' value is always sent together with the best-laps count.
    ''' </summary>
    Private myMovingLaptimeAverageWindowSize As Integer

    <ComponentModel.Category("Variable average calculation settings")>
    <ComponentModel.DisplayName("Moving average window size")>
    Public Property MovingLaptimeAverageWindowSize As Integer

        Get
            Return myMovingLaptimeAverageWindowSize
        End Get

        Set(ByVal value As Integer)
            ' The equality exit comes first, so re-entering the current window size skips the
            ' range message.
            If Not (myMovingLaptimeAverageWindowSize = value) Then
                If value <= 0 Then
                    MessageBox.Show("The value for the Moving average window size must be an integer greater than zero.")
                    Exit Property
                End If
                ' The new window is stored before the event, so the pair sent below already holds
                ' it.
                myMovingLaptimeAverageWindowSize = value

                ' Both moving-average setters raise the same event with both current values, so a
                ' handler always receives the pair, for example a window of 20 laps with the 7
                ' best.
                RaiseEvent UpdateMovingLaptimeAverage(myMovingLaptimeAverageWindowSize, myMovingLaptimeAverageXBestLaps)
                RaiseEvent NewOptionsUIUpdateMessageRequired()
            End If

        End Set

    End Property

    ''' <summary>
    ''' Loaded from My.Settings.MovingAverageXBestLaps, or set to 7 in Server mode. It is sent with
    ''' the window size in every UpdateMovingLaptimeAverage event.
    ''' </summary>
    Private myMovingLaptimeAverageXBestLaps As Integer

    ''' <summary>
    ''' Also rejects values of zero or below with a message box.
    ''' </summary>
    <ComponentModel.Category("Variable average calculation settings")>
    <ComponentModel.DisplayName("Moving average X best laps")>
    Public Property MovingLaptimeAverageXBestLaps As Integer

        Get
            Return myMovingLaptimeAverageXBestLaps
        End Get

        Set(ByVal value As Integer)
            If Not (myMovingLaptimeAverageXBestLaps = value) Then
                ' The same rule as for the window size: zero or below shows a message and changes
                ' nothing. No check ties this count to the window size.
                If value <= 0 Then
                    MessageBox.Show("The value for the Moving average X best laps must be an integer greater than zero.")
                    Exit Property
                End If
                myMovingLaptimeAverageXBestLaps = value

                ' Window size first and best-laps count second, the same argument order as in the
                ' window setter.
                RaiseEvent UpdateMovingLaptimeAverage(myMovingLaptimeAverageWindowSize, myMovingLaptimeAverageXBestLaps)
                RaiseEvent NewOptionsUIUpdateMessageRequired()
            End If

        End Set

    End Property

    ''' <summary>
    ''' Stored in My.Settings as soon as it is set. No event is raised and no range check is made.
    ''' </summary>
    <ComponentModel.Category("Moving average graphs")>
    <ComponentModel.DisplayName("Default laps before")>
    Public Property MovingAverageDefaultLapsBefore As Integer
        Get
            ' Read from My.Settings on every access, with no cached copy in this class.
            Return My.Settings.MovingAverageDefaultLapsBefore
        End Get
        Set(ByVal aValue As Integer)

            If MovingAverageDefaultLapsBefore = aValue Then
                Exit Property
            End If

            My.Settings.MovingAverageDefaultLapsBefore = aValue

        End Set
    End Property

    <ComponentModel.Category("Moving average graphs")>
    <ComponentModel.DisplayName("Default laps after")>
    Public Property MovingAverageDefaultLapsAfter As Integer
        Get
            Return My.Settings.MovingAverageDefaultLapsAfter
        End Get
        Set(ByVal aValue As Integer)

            If MovingAverageDefaultLapsAfter = aValue Then
                Exit Property
            End If

            My.Settings.MovingAverageDefaultLapsAfter = aValue

        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid and not written to settings files.
    ''' </summary>
    <ComponentModel.Category("Track settings")>
    <ComponentModel.DisplayName("Single sector track length")>
    <Browsable(False)>
    Public Property SingleSectorTrackLength As Double
        Get
            Return My.Settings.SingleSectorTrackLength
        End Get
        Set(ByVal aValue As Double)

            If SingleSectorTrackLength = aValue Then
                Exit Property
            End If

            My.Settings.SingleSectorTrackLength = aValue

        End Set
    End Property

    ''' <summary>
    ''' Logged before it is stored. Shares the "RaceFinishCalculation" tag with the other session
    ''' settings.
    ''' </summary>
    <ComponentModel.Category("Session settings")>
    <ComponentModel.DisplayName("Disable race finish calculations")>
    Public Property DisableRaceProjectCalculations As Boolean
        Get
            Return My.Settings.DisableRaceProjectCalculations
        End Get
        Set(ByVal aValue As Boolean)

            If DisableRaceProjectCalculations = aValue Then
                Exit Property
            End If

            ' The change is logged before My.Settings is written, so the log line records the new
            ' flag even if storing or a handler fails afterwards.
            logger.InfoExt("{21F0241B-9A3B-4E20-83E2-00A1C5780BE3}", "RaceFinishCalculation changed to: " & aValue.ToString)

            My.Settings.DisableRaceProjectCalculations = aValue

            ' This uses the same tag as the session length and stint settings, so a listener
            ' cannot tell which of them changed.
            RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

        End Set
    End Property

    ''' <summary>
    ''' Copied to and from My.Settings by LoadSettings and SaveSettings, and set False in Server
    ''' mode. It is not written to settings files.
    ''' </summary>
    Private myELMSGTCUseCustomStopTime As Boolean

    ''' <summary>
    ''' Backs CustomGTCStopTime. Saved under the ELMSGTCCustomStopTime names in both My.Settings and
    ''' XML.
    ''' </summary>
    Private myELMSGTCCustomStopTime As Double

    ''' <summary>
    ''' No range check. Any value, including zero or a negative one, is stored.
    ''' </summary>
    <ComponentModel.Category("Session settings")>
    <ComponentModel.DisplayName("Enforced pit stop time [seconds]")>
    Public Property CustomGTCStopTime As Double

        Get
            Return myELMSGTCCustomStopTime
        End Get

        Set(ByVal value As Double)
            ' An exact Double comparison, so a change of any size raises the event.
            If myELMSGTCCustomStopTime = value Then
                Exit Property
            End If


            myELMSGTCCustomStopTime = value

            RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

        End Set

    End Property


    ''' <summary>
    ''' Stint length in minutes, loaded from My.Settings.FixedStintLength, or set to 65 in Server
    ''' mode.
    ''' </summary>
    Private myFixedStintLength As Double

    <ComponentModel.Category("Session settings")>
    <ComponentModel.DisplayName("Fixed stint length [minutes]")>
    Public Property FixedStintLengthMinutes As Double

        Get
            Return myFixedStintLength
        End Get

        Set(ByVal value As Double)
            ' The equality test comes first, so re-entering the stored value skips the low-value
            ' message.
            If Not myFixedStintLength = value Then

                ' Values of 2 minutes or less are rejected with a message, except exactly -1,
                ' which is let through. For example, 2 and 0 are rejected, -1 and 2.5 are
                ' accepted, and -3 is rejected.
                If value <= 2 Then
                    If Not value = -1 Then
                        MessageBox.Show("The value you entered is low and will probably be inferior to an average lap time. Please enter a value greater than 2.")
                        Exit Property
                    End If
                End If

                myFixedStintLength = value
                ' Raised only after the value has passed the check and been stored.
                RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")
            End If

        End Set

    End Property


    Private myPredictedStrategyType As eStintLengthLimit

    ''' <summary>
    ''' The change is logged before it is stored, so the log line is written even if a handler then
    ''' fails.
    ''' </summary>
    <ComponentModel.Category("Session settings")>
    <ComponentModel.DisplayName("Predicted Strategy Type")>
    <ComponentModel.TypeConverter(GetType(EnumTypeConverter))>
    Public Property PredictedStrategyType As eStintLengthLimit

        Get
            Return myPredictedStrategyType
        End Get

        Set(ByVal value As eStintLengthLimit)

            If myPredictedStrategyType = value Then
                Exit Property
            End If

            logger.InfoExt("{680B35C1-F547-4C51-946C-0B7E2FAE98BC}", "PredictedStrategyType changed to: " & value.ToString)

            myPredictedStrategyType = value

            ' Raised last, after the log line and the store, so handlers read the new strategy
            ' type.
            RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

        End Set

    End Property


    Private myRaceLengthMode As eRaceLengthMode

    <ComponentModel.Category("Session settings")>
    <ComponentModel.DisplayName("Race Length Mode")>
    <ComponentModel.TypeConverter(GetType(EnumTypeConverter))>
    Public Property RaceLengthMode As eRaceLengthMode

        Get
            Return myRaceLengthMode
        End Get

        Set(ByVal value As eRaceLengthMode)

            ' Here the event is raised before the log line, unlike PredictedStrategyType.
            If value = myRaceLengthMode Then
                Exit Property
            End If

            myRaceLengthMode = value

            RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")
            logger.InfoExt("{C663D275-81D0-42A9-A38A-02189E19DC94}", "Race Length Mode changed to: " & value.ToString)


        End Set

    End Property

    ''' <summary>
    ''' Kept in My.Settings as an integer and cast to the enum on each read.
    ''' </summary>
    <ComponentModel.Category("Session settings")>
    <ComponentModel.DisplayName("Pit Stop Time Mode")>
    <ComponentModel.TypeConverter(GetType(EnumTypeConverter))>
    Public Property PitStopLengthMode As ePitStopLengthMode

        Get
            ' CType from the stored integer gives the member with that number. If no member has
            ' it, the result is an enum value with no name.
            Return CType(My.Settings.PitStopLengthMode, ePitStopLengthMode)
        End Get

        Set(ByVal value As ePitStopLengthMode)

            If PitStopLengthMode = value Then
                Exit Property
            End If

            If Not (value = My.Settings.PitStopLengthMode) Then

                ' The enum widens to its underlying integer for storage in My.Settings.
                My.Settings.PitStopLengthMode = value

                ' value.ToString gives the member name, or the number when no member matches it.
                logger.InfoExt("{A8EAF2F0-D221-45EB-9D57-DC4AE8E84FBF}", "Pit Stop Length Mode changed to: " & value.ToString)


                RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")
            End If


        End Set

    End Property


    ''' <summary>
    ''' Kept in My.Settings as an integer and cast on each read, like PitStopLengthMode.
    ''' </summary>
    <ComponentModel.Category("Session settings")>
    <ComponentModel.DisplayName("Race Finish Mode")>
    <ComponentModel.TypeConverter(GetType(EnumTypeConverter))>
    Public Property RaceFinishMode As eRaceFinishMode

        Get
            Return CType(My.Settings.RaceFinishMode, eRaceFinishMode)
        End Get

        Set(ByVal value As eRaceFinishMode)

            If RaceFinishMode = value Then
                Exit Property
            End If

            If Not (value = My.Settings.RaceFinishMode) Then

                My.Settings.RaceFinishMode = value

                logger.InfoExt("{736A4C3F-84A6-4C5F-826F-AC62C22D24EE}", "Race Finish Mode changed to: " & value.ToString)

                ' Raised after the log line, the reverse of the order in RaceLengthMode.
                RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

            End If

        End Set

    End Property


    ''' <summary>
    ''' Session length in hours. LoadSettings and LoadSettingsFile assign it through the property,
    ''' not through this field.
    ''' </summary>
    Private mySessionLength As Double

    ''' <summary>
    ''' Measured in hours; the Server default of 6 means a six-hour session. Values of 0 or below
    ''' are ignored silently, with no message, unlike most other range checks here.
    ''' </summary>
    <ComponentModel.Category("Session settings")>
    <DisplayName("Session length (hours)")>
    Public Property SessionLength As Double

        Get
            Return mySessionLength
        End Get

        Set(ByVal value As Double)

            If mySessionLength = value Then
                Exit Property
            End If

            ' After the equality exit above, only the sign matters: 2.5 is stored, while 0 and -1
            ' are dropped with no message and no event.
            If value > 0 AndAlso Not value = mySessionLength Then

                mySessionLength = value

                ' Joining the Double to the text with & formats it in the current culture, so 2.5
                ' may appear in the log as 2,5.
                logger.InfoExt("{213C3B05-5EBD-4B80-A12B-3277091D8686}", "Session length changed to: " & value)

                RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

            End If

        End Set

    End Property


    ''' <summary>
    ''' Field-backed, so it only reaches My.Settings through SaveSettings.
    ''' </summary>
    Private _useTimeOfDayForTimedSession As Boolean
    ''' <summary>
    ''' Field-backed flag. Any change raises UserOptionChanged with the race finish tag.
    ''' </summary>
    <ComponentModel.Category("Session settings")>
    <DisplayName("Use time of day for timed session / time certain")>
    <Description("If this is selected then the race finish time will be based on the specified time of day rather than a fixed session length. When the Race Length Mode is Distance the time of day is used as the time certain")>
    Public Property UseTimeOfDayForTimedSession As Boolean
        Get
            Return _useTimeOfDayForTimedSession
        End Get
        Set(value As Boolean)
            If _useTimeOfDayForTimedSession <> value Then
                _useTimeOfDayForTimedSession = value

                RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

            End If
        End Set
    End Property

    ''' <summary>
    ''' This initializer is used only until LoadSettings runs in Local mode, and it is kept in
    ''' Server mode.
    ''' </summary>
    Private _raceFinishTimeOfDay As String = "17:43"
    ''' <summary>
    ''' Setting this from code, from a settings file or from the grid all run the HH:mm check in the
    ''' setter. Only LoadSettings writes the field directly.
    ''' </summary>
    <ComponentModel.Category("Session settings")>
    <DisplayName("Race finish time of day (local time in 24H format HH:mm)")>
    Public Property RaceFinishTimeOfDay As String
        Get
            Return _raceFinishTimeOfDay
        End Get
        Set(value As String)
            ' The ordinal comparison comes before validation, so resetting the same text never
            ' shows the format message.
            If String.Equals(_raceFinishTimeOfDay, value, StringComparison.Ordinal) Then Exit Property
            Dim result As DateTime
            ' Only the exact two-digit 24-hour form is accepted. "09:30" and "17:43" pass. "9:30",
            ' "24:00" and "17:43:00" are rejected, and the old value is kept. Only the text is
            ' stored, never a date.
            If Not DateTime.TryParseExact(value, "HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
                MessageBox.Show("Time of day must be in format HH:mm")
                Exit Property
            End If
            _raceFinishTimeOfDay = value

            ' Raised only after the text has passed the format check and been stored.
            RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

        End Set
    End Property

    ''' <summary>
    ''' Defaults to True until loaded. Server mode never overwrites it.
    ''' </summary>
    Private _extraLapAfterTimeCertain As Boolean = True
    ''' <summary>
    ''' Loaded from My.Settings in Local mode. Any change raises the race finish tag.
    ''' </summary>
    <ComponentModel.Category("Session settings")>
    <DisplayName("Extra lap after time certain")>
    <Description("Only used when the Race Length Mode is Distance and Use time of day is selected. If this is selected then, once the race finish time of day is reached, the leader completes one more lap after the lap in progress")>
    Public Property ExtraLapAfterTimeCertain As Boolean
        Get
            Return _extraLapAfterTimeCertain
        End Get
        Set(value As Boolean)

            If Not _extraLapAfterTimeCertain = value Then

                _extraLapAfterTimeCertain = value

                RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded from NumberOfLapsInDistanceLimitedSession, or set to 10 in Server mode.
    ''' </summary>
    Private myNumberOfLapsInSession As Integer

    ''' <summary>
    ''' No range check. Zero and negative lap counts are stored and raise the event.
    ''' </summary>
    <ComponentModel.Category("Session settings")>
    <DisplayName("Total number of laps to be completed (if distance limited)")>
    Public Property NumberOfLapsInSession As Integer
        Get
            Return myNumberOfLapsInSession
        End Get

        Set(value As Integer)

            If Not value = myNumberOfLapsInSession Then

                logger.InfoExt("{68A834BB-03EE-4303-BB3B-751AF6E2CD81}", "Total number of laps to be completed changed to: " & value)

                myNumberOfLapsInSession = value

                RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

            End If

        End Set

    End Property

    ''' <summary>
    ''' Field-backed flag, saved by SaveSettings. Server mode leaves it unchanged.
    ''' </summary>
    Private myEnforcedNumberOfPitstopsEnabled As Boolean

    <ComponentModel.Category("Session settings")>
    <ComponentModel.DisplayName("Enforced Number Of Pit Stops Enabled")>
    Public Property EnforcedNumberOfPitstopsEnabled As Boolean

        Get
            Return myEnforcedNumberOfPitstopsEnabled
        End Get

        Set(ByVal value As Boolean)

            If Not value = myEnforcedNumberOfPitstopsEnabled Then

                myEnforcedNumberOfPitstopsEnabled = value

                RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

            End If

        End Set

    End Property


    ''' <summary>
    ''' No range check. The count is kept even while EnforcedNumberOfPitstopsEnabled is False.
    ''' </summary>
    Private myEnforcedNumberOfPitstops As Integer

    <ComponentModel.Category("Session settings")>
    <ComponentModel.DisplayName("Enforced Number Of Pit Stops")>
    Public Property EnforcedNumberOfPitstops As Integer

        Get
            Return myEnforcedNumberOfPitstops
        End Get

        Set(ByVal value As Integer)

            If value = myEnforcedNumberOfPitstops Then
                Exit Property
            End If


            myEnforcedNumberOfPitstops = value

            ' Raised on every change to the count, whether or not enforcement is enabled.
            RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

        End Set

    End Property

    ''' <summary>
    ''' The three template counts below are stored in My.Settings with no range check and no event.
    ''' </summary>
    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Number of sectors in template")>
    Public Property NumberOfTemplateSectors As Integer
        Get
            Return My.Settings.NumberOfTemplateSectors
        End Get
        Set(ByVal aValue As Integer)

            If NumberOfTemplateSectors = aValue Then
                Exit Property
            End If

            My.Settings.NumberOfTemplateSectors = aValue

        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Number of speed traps in template")>
    Public Property NumberOfTemplateSpeedTraps As Integer
        Get
            Return My.Settings.NumberOfTemplateSpeedTraps
        End Get
        Set(ByVal aValue As Integer)

            If NumberOfTemplateSpeedTraps = aValue Then
                Exit Property
            End If

            My.Settings.NumberOfTemplateSpeedTraps = aValue

        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Number of non track sectors in template")>
    Public Property NumberOfTemplateNonTrackSectors As Integer
        Get
            Return My.Settings.NumberOfTemplateNonTrackSectors
        End Get
        Set(ByVal aValue As Integer)

            If NumberOfTemplateNonTrackSectors = aValue Then
                Exit Property
            End If

            My.Settings.NumberOfTemplateNonTrackSectors = aValue

        End Set
    End Property

    ''' <summary>
    ''' Equals is used so that two fonts with the same description count as unchanged.
    ''' </summary>
    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Default scoreboard font")>
    Public Property DefaultScoreboardFont As Font
        Get
            ' Read from WinFormsControlsUserOptions, which the scoreboard defaults share with the
            ' controls library.
            Return WinFormsControlsUserOptions.DefaultScoreboardFont
        End Get
        Set(aValue As Font)
            If Equals(DefaultScoreboardFont, aValue) Then Exit Property
            WinFormsControlsUserOptions.DefaultScoreboardFont = aValue
        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Default scoreboard display seconds")>
    Public Property DefaultScoreboardDisplaySeconds As Boolean
        Get
            Return WinFormsControlsUserOptions.DefaultScoreboardDisplaySeconds
        End Get
        Set(aValue As Boolean)
            If DefaultScoreboardDisplaySeconds = aValue Then Exit Property
            WinFormsControlsUserOptions.DefaultScoreboardDisplaySeconds = aValue
        End Set
    End Property


    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Default scoreboard black background")>
    Public Property DefaultScoreboardBlackBackground As Boolean
        Get
            Return WinFormsControlsUserOptions.DefaultScoreboardBlackBackground
        End Get
        Set(aValue As Boolean)
            If DefaultScoreboardBlackBackground = aValue Then Exit Property
            WinFormsControlsUserOptions.DefaultScoreboardBlackBackground = aValue
        End Set
    End Property


    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Default scoreboard autosize columns")>
    Public Property DefaultScoreboardAutosizeColumns As Boolean
        Get
            Return WinFormsControlsUserOptions.DefaultScoreboardAutosizeColumns
        End Get
        Set(aValue As Boolean)
            If DefaultScoreboardAutosizeColumns = aValue Then Exit Property
            WinFormsControlsUserOptions.DefaultScoreboardAutosizeColumns = aValue
        End Set
    End Property

    ''' <summary>
    ''' Color equality also compares the name and known-colour state. Setting Color.Red while
    ''' Color.FromArgb(255, 0, 0) is stored counts as a change, even though the ARGB value is the
    ''' same.
    ''' </summary>
    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Colour for best time overall")>
    Public Property BestTimeOverallColour As Color
        Get
            Return WinFormsControlsUserOptions.BestTimeOverallColour
        End Get
        Set(aValue As Color)
            If BestTimeOverallColour = aValue Then Exit Property
            WinFormsControlsUserOptions.BestTimeOverallColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Colour for best time in class")>
    Public Property BestTimeInClassColour As Color
        Get
            Return WinFormsControlsUserOptions.BestTimeInClassColour
        End Get
        Set(aValue As Color)
            If BestTimeInClassColour = aValue Then Exit Property
            WinFormsControlsUserOptions.BestTimeInClassColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Colour for best time for car")>
    Public Property BestTimeForCarColour As Color
        Get
            Return WinFormsControlsUserOptions.BestTimeForCarColour
        End Get
        Set(aValue As Color)
            If BestTimeForCarColour = aValue Then Exit Property
            WinFormsControlsUserOptions.BestTimeForCarColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Colour for best time for driver")>
    Public Property BestTimeForDriverColour As Color
        Get
            Return WinFormsControlsUserOptions.BestTimeForDriverColour
        End Get
        Set(aValue As Color)
            If BestTimeForDriverColour = aValue Then Exit Property
            WinFormsControlsUserOptions.BestTimeForDriverColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Colour for best time in stint")>
    Public Property BestTimeForStintColour As Color
        Get
            Return WinFormsControlsUserOptions.BestTimeForStintColour
        End Get
        Set(aValue As Color)
            If BestTimeForStintColour = aValue Then Exit Property
            WinFormsControlsUserOptions.BestTimeForStintColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Scoreboard")>
    <ComponentModel.DisplayName("Colour for slower projected time")>
    Public Property SlowerProjectedTimeColour As Color
        Get
            Return WinFormsControlsUserOptions.SlowerProjectedTimeColour
        End Get
        Set(aValue As Color)
            If SlowerProjectedTimeColour = aValue Then Exit Property
            WinFormsControlsUserOptions.SlowerProjectedTimeColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Track Status Colours")>
    <ComponentModel.DisplayName("Safety Car colour")>
    Public Property TrackStatusYellowColour As Color
        Get
            Return WinFormsControlsUserOptions.TrackStatusYellowColour
        End Get
        Set(aValue As Color)
            If TrackStatusYellowColour = aValue Then Exit Property
            WinFormsControlsUserOptions.TrackStatusYellowColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Track Status Colours")>
    <ComponentModel.DisplayName("Full Course Yellow (FCY) colour")>
    Public Property TrackStatusFCYColour As Color

        Get
            Return WinFormsControlsUserOptions.TrackStatusFCYColour
        End Get
        Set(aValue As Color)
            If TrackStatusFCYColour = aValue Then Exit Property
            WinFormsControlsUserOptions.TrackStatusFCYColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Track Status Colours")>
    <ComponentModel.DisplayName("Virtual Safety Car (VSC) colour")>
    Public Property TrackStatusVSCColour As Color
        Get
            Return WinFormsControlsUserOptions.TrackStatusVSCColour
        End Get
        Set(aValue As Color)
            If TrackStatusVSCColour = aValue Then Exit Property
            WinFormsControlsUserOptions.TrackStatusVSCColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Track Status Colours")>
    <ComponentModel.DisplayName("Prepare for FCY colour")>
    Public Property TrackStatusPrepareForFCYColour As Color
        Get
            Return WinFormsControlsUserOptions.TrackStatusPrepareForFCYColour
        End Get
        Set(aValue As Color)
            If TrackStatusPrepareForFCYColour = aValue Then Exit Property
            WinFormsControlsUserOptions.TrackStatusPrepareForFCYColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Track Status Colours")>
    <ComponentModel.DisplayName("Code 60 colour")>
    Public Property TrackStatusCode60Colour As Color
        Get
            Return WinFormsControlsUserOptions.TrackStatusCode60Colour
        End Get
        Set(aValue As Color)
            If TrackStatusCode60Colour = aValue Then Exit Property
            WinFormsControlsUserOptions.TrackStatusCode60Colour = aValue
        End Set
    End Property


    <ComponentModel.Category("Track Status Colours")>
    <ComponentModel.DisplayName("Slow Zone / Code 120 colour")>
    Public Property TrackStatusSlowZoneColour As Color

        Get
            Return WinFormsControlsUserOptions.TrackStatusSlowZoneColour
        End Get
        Set(aValue As Color)
            If TrackStatusSlowZoneColour = aValue Then Exit Property
            WinFormsControlsUserOptions.TrackStatusSlowZoneColour = aValue
        End Set

    End Property

    ''' <summary>
    ''' Hidden alias of TrackStatusSlowZoneColour. It reads and writes the same storage, so setting
    ''' either one changes the other. Only the slow zone name is written to XML.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    Public Property TrackStatusCode120Colour As Color
        Get
            ' Reads the slow zone storage, so it always returns the same colour as
            ' TrackStatusSlowZoneColour.
            Return WinFormsControlsUserOptions.TrackStatusSlowZoneColour
        End Get
        Set(aValue As Color)
            ' The check compares through this property's own getter, which is the slow zone
            ' colour, so it behaves exactly like the slow zone setter's check.
            If TrackStatusCode120Colour = aValue Then Exit Property
            WinFormsControlsUserOptions.TrackStatusSlowZoneColour = aValue
        End Set
    End Property


    ''' <summary>
    ''' Stored in WinFormsControlsUserOptions. The My.Settings value of the same name is only read
    ''' once, at load, through the marker check in LoadSettings.
    ''' </summary>
    <ComponentModel.Category("Reference car")>
    <ComponentModel.DisplayName("Default reference car")>
    Public Property GapMapReferenceCar As String

        Get
            ' Reads DefaultReferenceCar from the shared storage.
            Return WinFormsControlsUserOptions.DefaultReferenceCar
        End Get
        Set(ByVal aValue As String)

            ' Ordinal comparison, so "7" and " 7" differ, and a change only in letter case counts
            ' as a change.
            If String.Equals(GapMapReferenceCar, aValue, StringComparison.Ordinal) Then
                Exit Property
            End If
            ' No event follows, so listeners are not told that the reference car changed.
            WinFormsControlsUserOptions.DefaultReferenceCar = aValue
        End Set
    End Property


    ''' <summary>
    ''' The track-map options below raise NewTrackOptionsUIUpdateMessageRequired instead of
    ''' UserOptionChanged.
    ''' </summary>
    Private myCarFollowingOnTrackMapEnabled As Boolean

    <ComponentModel.Category("Track map highlighting")>
    <ComponentModel.DisplayName("Enable car following on track map")>
    Public Property CarFollowingOnTrackMapEnabled As Boolean

        Get
            Return myCarFollowingOnTrackMapEnabled
        End Get
        Set(ByVal aValue As Boolean)

            If aValue = myCarFollowingOnTrackMapEnabled Then
                Exit Property
            End If

            myCarFollowingOnTrackMapEnabled = aValue

            RaiseEvent NewTrackOptionsUIUpdateMessageRequired()

        End Set

    End Property

    ''' <summary>
    ''' Field-backed. Loaded from My.Settings.CarToFollowOnTrackMap, or set to "24" in Server mode.
    ''' </summary>
    Private myCarToFollowOnTrackMap As String

    ''' <summary>
    ''' The list is stored as typed. It is not split or checked here.
    ''' </summary>
    <ComponentModel.Category("Track map highlighting")>
    <ComponentModel.DisplayName("Car to follow on track map")>
    <ComponentModel.Description("Enter a comma separated list of the cars you wish to follow, for example ""24,35""")>
    Public Property CarToFollowOnTrackMap As String

        Get
            Return myCarToFollowOnTrackMap
        End Get
        Set(ByVal aValue As String)

            ' Ordinal check, so "24,35" and "24, 35" count as different lists. Reformatting the
            ' same cars still raises the track-map event.
            If String.Equals(myCarToFollowOnTrackMap, aValue, StringComparison.Ordinal) Then
                Exit Property
            End If

            If Not (aValue = myCarToFollowOnTrackMap) Then
                myCarToFollowOnTrackMap = aValue

                RaiseEvent NewTrackOptionsUIUpdateMessageRequired()
            End If

        End Set

    End Property


    ''' <summary>
    ''' Stored straight into My.Settings, so unlike CarToFollowOnTrackMap it does not depend on
    ''' SaveSettings.
    ''' </summary>
    <ComponentModel.Category("Track map highlighting")>
    <ComponentModel.DisplayName("Secondary car to follow on track map")>
    <ComponentModel.Description("Enter a comma separated list of the secondary cars you wish to follow, for example ""24,35"".  These cars will not have their fuel ghosts shown on the track map.")>
    Public Property SecondaryCarToFollowOnTrackMap As String

        Get
            Return My.Settings.SecondaryCarToFollowOnTrackMap
        End Get
        Set(ByVal aValue As String)

            If String.Equals(SecondaryCarToFollowOnTrackMap, aValue, StringComparison.Ordinal) Then
                Exit Property
            End If

            If Not (aValue = My.Settings.SecondaryCarToFollowOnTrackMap) Then
                ' Stored in My.Settings before the track-map event is raised.
                My.Settings.SecondaryCarToFollowOnTrackMap = aValue


                RaiseEvent NewTrackOptionsUIUpdateMessageRequired()
            End If

        End Set

    End Property


    ''' <summary>
    ''' Loaded and saved under TimeLostCarsOnTrackMapEnabled, and set False in Server mode.
    ''' </summary>
    Private myTimeLostCarsOnTrackMapEnabled As Boolean

    <ComponentModel.Category("Track map highlighting")>
    <ComponentModel.DisplayName("Enable time lost cars on track map")>
    Public Property TimeLostCarsOnTrackMapEnabled As Boolean

        Get
            Return myTimeLostCarsOnTrackMapEnabled
        End Get
        Set(ByVal aValue As Boolean)

            If aValue = myTimeLostCarsOnTrackMapEnabled Then
                Exit Property
            End If

            myTimeLostCarsOnTrackMapEnabled = aValue

            RaiseEvent NewTrackOptionsUIUpdateMessageRequired()

        End Set

    End Property

    ''' <summary>
    ''' Set to 60 in Server mode, against 90 for a fuel and tyres stop. Both are Doubles stored with
    ''' no range check.
    ''' </summary>
    Private myTimeLostForFuelOnlyPitstop As Double

    <ComponentModel.Category("Track map highlighting")>
    <ComponentModel.DisplayName("Time lost for fuel only pit stop")>
    Public Property TimeLostForFuelOnlyPitstop As Double

        Get
            Return myTimeLostForFuelOnlyPitstop
        End Get
        Set(ByVal aValue As Double)

            If aValue = myTimeLostForFuelOnlyPitstop Then
                Exit Property
            End If

            myTimeLostForFuelOnlyPitstop = aValue

            RaiseEvent NewTrackOptionsUIUpdateMessageRequired()

        End Set

    End Property

    Private myTimeLostForFuelAndTyresPitstop As Double

    <ComponentModel.Category("Track map highlighting")>
    <ComponentModel.DisplayName("Time lost for fuel and tyres pit stop")>
    Public Property TimeLostForFuelAndTyresPitstop As Double

        Get
            Return myTimeLostForFuelAndTyresPitstop
        End Get
        Set(ByVal aValue As Double)

            If aValue = myTimeLostForFuelAndTyresPitstop Then
                Exit Property
            End If

            myTimeLostForFuelAndTyresPitstop = aValue

            RaiseEvent NewTrackOptionsUIUpdateMessageRequired()

        End Set

    End Property

    ''' <summary>
    ''' Stored in WinFormsControlsUserOptions, which is shared with the controls library. Raises the
    ''' track-map update event.
    ''' </summary>
    <ComponentModel.Category("Track map highlighting")>
    <ComponentModel.DisplayName("Seconds to add to pit stop per lap of stint length")>
    Public Property SecondsToAddPerLapOfFuelUsed As Double
        Get
            Return WinFormsControlsUserOptions.SecondsToAddPerLapOfFuelUsed
        End Get
        Set(aValue As Double)
            If SecondsToAddPerLapOfFuelUsed = aValue Then Exit Property
            If Not aValue = WinFormsControlsUserOptions.SecondsToAddPerLapOfFuelUsed Then

                WinFormsControlsUserOptions.SecondsToAddPerLapOfFuelUsed = aValue
                RaiseEvent NewTrackOptionsUIUpdateMessageRequired()

            End If
        End Set

    End Property

    <ComponentModel.Category("Track map highlighting")>
    <ComponentModel.DisplayName("Refuel time compensated pit stop times enabled")>
    Public Property RefuelCompensatedPitTimesEnabled As Boolean
        Get
            Return WinFormsControlsUserOptions.RefuelCompensatedPitTimesEnabled
        End Get
        Set(aValue As Boolean)
            If RefuelCompensatedPitTimesEnabled = aValue Then Exit Property
            If Not aValue = WinFormsControlsUserOptions.RefuelCompensatedPitTimesEnabled Then

                WinFormsControlsUserOptions.RefuelCompensatedPitTimesEnabled = aValue
                RaiseEvent NewTrackOptionsUIUpdateMessageRequired()

            End If
        End Set

    End Property

    <ComponentModel.Category("Track map highlighting")>
    <ComponentModel.DisplayName("Time for tyre and driver change")>
    Public Property TimeForTyreAndDriverChange As Double
        Get
            ' Stored in the shared options and raised as a track-map change. There is no range
            ' check, so a negative time is kept.
            Return WinFormsControlsUserOptions.TimeForTyreAndDriverChange
        End Get
        Set(aValue As Double)
            If TimeForTyreAndDriverChange = aValue Then Exit Property
            If Not aValue = WinFormsControlsUserOptions.TimeForTyreAndDriverChange Then

                WinFormsControlsUserOptions.TimeForTyreAndDriverChange = aValue
                RaiseEvent NewTrackOptionsUIUpdateMessageRequired()

            End If
        End Set

    End Property

    ''' <summary>
    ''' Runtime-only flag. It is never written to My.Settings or XML.
    ''' </summary>
    Private _MultiSessionImport As Boolean
    <Browsable(False)>
    Public Property MultiSessionImport As Boolean
        Get
            Return _MultiSessionImport
        End Get
        Set(aValue As Boolean)
            If _MultiSessionImport = aValue Then Exit Property
            _MultiSessionImport = aValue
        End Set
    End Property

    <ComponentModel.Category("Data import")>
    <ComponentModel.DisplayName("Merge sessions during bulk import")>
    Public Property MergeSessionsDuringBulkImport As Boolean

        Get
            Return My.Settings.MergeSessionsDuringBulkImport
        End Get
        Set(ByVal aValue As Boolean)

            If MergeSessionsDuringBulkImport = aValue Then
                Exit Property
            End If

            ' Written straight into My.Settings with no event.
            My.Settings.MergeSessionsDuringBulkImport = aValue

        End Set

    End Property

    ''' <summary>
    ''' Raises its own "SortScoreboardAtSectors" tag instead of the race finish tag.
    ''' </summary>
    Private mySortScoreboardAtSectors As Boolean

    <ComponentModel.Category("Misc. Calculations")>
    <ComponentModel.DisplayName("Sort cars at sectors during race")>
    <ComponentModel.Description("If true, then during a race, the positions of the cars are updated at the end of each sector.  If false, then they are only updated at the S/F line.")>
    Public Property SortScoreboardAtSectors As Boolean

        Get
            Return mySortScoreboardAtSectors
        End Get
        Set(ByVal aValue As Boolean)

            ' Field-backed, so a change reaches My.Settings only when SaveSettings runs.
            If Not (mySortScoreboardAtSectors = aValue) Then

                mySortScoreboardAtSectors = aValue

                RaiseEvent UserOptionChanged(Me, "SortScoreboardAtSectors")

            End If

        End Set
    End Property

    ''' <summary>
    ''' The path is stored as given. The file is not checked for existence.
    ''' </summary>
    <ComponentModel.Category("Reporting")>
    <ComponentModel.DisplayName("Default report custom logo")>
    <ComponentModel.Editor(GetType(FileNameEditor_PNG_JPG), GetType(UITypeEditor))>
    <FileDialogFilter("Supported image files (*.png,*.jpg)|*.png;*.jpg;*.jpeg|All files (*.*)|*.*")>
    Public Property DefaultCustomReportLogoPath As String

        Get
            Return My.Settings.DefaultCustomReportLogoPath
        End Get
        Set(ByVal aValue As String)

            ' Ordinal comparison, so a path that differs only in letter case counts as changed and
            ' is stored.
            If String.Equals(DefaultCustomReportLogoPath, aValue, StringComparison.Ordinal) Then
                Exit Property
            End If

            My.Settings.DefaultCustomReportLogoPath = aValue

        End Set

    End Property


    ''' <summary>
    ''' The reporting values below are stored in My.Settings with no range check and no event.
    ''' </summary>
    <ComponentModel.Category("Reporting")>
    <ComponentModel.DisplayName("Minimum number of laps in race stint")>
    Public Property MinimumNumberOfLapsInRaceStint As Integer
        Get
            Return My.Settings.MinimumNumberOfLapsInRaceStint
        End Get
        Set(ByVal aValue As Integer)

            If MinimumNumberOfLapsInRaceStint = aValue Then
                Exit Property
            End If

            My.Settings.MinimumNumberOfLapsInRaceStint = aValue

        End Set
    End Property

    <ComponentModel.Category("Reporting")>
    <ComponentModel.DisplayName("Clean function threshold %")>
    Public Property CleanFunctionThreshold As Integer
        Get
            Return My.Settings.CleanFunctionThreshold
        End Get
        Set(ByVal aValue As Integer)

            If CleanFunctionThreshold = aValue Then
                Exit Property
            End If

            My.Settings.CleanFunctionThreshold = aValue

        End Set
    End Property

    <ComponentModel.Category("Reporting")>
    <ComponentModel.DisplayName("Best X quantities for report graphs/tables")>
    <ComponentModel.Description("A comma-separated list of integers for the X values of the best X calculation in reports (e.g. 5,10)")>
    Public Property BestXQuantitiesForReporting As String
        Get
            Return My.Settings.BestXQuantitiesForReporting
        End Get
        Set(ByVal aValue As String)

            ' The ordinal check exits on identical text before any validation, so the stored text
            ' is never checked again through this setter.
            If String.Equals(BestXQuantitiesForReporting, aValue, StringComparison.Ordinal) Then
                Exit Property
            End If

            If Not (aValue = My.Settings.BestXQuantitiesForReporting) Then

                ' StringSplitOptions.None keeps empty parts, so "5,,10" gives "5", "" and "10",
                ' and the empty middle part fails the parse below.
                Dim stringArray As String() = aValue.Split(",", StringSplitOptions.None)

                If stringArray.Count = 0 Then

                    MessageBox.Show("The quantities for the Best X laps must be an integer or a comma-separated list of integers (e.g. 5,10).")
                    Exit Property

                End If

                ' Every comma-separated part must parse as an Integer. "5,10" passes. "5, 10" also
                ' passes because the default integer parse allows surrounding spaces, and the text
                ' is stored with the spaces. "", "5,,10" and "5;10" are rejected. "-5" passes.
                For Each myString In stringArray
                    Dim result As Integer
                    ' Integer.TryParse without a culture uses the current culture and allows a
                    ' leading sign, so "+5" passes while "5.0" does not.
                    Dim isInteger As Boolean = Integer.TryParse(myString, result)
                    If Not isInteger Then
                        MessageBox.Show("The quantities for the Best X laps must be an integer or a comma-separated list of integers (e.g. 5,10).")
                        Exit Property
                    End If
                Next

                ' The text is stored as the user typed it. Consumers must split and parse it again
                ' themselves.
                My.Settings.BestXQuantitiesForReporting = aValue

            End If

        End Set

    End Property


    <ComponentModel.Category("Reporting")>
    <ComponentModel.DisplayName("Best X% quantities for report graphs/tables")>
    <ComponentModel.Description("A comma separated list of integers for the X% values of the best X% calculation in reports (e.g. 5,10)")>
    Public Property BestXPercentQuantitiesForReporting As Integer
        Get
            ' CInt converts the stored setting to Integer on every read. If the setting holds a
            ' fractional number, CInt rounds it, with halves going to the even integer.
            Return CInt(My.Settings.BestXPercentQuantitiesForReporting)
        End Get
        Set(ByVal aValue As Integer)

            If BestXPercentQuantitiesForReporting = aValue Then
                Exit Property
            End If

            My.Settings.BestXPercentQuantitiesForReporting = aValue

        End Set

    End Property

    ''' <summary>
    ''' Ports must be 1 to 65535; for example 0 and 65536 are rejected with a message. The value is
    ''' stored in My.Settings.HTTPServerPortNumber, while the XML key is
    ''' HTTPServerListeningPortNumber. It takes effect only after a restart.
    ''' </summary>
    <ComponentModel.Category("HTML live timing configuration")>
    <ComponentModel.DisplayName("HTTP server listening port number")>
    <ComponentModel.Description("NOTE: BrivoVik must be restarted for this change to take effect")>
    Public Property HTTPServerListeningPortNumber As Integer
        Get
            Return My.Settings.HTTPServerPortNumber
        End Get
        Set(ByVal value As Integer)
            If HTTPServerListeningPortNumber = value Then Exit Property
            ' For example, 8080 passes, while 0, -1 and 70000 show "Invalid port number" and the
            ' old port stays.
            If value < 1 OrElse value > 65535 Then
                MessageBox.Show("Invalid port number")
                Exit Property
            End If

            ' Only the setting changes here. Nothing is rebound or restarted.
            My.Settings.HTTPServerPortNumber = value

        End Set
    End Property

    ''' <summary>
    ''' Read-only in the grid, but code can still set it, and the same 1 to 65535 check applies.
    ''' </summary>
    <ComponentModel.Category("HTML live timing configuration")>
    <ComponentModel.DisplayName("HTML live timing data port number")>
    <ComponentModel.ReadOnly(True)>
    Public Property SignalRServerPortNumber As Integer
        Get
            ' Shown read-only in the grid, and neither SaveToXML nor LoadFromXML handles it, so
            ' only code that sets the property can change it through this class.
            Return My.Settings.SignalRServerPortNumber
        End Get
        Set(ByVal value As Integer)
            If SignalRServerPortNumber = value Then Exit Property
            If value < 1 OrElse value > 65535 Then
                MessageBox.Show("Invalid port number")
                Exit Property
            End If

            My.Settings.SignalRServerPortNumber = value

        End Set
    End Property

    ''' <summary>
    ''' The new value is stored first and the restart message shown afterwards. Nothing is restarted
    ''' here.
    ''' </summary>
    <ComponentModel.Category("Timing and scoring server configuration")>
    <ComponentModel.DisplayName("Timing and scoring server enabled")>
    Public Property TimingAndScoringServerEnabled As Boolean
        Get
            Return My.Settings.TSServerEnabled
        End Get
        Set(ByVal value As Boolean)
            If TimingAndScoringServerEnabled = value Then Exit Property
            ' The setting is written before the message, so it is kept whatever the user does with
            ' the prompt.
            My.Settings.TSServerEnabled = value
            MessageBox.Show("BrivoVik must be restarted for this change to take effect")

        End Set
    End Property


    ''' <summary>
    ''' Same 1 to 65535 check as the other ports. A restart message follows a successful change.
    ''' </summary>
    <ComponentModel.Category("Timing and scoring server configuration")>
    <ComponentModel.DisplayName("Timing and scoring server port number")>
    Public Property TimingAndScoringServerListeningPort As Integer
        Get
            Return My.Settings.TSServerListeningPort
        End Get
        Set(ByVal value As Integer)
            If TimingAndScoringServerListeningPort = value Then Exit Property
            If value < 1 OrElse value > 65535 Then
                MessageBox.Show("Invalid port number")
                Exit Property
            End If

            ' The port is stored and then the restart message shown. An invalid port exits before
            ' either happens.
            My.Settings.TSServerListeningPort = value
            MessageBox.Show("BrivoVik must be restarted for this change to take effect")

        End Set
    End Property

    ''' <summary>
    ''' Stored in My.Settings.AutoCheckForUpdates; the XML key is AllowCheckForNewVersions.
    ''' </summary>
    <ComponentModel.Category("Auto Update")>
    <ComponentModel.DisplayName("Allow check for new versions")>
    Public Property AllowCheckForNewVersions As Boolean
        Get
            Return My.Settings.AutoCheckForUpdates
        End Get
        Set(ByVal aValue As Boolean)

            If AllowCheckForNewVersions = aValue Then
                Exit Property
            End If

            My.Settings.AutoCheckForUpdates = aValue

        End Set
    End Property

    <ComponentModel.Category("General")>
    <ComponentModel.DisplayName("Allow check for OneDrive sync conflict")>
    Public Property AllowCheckForOneDriveConflict As Boolean
        Get
            Return My.Settings.AllowCheckForOneDriveConflict
        End Get
        Set(ByVal aValue As Boolean)

            If AllowCheckForOneDriveConflict = aValue Then
                Exit Property
            End If

            My.Settings.AllowCheckForOneDriveConflict = aValue

        End Set
    End Property

    ''' <summary>
    ''' Stored under ReportTemplateLibraryPath2017 in both My.Settings and XML.
    ''' </summary>
    <ComponentModel.Category("Reporting")>
    <ComponentModel.DisplayName("Report template library")>
    <ComponentModel.Editor(GetType(Windows.Forms.Design.FileNameEditor), GetType(UITypeEditor))>
    Public Property ReportTemplateLibraryPath As String

        Get
            Return My.Settings.ReportTemplateLibraryPath2017
        End Get
        Set(ByVal aValue As String)
            If String.Equals(ReportTemplateLibraryPath, aValue, StringComparison.Ordinal) Then
                Exit Property
            End If

            ' Any text, including an empty string, is stored here. The default path is put in its
            ' place only by LoadSettings and LoadFromXML.
            My.Settings.ReportTemplateLibraryPath2017 = aValue

        End Set
    End Property


    <ComponentModel.Category("Auto Report Logs")>
    <ComponentModel.DisplayName("Auto report logs")>
    Public Property AutoReportLogs As Boolean

        Get
            Return My.Settings.AutoReportLogs
        End Get
        Set(ByVal aValue As Boolean)

            If AutoReportLogs = aValue Then
                Exit Property
            End If

            If Not aValue = My.Settings.AutoReportLogs Then
                My.Settings.AutoReportLogs = aValue
            End If

        End Set
    End Property

    <ComponentModel.Category("Auto Report Logs")>
    <ComponentModel.DisplayName("Ask if logs can be auto reported")>
    Public Property AskIfCanAutoReportLogs As Boolean

        Get
            Return My.Settings.AskIfCanAutoReportLogs
        End Get
        Set(ByVal aValue As Boolean)

            If AskIfCanAutoReportLogs = aValue Then
                Exit Property
            End If

            If Not aValue = My.Settings.AskIfCanAutoReportLogs Then
                My.Settings.AskIfCanAutoReportLogs = aValue
            End If

        End Set
    End Property

    <ComponentModel.Category("Help")>
    <ComponentModel.DisplayName("Show new project wizard")>
    Public Property UseNewProjectWizard As Boolean
        Get
            Return My.Settings.UseNewProjectWizard
        End Get
        Set(ByVal aValue As Boolean)

            If UseNewProjectWizard = aValue Then
                Exit Property
            End If

            My.Settings.UseNewProjectWizard = aValue

        End Set
    End Property

    ''' <summary>
    ''' Both driving-time setters build the event container from My.Settings after writing, so it
    ''' always carries both current values, not only the one that changed.
    ''' </summary>
    <ComponentModel.Category("Driving time")>
    <ComponentModel.DisplayName("Driving time continues in pits without driver change")>
    Public Property UseBlancpainDrivingTimeRules As Boolean

        Get
            Return My.Settings.UseBlancpainDrivingTimeRules
        End Get
        Set(ByVal aValue As Boolean)

            If UseBlancpainDrivingTimeRules = aValue Then
                Exit Property
            End If

            If Not aValue = My.Settings.UseBlancpainDrivingTimeRules Then
                ' The flag is written before the container is built, so the container reads the
                ' new value back from My.Settings together with the other driving-time flag.
                My.Settings.UseBlancpainDrivingTimeRules = aValue
                RaiseEvent UpdateDrivingTimeCalculationSettings(New DrivingTimeCalculationSettingsContainer With {.GTWCEPitStopRules = My.Settings.UseBlancpainDrivingTimeRules, .DrivingTimeStopsAtSessionDuration = My.Settings.DrivingTimeStopsAtSessionDuration})
            End If

        End Set

    End Property

    <ComponentModel.Category("Driving time")>
    <ComponentModel.DisplayName("Driving time stops at session duration")>
    Public Property DrivingTimeStopsAtSessionDuration As Boolean

        Get
            Return My.Settings.DrivingTimeStopsAtSessionDuration
        End Get
        Set(ByVal aValue As Boolean)

            If DrivingTimeStopsAtSessionDuration = aValue Then
                Exit Property
            End If

            If Not aValue = My.Settings.DrivingTimeStopsAtSessionDuration Then
                My.Settings.DrivingTimeStopsAtSessionDuration = aValue
                RaiseEvent UpdateDrivingTimeCalculationSettings(New DrivingTimeCalculationSettingsContainer With {.GTWCEPitStopRules = My.Settings.UseBlancpainDrivingTimeRules, .DrivingTimeStopsAtSessionDuration = My.Settings.DrivingTimeStopsAtSessionDuration})
            End If

        End Set

    End Property

    <ComponentModel.Category("Layout")>
    <ComponentModel.DisplayName("Confirm before closing worksheet")>
    Public Property ConfirmBeforeClosingWorksheet As Boolean

        Get
            Return My.Settings.ConfirmBeforeClosingWorksheet
        End Get
        Set(ByVal aValue As Boolean)

            If ConfirmBeforeClosingWorksheet = aValue Then
                Exit Property
            End If

            If Not (aValue = My.Settings.ConfirmBeforeClosingWorksheet) Then
                ' Stored in My.Settings with no event.
                My.Settings.ConfirmBeforeClosingWorksheet = aValue
            End If

        End Set

    End Property


    ''' <summary>
    ''' The tyre colours below are stored in WinFormsControlsUserOptions and raise no event.
    ''' </summary>
    <ComponentModel.Category("Strategy overview")>
    <ComponentModel.DisplayName("New tyre colour")>
    Public Property NewTyreColour As Color
        Get
            Return WinFormsControlsUserOptions.NewTyreColour
        End Get
        Set(aValue As Color)
            If NewTyreColour = aValue Then Exit Property
            If Not aValue = WinFormsControlsUserOptions.NewTyreColour Then WinFormsControlsUserOptions.NewTyreColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Strategy overview")>
    <ComponentModel.DisplayName("Used tyre colour")>
    Public Property UsedTyreColour As Color
        Get
            Return WinFormsControlsUserOptions.UsedTyreColour
        End Get
        Set(aValue As Color)
            If UsedTyreColour = aValue Then Exit Property
            If Not aValue = WinFormsControlsUserOptions.UsedTyreColour Then WinFormsControlsUserOptions.UsedTyreColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Strategy overview")>
    <ComponentModel.DisplayName("Used in previous session tyre colour")>
    Public Property UsedInPreviousSessionTyreColour As Color
        Get
            Return WinFormsControlsUserOptions.UsedInPreviousSessionTyreColour
        End Get
        Set(aValue As Color)
            If UsedInPreviousSessionTyreColour = aValue Then Exit Property
            If Not aValue = WinFormsControlsUserOptions.UsedInPreviousSessionTyreColour Then WinFormsControlsUserOptions.UsedInPreviousSessionTyreColour = aValue
        End Set
    End Property

    <ComponentModel.Category("Strategy overview")>
    <ComponentModel.DisplayName("Unchanged tyre colour")>
    Public Property UnchangedTyreColour As Color
        Get
            Return WinFormsControlsUserOptions.UnchangedTyreColour
        End Get
        Set(aValue As Color)
            If UnchangedTyreColour = aValue Then Exit Property
            If Not aValue = WinFormsControlsUserOptions.UnchangedTyreColour Then WinFormsControlsUserOptions.UnchangedTyreColour = aValue
        End Set
    End Property

    ''' <summary>
    ''' Not written to or read from settings files by SaveToXML or LoadFromXML.
    ''' </summary>
    <ComponentModel.Category("Strategy overview")>
    <ComponentModel.DisplayName("Tyre Specification Colours")>
    <ComponentModel.Editor(GetType(ColoursUiEditor), GetType(UITypeEditor))>
    Public Property CustomTyreSpecificationColours As SerializableStringDictionary
        Get
            ' A dictionary shared through WinFormsControlsUserOptions. Unlike the car and team
            ' colours, a change raises no event.
            Return WinFormsControlsUserOptions.CustomTyreSpecificationColours
        End Get
        Set(ByVal aValue As SerializableStringDictionary)

            If Equals(CustomTyreSpecificationColours, aValue) Then
                Exit Property
            End If

            WinFormsControlsUserOptions.CustomTyreSpecificationColours = aValue

        End Set
    End Property

    ''' <summary>
    ''' Stored in My.Settings only. Not part of settings files.
    ''' </summary>
    <ComponentModel.Category("Session export options")>
    <ComponentModel.DisplayName("Number of Non-Track Sectors in Live Excel Export")>
    Public Property LiveExcelExportAddNTSOptions As Integer

        Get
            ' An integer count kept in My.Settings with no range check.
            Return My.Settings.LiveExcelExportAddNTSOptions
        End Get
        Set(ByVal aValue As Integer)

            If LiveExcelExportAddNTSOptions = aValue Then
                Exit Property
            End If

            If Not aValue = My.Settings.LiveExcelExportAddNTSOptions Then
                My.Settings.LiveExcelExportAddNTSOptions = aValue
            End If

        End Set

    End Property

    ''' <summary>
    ''' Default power and power mode raise the "FormulaE" tag. Attack mode length and number of
    ''' activations raise nothing.
    ''' </summary>
    <ComponentModel.Category("Formula E")>
    <ComponentModel.DisplayName("Default Power [W]")>
    Public Property FormulaEDefaultPower As Integer
        Get
            Return WinFormsControlsUserOptions.FormulaEDefaultPower
        End Get
        Set(aValue As Integer)

            If FormulaEDefaultPower = aValue Then
                Exit Property
            End If

            If Not aValue = WinFormsControlsUserOptions.FormulaEDefaultPower Then
                ' Stored in the shared options before UserOptionChanged is raised with the
                ' FormulaE tag.
                WinFormsControlsUserOptions.FormulaEDefaultPower = aValue

                RaiseEvent UserOptionChanged(Me, "FormulaE")

            End If

        End Set
    End Property

    <ComponentModel.Category("Formula E")>
    <ComponentModel.DisplayName("Power Mode [W]")>
    Public Property FormulaEPowerMode As Integer
        Get
            Return WinFormsControlsUserOptions.FormulaEPowerMode
        End Get
        Set(aValue As Integer)

            If FormulaEPowerMode = aValue Then
                Exit Property
            End If

            If Not aValue = WinFormsControlsUserOptions.FormulaEPowerMode Then
                WinFormsControlsUserOptions.FormulaEPowerMode = aValue
                RaiseEvent UserOptionChanged(Me, "FormulaE")

            End If

        End Set
    End Property

    ''' <summary>
    ''' Stored only. No event is raised.
    ''' </summary>
    <ComponentModel.Category("Formula E")>
    <ComponentModel.DisplayName("Attack mode length [s]")>
    Public Property FomulaEAttackModeLength As Integer
        Get
            Return WinFormsControlsUserOptions.FomulaEAttackModeLength
        End Get
        Set(aValue As Integer)

            If FomulaEAttackModeLength = aValue Then
                Exit Property
            End If

            If Not aValue = WinFormsControlsUserOptions.FomulaEAttackModeLength Then
                WinFormsControlsUserOptions.FomulaEAttackModeLength = aValue

            End If

        End Set
    End Property

    <ComponentModel.Category("Formula E")>
    <ComponentModel.DisplayName("Number of activations")>
    Public Property FomulaENumberOfActivations As Integer
        Get
            Return WinFormsControlsUserOptions.FomulaENumberOfActivations
        End Get
        Set(aValue As Integer)

            If FomulaENumberOfActivations = aValue Then
                Exit Property
            End If

            If Not aValue = WinFormsControlsUserOptions.FomulaENumberOfActivations Then
                WinFormsControlsUserOptions.FomulaENumberOfActivations = aValue

            End If

        End Set
    End Property


    ''' <summary>
    ''' Extra time in seconds. Loaded from My.Settings.ExtraTime in Local mode, set to 0 in Server
    ''' mode.
    ''' </summary>
    Private myExtraTime As Double

    ''' <summary>
    ''' Displayed in seconds. Negative values are ignored silently; zero is accepted. Changes use
    ''' the race finish tag even though the setting sits in the Formula E category.
    ''' </summary>
    <ComponentModel.Category("Formula E")>
    <ComponentModel.DisplayName("Session Extra time [s]")>
    Public Property ExtraTime As Double

        Get
            Return myExtraTime
        End Get

        Set(ByVal value As Double)

            If myExtraTime = value Then
                Exit Property
            End If

            ' For example, 30 and 0 are stored and raise the race finish tag, while -5 is dropped
            ' with no message.
            If value >= 0 AndAlso Not value = myExtraTime Then

                myExtraTime = value

                RaiseEvent UserOptionChanged(Me, "RaceFinishCalculation")

            End If

        End Set

    End Property


    ''' <summary>
    ''' Displayed in minutes, unlike ExtraTime in seconds. Stored in WinFormsControlsUserOptions
    ''' with no event.
    ''' </summary>
    <ComponentModel.Category("Formula E")>
    <ComponentModel.DisplayName("Maximum Extra time [m]")>
    Public Property MaximumExtratime As Double

        Get
            ' Minutes, compared and stored as a Double. A value loaded from a file passes through
            ' here with no event.
            Return WinFormsControlsUserOptions.MaximumExtratime
        End Get

        Set(ByVal value As Double)

            If MaximumExtratime = value Then
                Exit Property
            End If

            If Not value = WinFormsControlsUserOptions.MaximumExtratime Then
                WinFormsControlsUserOptions.MaximumExtratime = value

            End If

        End Set

    End Property

    ''' <summary>
    ''' Stored in WinFormsControlsUserOptions only. It is not written to settings files and raises
    ''' no event.
    ''' </summary>
    <ComponentModel.Category("Formula E")>
    <ComponentModel.DisplayName("Extra Time Session Elapsed Time Limit [m]")>
    Public Property ExtraTimeSessionElapsedTimeLimit As Double
        Get
            Return WinFormsControlsUserOptions.ExtraTimeSessionElapsedTimeLimit
        End Get
        Set(value As Double)

            If ExtraTimeSessionElapsedTimeLimit = value Then
                Exit Property
            End If

            If Not value = WinFormsControlsUserOptions.ExtraTimeSessionElapsedTimeLimit Then
                WinFormsControlsUserOptions.ExtraTimeSessionElapsedTimeLimit = value

            End If

        End Set
    End Property

End Class
