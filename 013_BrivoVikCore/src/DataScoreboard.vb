' Holds the live state for one scoreboard: its cars, categories, sorting, session and track
' information, best-lap and sector records. It also turns incoming class, driver and UI-option
' messages into changes to that state. Changes that affect the display go out as messages through
' the shared UI update manager, queued to both queues. Changes that must be written to storage go
' back to the caller as database update messages. Car lookups match on CarID by scanning the car
' lists. Most handlers use the scoreboard's own car list, but driver option updates and the
' driving-time export cover every car passed in as the list of all cars.
Imports System.ComponentModel
Imports System.Drawing
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UITypeConverter
Imports GalveZa.Core.Definitions
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Enums
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums.LeMansVLMS

Partial Public Class DataScoreboard
    Private myUIControlID As Guid
    ''' <summary>
    ''' The list passed to the constructor is stored by reference, so cars added or cleared here
    ''' also change the caller's list. The ListOfCars setter can swap in another list.
    ''' </summary>
    Private myListOfCars As List(Of CarDataItem)
    ''' <summary>
    ''' Always receives the same cars as myListOfCars through AddCarToLists and is emptied with it
    ''' in ClearCarLists.
    ''' </summary>
    Private myListOfCarsForEstimatedFinishTime As New List(Of CarDataItem)
    ''' <summary>
    ''' Covers all cars, not just this scoreboard's, and is used by driver option updates and the
    ''' driving-time export.
    ''' </summary>
    Private myListOfAllCars As List(Of CarDataItem)
    Private listOfSafetyCars As New List(Of CarDataItem)
    Private myCategoryCorrelationList As BindingList(Of CategoryCorrelationItem)
    Private myScoreboardSorter As DataScoreboardSorter
    Private mySortScoreboardAtSectors As Boolean
    Private myRand As Random
    Private mySessionInfo As SessionInformation
    Private myIsRaceMode As Boolean
    Private myIsWecQualiMode As Boolean
    Public Property OverallFastestLap As BestLapItem
    Private myBestRollingLap As New BestLapItem
    Private myLeaderTimeCrossingList As New List(Of Double)
    Private myLeaderSectorCrossingList As New List(Of List(Of Double))
    Private mySFLineCrossingCounter As Int32 = 1
    ''' <summary>
    ''' Shared, so every DataScoreboard instance sees the same track definition.
    ''' HandleCategoryMessage only sets up sector data for a new category when this is not Nothing.
    ''' </summary>
    Public Shared myTrackInfo As TrackDefinition
    Private myIsTrackInfoInitialised As Boolean = False
    Private myTemplateSectorInfoList As New List(Of SectorTimeInfo)
    Private bestSectors As New List(Of SectorTimeInfo)
    Private myTheoreticalBest As Double = Double.MaxValue
    Private myTemplatePitSectorInfoList As New List(Of SectorTimeInfo)
    Private bestPitSectors As New List(Of SectorTimeInfo)
    Private myBestSpeedTraps As New List(Of SpeedTrapResultsInfo)
    Private myTemplateSpeedTrapResultList As New List(Of SpeedTrapResultsInfo)
    Private myTemplateNonTrackSectorInfoList As New List(Of SectorTimeInfo)
    Private myBestNonTrackSectors As New List(Of SectorTimeInfo)
    Private myListOfGhostSectorNames As New List(Of String)
    Private myDatabaseSharedMem As DatabaseSharedMem
    Private myDbInbox As SelectResultInbox
    Private myUIUpdateManager As UIUpdateMessageManager
    Private myUserDefinedTrackInformation As New UserDefinedTrackInformation
    Private myTrackMapDefinitionContainer As TrackMapDefinitionContainer
    Private myNLSPitStopTimesDefinition As Definitions.DataContainers.NLSPitStopTimesDefinition
    Private myDrivingTimeCalculationSettingsContainer As New DrivingTimeCalculationSettingsContainer 'represents all driving time calculation settings and type delay result container
    Private myDefaultPower As Int32
    Private myPowerMode As Int32
    Private myIsLeMans As Boolean
    Private myIsTechnicalPitStopRequired As Boolean
    Private myTechnicalStopStartTime As Double = Double.MaxValue
    Private myTechnicalPitStopEndTime As Double = Double.MaxValue
    Private myTechnicalPitStopLength As Double = Double.MaxValue
    Private myRaceProjectionSettingsContainer As RaceProjectionSettingsContainer
    Private myAvoidStartFinishCorrection As Boolean = False
    Private myTimeToNextCheckLine As UInt64
    Public Property ClassLeaderChanged As Boolean = False
    Private myListOfSectorCrossingOrders As New List(Of Int32)
    Private myListOfSafetyCarSectorCrossingOrder As New List(Of Int32)
    Private mySCACrossedSectorLine As New List(Of Boolean)
    Private myUseDefaultAverageForMapExtrapolation As Boolean
    Private myListOfScoreboardGapDataItems As New List(Of ScoreboardGapDataItem)
    Private isSafetyCarDeployed As Boolean = False

    Private myListOfPitThreshold As List(Of ManualPitStopDetectionThresholdItem)
    Private _raceFinishCalculationResetRequired As Object = False

    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)

    Public ReadOnly Property DrivingTimeCalculationSettingsContainer As DrivingTimeCalculationSettingsContainer
        Get
            Return myDrivingTimeCalculationSettingsContainer
        End Get
    End Property

    Public ReadOnly Property IsRaceMode As Boolean
        Get
            Return myIsRaceMode
        End Get
    End Property

    Public ReadOnly Property IsWecQualiMode As Boolean
        Get
            Return myIsWecQualiMode
        End Get
    End Property

    Public Property ListOfCars As List(Of CarDataItem)
        Get
            Return myListOfCars
        End Get
        Set(value As List(Of CarDataItem))
            myListOfCars = value
        End Set
    End Property

    Public ReadOnly Property CategoryList As BindingList(Of CategoryCorrelationItem)
        Get
            Return myCategoryCorrelationList
        End Get
    End Property

    ''' <summary>
    ''' The setter copies a changed value to the sorter so the flag and
    ''' myScoreboardSorter.SortAtSectors stay equal. The constructor makes the sorter with the same
    ''' starting value.
    ''' </summary>
    Public Property SortScoreboardAtSectors As Boolean
        Get
            Return mySortScoreboardAtSectors
        End Get
        Set(value As Boolean)
            If value <> mySortScoreboardAtSectors Then
                mySortScoreboardAtSectors = value
                myScoreboardSorter.SortAtSectors = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Category and car lists are kept by reference, while the race projection settings are stored
    ''' as the result of Clone() rather than the caller's instance. The overall fastest lap is
    ''' filtered on LapTable.SessionID equal to the current session ID string. It is keyed by CarID,
    ''' and its UpdateRequired event is wired before any category is added.
    ''' </summary>
    Public Sub New(aDatabaseSharedMem As DatabaseSharedMem, aDbInbox As SelectResultInbox, aSessionInfo As SessionInformation, addDefaultCategory As Boolean, aListOfAllCars As List(Of CarDataItem), aRand As Random, aUIUpdateManager As UIUpdateMessageManager, aSortScoreboardAtSectors As Boolean, aRaceProjectionSettingsContainer As RaceProjectionSettingsContainer, aListOfCars As List(Of CarDataItem), aListOfCategories As BindingList(Of CategoryCorrelationItem), aUIControlID As Guid)
        myUIControlID = aUIControlID
        myDatabaseSharedMem = aDatabaseSharedMem
        myDbInbox = aDbInbox
        mySessionInfo = aSessionInfo
        myListOfAllCars = aListOfAllCars
        myRand = aRand
        myUIUpdateManager = aUIUpdateManager
        myListOfCars = aListOfCars
        myCategoryCorrelationList = aListOfCategories
        myRaceProjectionSettingsContainer = aRaceProjectionSettingsContainer.Clone()
        mySortScoreboardAtSectors = aSortScoreboardAtSectors
        myScoreboardSorter = New DataScoreboardSorter(mySortScoreboardAtSectors)
        OverallFastestLap = New BestLapItem(New String() {"LapTable.SessionID"}, New String() {aSessionInfo.CurrentSessionIDString}, "CarID", aDbInbox, "Overall")
        AddHandler OverallFastestLap.UpdateRequired, AddressOf HandleOverallBestLapUpdateRequired
        ' Adds the default category straight into the caller's BindingList, so it appears in both
        ' places.
        If addDefaultCategory Then
            myCategoryCorrelationList.Add(New CategoryCorrelationItem("Unknown", "Unkown", myUIUpdateManager, aDbInbox, aSessionInfo.CurrentSessionID))
        End If
    End Sub

    ''' <summary>
    ''' Sends the overall best lap to both UI queues. It uses Guid.Empty as the item ID,
    ''' eBestType.Overall, and the car, category, driver and lap details read from the best-lap
    ''' item.
    ''' </summary>
    Private Sub HandleOverallBestLapUpdateRequired(aBestLap As BestLapItem)
        myUIUpdateManager.EnqueueMessageToBothQueues(New BestLapUIUpdateMessage(Guid.Empty, aBestLap.CarFromDatabase, aBestLap.CategoryFromDatabase, aBestLap.BestTime, eBestType.Overall, aBestLap.DriverFromDatabase, aBestLap.BestLapIn, aBestLap.BestLapElapsedTime, aBestLap.BestLapID, aBestLap.BestLapStintID, aBestLap.GetBestLapBestSectorsInformation))
    End Sub


    ''' <summary>
    ''' True as soon as the scoreboard's own car list holds at least one car. Cars that appear only
    ''' in the list of all cars do not count.
    ''' </summary>
    Public Function ScoreboardHasData() As Boolean
        If myListOfCars.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub AddCarToLists(ByVal aCar As CarDataItem)
        myListOfCars.Add(aCar)
        myListOfCarsForEstimatedFinishTime.Add(aCar)
    End Sub

    Public Sub ClearCarLists()
        myListOfCars.Clear()
        myListOfCarsForEstimatedFinishTime.Clear()
        listOfSafetyCars.Clear()
    End Sub

    ''' <summary>
    ''' The early return needs all four to agree: both stored flags and both sorter flags must
    ''' already match the request. If any one differs, the list is resorted and every car's position
    ''' and interval are recomputed.
    ''' </summary>
    Public Sub UpdateRaceMode(ByVal aIsRaceMode As Boolean, ByVal aIsWecQuali As Boolean)
        If aIsRaceMode = myIsRaceMode And aIsWecQuali = myIsWecQualiMode AndAlso myScoreboardSorter.RaceMode = aIsRaceMode AndAlso myScoreboardSorter.WecQualiMode = aIsWecQuali Then Return
        myIsRaceMode = aIsRaceMode
        myIsWecQualiMode = aIsWecQuali
        'If the scoreboard sorter doesn't have the sorting mode aligned to what the viewpoint wants, then set it and update the sorting on both the overal and class lists
        myScoreboardSorter.RaceMode = myIsRaceMode
        myScoreboardSorter.WecQualiMode = myIsWecQualiMode
        ' Sorting has to come before the loop, because overall and class positions are worked out
        ' from each car's place in the newly sorted list.
        myListOfCars.Sort(myScoreboardSorter)

        For Each lCar As CarDataItem In myListOfCars
            UpdateCarPositionAndInterval(lCar, eGapUpdateType.Unknown)
            UpdateCarClassPositionAndInterval(lCar, eGapUpdateType.Unknown)
            ' WEC qualifying result messages are sent only when race mode is off and WEC quali
            ' mode is on. For example, (False, True) sends one per car, while (True, True) sends
            ' none.
            If myIsRaceMode = False And myIsWecQualiMode = True Then
                myUIUpdateManager.EnqueueMessageToBothQueues(lCar.GetWECQualiResultUIUpdateMessage(Guid.Empty))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only stores the two values. Nothing is recalculated here.
    ''' </summary>
    Public Sub UpdateFormulaEPower(aDefaultPower As Int32, aPowerMode As Int32)
        myDefaultPower = aDefaultPower
        myPowerMode = aPowerMode
    End Sub

    ''' <summary>
    ''' The return value depends on the case. It is 8 when an active category's description has
    ''' changed and 0 when nothing changed. It is 2 when an inactive category is reactivated, with
    ''' its description left as it was, and 1 when a new category is created. Only the first
    ''' category with a matching ID is looked at.
    ''' </summary>
    Public Function HandleCategoryMessage(aCategoryMessage As ClassInformationMessage) As Int32
        For Each category In myCategoryCorrelationList
            If aCategoryMessage.ClassID = category.CategoryID Then
                If category.IsActive = True Then
                    'This is an update so we want to update any existing one
                    If Not aCategoryMessage.ClassDescription = category.CategoryDescription Then
                        Return 8
                    Else
                        'nothing changed so nothing needs to be done return 0
                        Return 0
                    End If
                Else
                    category.IsActive = True
                    Return 2
                End If
            End If
        Next
        ' if the category doesn't yet exist, create it and add it to the list of categories
        Dim lNewCategory As New CategoryCorrelationItem(aCategoryMessage.ClassID, aCategoryMessage.ClassDescription, myUIUpdateManager, myDbInbox, mySessionInfo.CurrentSessionID)
        myCategoryCorrelationList.Add(lNewCategory)
        If Not myTrackInfo Is Nothing Then
            lNewCategory.InitialiseBestClassSectorList(myTrackInfo, myUseDefaultAverageForMapExtrapolation)
            ' Pads the leader crossing list to one more entry than there are on-track sectors. For
            ' example, with 3 sectors, the loop adds empty lists until there are 4.
            Do Until lNewCategory.LeaderSectorCrossingList.Count > myTrackInfo.ListOfOnTrackSectors.Count
                lNewCategory.LeaderSectorCrossingList.Add(New List(Of Double))
            Loop
        End If
        'run through the list of cars and add the applicable cars to it
        For Each car In myListOfCars
            If car.CurrentCategoryID = lNewCategory.CategoryID Then
                lNewCategory.AddCarToCategory(car)
            End If
        Next
        Return 1 'all done successfully
    End Function
    ''' <summary>
    ''' Names come back in list order and include inactive categories, because IsActive is not
    ''' checked.
    ''' </summary>
    Public Function GetListOfCategoryNames() As List(Of String)
        Dim lList As New List(Of String)
        For Each category In myCategoryCorrelationList
            lList.Add(category.CategoryDescription)
        Next
        Return lList
    End Function

    Public Sub HandleCategoryUIUpdateMessage(aMessage As CategoryUIUpdateMessage)
        ' Scans every category without stopping, so each one with the matching ID gets the colour.
        For Each lCategory In CategoryList
            If lCategory.CategoryID = aMessage.ItemID Then
                lCategory.ClassColourNoMessageDispatch = aMessage.CategoryColour
            End If
        Next
    End Sub

    ''' <summary>
    ''' Results from AddDriver and UpdateCurrentDriver are combined with Or into one flag set.
    ''' aDBUpdateMessage is only assigned when a database update is flagged and the car is out of
    ''' the pits. In every other case the caller's value is left untouched. The loop does not stop
    ''' at the first match.
    ''' </summary>
    Public Function HandleDriverMessage(message As DriverMessage, aCurrentSessionID As Guid, ByRef aDBUpdateMessage As DB_GeneralUpdateMessage, aStatsSettingsContainer As StatisticsSettingsContainer) As FunctionReturn
        Dim lFuntionResults As FunctionReturn = FunctionReturn.NoAction 'this will hold the result of this function
        Dim lCarID As String = message.CarID
        For Each carItem In myListOfCars
            If carItem.CarID = lCarID Then
                'Sort the database requirements and thread control
                If Not message.LastName = "%^&*&^%" Then 'code to indicate no update required 
                    lFuntionResults = lFuntionResults Or carItem.AddDriver(message.FirstName, message.LastName, myRand, aCurrentSessionID, aStatsSettingsContainer, message.ReportName, message.DriverCategorisation, message.IsCoDriver)
                End If
                If message.IsInCar Then
                    lFuntionResults = lFuntionResults Or carItem.UpdateCurrentDriver(message.LastName, myRand, aCurrentSessionID, aStatsSettingsContainer, message.ReportName, message.DriverCategorisation, message.IsCoDriver)
                    ' The check reads the combined flags, so a database-update flag returned by
                    ' AddDriver alone also triggers the out-driver message and the LapTable
                    ' update.
                    If (lFuntionResults And FunctionReturn.ItemUpdatedDatabaseUpdateRequired) <> 0 AndAlso carItem.IsInPits = False Then
                        myUIUpdateManager.EnqueueMessageToBothQueues(New PitstopUIUpdateMessage(carItem.CarID, Guid.Empty, carItem.NumberOfPitStops, -1, -1, -1, -1, -1, -1, "", carItem.GetCurrentDriverLastName(), mySessionInfo.GetTrackStatus, PitstopUIUpdateMessage.PitStopMessageType.UpdateOutDriver, False, Double.MaxValue, -1, -1))
                        ' Sets DriverID on the LapTable rows of the car's current stint to the
                        ' current driver's ID, so laps already stored for this stint are credited
                        ' to the new driver.
                        aDBUpdateMessage = New DB_GeneralUpdateMessage("LapTable", "DriverID=@DriverID", "StintID=@StintID", New GenericParameter() {New GenericParameter("@DriverID", carItem.GetCurrentDriverID()), New GenericParameter("@StintID", carItem.GetCurrentStintID.ToString())})
                    End If
                End If
            End If
        Next
        Return lFuntionResults
    End Function

    ''' <summary>
    ''' An empty or Nothing last name selects the driver by index. Otherwise the last name is passed
    ''' both as the name and as the report name, with no categorisation and no co-driver flag. Only
    ''' the first matching car is updated.
    ''' </summary>
    Public Sub HandleDriverUpdateMessage(message As DriverUpdateMessage, aCurrentSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer)
        For Each carItem In myListOfCars
            If carItem.CarID = message.CarID Then
                If message.LastName = Nothing OrElse message.LastName = "" Then
                    carItem.UpdateCurrentDriver(message.DriverIndex)
                    Return
                Else
                    carItem.UpdateCurrentDriver(message.LastName, myRand, aCurrentSessionID, aStatsSettingsContainer, message.LastName, Nothing, False)
                    Return
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' If no car matches, returns the default Color value.
    ''' </summary>
    Public Function GetDriverColorByLastName(aLastName As String, aCarID As String) As System.Drawing.Color
        For Each carItem In myListOfCars
            If carItem.CarID = aCarID Then
                Return carItem.GetDriverColorByLastName(aLastName)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' If no car matches, returns -1 converted to eDashStyle.
    ''' </summary>
    Public Function GetDriverLineStyleByLastName(aLastName As String, aCarID As String) As eDashStyle
        For Each carItem In myListOfCars
            If carItem.CarID = aCarID Then
                Return carItem.GetDriverLineStyleByLastName(aLastName)
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' If no car matches, returns -1.
    ''' </summary>
    Public Function GetDriverLineWidthByLastName(aLastName As String, aCarID As String) As Int32
        For Each carItem In myListOfCars
            If carItem.CarID = aCarID Then
                Return carItem.GetDriverLineWidthByLastName(aLastName)
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Searches the list of all cars, so options also reach drivers of cars that are not on this
    ''' scoreboard. Every driver with a matching ID in a matching car is updated.
    ''' </summary>
    Public Sub HandleDriverOptionsUIUpdateMessage(aMessage As DriverOptionsUIUpdateMessage)
        For Each lCar In myListOfAllCars
            If lCar.CarID = aMessage.ItemID Then
                For Each lDriver In lCar.ListOfDrivers
                    If lDriver.DriverID = aMessage.DriverID Then
                        lDriver.LineType = aMessage.LineType
                        lDriver.DriverColor = aMessage.DriverColour
                        lDriver.MarkerColour = aMessage.MarkerColour
                        lDriver.MarkerSize = aMessage.MarkerSize
                        lDriver.MarkerStyle = aMessage.MarkerStyle
                        lDriver.DriverCategorisation = aMessage.DriverCategorisation
                        lDriver.IsActivated = aMessage.IsActiveDriver
                        ' The three driving-time values are optional. When one is missing, the
                        ' driver's existing value is kept instead of being cleared.
                        If aMessage.MaxDrivingTime.HasValue Then
                            lDriver.MaxDrivingTime = aMessage.MaxDrivingTime
                        End If
                        If aMessage.MinDrivingTime.HasValue Then
                            lDriver.MinDrivingTime = aMessage.MinDrivingTime
                        End If
                        If aMessage.InitialDrivingTime.HasValue Then
                            lDriver.InitialDrivingTime = aMessage.InitialDrivingTime
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keys ignore case, and drivers with a null or empty ID are skipped. If the same ID appears
    ''' more than once, whichever is visited last wins. For example, "ab" and "AB" end up as one
    ''' entry holding the later driver's corrected time.
    ''' </summary>
    Public Function GetDriverDrivingTimesForExport() As Dictionary(Of String, Double)
        Dim lResults As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

        For Each lCar In myListOfAllCars
            For Each lDriver In lCar.ListOfDrivers
                If String.IsNullOrEmpty(lDriver.DriverID) = False Then
                    lResults(lDriver.DriverID) = lDriver.CorrectedDrivingTime
                End If
            Next
        Next
        Return lResults
    End Function
End Class
