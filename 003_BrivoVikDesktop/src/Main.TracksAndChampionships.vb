' Manages which track and which championship in the project tree "Tree1" is active, and feeds
' their data to myDataDistribution and the UI update queues. Activating a track detaches event
' handlers from the previous item, moves the "ActiveTrack" marker, opens the new item, attaches
' the same handlers and then calls each handler once directly, so listeners get the new track's
' state at once. Track contour loading reads a track map as CSV or JSON, converts between the raw
' point container and TrackMapDefinition, and enqueues contour and path messages. Championships
' follow the same detach, move marker, attach and broadcast order, and several entry points fall
' back to a picker form when no championship is active. Both activations advance the new-project
' wizard when one is open.
Imports System.ComponentModel
Imports System.IO
Imports DevComponents.DotNetBar.SuperGrid
Imports BeldeVel.Core
Imports BeldeVel.Core.Logging
Imports BeldeVel.Core.WinForms.Helpers
Imports BeldeVel.Core.WinForms.Utilities
Imports BeldeVel.ProjectFramework
Imports BeldeVel.ProjectFramework.Definitions
Imports BeldeVel.ReportGeneration
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Implementations
Imports BrivoVik.ProjectFramework
Imports BrivoVik.WinFormsControls.Filtering
Imports BrivoVik.WinFormsControls.Utilities
Imports Newtonsoft.Json

Partial Public Class Main
    Implements IUIUpdateControl, INotifyPropertyChanged

#Region "Projects and items"

