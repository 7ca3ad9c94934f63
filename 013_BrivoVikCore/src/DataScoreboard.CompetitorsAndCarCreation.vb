' Handles competitor messages for the scoreboard in one of three ways: it updates a car already in
' the active list, reactivates a car found only in the full car list, or builds a new car.
' myListOfCars holds the active cars and myListOfAllCars holds every car seen, so a message is
' checked against the active list first, then the full list, and only then creates a car.
' Reactivated and new cars are registered in the lists and their category, get a lap insert queued
' unless in recovery mode, and enqueue an Add UI message. CreateCar and CreateSafetyCar build each
' car from the template sector, speed trap and non-track sector lists. HandleCarUIUpdateMessage
' applies category and styling edits coming back from the UI.
Imports System.ComponentModel
Imports System.Drawing
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Partial Public Class DataScoreboard

    ''' <summary>
    ''' The returned item carries the car that was touched and a FunctionReturn code. This method
    ''' does not set the code when an active car's category, team and make already match the
    ''' message.
    ''' </summary>
    Public Function HandleCompetitorMessage(message As GalveZa.Core.Definitions.Communication.Messages.CompetitorMessage, aCurrentSessionID As Guid, aDBSharedMem As DatabaseSharedMem, aRecoveryMode As Boolean, aStatsSettingsContainer As StatisticsSettingsContainer, aDictOfCarMakesOrTeamsColours As Dictionary(Of String, String), aColouringMode As BrivoVik.Core.Definitions.Enums.eDefaultColouringMode, anAllowUIUpdateMessages As Boolean) As HandleCompetitorMessageReturnItem
        Dim returnItem As New HandleCompetitorMessageReturnItem()
        Dim categoryDesc As String = ""
        Dim competitorID As String = message.CompetitorID
        Dim carColour As Color
        Dim defaultColour As Color
        Dim newCar As CarDataItem

        ' Only the first active car with a matching CarID is handled, because the method returns
        ' inside the loop.
        For Each car As CarDataItem In myListOfCars
            If car.CarID = competitorID Then
                returnItem.CarDataItemUpdated = car
                car.UpdateStatus(message.Status, -1.0, -1.0)
                ' The category changes only when the message carries a known category and the car
                ' has no custom category. The car is removed from its category before the ID
                ' changes and added back afterwards, and then its class position and interval are
                ' recomputed.
                If message.CategoryID <> car.CurrentCategoryID AndAlso message.CategoryID <> "Unknown" AndAlso Not car.IsCustomCategory Then
                    RemoveCarFromCategory(car)
                    car.UpdateCurrentCategoryInformation(message.CategoryID, message.CategoryID)
                    returnItem.FunctionReturn = Globals.FunctionReturn.ItemUpdatedDatabaseUpdateRequired
                    AddCarToCategory(car)
                    UpdateCarClassPositionAndInterval(car, eGapUpdateType.Normal)
                End If
                ' A team name or car make equal to the sentinel string leaves the stored value
                ' untouched. Each real change marks the result as needing a database update.
                If message.TeamName <> "%^&*&^%" AndAlso message.TeamName <> car.OriginalTeamName Then
                    car.UpdateOriginalTeamName(message.TeamName)
                    returnItem.FunctionReturn = Globals.FunctionReturn.ItemUpdatedDatabaseUpdateRequired
                End If
                If message.CarMake <> "%^&*&^%" AndAlso message.CarMake <> car.OriginalCarMake Then
                    car.UpdateOriginalCarMake(message.CarMake)
                    returnItem.FunctionReturn = Globals.FunctionReturn.ItemUpdatedDatabaseUpdateRequired
                End If
                ' Only updates to an active car respect this flag. Reactivated and new cars always
                ' enqueue an Add car message.
                If anAllowUIUpdateMessages Then
                    myUIUpdateManager.EnqueueMessageToBothQueues(New CarUIUpdateMessage(message.CompetitorID, Guid.Empty, car.CurrentCategoryID, car.CarColor, CarUIUpdateMessage.MessageType.OnlyUpdate, car.OriginalTeamName, car.OriginalCarMake, "%^&*&^%", car.IsCustomCategory, myUIControlID, message.ReportName, car.LineStyle, car.LineWidth, car.MarkerStyle, car.MarkerSize, car.MarkerColour))
                End If
                Return returnItem
            End If
        Next

        ' A car that is known but not active is reactivated. It is re-added to the active lists
        ' with its current driver reinitialised before its fields are refreshed.
        For Each inactiveCar As CarDataItem In myListOfAllCars
            If inactiveCar.CarID = message.CompetitorID Then
                inactiveCar.ReinitializeCurrentDriver()
                returnItem.CarDataItemUpdated = inactiveCar
                AddCarToLists(inactiveCar)
                ' In recovery mode no lap row is queued. Otherwise a row is inserted for the next
                ' lap, NumberOfLapsCompleted + 1. A latched power mode of 0 falls back to
                ' myDefaultPower, so with myDefaultPower 2 the row records 2.
                If Not aRecoveryMode Then
                    Dim powerMode As Integer = inactiveCar.LatchedLapPowerMode
                    If powerMode = 0 Then
                        powerMode = myDefaultPower
                    End If
                    Dim isJokerLap As Boolean = inactiveCar.JokerLapNumber = inactiveCar.NumberOfLapsCompleted
                    aDBSharedMem.AddInsertMessageToQueue(New DB_LapMessage(inactiveCar.CurrentLapID, mySessionInfo.CurrentSessionIdString, inactiveCar.CarID, "", -1.0, CInt(mySessionInfo.GetTrackStatus()), False, -1, -1, -1.0, inactiveCar.NumberOfLapsCompleted + 1, 0, 0, False, False, inactiveCar.GetCurrentStintID(), False, powerMode, isJokerLap, False, -1.0))
                End If
                inactiveCar.UpdateStatus(message.Status, -1.0, -1.0)
                ' Unlike the active path, this does not call RemoveCarFromCategory first. The car
                ' joins its category once, after all fields are refreshed.
                If message.CategoryID <> inactiveCar.CurrentCategoryID And message.CategoryID <> "Unknown" AndAlso Not inactiveCar.IsCustomCategory Then
                    inactiveCar.UpdateCurrentCategoryInformation(message.CategoryID, message.CategoryID)
                End If
                If message.TeamName <> "%^&*&^%" AndAlso message.TeamName <> inactiveCar.OriginalTeamName Then
                    inactiveCar.UpdateOriginalTeamName(message.TeamName)
                End If
                If message.CarMake <> "%^&*&^%" AndAlso message.CarMake <> inactiveCar.OriginalCarMake Then
                    inactiveCar.UpdateOriginalCarMake(message.CarMake)
                End If
                AddCarToCategory(inactiveCar)
                myUIUpdateManager.EnqueueMessageToBothQueues(New CarUIUpdateMessage(message.CompetitorID, Guid.Empty, inactiveCar.CurrentCategoryID, inactiveCar.CarColor, CarUIUpdateMessage.MessageType.Add, inactiveCar.OriginalTeamName, inactiveCar.OriginalCarMake, "%^&*&^%", inactiveCar.IsCustomCategory, myUIControlID, message.ReportName, inactiveCar.LineStyle, inactiveCar.LineWidth, inactiveCar.MarkerStyle, inactiveCar.MarkerSize, inactiveCar.MarkerColour))
                ' Reactivation is reported as ItemActivated even when no field changed.
                returnItem.FunctionReturn = Globals.FunctionReturn.ItemActivated
                Return returnItem
            End If
        Next

        ' A colour carried by the message wins. Otherwise each dictionary key is tested as a
        ' case-insensitive substring of the car make or the team name, depending on the colouring
        ' mode. The loop does not stop at a match, so a later matching entry overrides an earlier
        ' one. For example, in CarMake mode the make "Porsche 911" matches the key "porsche".
        carColour = message.CarColour
        defaultColour = Color.Empty
        ' The "*" entry supplies the fallback colour. As a loop key it only matches text that
        ' contains a literal asterisk.
        If aDictOfCarMakesOrTeamsColours.ContainsKey("*") Then
            defaultColour = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetColourFromHTMLString(aDictOfCarMakesOrTeamsColours("*"))
        End If
        If carColour = Color.Empty Then
            For Each kvp As KeyValuePair(Of String, String) In aDictOfCarMakesOrTeamsColours
                If aColouringMode = BrivoVik.Core.Definitions.Enums.eDefaultColouringMode.CarMake Then
                    If message.CarMake.ToLower().Contains(kvp.Key.ToLower()) Then
                        carColour = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetColourFromHTMLString(kvp.Value)
                    End If
                ElseIf message.TeamName.ToLower().Contains(kvp.Key.ToLower()) Then
                    carColour = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetColourFromHTMLString(kvp.Value)
                End If
            Next
        End If
        ' If nothing matched and there is no "*" entry, the colour stays Color.Empty.
        If carColour = Color.Empty Then
            carColour = defaultColour
        End If

        ' New cars start with a dashed line and no initialization object. They go into the active
        ' lists and into myListOfAllCars, so a later message for the same ID can reactivate them.
        newCar = CreateCar(message.CompetitorID, message.CompetitorNumber, message.CategoryID, categoryDesc, message.TeamName, message.CarMake, aCurrentSessionID, aStatsSettingsContainer, carColour, message.ReportName, BeldeVel.Core.NETStandard.Enums.eDashStyle.Dash, Nothing)
        AddCarToLists(newCar)
        myListOfAllCars.Add(newCar)
        returnItem.CarDataItemUpdated = newCar
        If Not aRecoveryMode Then
            Dim newCarPowerMode As Integer = newCar.LatchedLapPowerMode
            If newCarPowerMode = 0 Then
                newCarPowerMode = myDefaultPower
            End If
            ' Here the joker flag also requires a JokerLapNumber above -1.
            Dim newCarIsJokerLap As Boolean = newCar.JokerLapNumber = newCar.NumberOfLapsCompleted AndAlso newCar.JokerLapNumber > -1
            aDBSharedMem.AddInsertMessageToQueue(New DB_LapMessage(newCar.CurrentLapID, mySessionInfo.CurrentSessionIdString, newCar.CarID, "", -1.0, CInt(mySessionInfo.GetTrackStatus()), False, -1, -1, -1.0, newCar.NumberOfLapsCompleted + 1, 0, 0, False, False, newCar.GetCurrentStintID(), False, newCarPowerMode, newCarIsJokerLap, False, -1.0))
        End If
        AddCarToCategory(newCar)
        ' The Add message uses the message's category ID rather than the car's stored one.
        myUIUpdateManager.EnqueueMessageToBothQueues(New CarUIUpdateMessage(message.CompetitorID, Guid.Empty, message.CategoryID, newCar.CarColor, CarUIUpdateMessage.MessageType.Add, newCar.OriginalTeamName, newCar.OriginalCarMake, "%^&*&^%", newCar.IsCustomCategory, myUIControlID, message.ReportName, newCar.LineStyle, newCar.LineWidth, newCar.MarkerStyle, newCar.MarkerSize, newCar.MarkerColour))
        returnItem.FunctionReturn = Globals.FunctionReturn.ItemAdded
        Return returnItem
    End Function

    ''' <summary>
    ''' Convenience overload that creates the car without a custom category.
    ''' </summary>
    Public Function CreateCar(carID As String, carNumber As String, categoryID As String, categoryDesc As String, teamName As String, carMake As String, aCurrentSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer, aCarColour As Color, aReportName As String, aLineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle, initObject As CarDataItemInitializationObject) As CarDataItem
        Return CreateCar(carID, carNumber, categoryID, categoryDesc, teamName, carMake, aCurrentSessionID, aStatsSettingsContainer, aCarColour, False, aReportName, aLineStyle, initObject)
    End Function

    ''' <summary>
    ''' Each template entry is passed through Clone, and the results go into new lists handed to the
    ''' car. A null template list yields an empty list for the car.
    ''' </summary>
    Public Function CreateCar(carID As String, carNumber As String, categoryID As String, categoryDesc As String, teamName As String, carMake As String, aCurrentSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer, aCarColour As Color, isCustomCategory As Boolean, aReportName As String, aLineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle, initObject As CarDataItemInitializationObject) As CarDataItem
        Dim sectorInfoList As New List(Of SectorTimeInfo)()
        Dim speedTrapList As List(Of SpeedTrapResultsInfo)
        Dim nonTrackSectorInfoList As List(Of SectorTimeInfo)

        If myTemplateSectorInfoList IsNot Nothing Then
            For Each sectorInfo As SectorTimeInfo In myTemplateSectorInfoList
                sectorInfoList.Add(sectorInfo.Clone())
            Next
        End If

        speedTrapList = New List(Of SpeedTrapResultsInfo)()
        If myTemplateSpeedTrapResultList IsNot Nothing Then
            For Each speedTrap As SpeedTrapResultsInfo In myTemplateSpeedTrapResultList
                speedTrapList.Add(speedTrap.Clone())
            Next
        End If

        nonTrackSectorInfoList = New List(Of SectorTimeInfo)()
        If myTemplateNonTrackSectorInfoList IsNot Nothing Then
            For Each nonTrackSector As SectorTimeInfo In myTemplateNonTrackSectorInfoList
                nonTrackSectorInfoList.Add(nonTrackSector.Clone())
            Next
        End If

        ' The initial position is one past the active cars, so with 20 active cars the new car
        ' starts at 21. The report name is set through the object initializer.
        Dim car As New CarDataItem(carID, carNumber, categoryID, categoryDesc, myListOfCars.Count + 1, sectorInfoList, speedTrapList, nonTrackSectorInfoList, myRand, myDatabaseSharedMem, myDbInbox, teamName, carMake, aCurrentSessionID, myUIUpdateManager, aStatsSettingsContainer, aCarColour, isCustomCategory, myUIControlID, myTrackMapDefinitionContainer, aLineStyle, myTrackInfo, initObject, myNLSPitStopTimesDefinition) With {.CarReportName = aReportName}
        ' The graph array holds 13 fixed slots plus one per sector, top-speed sector, speed trap
        ' and non-track sector. For example, 3 sectors, 1 top-speed sector, 2 traps and 0
        ' non-track sectors give 13+3+1+2+0 = 19.
        car.UpdateBasicGraphArraySize(13 + myTemplateSectorInfoList.Count + SectorTimeInfo.GetNumberOfTopSpeedSectors(myTemplateSectorInfoList) + myTemplateSpeedTrapResultList.Count + myTemplateNonTrackSectorInfoList.Count)
        Return car
    End Function

    ''' <summary>
    ''' Builds the car the same way as CreateCar, but as a SafetyCarDataItem that takes the isLeMans
    ''' flag. It takes no initialization object and no pit stop times definition.
    ''' </summary>
    Public Function CreateSafetyCar(carID As String, carNumber As String, categoryID As String, categoryDesc As String, teamName As String, carMake As String, aCurrentSessionID As Guid, aStatsSettingsContainer As StatisticsSettingsContainer, aCarColour As Color, isCustomCategory As Boolean, aReportName As String, aLineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle, isLeMans As Boolean) As CarDataItem
        Dim sectorInfoList As New List(Of SectorTimeInfo)()
        Dim speedTrapList As List(Of SpeedTrapResultsInfo)
        Dim nonTrackSectorInfoList As List(Of SectorTimeInfo)

        If myTemplateSectorInfoList IsNot Nothing Then
            For Each sectorInfo As SectorTimeInfo In myTemplateSectorInfoList
                sectorInfoList.Add(sectorInfo.Clone())
            Next
        End If

        speedTrapList = New List(Of SpeedTrapResultsInfo)()
        If myTemplateSpeedTrapResultList IsNot Nothing Then
            For Each speedTrap As SpeedTrapResultsInfo In myTemplateSpeedTrapResultList
                speedTrapList.Add(speedTrap.Clone())
            Next
        End If

        nonTrackSectorInfoList = New List(Of SectorTimeInfo)()
        If myTemplateNonTrackSectorInfoList IsNot Nothing Then
            For Each nonTrackSector As SectorTimeInfo In myTemplateNonTrackSectorInfoList
                nonTrackSectorInfoList.Add(nonTrackSector.Clone())
            Next
        End If

        Dim safetyCar As New SafetyCarDataItem(carID, carNumber, categoryID, categoryDesc, myListOfCars.Count + 1, sectorInfoList, speedTrapList, nonTrackSectorInfoList, myRand, myDatabaseSharedMem, myDbInbox, teamName, carMake, aCurrentSessionID, myUIUpdateManager, aStatsSettingsContainer, aCarColour, isCustomCategory, myUIControlID, myTrackMapDefinitionContainer, aLineStyle, myTrackInfo, isLeMans) With {.CarReportName = aReportName}
        safetyCar.UpdateBasicGraphArraySize(13 + myTemplateSectorInfoList.Count + SectorTimeInfo.GetNumberOfTopSpeedSectors(myTemplateSectorInfoList) + myTemplateSpeedTrapResultList.Count + myTemplateNonTrackSectorInfoList.Count)
        Return safetyCar
    End Function

    ''' <summary>
    ''' Searches only the active cars and returns Nothing for an inactive or unknown ID.
    ''' </summary>
    Public Function GetCarDataItemByID(aCarId As String) As CarDataItem
        For Each car As CarDataItem In myListOfCars
            If car.CarID = aCarId Then
                Return car
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches every car, so UI edits also reach inactive cars. The sentinel category string means
    ''' the category was not changed.
    ''' </summary>
    Public Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage)
        For Each car As CarDataItem In myListOfAllCars
            If car.CarID = aMessage.ItemID Then
                If aMessage.CategoryString <> "%^&*&^%" AndAlso aMessage.CategoryString <> car.CurrentCategoryID Then
                    RemoveCarFromCategory(car)
                    ' After a category change the active list is re-sorted with
                    ' myScoreboardSorter. Class positions and intervals are recomputed only when
                    ' more than one category correlation exists.
                    car.UpdateCurrentCategoryInformation(aMessage.CategoryString, aMessage.CategoryString, False)
                    AddCarToCategory(car)
                    myListOfCars.Sort(myScoreboardSorter)
                    If myCategoryCorrelationList.Count > 1 Then
                        UpdateCarClassPositionAndInterval(eGapUpdateType.Normal)
                    End If
                End If
                ' Each styling property is assigned only when it differs from the car's current
                ' value, and the method returns after the first matching car.
                If aMessage.CarColor <> car.CarColor Then
                    car.CarColor = aMessage.CarColor
                End If
                Dim lineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle = aMessage.LineStyle
                If lineStyle <> car.LineStyle Then
                    car.LineStyle = lineStyle
                End If
                If aMessage.LineWidth <> car.LineWidth Then
                    car.LineWidth = aMessage.LineWidth
                End If
                If aMessage.MarkerStyle <> car.MarkerStyle Then
                    car.MarkerStyle = aMessage.MarkerStyle
                End If
                If aMessage.MarkerSize <> car.MarkerSize Then
                    car.MarkerSize = aMessage.MarkerSize
                End If
                If aMessage.MarkerColour <> car.MarkerColour Then
                    car.MarkerColour = aMessage.MarkerColour
                End If
                Return
            End If
        Next
    End Sub

End Class
