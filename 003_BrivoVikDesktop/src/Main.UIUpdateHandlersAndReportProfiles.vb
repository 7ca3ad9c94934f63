' Applies incoming UI update messages to the main window's car, category, session and worksheet
' state, and builds HTML reports from report profiles. Category and car messages either add a new
' project item to the tree and its backing list or merge changes into the existing item, skipping
' filter refreshes when the caller passes aBlockUpdate. Session status messages rebuild
' RaceStatusString, track extra time during caution periods and push the status text to every open
' workbook. Report generation lists open worksheet controls by name into a profile, then resolves
' each name back to its provider with GetReportProviderItem. It feeds each provider's JSON output
' into a Report, bracketing the work with start, finished or failed notifications to the
' workbooks.
Imports System.ComponentModel
Imports System.IO

Imports DevComponents.DotNetBar
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BeldeVel.Core
Imports BrivoVik.Desktop.Definitions.Worksheet


Imports DevComponents.DotNetBar.SuperGrid
Imports System.Runtime.InteropServices
Imports DevComponents.AdvTree


Imports BeldeVel.Core.Logging
Imports System.Text.Json
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.StrategySimulation
Imports BeldeVel.StrategySimulation

Imports BrivoVik.ProjectFramework
Imports BeldeVel.ProjectFramework.Definitions
Imports BeldeVel.ProjectFramework.Core

Partial Public Class Main
    Implements IUIUpdateControl
    Implements INotifyPropertyChanged
    ' #########################################################################
    ' UI Update
    ' #########################################################################

#Region " Property Changed Event Code"

