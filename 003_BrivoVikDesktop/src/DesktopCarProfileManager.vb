' Answers car, driver, category and session profile queries for the desktop application from
' project lists handed in at construction, and answers session activity queries from a database.
' Profile lookups scan the lists in order and copy fields into new profile items, turning driver,
' category and session colours into HTML colour strings. Session IDs arrive as text and are parsed
' as GUIDs before any matching or querying. An unparseable ID gives Nothing for a profile lookup
' or an empty list for an activity query. The lists are held by reference, so edits made to them
' elsewhere show up in later lookups.
Imports BrivoVik.ProjectFramework
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.BrivoVikCoreGlobals
Imports BeldeVel.Core.WinForms.Helpers
Imports BrivoVik.ProjectFramework.Definitions.SessionEngineOptions
Imports BrivoVik.Core.Definitions
Imports BeldeVel.Core.Values
Imports BrivoVik.Core.InputDevices
Imports System.ComponentModel
Public Class DesktopCarProfileManager
    Inherits BaseCarProfileManager

    ''' <summary>
    ''' Every car, driver and class lookup below walks this list in order, so the first matching
    ''' item wins.
    ''' </summary>
    Private myListOfCarProjectItems As List(Of CarProjectItem)
    Private myListOfCategories As ComponentModel.BindingList(Of CategoryCorrelationItem)
    Private myListOfSessionProjectItems As BindingList(Of SessionProjectItem)

    ''' <summary>
    ''' Used only by the two session activity queries, which pass it straight to SessionInformation.
    ''' </summary>
    Private myDatabaseConnectionString As String

    Public Sub New(aListOfCarProjectItems As List(Of CarProjectItem), aListOfCategories As ComponentModel.BindingList(Of CategoryCorrelationItem), aListOfSessionProjectItems As BindingList(Of SessionProjectItem), aDatabaseConnectionString As String, aAllowFirstLapAsBest As Boolean)
        ' The base receives the developer mode, the minimum race stint lap count from application
        ' settings, and the first-lap flag unchanged.
        MyBase.New(eSoftwareMode.DEVELOPER, My.Settings.MinimumNumberOfLapsInRaceStint, aAllowFirstLapAsBest)
        myListOfCarProjectItems = aListOfCarProjectItems

        myListOfCategories = aListOfCategories
        myListOfSessionProjectItems = aListOfSessionProjectItems

        ' Marks this manager as synchronous, and GetCarProfilesAsync matches that by returning an
        ' already completed task.
        IsAsync = False

        myDatabaseConnectionString = aDatabaseConnectionString

    End Sub


    ''' <summary>
    ''' The project lists are in memory, so the profiles are ready at once.
    ''' </summary>
    Public Overrides Function GetCarProfilesAsync() As Task(Of List(Of CarProfileItem))
        Return Task.FromResult(GetCarProfiles())
    End Function

    Public Overrides Function GetCarProfiles() As System.Collections.Generic.List(Of CarProfileItem)
        Dim lListOfCarProfiles As New List(Of CarProfileItem)
        For Each lCarProjectitem In myListOfCarProjectItems
            ' Each car item maps to a fresh profile with its colour, names, image and line and
            ' marker styling, so an empty car list gives an empty result.
            Dim lCarProfileItem As New CarProfileItem(lCarProjectitem.CarID, lCarProjectitem.CurrentCategoryID, lCarProjectitem.CarColor, lCarProjectitem.CarReportName, lCarProjectitem.CarMake, lCarProjectitem.TeamName, lCarProjectitem.CarImage, lCarProjectitem.LineStyle, lCarProjectitem.LineWidth, lCarProjectitem.MarkerColour, lCarProjectitem.MarkerStyle, lCarProjectitem.MarkerSize)
            lListOfCarProfiles.Add(lCarProfileItem)
        Next
        Return lListOfCarProfiles
    End Function

    Public Overrides Function GetAllCarsForClass(aClassID As String) As System.Collections.Generic.List(Of String)
        Dim lListOfClasses As New List(Of String)
        For Each lCarProjectItem In myListOfCarProjectItems
            ' Matching is on the car's current category, so a car whose category has changed is
            ' counted in its new class on the next call.
            If lCarProjectItem.CurrentCategoryID = aClassID Then
                lListOfClasses.Add(lCarProjectItem.CarID)
            End If
        Next
        Return lListOfClasses
    End Function

    Public Overrides Function GetClassForCar(aCarID As String) As String
        For Each lCarProjectItem In myListOfCarProjectItems
            If lCarProjectItem.CarID = aCarID Then
                Return lCarProjectItem.CurrentCategoryID
            End If
        Next
        ' An unknown car ID gives an empty string rather than Nothing.
        Return ""
    End Function

    Public Overrides Function GetCarForDriver(aDriverID As String) As String
        For Each lCarProjectItem In myListOfCarProjectItems
            ' Searches every car's driver list, so if a driver ID appears under two cars, the car
            ' earlier in the list is returned.
            For Each lDriverProjectItem In lCarProjectItem.ListOfDrivers
                If lDriverProjectItem.ID = aDriverID Then
                    Return lCarProjectItem.CarID
                End If
            Next
        Next
        Return ""
    End Function

    Public Overrides Function GetCarProfile(aCarID As String) As CarProfileItem
        For Each lCarProjectItem In myListOfCarProjectItems
            If lCarProjectItem.CarID = aCarID Then
                Dim lCarProfileItem As New CarProfileItem(lCarProjectItem.CarID, lCarProjectItem.CurrentCategoryID, lCarProjectItem.CarColor, lCarProjectItem.CarReportName, lCarProjectItem.CarMake, lCarProjectItem.TeamName, lCarProjectItem.CarImage, lCarProjectItem.LineStyle, lCarProjectItem.LineWidth, lCarProjectItem.MarkerColour, lCarProjectItem.MarkerStyle, lCarProjectItem.MarkerSize)
                Return lCarProfileItem
            End If
        Next
        ' An unknown car ID gives Nothing, so callers must check before using the profile.
        Return Nothing
    End Function

    Public Overrides Function GetDriverByID(aDriverID As String) As DriverProfileItem
        For Each lCarProjectItem In myListOfCarProjectItems
            For Each lDriverProjectItem In lCarProjectItem.ListOfDrivers
                If lDriverProjectItem.ID = aDriverID Then
                    ' Line and marker colours become HTML colour strings, and CarID is taken from
                    ' the car whose list held the driver.
                    Return New DriverProfileItem With {.ID = lDriverProjectItem.ID, .CarID = lCarProjectItem.CarID, .ReportName = lDriverProjectItem.ReportName, .LineColour = ColorFunctionsWinForms.GetHTMLOfColour(lDriverProjectItem.LineColour), .LineStyle = lDriverProjectItem.LineStyle, .LineWidth = lDriverProjectItem.LineWidth, .MarkerColour = colorfunctionswinforms.GetHTMLOfColour(lDriverProjectItem.MarkerColour), .MarkerStyle = lDriverProjectItem.MarkerStyle, .MarkerSize = lDriverProjectItem.MarkerSize}
                End If
            Next
        Next
        Return Nothing
    End Function

    Public Overrides Function GetAllDriversForCar(aCarID As String) As System.Collections.Generic.List(Of String)
        For Each lCarProjectItem In myListOfCarProjectItems
            If lCarProjectItem.CarID = aCarID Then
                Dim lListOfDrivers As New List(Of String)
                For Each lDriver In lCarProjectItem.ListOfDrivers
                    lListOfDrivers.Add(lDriver.ID)
                Next
                Return lListOfDrivers
            End If
        Next
        ' An unknown car gives Nothing, while a known car with no drivers gives an empty list, so
        ' callers must handle both outcomes.
        Return Nothing
    End Function

    Public Overrides Function GetCategoryByID(aCategoryID As String) As CategoryProfileItem
        For Each lCategoryCorrelationItem In myListOfCategories
            If lCategoryCorrelationItem.CategoryID = aCategoryID Then
                ' Only the ID and the class colour, as an HTML string, are copied into the
                ' profile.
                Return New CategoryProfileItem With {.CategoryID = lCategoryCorrelationItem.CategoryID, .CategoryColour = ColorFunctionsWinForms.GetHTMLOfColour(lCategoryCorrelationItem.ClassColor)}
            End If
        Next
        Return Nothing
    End Function

    Public Overrides Function GetSessionByID(aSessionID As String) As SessionProfileItem

        Dim lGuid As Guid
        ' Session IDs are stored as GUIDs, so text that is not a valid GUID can never match and
        ' returns Nothing early.
        If Guid.TryParse(aSessionID, lGuid) = False Then
            Return Nothing
        End If

        For Each lSessionProjectItem In myListOfSessionProjectItems
            If lSessionProjectItem.SessionID = lGuid Then
                Return New SessionProfileItem With {.ReportName = lSessionProjectItem.ReportName, .ID = lSessionProjectItem.SessionID, .StartTime = lSessionProjectItem.SessionStartTime, .LineColour = ColorFunctionsWinForms.GetHTMLOfColour(lSessionProjectItem.LineColour), .LineStyle = lSessionProjectItem.LineStyle, .LineWidth = lSessionProjectItem.LineWidth, .MarkerColour = colorfunctionswinforms.GetHTMLOfColour(lSessionProjectItem.MarkerColour), .MarkerStyle = lSessionProjectItem.MarkerStyle, .MarkerSize = lSessionProjectItem.MarkerSize}
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns all drivers that have done anything in a particular car in a particular session
    ''' </summary>
    Public Overrides Function GettAllActiveDriversForCarForSession(aSessionID As String, aCarID As String) As List(Of String)
        Dim lGuid As Guid
        If Guid.TryParse(aSessionID, lGuid) = False Then
            Return New List(Of String)
        End If

        Dim lListOfDrivers As List(Of String)

        ' Unlike the profile lookups, driver activity comes from the database for this session and
        ' car rather than from the in-memory lists.
        lListOfDrivers = SessionInformation.GetListOfDriversActiveInCarInSession(myDatabaseConnectionString, lGuid, aCarID)

        Return lListOfDrivers
    End Function

    Public Overrides Function GetAllActiveCarsForSession(aSessionID As String) As List(Of String)
        Dim lGuid As Guid
        If Guid.TryParse(aSessionID, lGuid) = False Then
            Return New List(Of String)
        End If

        Dim lListOfCarDriverItems As List(Of CarDriverActivateItem)
        lListOfCarDriverItems = SessionInformation.GetListOfCarsActiveInSession(myDatabaseConnectionString, lGuid)
        Dim lListofCars As List(Of String) = New List(Of String)
        ' Only the car ID of each activity row is kept.
        For Each lCarDriverItem In lListOfCarDriverItems
            lListofCars.Add(lCarDriverItem.CarID)
        Next
        Return lListofCars
    End Function
End Class
