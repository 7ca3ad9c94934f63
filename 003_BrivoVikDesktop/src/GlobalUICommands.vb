''' <summary>
''' The program-wide states that ribbon commands follow. Main raises one through
''' RaisePropertyChanged when the state behind it changes.
''' </summary>
Public Enum GlobalUICommands
    HTMLScrapeBrowserControl
    CDPBrowserControl
    NLSStopTimesSelectionTree
    IsLayoutLoaded
    EnableSaveRefreshLayout
    CurrentLayoutName
    CurrentLayout
    SoftwareStatusString
    RaceStatusString
    ConnectButtonEnabled
    IsRaceModeSelected
    AutoRaceMode
    ManualRaceMode
End Enum
