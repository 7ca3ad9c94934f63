' Builds one car's state for a timing session and keeps track of the drivers who share that car.
' The constructor stores the car's identity and shared database and UI objects. It then creates a
' stint, a best-lap item and three lap-average managers, each filtered to this car and session,
' and hooks their update events. The driver members find drivers by last name and hold the current
' driver as an index into myListOfDrivers. A driver change made while the car is in the pits is
' parked in myDriverIndexInPits. Each visible change is sent as a UI message to both queues of the
' UIUpdateMessageManager. myListOfDrivers and myListOfXBestLaptimesForDrivers are always appended
' together, so the same index refers to the same driver in both. The gap-data members just forward
' to myGapDataItem.
Imports System.ComponentModel
Imports System.Configuration.ConfigurationManager
Imports System.Drawing
Imports System.Windows.Forms
Imports BeldeVel.Core.NETFramework
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Enums
Imports BeldeVel.ReportGeneration.Globals
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.DAL.Tables
Imports NLog
Imports OxyPlot
Imports OxyPlot.Series

Partial Public Class CarDataItem
    Implements ISelectStatementReceiver
    ''' <summary>
    ''' Field order matters here: myCarID, myDbInbox, mySectorInfoList and myUIUpdateMessageManager
    ''' are assigned before the stint, best-lap item and average managers are built from them. The
    ''' track sector and speed trap lists are set up last, once all those objects exist.
    ''' </summary>
    Public Sub New(ByVal carID As String, ByVal carNumber As String, ByVal categoryID As String, _
                   ByVal categoryDesc As String, ByVal position As Integer, _
                    ByVal aSectorInfoList As List(Of SectorTimeInfo), _
                    ByVal aSpeedTrapList As List(Of SpeedTrapResultsInfo), _
                    ByVal aNonTrackSectorList As List(Of SectorTimeInfo), _
                    ByVal rand As Random, _
                    ByVal aDatabaseSharedMem As DatabaseSharedMem, _
                    ByVal aDbInbox As SelectResultInbox, _
                    ByVal aTeamName As String,
                    ByVal aCarMake As String,
                    ByVal aCurrentSessionID As Guid,
                    ByVal aUIUpdateMessageManager As UIUpdateMessageManager,
                    ByVal aStatsSettingsContainer As StatisticsSettingsContainer,
                    ByVal aCarColour As System.Drawing.Color,
                    ByVal anIsCustomCategory As Boolean,
                    ByVal aUIControlID As Guid,
                    ByVal aTrackMapDefinitionContainer As TrackMapDefinitionContainer,
                    ByVal aLineStyle As eDashStyle,
                    ByVal aTrackDefinition As Definitions.DataContainers.TrackDefinition,
                    ByVal initObject As CarDataItemInitializationObject,
                    ByVal aNLSPitStopTimesDefinition As Definitions.DataContainers.NLSPitStopTimesDefinition)
        myUIControlID = aUIControlID
        myCarID = carID
        myCarNumber = carNumber
        myCurrentSessionID = aCurrentSessionID

        ' The team name and car make are kept only when they differ from the marker string;
        ' otherwise the original-name fields keep their default values.
        If aTeamName <> "%^&*&^%" Then
            myOriginalTeamName = aTeamName
        End If
        If aCarMake <> "%^&*&^%" Then
            myOriginalCarMake = aCarMake
        End If
        Me.UpdateNLSPitStopTimesDefinition(aNLSPitStopTimesDefinition)
        myCurrentCategoryID = categoryID
        myCategoryDesc = categoryDesc
        Me.IsCustomCategory = anIsCustomCategory
        myUIUpdateMessageManager = aUIUpdateMessageManager
        mySectorInfoList = aSectorInfoList
        mySpeedTrapList = aSpeedTrapList
        myDatabaseSharedMem = aDatabaseSharedMem
        myDbInbox = aDbInbox
        myOverallPosition = position
        myCurrentStint = New Stint(1, 0, 0, myDbInbox, myUIUpdateMessageManager, myCarID, Guid.NewGuid, mySectorInfoList, myNonTrackSectorInfoList, aStatsSettingsContainer)

        ' A caller-supplied colour wins. Color.Empty makes the car pick a random colour instead.
        If aCarColour <> Color.Empty Then
            Me.myCarColor = aCarColour
        Else
            Dim tempColor As System.Drawing.Color
            Dim r, g, b As Integer
            b = 0
            g = 0
            Do
                ' Random.Next excludes its upper bound, so 255 + 1 gives each channel a range of 0
                ' to 255 inclusive.
                r = rand.Next(0, 255 + 1)
                g = rand.Next(0, 255 + 1)
                b = rand.Next(0, 255 + 1)
                tempColor = Color.FromArgb(r, g, b)
            Loop Until tempColor.GetBrightness <= 0.65
            Me.myCarColor = tempColor
        End If

        myLineStyle = aLineStyle

        ' Without an init object, line width and the marker colour, size and style keep their
        ' field defaults.
        If initObject IsNot Nothing Then
            myLineWidth = initObject.LineWidth
            myMarkerColour = initObject.MarkerColour
            myMarkerSize = initObject.MarkerSize
            myMarkerStyle = initObject.MarkerStyle
        End If

        ' The best-lap item filters on CarID and LapTable.SessionID for this car and session. Its
        ' UpdateRequired event is routed to HandleBestLapUpdateRequired.
        myBestLap = New BestLapItem(New String() {"CarID", "LapTable.SessionID"}, New String() {myCarID, aCurrentSessionID.ToString}, "DriverID", myDbInbox, myCarID)
        AddHandler myBestLap.UpdateRequired, AddressOf HandleBestLapUpdateRequired
        ' Starts at the largest Double, so any finite lap time compares smaller.
        SecondBestLap = Double.MaxValue

        ' Each of the three average managers reads Laptime ordered by LapNumber from LapTable,
        ' filtered on CarID and SessionID, in ascending order. Their sizes come from the
        ' statistics settings, and each raises AverageUpdateRequired to its own handler.
        myXBestLapsAverageManager = New XBestAverage("Lap", aStatsSettingsContainer.XBestLapsQuantity, "LapNumber", "Laptime", "LapTable", _
                                    New String() {myCarID.ToString, aCurrentSessionID.ToString}, New String() {"CarID", "SessionID"}, myDbInbox, ListSortDirection.Ascending, True, True)
        AddHandler myXBestLapsAverageManager.AverageUpdateRequired, AddressOf HandleXBestAverageUpdate

        myXPercentBestLapsAverageManager = New XPercentBestAverage("Lap", aStatsSettingsContainer.XPercentBestLapsPercentage, "LapNumber", "Laptime", "LapTable", _
            New String() {myCarID.ToString, aCurrentSessionID.ToString}, New String() {"CarID", "SessionID"}, myDbInbox, ListSortDirection.Ascending, True, True)
        AddHandler myXPercentBestLapsAverageManager.AverageUpdateRequired, AddressOf HandleXPercentBestAverageUpdate

        myMovingLaptimeAverageManager = New MovingAverage("Lap", aStatsSettingsContainer.MovingLaptimeAverageWindowSize, aStatsSettingsContainer.MovingLaptimeAverageXBestLaps, _
                                                          "LapNumber", "Laptime", "LapTable", _
                                    New String() {myCarID.ToString, aCurrentSessionID.ToString}, New String() {"CarID", "SessionID"}, myDbInbox, ListSortDirection.Ascending)
        AddHandler myMovingLaptimeAverageManager.AverageUpdateRequired, AddressOf HandleMovingAverageUpdate

        UpdateTrackSectorLists(mySectorInfoList, aNonTrackSectorList, aCurrentSessionID, aStatsSettingsContainer, aTrackMapDefinitionContainer, aTrackDefinition)
        UpdateSpeedTrapLists(mySpeedTrapList, aStatsSettingsContainer, aCurrentSessionID)

    End Sub

    ''' <summary>
    ''' ReDim Preserve takes an upper bound, not a count, and keeps the existing values. A size of
    ''' 10 gives indices 0 to 10, which is 11 elements.
    ''' </summary>
    Public Sub UpdateBasicGraphArraySize(ByVal aNewSize As Integer)
        ReDim Preserve myBasicGraphCurrentData(aNewSize)
    End Sub

    ''' <summary>
    ''' No return type is declared, so the value from myGapDataItem.GetLapData comes back as Object.
    ''' </summary>
    Public Function GetGapDataItemElapsedTime(ByVal aLapNumber As Integer)
        Return myGapDataItem.GetLapData(aLapNumber)
    End Function

    Public Function NumberOfLapsInGapDataItem() As Integer
        Return myGapDataItem.NumberOfLapsInList
    End Function

    Public Function GetLastLapInGapList() As IndividualGapDataPoint
        Return myGapDataItem.GetLastLap
    End Function


    ''' <summary>
    ''' Resets the matching gap structure in place. When no structure has this GraphID, nothing
    ''' happens.
    ''' </summary>
    Public Sub ResetGapGraphDataStructure(ByVal aGraphID As Guid)
        'Advice: to update the data with the newest data, it is better to create a new data structure.
        Dim tempGraphDataItem As CarGapDataItem = myListOfGapGraphDataStructures.Find(Function(carGapDataItem As CarGapDataItem) carGapDataItem.GraphID = aGraphID)
        If tempGraphDataItem IsNot Nothing Then
            tempGraphDataItem.Reset()
        End If
    End Sub

    Public Sub AddDriver(ByVal aDriver As DriverDataItem)
        myListOfDrivers.Add(aDriver)
        ' Appended in step with myListOfDrivers, so a driver's best-lap tracker sits at the same
        ' index. The filter values are the car ID, an empty session ID and the driver's DriverID.
        myListOfXBestLaptimesForDrivers.Add(New XBestAverage("Lap", 1, "LapNumber", "Laptime", "LapTable", _
                                    New String() {myCarID.ToString, "", aDriver.DriverID}, New String() {"CarID", "SessionID", "DriverID"}, myDbInbox, ListSortDirection.Ascending, True, True))
    End Sub

    Public Function UpdateCurrentDriver(ByVal lastName As String, ByVal rand As Random, ByVal aCurrentSessionID As Guid, ByVal aStatsSettingsContainer As StatisticsSettingsContainer, ByVal aReportName As String, ByVal aDriverCategorisation As String, ByVal isCoDriver As Boolean) As FunctionReturn
        'Returns: false if no action required, true if database update required

        Dim currentDriver As DriverDataItem = GetCurrentDriver()
        ' Returns at once if the named driver is already current. This check runs before the
        ' override flag is tested.
        If currentDriver IsNot Nothing AndAlso currentDriver.LastName = lastName Then
            Return FunctionReturn.NoAction
        End If

        If myDriverOverridden = True Then
            Return FunctionReturn.NoAction
        End If

        ' The marker string clears both the current and the pit driver indices and shows
        ' "<<Unknown>>". The co-driver flag is taken from the driver who was current before the
        ' call.
        If lastName = "%^&*&^%" Then
            myCurrentDriverIndex = -1
            myDriverIndexInPits = -1
            Dim driverName As String = "<<Unknown>>"
            Me.UpdateDriverNameOnDGVRows(driverName, currentDriver IsNot Nothing AndAlso currentDriver.IsCoDriver)
            Return FunctionReturn.NoAction
        End If
        'WARNING: keep in mind that unlike the UpdateCurrentDriver routine in the world of historictiming databases, the drivers are no longer guaranteed
        'to be referenced by 1, 2, 3,..., 12, ... Now the drivers can be arranged randomly and the drivers are looked up based on their lastname.
        If lastName Is Nothing Then
            lastName = ""
        End If
        Dim itemFound As Boolean = False
        ' Lookup is by last name, and the first match wins. Two drivers with the same last name
        ' can never both become current this way.
        For counter As Integer = 0 To myListOfDrivers.Count - 1
            If myListOfDrivers.Item(counter).LastName = lastName Then
                UpdateCurrentDriver(counter)
                itemFound = True
                Exit For
            End If
        Next
        If itemFound Then
            Return FunctionReturn.ItemUpdatedDatabaseUpdateRequired

        Else 'the driver is not yet present in the list of drivers: Therefore it should be added
            If lastName = "" Then
                Return FunctionReturn.NoAction
            End If
            ' The index is set to Count before AddDriver runs. That is correct because no driver
            ' with this last name exists, so AddDriver appends the new driver at exactly that
            ' index.
            myCurrentDriverIndex = myListOfDrivers.Count
            Me.UpdateDriverNameOnDGVRows(lastName, currentDriver IsNot Nothing AndAlso currentDriver.IsCoDriver)
            Return AddDriver("", lastName, rand, aCurrentSessionID, aStatsSettingsContainer, aReportName, aDriverCategorisation, isCoDriver)
        End If
    End Function

    ''' <summary>
    ''' Returns Color.Empty when no driver has that last name.
    ''' </summary>
    Public Function GetDriverColorByLastName(ByVal aLastName As String) As Color
        Dim returnValue As Color = Color.Empty
        For Each aDriver As DriverDataItem In myListOfDrivers
            If aDriver.LastName = aLastName Then
                returnValue = aDriver.DriverColor
                Exit For
            End If
        Next
        Return returnValue
    End Function

    Public Function GetDriverLineStyleByLastName(ByVal aLastName As String) As eDashStyle
        ' -1 is returned, cast to eDashStyle, when no driver matches.
        Dim returnValue As eDashStyle = -1
        For Each aDriver As DriverDataItem In myListOfDrivers
            If aDriver.LastName = aLastName Then
                returnValue = aDriver.LineType
                Exit For
            End If
        Next
        Return returnValue
    End Function

    Public Function GetDriverLineWidthByLastName(ByVal aLastName As String) As Integer
        Dim returnValue As Integer = -1
        For Each aDriver As DriverDataItem In myListOfDrivers
            If aDriver.LastName = aLastName Then
                returnValue = aDriver.LineWidth
                Exit For
            End If
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Indices outside the list are ignored silently.
    ''' </summary>
    Public Sub UpdateCurrentDriver(ByVal index As Integer)

        If index < 0 Or index >= myListOfDrivers.Count Then
            Exit Sub
        End If

        ' While in the pits, only the pending index and myDriverWasSetInPits are set. The current
        ' driver and the UI stay unchanged until other code applies the pending index.
        If myIsInPits Then
            myDriverIndexInPits = index
            myDriverWasSetInPits = True
        Else
            myCurrentDriverIndex = index
            Dim currentCoDriver As Boolean = False
            Dim newCurrentDriver As DriverDataItem = GetCurrentDriver()
            If newCurrentDriver IsNot Nothing Then
                currentCoDriver = newCurrentDriver.IsCoDriver
            End If
            Me.UpdateDriverNameOnDGVRows(myListOfDrivers.Item(index).LastName, currentCoDriver)
        End If

    End Sub

    ''' <summary>
    ''' Finds the first driver with a matching DriverID and sets it through the index overload, so
    ''' the pit-deferral rules still apply. An unknown ID changes nothing.
    ''' </summary>
    Public Sub UpdateCurrentDriver(ByVal anID As String)
        For index As Integer = 0 To myListOfDrivers.Count - 1
            If anID = myListOfDrivers.Item(index).DriverID Then
                Me.UpdateCurrentDriver(index)
                Exit For
            End If
        Next
    End Sub

    Private Sub UpdateDriverNameOnDGVRows(ByVal lastName As String, ByVal isCoDriver As Boolean)
        ' The name is stored even when it is the marker string, but in that case no UI message is
        ' sent.
        currentDriverNameString = lastName
        If lastName Is Nothing Then
            ' A Nothing name is sent to the UI as an empty string.
            Me.myUIUpdateMessageManager.EnqueueMessageToBothQueues(New CurrentDriverUIUpdateMessage(Me.myCarID, Guid.Empty, "", isCoDriver)) 'this has always been the old behaviour.
        ElseIf lastName <> "%^&*&^%" Then
            Me.myUIUpdateMessageManager.EnqueueMessageToBothQueues(New CurrentDriverUIUpdateMessage(Me.myCarID, Guid.Empty, lastName, isCoDriver))
        End If
    End Sub


    ''' <summary>
    ''' Builds the same message as UpdateDriverNameOnDGVRows but returns it instead of queuing it.
    ''' It returns Nothing for the marker string.
    ''' </summary>
    Private Function GetMessagesToUpdateCurrentDriver(ByVal aLastName As String, ByVal isCoDriver As Boolean) As CurrentDriverUIUpdateMessage
        currentDriverNameString = aLastName
        If aLastName Is Nothing Then
            Return New CurrentDriverUIUpdateMessage(Me.myCarID, Guid.Empty, "", isCoDriver) 'this has always been the old behaviour.
        ElseIf aLastName <> "%^&*&^%" Then
            Return New CurrentDriverUIUpdateMessage(Me.myCarID, Guid.Empty, aLastName, isCoDriver)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only the first driver with the ID is activated. An unknown ID does nothing.
    ''' </summary>
    Public Sub ActivateDriver(ByVal aDriverID As String)
        For Each aDriver As DriverDataItem In myListOfDrivers
            If aDriver.DriverID = aDriverID Then
                aDriver.IsActivated = True
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Forwards Nothing as the categorisation. Under VB string comparison Nothing is not equal to
    ''' the marker string, so the overload takes the categorised branches with a Nothing value.
    ''' </summary>
    Public Function AddDriver(ByVal firstName As String, ByVal lastName As String, ByVal rand As Random, ByVal aCurrentSessionID As Guid, ByVal aStatsSettingsContainer As StatisticsSettingsContainer, ByVal aReportName As String, ByVal isCoDriver As Boolean) As FunctionReturn
        'Returns: false if no action required, true if database update required
        Return AddDriver(firstName, lastName, rand, aCurrentSessionID, aStatsSettingsContainer, aReportName, Nothing, isCoDriver)

    End Function

    Public Function AddDriver(ByVal firstName As String, ByVal lastName As String, ByVal rand As Random, ByVal aCurrentSessionID As Guid, ByVal aStatsSettingsContainer As StatisticsSettingsContainer, ByVal aReportName As String, ByVal aDriverCategorisation As String, ByVal isCoDriver As Boolean) As FunctionReturn
        'Returns: false if no action required, true if database update required
        If lastName Is Nothing Then lastName = ""

        'Strategy: look for a driver with this lastName in the driver list. If it is found: check if it is activated.
        'If activated, then no action is required. If not activated, then activate the driver and signal driver update.
        'If the driver is not found, then add the driver to the list and activate it.
        Dim retval As FunctionReturn = FunctionReturn.NoAction
        Dim driverFound As Boolean = False
        For Each aDriver As DriverDataItem In myListOfDrivers
            ' The co-driver flag is updated on a match, whether or not the driver is already
            ' active.
            If aDriver.LastName = lastName Then
                aDriver.IsCoDriver = isCoDriver
                If aDriver.IsActivated Then
                    Return FunctionReturn.NoAction
                Else
                    aDriver.IsActivated = True
                    retval = FunctionReturn.ItemActivated
                    ' With the marker categorisation, the message overload without a
                    ' categorisation is used; any other value is passed through.
                    If aDriverCategorisation = "%^&*&^%" Then
                        myUIUpdateMessageManager.EnqueueMessageToBothQueues(aDriver.GetDriverUIUpdateMessage(myCarID, Guid.Empty))
                    Else
                        myUIUpdateMessageManager.EnqueueMessageToBothQueues(aDriver.GetDriverUIUpdateMessage(myCarID, aDriverCategorisation, Guid.Empty))
                    End If
                    driverFound = True
                    Exit For
                End If
            End If
        Next
        If Not driverFound Then
            ' The line style is chosen by the new driver's position in the list, so the third
            ' driver added (Count = 2) gets Dot. The car colour is reused as the driver colour,
            ' and lastName is passed both as the last name and as the fourth argument.
            Dim newDriver As New DriverDataItem(firstName, lastName, Me.myCarColor, lastName, GetLineStyle(myListOfDrivers.Count), myUIUpdateMessageManager, myDbInbox, Me.myCarID, aCurrentSessionID, aStatsSettingsContainer, aDriverCategorisation, isCoDriver)
            myListOfDrivers.Add(newDriver)
            ' This tracker filters on DriverID using the last name, together with the car and the
            ' given session ID.
            myListOfXBestLaptimesForDrivers.Add(New XBestAverage("Lap", 1, "LapNumber", "Laptime", "LapTable", _
                                                                 New String() {myCarID.ToString, aCurrentSessionID.ToString, lastName}, New String() {"CarID", "SessionID", "DriverID"}, myDbInbox, ListSortDirection.Ascending, True, True))
            ' New drivers get the car's current sector, non-track sector and speed trap lists, so
            ' their per-sector data lines up with the car's.
            newDriver.UpdateTrackInfo(Me.mySectorInfoList, Me.myNonTrackSectorInfoList)
            newDriver.UpdateSpeedTrapList(Me.mySpeedTrapList)

            Dim categorisation As String = ""
            ' The marker categorisation is sent to the UI as an empty string.
            If aDriverCategorisation <> "%^&*&^%" Then
                categorisation = aDriverCategorisation
            End If

            myUIUpdateMessageManager.EnqueueMessageToBothQueues(New DriverUIUpdateMessage(myCarID, Guid.Empty, lastName, categorisation, 0, 0, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Double.MaxValue))

            retval = FunctionReturn.ItemAdded
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Cycles through five styles by index modulo 5. For example index 7 gives 7 Mod 5 = 2, which
    ''' is Dot.
    ''' </summary>
    Public Shared Function GetLineStyle(ByVal index As Integer) As OxyPlot.LineStyle

        Dim lStyles As OxyPlot.LineStyle() = {OxyPlot.LineStyle.Solid, OxyPlot.LineStyle.Dash, OxyPlot.LineStyle.Dot, _
             OxyPlot.LineStyle.DashDot, OxyPlot.LineStyle.DashDotDot}
        index = index Mod lStyles.Count
        Return lStyles(index)
    End Function

    ''' <summary>
    ''' Returns an empty string when the index is -1 or past the end, for example after the marker
    ''' name cleared it.
    ''' </summary>
    Public Function GetCurrentDriverLastName() As String
        If myCurrentDriverIndex >= 0 And myCurrentDriverIndex < myListOfDrivers.Count Then
            Return myListOfDrivers.Item(myCurrentDriverIndex).LastName
        Else
            Return ""
        End If
    End Function

    Public Function GetCurrentDriverID() As String
        If myCurrentDriverIndex >= 0 And myCurrentDriverIndex < myListOfDrivers.Count Then
            Return myListOfDrivers.Item(myCurrentDriverIndex).DriverID
        Else
            ' With no valid current driver, the marker string is returned rather than an empty
            ' string.
            Return "%^&*&^%"
        End If
    End Function

    ''' <summary>
    ''' Every current-driver accessor checks the index against the list before using it, since
    ''' myCurrentDriverIndex can be -1.
    ''' </summary>
    Public Function GetCurrentDriver() As DriverDataItem
        If myCurrentDriverIndex >= 0 And myCurrentDriverIndex < myListOfDrivers.Count Then
            Return myListOfDrivers.Item(myCurrentDriverIndex)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A linear search that returns the first driver with the ID, or Nothing.
    ''' </summary>
    Public Function GetDriverByID(ByVal aDriverID As String) As DriverDataItem
        For Each aDriverInList As DriverDataItem In myListOfDrivers
            If aDriverInList.DriverID = aDriverID Then
                Return aDriverInList
            End If
        Next
        Return Nothing
    End Function
  
    ''' <summary>
    ''' Collects one message per activated driver, then adds the current-driver name message last,
    ''' built without being queued.
    ''' </summary>
    Public Function GetDriverUIUpdateMessages(ByVal aUIUpdateManager As UIUpdateMessageManager, ByVal aControlID As Guid) As List(Of BaseUIUpdateMessage)
        Dim returnValue As New List(Of BaseUIUpdateMessage)
        For Each aDriver As DriverDataItem In myListOfDrivers
            If aDriver.IsActivated Then
                returnValue.Add(aDriver.GetDriverUIUpdateMessage(Me.myCarID, aControlID))
            End If
        Next
        Dim aCurrentDriver = Me.GetCurrentDriver()
        If aCurrentDriver IsNot Nothing Then
            Dim currentDriverNameUIUpdateMessage = Me.GetMessagesToUpdateCurrentDriver(aCurrentDriver.LastName, aCurrentDriver.IsCoDriver)
            returnValue.Add(currentDriverNameUIUpdateMessage)
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Queues the same per-driver messages as GetDriverUIUpdateMessages to both queues, but without
    ''' the current-driver message.
    ''' </summary>
    Public Sub SubmitDriverUIUpdateMessages(ByVal aControlID As Guid)
        For Each aDriver As DriverDataItem In myListOfDrivers
            If aDriver.IsActivated Then
                myUIUpdateMessageManager.EnqueueMessageToBothQueues(aDriver.GetDriverUIUpdateMessage(Me.myCarID, aControlID))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gets the best-time messages for the control's ID and queues each one on the given manager,
    ''' not on the car's own manager.
    ''' </summary>
    Public Sub CreateDriverBestUIUpdateMessages(ByVal aUIUpdateManager As UIUpdateMessageManager, ByVal aControl As IUIUpdateControl)
        Dim BestTimeMessagesList As List(Of BaseUIUpdateMessage) = Me.GetDriverBestUIUpdateMessages(aControl.ControlID)
        For Each aMessage As BaseUIUpdateMessage In BestTimeMessagesList
            aUIUpdateManager.EnqueueMessageToBothQueues(aMessage)
        Next
    End Sub

End Class