#Region "Tracks"

    ''' <summary>
    ''' Re-syncs from the tree marker: when no child of the TrackProjItems folder carries
    ''' "ActiveTrack", the user-defined track information in data distribution is cleared instead of
    ''' a track being activated.
    ''' </summary>
    Public Sub UpdateActiveTrackNode()
        Dim myActiveTrackRoot = myProject.GetFolderNodeById("Tree1", "TrackProjItems")
        Dim myActiveTrackNode = ProjectUtilities.GetActiveChildNode(myActiveTrackRoot, "ActiveTrack")

        If myActiveTrackNode Is Nothing Then
            myDataDistribution.ClearUserDefinedTrackInformation()
        Else
            ActivateTrack(myActiveTrackNode)
        End If
    End Sub

    ''' <summary>
    ''' The new item is seeded with the timing line list currently held by data distribution; the
    ''' False argument is passed on as it stands.
    ''' </summary>
    Public Function GetNewTrackProjectItem() As TrackProjectItem
        Return New TrackProjectItem(myDataDistribution.GetTrackInfoTimingLineList(), False)
    End Function

    ''' <summary>
    ''' Gives an existing track item the timing line list currently held by data distribution, the
    ''' same list a new item gets in GetNewTrackProjectItem.
    ''' </summary>
    Public Sub InitializeTrackProjectItem(aTrackProjectItem As TrackProjectItem)
        aTrackProjectItem.Initialize(myDataDistribution.GetTrackInfoTimingLineList())
    End Sub

    ''' <summary>
    ''' Must run before myActiveTrackProjectItem is replaced; otherwise the previous item keeps
    ''' calling these handlers and its changes would still reach data distribution and the UI. The
    ''' event set here must match AddHandlersToCurrentActiveTrack one for one.
    ''' </summary>
    Private Sub RemoveHandlersFromCurrentActiveTrack()
        If Not (myActiveTrackProjectItem Is Nothing) Then
            RemoveHandler myActiveTrackProjectItem.TrackContourChanged, AddressOf HandleTrackContourChanged
            RemoveHandler myActiveTrackProjectItem.StrategyParametersChanged, AddressOf HandleTrackStrategyParametersChanged
            RemoveHandler myActiveTrackProjectItem.CustomGhostsChanged, AddressOf HandleCustomGhostChanged
            RemoveHandler myActiveTrackProjectItem.TechnicalPitStopsChanged, AddressOf HandleTechnicalPitStopChanged
            RemoveHandler myActiveTrackProjectItem.TrackOptionsUIMessageBroadcastRequired, AddressOf HandleTrackOptionsUIMessageBroadcastRequired
            RemoveHandler myActiveTrackProjectItem.GhostSectorAdded, AddressOf HandleGhostSectorAdded
        End If
    End Sub

    ''' <summary>
    ''' Called only after the new item is assigned, so the handlers are bound to the current track;
    ''' adding without a prior removal would make each event run its handler twice.
    ''' </summary>
    Private Sub AddHandlersToCurrentActiveTrack()
        If Not (myActiveTrackProjectItem Is Nothing) Then
            AddHandler myActiveTrackProjectItem.TrackContourChanged, AddressOf HandleTrackContourChanged
            AddHandler myActiveTrackProjectItem.StrategyParametersChanged, AddressOf HandleTrackStrategyParametersChanged
            AddHandler myActiveTrackProjectItem.CustomGhostsChanged, AddressOf HandleCustomGhostChanged
            AddHandler myActiveTrackProjectItem.TechnicalPitStopsChanged, AddressOf HandleTechnicalPitStopChanged
            AddHandler myActiveTrackProjectItem.TrackOptionsUIMessageBroadcastRequired, AddressOf HandleTrackOptionsUIMessageBroadcastRequired
            AddHandler myActiveTrackProjectItem.GhostSectorAdded, AddressOf HandleGhostSectorAdded
        End If
    End Sub

    ''' <summary>
    ''' A Nothing node does nothing. The order is: detach from the old item, clear every ActiveTrack
    ''' marker in the folder, mark the new node, open its item, raise ATrackIsActive, attach
    ''' handlers, then replay each handler once so the UI reflects the new track without waiting for
    ''' a change event.
    ''' </summary>
    Private Sub ActivateTrack(aNode As DevComponents.AdvTree.Node)
        If Not aNode Is Nothing Then

            RemoveHandlersFromCurrentActiveTrack()

            ' Clearing before setting keeps the ActiveTrack marker on a single node within the
            ' TrackProjItems folder.
            myProject.ClearActiveNodes("Tree1", myProject.GetFolderNodeById("Tree1", "TrackProjItems"), "ActiveTrack")
            myProject.SetNodeAsActive("Tree1", aNode, "ActiveTrack")
            myActiveTrackProjectItem = myProject.OpenItem(aNode)

            ' Raised after myActiveTrackProjectItem is assigned, so anything reading
            ' ATrackIsActive in response sees the new item.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ATrackIsActive"))

            AddHandlersToCurrentActiveTrack()

            ' These direct calls mirror the subscribed events and push the new track's contour,
            ' strategy parameters, options, pit stops and custom ghosts; the two empty Guids are
            ' passed to the options message as they stand.
            HandleTrackContourChanged(myActiveTrackProjectItem)
            HandleTrackStrategyParametersChanged(Me, myActiveTrackProjectItem.GetParameterContainerChangedEventArgs())
            HandleTrackOptionsUIMessageBroadcastRequired(Me, myActiveTrackProjectItem.GetTrackOptionsUIUpdateMessage(System.Guid.Empty, System.Guid.Empty))
            HandleTechnicalPitStopChanged(Me, myActiveTrackProjectItem.GetTechnicalPitStopChangedEventArgs())
            HandleCustomGhostChanged(Me, myActiveTrackProjectItem.GetCustomGhostChangedEventArgs())
            ' The ghost sector list is replaced in full from a copy made by ToList, because
            ' HandleGhostSectorAdded only appends one sector at a time.
            myGhostSectorPlugIn.ResetGhostSectorList(myActiveTrackProjectItem.ListOfGhostSectors.ToList())
            ' The null-conditional call means the wizard advances only when one exists.
            myNewProjectWizard?.AdvanceWizard(NewProjectWelcomeScreen.eWizardState.Track)

        End If
    End Sub

    ''' <summary>
    ''' Forwards one newly added ghost sector to the plug-in; replacing the whole list happens only
    ''' in ActivateTrack.
    ''' </summary>
    Private Sub HandleGhostSectorAdded(aGhostSectorDescription As GhostSectorDescription)
        myGhostSectorPlugIn.AddNewGhostSector(aGhostSectorDescription.GhostSectorName, aGhostSectorDescription.StartTimeLine, aGhostSectorDescription.EndTimeLine, aGhostSectorDescription.ReconstructionSector)
    End Sub

    ''' <summary>
    ''' An empty path from the file chooser ends the import with no change. The imported track
    ''' becomes active only when both the item and its tree node are found.
    ''' </summary>
    Public Sub ImportTrack()
        Dim myFilePath = FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("BrivoVik track (*.tra)|*.tra", "")

        If myFilePath <> "" Then
            Dim myNewTrack As TrackProjectItem = myProject.ImportItem("Tree1", myProject.GetFolderNodeById("Tree1", "TrackProjItems"), myFilePath, GetType(TrackProjectItem))

            If Not myNewTrack Is Nothing Then
                Dim myNewTreeNode = myProject.GetNodeItem(myNewTrack)

                If Not myNewTreeNode Is Nothing Then
                    ActivateTrack(myNewTreeNode)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The message built by the track item is enqueued to both queues unchanged.
    ''' </summary>
    Private Sub HandleTrackOptionsUIMessageBroadcastRequired(sender As Object, e As TrackOptionsUIUpdateMessage)
        UIUpdateManager.EnqueueMessageToBothQueues(e)
    End Sub

    ''' <summary>
    ''' Wraps the full ghost list in a message addressed to "All".
    ''' </summary>
    Private Sub HandleCustomGhostChanged(sender As Object, e As CustomGhostChangedEventArgs)
        Dim myMessage = New CustomGhostsUIUpdateMessage("All", e.Ghosts)

        UIUpdateManager.EnqueueMessageToBothQueues(myMessage)
    End Sub

    ''' <summary>
    ''' Pit stop values go only to data distribution; no UI message is sent from here.
    ''' </summary>
    Private Sub HandleTechnicalPitStopChanged(sender As Object, e As TechnicalPitStopChangedEventArgs)
        myDataDistribution.UpdateTechnicalPitStopValues(e.TechnicalPitStops)
    End Sub

    ''' <summary>
    ''' One parameter change fans out three ways: data distribution gets all seven values, including
    ''' pit lane time and driver/tyre change time, while the manual strategy message and the track
    ''' plugin message carry only five of them. The False flag in the plugin message is passed as it
    ''' stands.
    ''' </summary>
    Private Sub HandleTrackStrategyParametersChanged(sender As Object, e As ManualStrategyParametersChangedEventArgs)
        myDataDistribution.HandleUpdatedManualStrategyParameterValues(e.StintLengths, e.AverageLapTimes, e.SafetyCarFuelConsumptionRatio, e.LapTimeDegradation, e.RefuelRates, e.PitLaneTime, e.TimeForDriverAndTyreChange)

        Dim myMessage = New ManualStrategyParameterUIUpdateMessage("All", e.StintLengths, e.RefuelRates, e.AverageLapTimes, e.SafetyCarFuelConsumptionRatio, e.LapTimeDegradation)

        UIUpdateManager.EnqueueMessageToBothQueues(myMessage)

        Dim mySimulationMessage = New TrackPluginStrategyParametersChangedUIUpdateMessage("All", False, e.SafetyCarFuelConsumptionRatio, e.StintLengths, e.RefuelRates, e.AverageLapTimes, e.LapTimeDegradation)

        UIUpdateManager.EnqueueMessageToBothQueues(mySimulationMessage)
    End Sub

    ''' <summary>
    ''' A Nothing sender does nothing. The loader is chosen by extension: an empty path clears both
    ''' representations, ".csv" is parsed into the raw container and converted to a definition,
    ''' ".json" is deserialized into a definition and converted back to a raw container. The
    ''' comparison is case-sensitive, and any other extension leaves myFullTrackData and
    ''' myFullTrackDefinition as they were, yet the messages below are still sent with those values.
    ''' </summary>
    Public Sub HandleTrackContourChanged(sender As TrackProjectItem)
        If Not sender Is Nothing Then
            Dim myFullTrackMapFilePath = sender.GetFullTrackMapFilePath()
            logger.InfoExt("{8E34BF60-80AA-47F5-9649-1641085DD28F}", "Track map: " + myFullTrackMapFilePath)
            If myFullTrackMapFilePath = "" Then
                myFullTrackData = Nothing
                myFullTrackDefinition = Nothing
            ElseIf Path.GetExtension(myFullTrackMapFilePath) = ".csv" Then
                myFullTrackData = GetNewTrackData(myFullTrackMapFilePath)
                If Not myFullTrackData Is Nothing Then
                    myFullTrackDefinition = TrackMapDefinition.ConvertFromFullTrackMapRawDataContainer(myFullTrackData)
                Else
                    myFullTrackDefinition = Nothing
                End If
            ElseIf Path.GetExtension(myFullTrackMapFilePath) = ".json" Then
                ' A failed read or parse clears both representations and shows a message instead
                ' of letting the exception leave the handler.
                Try
                    Dim myJson = File.ReadAllText(myFullTrackMapFilePath)
                    myFullTrackDefinition = JsonConvert.DeserializeObject(Of TrackMapDefinition)(myJson)

                    If Not myFullTrackDefinition Is Nothing Then
                        myFullTrackData = TrackMapDefinition.ConvertToFullTrackMapRawDataContainer(myFullTrackDefinition)
                    Else
                        myFullTrackData = Nothing
                    End If
                Catch ex As Exception
                    myFullTrackData = Nothing
                    myFullTrackDefinition = Nothing
                    MessageBox.Show("Unable to open track map file.")
                End Try
            End If

            ' A contour message is sent in both branches, with empty lists when there is no raw
            ' data, so consumers replace the previous contour rather than keep it.
            If Not myFullTrackData Is Nothing Then
                myDataDistribution.UIUpdateManager.EnqueueMessageToBothQueues(New TrackContourUIUpdateMessage(myFullTrackData.ListOfPoints, myFullTrackData.SectorInformation))
            Else
                myDataDistribution.UIUpdateManager.EnqueueMessageToBothQueues(New TrackContourUIUpdateMessage(New List(Of FullTrackMapDataPoint), New List(Of FullTrackMapSectorInfo)))
            End If

            ' The second message type carries the TrackMapDefinition, or Nothing when none could
            ' be built.
            If Not myFullTrackDefinition Is Nothing Then
                myDataDistribution.UIUpdateManager.EnqueueMessageToBothQueues(New TrackContourUIUpdateMessage2(myFullTrackDefinition))
            Else
                myDataDistribution.UIUpdateManager.EnqueueMessageToBothQueues(New TrackContourUIUpdateMessage2(Nothing))
            End If

            ' The path message is sent even when the path is empty.
            myDataDistribution.UIUpdateManager.EnqueueMessageToBothQueues(New TrackPathUIUpdateMessage(myFullTrackMapFilePath, False))
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the CSV loader gives Nothing (file unopenable or too few lines) and
    ''' also when no row parsed, since GetFullTrackMapRawData returns Nothing for an empty list.
    ''' </summary>
    Public Shared Function GetNewTrackData(aFilePath As String) As FullTrackMapRawDataContainer
        Dim fullTrackDataList = LoadFullTrackMapDataFromCSV(aFilePath)

        If fullTrackDataList Is Nothing Then
            Return Nothing
        End If

        Return GetFullTrackMapRawData(fullTrackDataList)
    End Function

    ''' <summary>
    ''' Reads the whole file and splits it on the first character of Environment.NewLine, then
    ''' parses each row independently. Column 0 is ignored; columns 1 to 3 are numbers, the second
    ''' and third multiplied by 1000, and column 4 when present flags a sector line. For example
    ''' "5,1.5,0.25,0.1,T" becomes a point built from 1.5, 250, 100 and True.
    ''' </summary>
    Public Shared Function LoadFullTrackMapDataFromCSV(aFilePath As String) As List(Of FullTrackMapDataPoint)
        Dim trackMapFileStream As StreamReader

        Dim mySectorLine As FullTrackMapDataPoint

        ' The map is read only when the file can be opened. Otherwise the user sees a message and
        ' Nothing is returned.
        Try
            trackMapFileStream = File.OpenText(aFilePath)
        Catch ex As Exception
            MessageBox.Show("Unable to open track map file.")
            Return Nothing
        End Try

        Dim trackList As New List(Of FullTrackMapDataPoint)

        Dim lines = trackMapFileStream.ReadToEnd().Split(CChar(Environment.NewLine))
        ' The check counts split pieces, including a trailing empty piece, so a file of two lines
        ' each ending in a newline gives three pieces and passes.
        If lines.Count < 3 Then
            MessageBox.Show("Track maps require more than three points to be drawn correctly.")
            trackMapFileStream.Close()
            Return Nothing
        End If

        ' The stream is closed once the content is in memory; the loop works only on the lines
        ' array.
        trackMapFileStream.Close()
        trackMapFileStream.Dispose()

        Dim values As String()

        For i = 0 To lines.Count - 1
            Try
                mySectorLine = Nothing
                values = lines(i).Split(",")
                If values.Count >= 5 Then
                    ' The en-US culture makes "." the decimal separator whatever the user's
                    ' locale, since commas already separate fields.
                    Dim myCultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
                    Dim myLat = Double.Parse(values(1), myCultureInfo)
                    Dim myLong = Double.Parse(values(2), myCultureInfo)
                    Dim myAlt = Double.Parse(values(3), myCultureInfo)

                    ' Only the trimmed text "T" marks a sector line; "t" or "TRUE" do not.
                    mySectorLine = New FullTrackMapDataPoint(myLat, myLong * 1_000, myAlt * 1_000, values(4).Trim() = "T")
                ElseIf values.Count >= 4 Then
                    Dim myCultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
                    Dim myLat = Double.Parse(values(1), myCultureInfo)
                    Dim myLong = Double.Parse(values(2), myCultureInfo)
                    Dim myAlt = Double.Parse(values(3), myCultureInfo)

                    mySectorLine = New FullTrackMapDataPoint(myLat, myLong * 1_000, myAlt * 1_000, False)
                End If

                If Not mySectorLine Is Nothing Then
                    trackList.Add(mySectorLine)
                End If
            Catch ex As Exception
                logger.Error(ex, "{2BD9F6C9-EC12-4A2B-AA13-0030BA0A7548}", "Error reading CSV track map file")
            End Try
        Next

        Return trackList
    End Function

    ''' <summary>
    ''' Splits the points into sectors at points flagged IsSectorLine. Only indexes 1 to Count-2 are
    ''' scanned, so flags on the first and last point are ignored and i+1 stays in range. Each
    ''' flagged point ends the current sector and the next point starts a new one; a final sector
    ''' ending at the last point is always added. Example: distances 0,10,20,30,40,50 with a flag at
    ''' index 2 give S1 (number 0, start 0, length 20, indexes 0..2) and S2 (number 1, start 30,
    ''' length 20, indexes 3..5); with no flags there is one sector over the whole list.
    ''' </summary>
    Private Shared Function GetFullTrackMapRawData(aList As List(Of FullTrackMapDataPoint)) As FullTrackMapRawDataContainer
        If aList Is Nothing OrElse aList.Count = 0 Then
            Return Nothing
        Else
            Dim mySectorInfoList As New List(Of FullTrackMapSectorInfo)
            Dim sectorStartDistance As Integer = 0
            Dim sectorEndDistance As Integer = 0
            Dim sectorStartIndex As Integer = 0
            Dim sectorEndIndex As Integer = 0
            Dim sectorNumber As Integer = 0

            For i = 1 To aList.Count - 2
                Dim mySectorLinePoint = aList.Item(i)
                If mySectorLinePoint.IsSectorLine Then
                    sectorEndDistance = mySectorLinePoint.Distance
                    sectorEndIndex = i

                    ' The name is 1-based ("S1", "S2") while the sector number is 0-based.
                    mySectorInfoList.Add(New FullTrackMapSectorInfo("S" & (mySectorInfoList.Count + 1), sectorNumber, sectorEndDistance - sectorStartDistance, sectorStartDistance, sectorStartIndex, sectorEndIndex))
                    sectorNumber += 1

                    sectorStartIndex = i + 1
                    sectorStartDistance = aList.Item(i + 1).Distance
                End If
            Next

            mySectorInfoList.Add(New FullTrackMapSectorInfo("S" & (mySectorInfoList.Count + 1), sectorNumber, aList.Item(aList.Count - 1).Distance - sectorStartDistance, sectorStartDistance, sectorStartIndex, aList.Count - 1))

            Return New FullTrackMapRawDataContainer(aList, mySectorInfoList)
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when no child of the root carries the given marker; otherwise the item is
    ''' opened through the project.
    ''' </summary>
    Public Function GetActiveItem(aRootNode As DevComponents.AdvTree.Node, anActiveString As String) As IProjectObject
        Dim myActiveNode = ProjectUtilities.GetActiveChildNode(aRootNode, anActiveString)

        If myActiveNode Is Nothing Then
            Return Nothing
        Else
            Return myProject.OpenItem(myActiveNode)
        End If
    End Function

    ''' <summary>
    ''' Guards against a missing project and logs the current stack trace, returning Nothing instead
    ''' of throwing.
    ''' </summary>
    Public Function GetActiveFilter() As FilterObject
        If myProject Is Nothing Then
            logger.ErrorExt("{F46CF51C-B296-44FA-9957-511333DFF6DA}", "myProject is Nothing in GetActiveFilter():" + Environment.StackTrace)
            Return Nothing
        End If

        Return GetActiveItem(myProject.GetFolderNodeById("Tree1", "CarFilters"), "ActiveFilter")
    End Function

    ''' <summary>
    ''' Re-applies the ActiveFilter marker to the node that already carries it, as found under the
    ''' CarFilters folder.
    ''' </summary>
    Public Sub UpdateActiveFilterNode()
        Dim myFilterFolder = myProject.GetFolderNodeById("Tree1", "CarFilters")
        Dim myActiveNode = ProjectUtilities.GetActiveChildNode(myFilterFolder, "ActiveFilter")

        myProject.SetNodeAsActive("Tree1", myActiveNode, "ActiveFilter")
    End Sub

    ''' <summary>
    ''' Uses the same clear-then-set order as tracks so only one filter is marked, but opens no item
    ''' and wires no handlers.
    ''' </summary>
    Private Sub ActivateFilter(aNode As DevComponents.AdvTree.Node)
        If Not (aNode Is Nothing) Then

            myProject.ClearActiveNodes("Tree1", myProject.GetFolderNodeById("Tree1", "CarFilters"), "ActiveFilter")
            myProject.SetNodeAsActive("Tree1", aNode, "ActiveFilter")
        End If
    End Sub

#End Region

#Region "Championships"

    ''' <summary>
    ''' Same flow as ImportTrack for ".cha" files into the ChampConfig folder; the imported
    ''' championship is activated only when its item and node are found.
    ''' </summary>
    Public Sub ImportChampionship()
        Dim myFilePath = FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("BrivoVik championship (*.cha)|*.cha", "")

        If myFilePath <> "" Then
            Dim myNewChampionship As ChampionshipProjectItem = myProject.ImportItem("Tree1", myProject.GetFolderNodeById("Tree1", "ChampConfig"), myFilePath, GetType(ChampionshipProjectItem))

            If Not myNewChampionship Is Nothing Then
                Dim myNewTreeNode = myProject.GetNodeItem(myNewChampionship)

                If Not myNewTreeNode Is Nothing Then
                    ActivateChampionship(myNewTreeNode)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Imports into ReportProfiles without activating anything; the type passed is
    ''' ReportProfileControl.
    ''' </summary>
    Public Sub ImportReportProfile()
        Dim myFilePath = FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("BrivoVik Report Profile (*.rep)|*.rep", "")

        If myFilePath <> "" Then
            myProject.ImportItem("Tree1", myProject.GetFolderNodeById("Tree1", "ReportProfiles"), myFilePath, GetType(ReportProfileControl))
        End If
    End Sub

    ''' <summary>
    ''' If the add form returns Nothing, ActivateChampionship ignores it and no championship
    ''' changes.
    ''' </summary>
    Public Sub AddNewChampionshipProjectItem()
        Dim myFolderNode = myProject.GetFolderNodeById("Tree1", "ChampConfig")
        Dim newnode = AddItemToTreeUsingAddNewItemToTreeForm(myFolderNode, "New Championship", GetType(ChampionshipProjectItem), True)
        ActivateChampionship(newnode)
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no project or no marked node, without prompting, unlike
    ''' GetActiveChampionshipProjectItem.
    ''' </summary>
    Public Function GetActiveChampionship() As ChampionshipProjectItem
        If myProject Is Nothing Then
            Return Nothing
        End If

        Dim myActiveChampFolder = myProject.GetFolderNodeById("Tree1", "ChampConfig")

        Dim myActiveNode = ProjectUtilities.GetActiveChildNode(myActiveChampFolder, "ActiveChampionship")

        If myActiveNode Is Nothing Then
            Return Nothing
        End If

        Return myProject.OpenItem(myActiveNode)
    End Function

    ''' <summary>
    ''' Reconnects data distribution to the championship marked active: its filter strings go to
    ''' data distribution and its events are subscribed. With no marked node, empty filter arrays
    ''' and a disabled flag are sent.
    ''' </summary>
    Public Sub UpdateActiveChampionshipNode()
        Dim myActiveChampFolder = myProject.GetFolderNodeById("Tree1", "ChampConfig")

        Dim myActiveNode = ProjectUtilities.GetActiveChildNode(myActiveChampFolder, "ActiveChampionship")
        myProject.SetNodeAsActive("Tree1", myActiveNode, "ActiveChampionship")

        If Not myActiveNode Is Nothing Then
            Dim championshipProjectItem As ChampionshipProjectItem = myProject.OpenItem(myActiveNode)

            myDataDistribution.HandleChampionshipFilterStringChanged(championshipProjectItem.ChampionshipFilterString, championshipProjectItem.ChampionshipFilterBlockString, championshipProjectItem.ChampionshipFilterEnabled)
            AddHandler championshipProjectItem.ChampionshipFilterChanged, AddressOf UpdateDataDistributionChampionshipFilter

            AddHandler championshipProjectItem.ChampionshipParametersUIUpdateMessageBroadcastRequired, AddressOf HandleChampionshipParametersUIUpdateMessageBroadcastRequired
        Else
            myDataDistribution.HandleChampionshipFilterStringChanged(Array.Empty(Of String), Array.Empty(Of String), False)
        End If
    End Sub

    ''' <summary>
    ''' The enabled flag arrives as a String and is converted by CBool, so "True" gives True; text
    ''' that is neither a boolean nor a number throws InvalidCastException.
    ''' </summary>
    Private Sub UpdateDataDistributionChampionshipFilter(ChampionshipFilterString() As String, ChampionshipFilterBlockString() As String, ChampionshipFilterEnabled As String)
        myDataDistribution.HandleChampionshipFilterStringChanged(ChampionshipFilterString, ChampionshipFilterBlockString, CBool(ChampionshipFilterEnabled))
    End Sub

    ''' <summary>
    ''' The previously active championship is looked up before the marker moves, so its handlers can
    ''' be removed and its events stop reaching data distribution. The marker moves and handlers are
    ''' attached only when the new node's item opens.
    ''' </summary>
    Private Sub ActivateChampionship(aNode As DevComponents.AdvTree.Node)
        If Not aNode Is Nothing Then
            Dim myActiveChampionship = GetActiveChampionship()

            If Not myActiveChampionship Is Nothing Then
                RemoveHandler myActiveChampionship.ChampionshipFilterChanged, AddressOf UpdateDataDistributionChampionshipFilter
                RemoveHandler myActiveChampionship.ChampionshipParametersUIUpdateMessageBroadcastRequired, AddressOf HandleChampionshipParametersUIUpdateMessageBroadcastRequired
            End If

            Dim newChampionship As ChampionshipProjectItem = myProject.OpenItem(aNode)

            If Not newChampionship Is Nothing Then
                myProject.ClearActiveNodes("Tree1", myProject.GetFolderNodeById("Tree1", "ChampConfig"), "ActiveChampionship")
                myProject.SetNodeAsActive("Tree1", aNode, "ActiveChampionship")

                myDataDistribution.HandleChampionshipFilterStringChanged(newChampionship.ChampionshipFilterString, newChampionship.ChampionshipFilterBlockString, newChampionship.ChampionshipFilterEnabled)
                AddHandler newChampionship.ChampionshipFilterChanged, AddressOf UpdateDataDistributionChampionshipFilter

                AddHandler newChampionship.ChampionshipParametersUIUpdateMessageBroadcastRequired, AddressOf HandleChampionshipParametersUIUpdateMessageBroadcastRequired

                ' Broadcasts the new championship's current parameters at once instead of waiting
                ' for its next change event.
                HandleChampionshipParametersUIUpdateMessageBroadcastRequired(Me, newChampionship.GetChampionshipParametersUIUpdateMessage())
                myNewProjectWizard?.AdvanceWizard(NewProjectWelcomeScreen.eWizardState.Championship)
            End If
        End If
    End Sub

    Private Sub HandleChampionshipParametersUIUpdateMessageBroadcastRequired(sender As Object, e As ChampionshipParametersUIUpdateMessage)
        UIUpdateManager.EnqueueMessageToBothQueues(e)
    End Sub

    ''' <summary>
    ''' When no championship is active the picker form is shown; if nothing is picked or its node is
    ''' not found, the method returns without creating a connection.
    ''' </summary>
    Public Sub ConnectToActiveChampionship()
        Dim myActiveChampionship = GetActiveChampionship()

        If myActiveChampionship Is Nothing Then
            myActiveChampionship = OpenItemFromTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "ChampConfig"))

            If Not myActiveChampionship Is Nothing Then
                Dim myChampionshipNode = myProject.GetNodeItem(myActiveChampionship)

                If Not myChampionshipNode Is Nothing Then
                    ActivateChampionship(myChampionshipNode)
                Else
                    Return
                End If
            Else
                Return
            End If
        End If

        ' The connection uses the championship's settings, protocol id and additional information.
        HandleCreateConnectionEvent(myActiveChampionship.ConnectionSettings, myActiveChampionship.ConnectionProtocolID, myActiveChampionship.AdditionalConnectionInformation)
    End Sub

    ''' <summary>
    ''' Same fallback as ConnectToActiveChampionship, then a replay file is requested for the
    ''' championship.
    ''' </summary>
    Public Sub StartReplayFromActiveChampionship()
        Dim myActiveChampionship = GetActiveChampionship()

        If myActiveChampionship Is Nothing Then
            myActiveChampionship = OpenItemFromTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "ChampConfig"))

            If Not myActiveChampionship Is Nothing Then
                Dim myChampionshipNode = myProject.GetNodeItem(myActiveChampionship)

                If Not myChampionshipNode Is Nothing Then
                    ActivateChampionship(myChampionshipNode)
                Else
                    Return
                End If
            Else
                Return
            End If
        End If

        LoadReplayForChampionship(myActiveChampionship)
    End Sub

    ''' <summary>
    ''' Same fallback, returning the chosen championship, or Nothing when none is picked or its node
    ''' is not found.
    ''' </summary>
    Public Function GetActiveChampionshipProjectItem() As ChampionshipProjectItem
        Dim myActiveChampionship As ChampionshipProjectItem

        myActiveChampionship = GetActiveChampionship()

        If myActiveChampionship Is Nothing Then
            myActiveChampionship = OpenItemFromTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "ChampConfig"))

            If Not myActiveChampionship Is Nothing Then
                Dim myChampionshipNode = myProject.GetNodeItem(myActiveChampionship)

                If Not myChampionshipNode Is Nothing Then
                    ActivateChampionship(myChampionshipNode)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End If

        Return myActiveChampionship
    End Function

    ''' <summary>
    ''' Always shows the picker, even when a championship is already active, passing
    ''' checkNodeVisibility to the form. Returns True only when a championship was picked and
    ''' activated.
    ''' </summary>
    Public Function SelectActiveChampionsip(checkNodeVisibility As Action(Of DevComponents.AdvTree.Node)) As Boolean
        Dim myActiveChampionship As ChampionshipProjectItem

        myActiveChampionship = OpenItemFromTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "ChampConfig"), checkNodeVisibility)

        If Not myActiveChampionship Is Nothing Then
            Dim myChampionshipNode = myProject.GetNodeItem(myActiveChampionship)

            If myChampionshipNode Is Nothing Then
                Return False
            End If

            ActivateChampionship(myChampionshipNode)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same as the overload above without a visibility callback.
    ''' </summary>
    Public Function SelectActiveChampionsip() As Boolean
        Dim myActiveChampionship As ChampionshipProjectItem

        myActiveChampionship = OpenItemFromTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "ChampConfig"))

        If Not myActiveChampionship Is Nothing Then
            Dim myChampionshipNode = myProject.GetNodeItem(myActiveChampionship)

            If myChampionshipNode Is Nothing Then
                Return False
            End If

            ActivateChampionship(myChampionshipNode)

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The dialog has no file filter; cancelling loads nothing.
    ''' </summary>
    Private Sub LoadReplayForChampionship(aChampionship As ChampionshipProjectItem)
        Dim myOpenFileDialog As New OpenFileDialog()
        If myOpenFileDialog.ShowDialog() = DialogResult.OK Then
            LoadReplayFromFile(aChampionship, myOpenFileDialog.FileName)
        End If
    End Sub

#End Region

#End Region

End Class