#End Region

    ''' <summary>
    ''' Adds a category project item unless one with the same name already exists. Returns True only
    ''' when a new item was created.
    ''' </summary>
    Public Function HandleCategoryUIUpdateMessage(ByVal message As CategoryUIUpdateMessage, ByVal aBlockUpdate As Boolean) As Boolean
        'Check if we already own this categories ID, It shouldn't be already on the program
        'But when starting the program, It might be saved in the projecteditem.
        For Each category As CategoryProjectItem In myListOfCategoryProjectItems
            ' Categories are matched on CategoryName against the message's ItemID. A duplicate
            ' returns False before anything is added to the tree or the list.
            If category.CategoryName = message.ItemID Then 'Check the ID of all projectitems currently here
                Return False
            End If
        Next

        ' The item is placed under the "CategoryConfig" folder of "Tree1" and is also kept in
        ' myListOfCategoryProjectItems, which is the list the duplicate check above scans.
        Dim categoryItem As CategoryProjectItem = New CategoryProjectItem(message.ItemID, message.CategoryColour, myDataDistribution.UIUpdateManager)
        myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "CategoryConfig"), message.ItemID, categoryItem, Not aBlockUpdate, True)
        myListOfCategoryProjectItems.Add(categoryItem)

        ' When aBlockUpdate is set, the tree filtering and filter controls are left stale, so a
        ' batch of messages can be applied without refreshing after each one.
        If Not aBlockUpdate Then
            'categorise filtering unique to desktop version
            UpdateTreeFiltering()

            UpdateAllFilterControls()
        End If

        Return True
    End Function


    ''' <summary>
    ''' Merges a car message into the matching CarProjectItem or creates a new one. For an existing
    ''' car the result is whether anything changed; for a new car it is True, or False when no
    ''' project is loaded.
    ''' </summary>
    Public Function HandleCarUIUpdateMessage(ByVal message As CarUIUpdateMessage, ByVal aBlockUpdate As Boolean) As Boolean
        'See if the car ID already exists in the list
        For Each car As CarProjectItem In myListOfCarProjectItems
            If car.CarID = message.ItemID Then
                ' dirtyState becomes True whenever make, team name or category is changed below,
                ' and is the return value for an existing car.
                Dim dirtyState As Boolean = False
                'This car already exists so It's just a data update
                'UPDATE THE CAR AND SAVE - WE MIGHT GET A NAME CHAGE OR PROFILE UPDATE
                If DataDistribution.IsMessageFromDataDistribution(message) Then

                    ' Messages from the data distribution only overwrite make or team when the
                    ' user hasn't customised that field, or when the field is still empty.
                    ' Example: a custom make "X" with an incoming "Y" keeps "X" and leaves
                    ' dirtyState False.
                    If car.IsCustomCarMake = False OrElse car.CarMake = "" Then
                        If car.CarMake <> message.CarMake Then
                            car.CarMake = message.CarMake
                            dirtyState = True
                        End If
                    End If

                    If car.IsCustomTeamName = False OrElse car.TeamName = "" Then
                        If car.TeamName <> message.TeamName Then
                            car.TeamName = message.TeamName
                            dirtyState = True
                        End If
                    End If

                    ' The reply carries the car's current values, including any custom make and
                    ' team kept above. It is addressed only to DATA_DISTRIBUTION_UI_ID as an
                    ' OnlyUpdateCarOptions message.
                    Dim message2 As BaseUIUpdateMessage
                    If car.TyreManufacturer IsNot Nothing Then
                        ' The third argument is the same marker literal that the category check
                        ' below tests for, so a message carrying it skips the category update
                        ' path.
                        message2 = New CarUIUpdateMessage(car.CarID, Guid.Empty, "%^&*&^%", car.CarColor, CarUIUpdateMessage.MessageType.OnlyUpdateCarOptions, car.TeamName, car.CarMake, car.TyreManufacturer.TyreManufacturerName, car.IsCustomCategory, myControlID, New Guid() {DataDistribution.DATA_DISTRIBUTION_UI_ID}, car.CarReportName, car.LineStyle, car.LineWidth, car.MarkerStyle, car.MarkerSize, car.MarkerColour)
                    Else
                        ' Same message as above, with an empty tyre manufacturer name when the car
                        ' has none assigned.
                        message2 = New CarUIUpdateMessage(car.CarID, Guid.Empty, "%^&*&^%", car.CarColor, CarUIUpdateMessage.MessageType.OnlyUpdateCarOptions, car.TeamName, car.CarMake, "", car.IsCustomCategory, myControlID, New Guid() {DataDistribution.DATA_DISTRIBUTION_UI_ID}, car.CarReportName, car.LineStyle, car.LineWidth, car.MarkerStyle, car.MarkerSize, car.MarkerColour)
                    End If
                    myDataDistribution.UIUpdateManager.EnqueueMessageToBothQueues(message2)
                Else

                    ' Messages from any other sender overwrite make and team unconditionally,
                    ' custom flags included.
                    If car.CarMake <> message.CarMake Then
                        car.CarMake = message.CarMake
                        dirtyState = True
                    End If
                    If car.TeamName <> message.TeamName Then
                        car.TeamName = message.TeamName
                        dirtyState = True
                    End If
                End If

                'Send a new message so that we can update the category
                If message.CategoryString <> "%^&*&^%" AndAlso car.CurrentCategoryID <> message.CategoryString Then
                    ' The category change is delegated to the car item itself. Tree filtering is
                    ' refreshed here because the car may move between filtered groups.
                    car.HandleCarUIUpdateMessage(message)

                    If Not aBlockUpdate Then
                        UpdateTreeFiltering()
                    End If
                    dirtyState = True
                End If

                ' Called for every existing car, whether or not anything changed.
                car.SubmitUIUpdateMessage()

                ' Returning here means at most one existing car is updated per message, even if
                ' the list held duplicate IDs.
                Return dirtyState
            End If
        Next

        'If we're here then the car doesn't yet exist
        If myProject IsNot Nothing Then
            ' Reaching this point means no car with this ID exists yet. Creation needs myProject,
            ' because the item must be added to its tree.
            Dim newCar As New CarProjectItem(message.ItemID, message.ItemID, message.CategoryString, message.CarMake, message.TeamName, message.CarColor, myDataDistribution.DbInbox, myDataDistribution.UIUpdateManager, myControlID)
            newCar.CarReportName = message.ReportName
            myProject.AddNewItem("Tree1", myProject.GetFolderNodeById("Tree1", "CarConfig"), message.ItemID, newCar, Not aBlockUpdate, True)
            ' The CarConfig folder is re-sorted after every insert, so new cars appear in order
            ' rather than appended at the end.
            myProject.SortTreeNodes("Tree1", New ProjectTreeSorter(), myProject.GetFolderNodeById("Tree1", "CarConfig"))

            myListOfCarProjectItems.Add(newCar)

            ' Category changes raised by the car later are routed back to this window.
            AddHandler newCar.CurrentCategoryChanged, AddressOf HandleCarProjectItemCurrentCategoryChanged

            ' Skipped when aBlockUpdate is set, as in the category handler.
            If Not aBlockUpdate Then
                'categorise filtering unique to desktop version
                UpdateTreeFiltering()

                UpdateAllFilterControls()
            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Rebuilds RaceStatusString from a session status message. In live mode it also tracks session
    ''' name, track status and accumulated caution extra time, and in every mode it finishes by
    ''' pushing the string to all workbooks.
    ''' </summary>
    Private Sub HandleSessionStatusUIUpdateMessage(ByVal aMessage As SessionStatusUIUpdateMessage)

        ' In replay, only the user-applied session name and the optional blocking note are shown.
        ' No timing or track state is updated.
        If myCurrentSoftwareState = eSoftwareState.Replay Then
            'aMessage.SessionName is replace with Replay:  %roll time in h:m:s%	e.g. Replay:  02:34:32
            'aMessage.TrackStatus is always normal
            'aMessage.TimeRemaining is always 0

            RaceStatusString = aMessage.UserAppliedSessionName


            ' In replay, the blocking note is added only for the ReplayMultipleCham status, while
            ' live mode adds it whenever EventBlockEnabled is set.
            If aMessage.EventBlockEnabled Then
                If myCurrentSoftwareStatus = eSoftwareStatus.ReplayMultipleCham Then
                    RaceStatusString = RaceStatusString + "; T&&S MESSAGES ARE BEING BLOCKED BY THE CHAMPIONSHIP FILTER"
                End If
            End If

        Else
            myTimeElapsed = aMessage.SessionTime


            'The code below works well if there is just one team is running the live time system. However if there are more than
            'one a problem can arise when several sessions run in the same feed at overlapping times:
            '1) Some feeds have EventStartTime or SessionStartTime well before the session actually runs.
            '2) A session may start before another one and finish early.
            '3) The check below is made on receipt of every session status message.
            '
            'Suggestions:
            'A) User interface should force peeps to put in the correct date. That should not be hard to do.  
            'B) Session status messages should have event start, session start and last message times. This way it would be possible to come up with a system which monitored the order which event started and chose the later one unless it had a now date from more than an hour ago. In this case it would filter out the old race and start with the newer one.
            If aMessage.SessionName <> myCurrentSessionName Then
                ' The name is stored before PropertyChanged is raised, so anything reading
                ' IsRaceModeSelected in response sees the new session.
                myCurrentSessionName = aMessage.SessionName

                'Check the timing flags AFTER updating the current session name
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsRaceModeSelected"))

            End If


            ' Laps mode shows leader laps over total laps. For example, 12 of 40 gives "Race;  Lap
            ' 12 / 40;  Time Elapsed ..." with the session name in front.
            If myRequestedRaceEndMode = eRaceLengthMode.NumberOfLaps Then

                RaceStatusString = aMessage.SessionName + ";  Lap " + myNumberOfLapsCompletedByLeader.ToString + " / " + myTotalNumberOfLaps.ToString + ";  Time Elapsed " + NETStandard.Helpers.LapTimeStrings.GetTimeString(aMessage.SessionTime)

            Else
                ' A positive TimeRemaining selects the timed-race layout. Zero or negative drops
                ' the remaining-time part.
                If aMessage.TimeRemaining > 0 Then
                    'Time race mode
                    RaceStatusString = aMessage.SessionName + ";  Time Elapsed " + NETStandard.Helpers.LapTimeStrings.GetTimeString(aMessage.SessionTime) + ";  Time Remaining " + NETStandard.Helpers.LapTimeStrings.GetTimeString(aMessage.TimeRemaining)
                Else

                    RaceStatusString = aMessage.SessionName + ";  Time Elapsed " + NETStandard.Helpers.LapTimeStrings.GetTimeString(aMessage.SessionTime)

                End If
            End If

            If aMessage.EventBlockEnabled Then
                RaceStatusString = RaceStatusString + "; T&&S MESSAGES ARE BEING BLOCKED BY THE CHAMPIONSHIP FILTER"
            End If

            ' Negative track status values are ignored entirely: no workbook notification and no
            ' stored status.
            If CInt(aMessage.TrackStatus) >= 0 Then

                ' Workbooks are notified only on a transition, not on every repeated message with
                ' the same status.
                If myCurrentTrackStatus <> aMessage.TrackStatus Then
                    For Each workbook As Workbook In myListOfWorkbooks
                        workbook.HandleRaceStatusChange(aMessage.TrackStatus)
                    Next
                End If
                myCurrentTrackStatus = aMessage.TrackStatus

                ' The extra-time block runs only for statuses other than Green, Red and
                ' InvalidStatus.
                If aMessage.TrackStatus <> eTrackStatus.Green Then
                    If aMessage.TrackStatus <> eTrackStatus.Red Then
                        If aMessage.TrackStatus <> eTrackStatus.InvalidStatus Then
                            ' Any time gathered for the current caution is folded into the running
                            ' total once, then cleared.
                            If myTotalExtraTimeCurrentYellow <> 0 Then

                                ' The option values are multiplied by 60 before being compared
                                ' with SessionTime. For example, a limit of 60 becomes 3600, so
                                ' caution time counts only while SessionTime is under 3600.
                                If aMessage.SessionTime < UserOptions.GetInstance.ExtraTimeSessionElapsedTimeLimit * 60 Then
                                    myTotalExtraTimeBeforeCurrentYellow += myTotalExtraTimeCurrentYellow
                                End If

                                ' The running total is capped. For example, a MaximumExtratime of
                                ' 10 caps it at 600 even if more was gathered.
                                If myTotalExtraTimeBeforeCurrentYellow > UserOptions.GetInstance.MaximumExtratime * 60 Then
                                    myTotalExtraTimeBeforeCurrentYellow = UserOptions.GetInstance.MaximumExtratime * 60
                                End If

                                myTotalExtraTimeCurrentYellow = 0
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Runs in both replay and live modes, so every workbook always gets the latest status
        ' string.
        For Each workbook As Workbook In myListOfWorkbooks
            workbook.UpdateSessionInfo(RaceStatusString)
        Next


    End Sub

    ''' <summary>
    ''' Answers a worksheet Request by collecting every registered UI update control that also
    ''' implements IWorksheetControl. Other message types are ignored.
    ''' </summary>
    Public Sub HandleWorksheetUIUpdateMessage(aMessage As WorksheetUIUpdateMessage)
        If aMessage.MessageType = WorksheetUIUpdateMessage.WorksheetMessageType.Request Then
            Dim list As New Generic.List(Of IWorksheetControl)

            'Ask for all worksheets
            For Each control As IUIUpdateControl In myDataDistribution.UIUpdateManager.GetAllIUIUpdateControl
                ' The check uses the control's runtime type, so any control class implementing the
                ' interface is included.
                If GetType(IWorksheetControl).IsAssignableFrom(control.GetType) = True Then
                    list.Add(CType(control, IWorksheetControl))
                End If
            Next

            'Send a response message 
            myDataDistribution.UIUpdateManager.EnqueueMessageToBothQueues(New WorksheetUIUpdateMessage(aMessage.SenderID, list))

        End If
    End Sub

    ''' <summary>
    ''' Opens the add-item form targeting the ReportProfiles folder, with "New Report Profile" as
    ''' the suggested name.
    ''' </summary>
    Public Sub AddNewReportProfile()
        AddItemToTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "ReportProfiles"), "New Report Profile", GetType(ReportProfileControl), True)
    End Sub

    Public Sub CreateParallelCoordinates(anArrayOfCars As String())

    End Sub

    ''' <summary>
    ''' Overwrites the charts javascript file. This file is newly created for every report generation with the latest data and
    ''' thus we always overwrite it.
    ''' </summary>
    ''' <param name="aJsonDataObject">The object which contains the list of points for each worksheets chart.</param>
    ''' <param name="aReportPath">The path of the javascript file to write.</param>
    ''' <remarks></remarks>
    Private Sub WriteJsonChartData(ByVal aJsonDataObject As JSONReportData,
                                   ByVal aReportPath As String)

        ' The JSON is wrapped as a script assignment to window.hhData, so a report page can load
        ' the data with a plain script include. The False argument truncates any existing file.
        Dim jsonString = Newtonsoft.Json.JsonConvert.SerializeObject(aJsonDataObject, Newtonsoft.Json.Formatting.Indented)
        jsonString = "window.hhData = " & jsonString & ";"

        Using file As New StreamWriter(aReportPath, False)
            file.Write(jsonString)
        End Using
    End Sub

    ''' <summary>
    ''' Adds one profile item per open chart, scatter plot, table and best sector scoreboard, named
    ''' by its worksheet name. GetReportProviderItem later uses that name to find the provider
    ''' again.
    ''' </summary>
    Public Sub AddOpenControlsToReportProfile(ByVal aProfile As ReportProfileControl)

        ' Only providers that are also worksheet controls are listed, because the worksheet name
        ' is the only key a profile item stores.
        Dim list As List(Of IReportJsonChartProvider) = myDataDistribution.UIUpdateManager.GetAllIReportJsonChartProvider

        'Add the name of open charts to profile
        For Each provider As IReportJsonChartProvider In list
            If TypeOf provider Is IWorksheetControl Then
                ' Charts default to landscape.
                aProfile.AddNewItem(New ReportProfileItem(CType(provider, IWorksheetControl).WorksheetName, ReportingGlobals.PageOrientation.Landscape))
            End If
        Next

        'Add the name of scatterplot controls (that can't otherwise be added via IReportJsonChartProvider as its custom)
        Dim pDataCache As WinFormsControls.Graphing.ScatterPlot.ScatterPlotDataCache = WinFormsControls.Graphing.ScatterPlot.ScatterPlotDataCache.Instance

        ' Scatter plots are tracked by the ScatterPlotDataCache singleton rather than the UI
        ' update manager, so they are read from a snapshot of its subscribers.
        If pDataCache IsNot Nothing Then
            For Each provider As IReportJsonChartProvider In pDataCache.GetSubscribersSnapshot()
                If TypeOf provider Is IWorksheetControl Then
                    aProfile.AddNewItem(New ReportProfileItem(CType(provider, IWorksheetControl).WorksheetName, ReportingGlobals.PageOrientation.Landscape))
                End If
            Next
        End If

        'Add the name of open tables
        Dim tableProviderList As List(Of IReportJsonTableProvider) = myDataDistribution.UIUpdateManager.GetAllIReportJsonTableProvider
        ' Tables default to portrait, unlike the other three kinds.
        For Each provider As IReportJsonTableProvider In tableProviderList
            If GetType(IWorksheetControl).IsAssignableFrom(provider.GetType) = True Then
                aProfile.AddNewItem(New ReportProfileItem(CType(provider, IWorksheetControl).WorksheetName, ReportingGlobals.PageOrientation.Portrait))
            End If
        Next

        'Add the name of open best sector scoreboards
        Dim bestSectorScoreboardProviderList As List(Of IBestSectorScoreboardProvider) = myDataDistribution.UIUpdateManager.GetAllIBestSectorScoreboardProvider
        ' Best sector scoreboards default to landscape.
        For Each provider As IBestSectorScoreboardProvider In bestSectorScoreboardProviderList
            If GetType(IWorksheetControl).IsAssignableFrom(provider.GetType) = True Then
                aProfile.AddNewItem(New ReportProfileItem(CType(provider, IWorksheetControl).WorksheetName, ReportingGlobals.PageOrientation.Landscape))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds and writes an HTML report for the profile's included items and cars. Workbooks are
    ''' told when creation starts, and afterwards that it finished or, on any exception, that it
    ''' failed.
    ''' </summary>
    Public Sub GenerateReportFromProfile(ByVal aProfile As ReportProfileControl)
        Try
            ' #########################################################################
            ' Potential Bug - Here we are not ensuring we use the freshest copy
            ' #########################################################################

            For Each workbook As Workbook In myListOfWorkbooks
                ' Every workbook is notified before any provider data is read.
                workbook.HandleReportCreationStart()
            Next

            Dim carProfileManager As New DesktopCarProfileManager(myListOfCarProjectItems,
                                                                  myDataDistribution.CategoryList,
                                                                  myListOfSessionProjectItems,
                                                                  GetDatabaseConnectionString(myProject.DatabaseEngine),
                                                                  TrackAllowFirstLapAsBest())

            ' The report is tied to the current session ID and to a car profile manager built from
            ' the current car, category and session lists.
            Dim report As New Report(aProfile.ReportProfile.ReportTitle, carProfileManager, myDataDistribution.CurrentSessionID)

            ' Items the user has excluded are skipped. Each included name is resolved to a live
            ' provider, and a name with no open worksheet is logged rather than treated as an
            ' error.
            For Each item In aProfile.ReportProfile.ListOfProfileItems
                If item.IncludeInReport Then
                    Dim uiProvider = GetReportProviderItem(item.ItemName)
                    If uiProvider IsNot Nothing Then
                        ' A provider is sent to the first interface it matches, in this order:
                        ' chart, table, scoreboard.
                        If GetType(IReportJsonChartProvider).IsAssignableFrom(uiProvider.GetType()) Then
                            'Retrieve data here.....hook into source to convert to HTML & JSON
                            Dim chartObj = (CType(uiProvider, IReportJsonChartProvider)).GetJSONChartItem()
                            ' Only the first element of the chart array is used. Its orientation
                            ' is overwritten with the profile item's setting, and types other than
                            ' line chart, strategy overview and track map are dropped without a
                            ' warning.
                            If chartObj IsNot Nothing AndAlso chartObj.Length > 0 AndAlso chartObj(0) IsNot Nothing Then
                                chartObj(0).PageOrientation = item.Orientation
                                If TypeOf chartObj(0) Is JSONLineChartItem Then
                                    report.AddChart(DirectCast(chartObj(0), JSONLineChartItem))
                                Else
                                    If TypeOf chartObj(0) Is JSONStrategyOverview Then
                                        report.AddStrategyOverview(chartObj(0))
                                    Else
                                        If TypeOf chartObj(0) Is JSONTrackMap Then
                                            report.AddTrackMap(chartObj(0))
                                        End If
                                    End If
                                End If
                            Else
                                logger.WarnExt("{D3A85F12-6B04-4C7E-9A56-1FE2B8D9C470}", $"Report profile item '{item.ItemName}' returned no chart data and will be missing from the report")
                            End If
                        Else
                            If GetType(IReportJsonTableProvider).IsAssignableFrom(uiProvider.GetType()) Then
                                Dim tableObj = (CType(uiProvider, IReportJsonTableProvider)).GetJSONTableItem()
                                ' Unlike charts, every non-null table in the array is added. The
                                ' warning fires only when the array is missing or holds no
                                ' non-null entries.
                                If tableObj IsNot Nothing AndAlso tableObj.Any(Function(table) table IsNot Nothing) Then
                                    For Each table In tableObj
                                        If table IsNot Nothing Then
                                            table.PageOrientation = item.Orientation
                                            report.AddTable(table)
                                        End If
                                    Next
                                Else
                                    logger.WarnExt("{A94C2E68-0D53-4B17-8F2A-3C6E9D1B5F08}", $"Report profile item '{item.ItemName}' returned no table data and will be missing from the report")
                                End If
                            Else
                                If GetType(IBestSectorScoreboardProvider).IsAssignableFrom(uiProvider.GetType()) Then
                                    'Retrieve data here.....hook into source to convert to HTML & JSON
                                    Dim tableObj = (CType(uiProvider, IBestSectorScoreboardProvider)).GetJSONBestSectorScoreboard()
                                    ' A scoreboard provider returns a single object rather than an
                                    ' array.
                                    If tableObj IsNot Nothing Then
                                        tableObj.PageOrientation = item.Orientation
                                        report.AddBestSectorScoreboard(tableObj)
                                    Else
                                        logger.WarnExt("{6E0B7D91-84A2-4F5C-B3D8-52A19C4E7F63}", $"Report profile item '{item.ItemName}' returned no best sector data and will be missing from the report")
                                    End If
                                End If
                            End If
                        End If
                    Else
                        logger.WarnExt("{F58A1C06-2D97-4E3B-A614-8B0D5F3C2E97}", $"Report profile item '{item.ItemName}' does not match any open worksheet and will be missing from the report")
                    End If
                End If
            Next

            ' Profile cars are a comma-separated ID list, and each ID is trimmed before lookup.
            Dim carsInReport As String() = aProfile.ReportProfile.Cars.Split(",")
            Dim categorysInReport As New List(Of String)
            Dim driverSurnames As New List(Of String)
            Dim carString As String = ""

            If carsInReport IsNot Nothing Then

                For Each carID In carsInReport
                    ' IDs that resolve to no car item are skipped.
                    Dim car As CarDataItem = CType(myDataDistribution.GetCarDataItemByID(carID.Trim()), CarDataItem)

                    If car IsNot Nothing Then
                        ' Categories are de-duplicated and kept in first-seen order. Driver
                        ' surnames are not de-duplicated.
                        If Not categorysInReport.Contains(car.CategoryName) Then
                            categorysInReport.Add(car.CategoryName)
                        End If

                        For Each driver As DriverDataItem In car.ListOfDrivers
                            ' Drivers named "Unknown" and drivers not activated are left out of
                            ' the surname list.
                            If driver.LastName <> "Unknown" Then
                                If driver.IsActivated Then
                                    driverSurnames.Add(driver.LastName)
                                End If
                            End If
                        Next
                    End If
                Next

            End If

            ' Joins categories with ", " and no trailing separator. For example, ["GT3", "GT4"]
            ' gives "GT3, GT4", and an empty list leaves carString as "".
            For index As Integer = 0 To categorysInReport.Count - 2
                carString += categorysInReport(index) + ", "
            Next
            If categorysInReport.Count > 0 Then
                carString += categorysInReport(categorysInReport.Count - 1)
            End If

            ' Each report is written with a fresh GUID string and marked as a file-sourced report.
            report.WriteHTML(aProfile.ReportProfile.ReportTitle, Guid.NewGuid().ToString, aProfile.ReportProfile, carString, driverSurnames.ToArray, ReportTrackingData.eReportSource.File, Nothing)

            For Each workbook As Workbook In myListOfWorkbooks
                ' Reached only if nothing above threw. Otherwise the catch block marks every
                ' workbook as failed instead.
                workbook.HandleReportCreationFinished()
            Next

        Catch ex As Exception
            ' Any failure is logged, reported to the workbooks and shown to the user. It is not
            ' rethrown to the caller.
            logger.Error(ex, "{21263FDE-90DA-4334-8C4C-0596D776D9DB}", "Error creating a report from profile.")
            SetAllWorkbooksToReportCreationFailed()
            MessageBox.Show("There was an error creating the report.", "Error creating report", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the open provider whose worksheet name equals aName. The search covers charts, scatter
    ''' plot subscribers, tables and best sector scoreboards in that order, and returns the first
    ''' match or Nothing.
    ''' </summary>
    Public Function GetReportProviderItem(ByVal aName As String) As Object

        Dim list As List(Of IReportJsonChartProvider) = myDataDistribution.UIUpdateManager.GetAllIReportJsonChartProvider

        For Each provider As IReportJsonChartProvider In list
            ' Only providers that are worksheet controls can match, because the name comes from
            ' IWorksheetControl.
            If GetType(IWorksheetControl).IsAssignableFrom(provider.GetType) = True Then
                If CType(provider, IWorksheetControl).WorksheetName = aName Then
                    Return provider
                End If
            End If
        Next

        'Look at scatterplot subscribers of ScatterPlotDataCache singleton
        Dim pDataCache As WinFormsControls.Graphing.ScatterPlot.ScatterPlotDataCache = WinFormsControls.Graphing.ScatterPlot.ScatterPlotDataCache.Instance

        ' The scatter plot cache is searched second, so a regular chart with the same name is
        ' found first.
        If pDataCache IsNot Nothing Then
            For Each provider As IReportJsonChartProvider In pDataCache.GetSubscribersSnapshot()
                If TypeOf provider Is IWorksheetControl Then
                    If (CType(provider, IWorksheetControl).WorksheetName = aName) Then
                        Return provider
                    End If
                End If
            Next
        End If


        ' Tables are searched third.
        Dim tableProviderList As List(Of IReportJsonTableProvider) = myDataDistribution.UIUpdateManager.GetAllIReportJsonTableProvider

        For Each provider As IReportJsonTableProvider In tableProviderList
            If GetType(IWorksheetControl).IsAssignableFrom(provider.GetType) = True Then
                If CType(provider, IWorksheetControl).WorksheetName = aName Then
                    Return provider
                End If
            End If
        Next

        ' Scoreboards are searched last.
        Dim bestSectorScoreboardProviderList As List(Of IBestSectorScoreboardProvider) = myDataDistribution.UIUpdateManager.GetAllIBestSectorScoreboardProvider

        For Each provider As IBestSectorScoreboardProvider In bestSectorScoreboardProviderList
            If GetType(IWorksheetControl).IsAssignableFrom(provider.GetType) = True Then
                If CType(provider, IWorksheetControl).WorksheetName = aName Then
                    Return provider
                End If
            End If
        Next

        ' Nothing tells the report loop to log that the item does not match any open worksheet.
        Return Nothing
    End Function

End Class
