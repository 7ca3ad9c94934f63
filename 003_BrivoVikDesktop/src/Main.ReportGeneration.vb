' Builds reports on the main form from the data that its open views and workbooks provide.
' GenerateReport asks every chart, table and best-sector scoreboard provider registered with the
' UI update manager for its JSON items, sets each to landscape and writes them into one HTML quick
' report. CreateAutoReport_Stints loads a template library from the path in the user options and
' checks each included chapter of a report profile against its report structure's session limits
' and against the cars active in the selected sessions. It then hands all chapter definitions to
' the data distribution object to render. Workbooks are told at the start that report creation has
' begun, and every early return first calls SetAllWorkbooksToReportCreationFailed to tell them it
' has ended.
Imports BrivoVik.Core
Imports BrivoVik.Formats.BrivoVik.v2
Imports DevExpress.Utils.Win.Hook
Imports BeldeVel.Core
Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.DotNetBar
Imports DevComponents.Editors
Imports CommandLine
Imports BeldeVel.StrategySimulation
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions
Imports System.ComponentModel
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.DAL
Imports BeldeVel.Core.NETStandard.UI.Broker.Enums
Imports Newtonsoft.Json
Imports System.IO
Imports BrivoVik.Core.Definitions.CarProfile
Imports BrivoVik.Core.Definitions.CarProfile.Enums
Imports BrivoVik.Core.ReportingGlobals
Imports BrivoVik.Core.Definitions.Templates

Partial Public Class Main
    Implements IUIUpdateControl, INotifyPropertyChanged

#Region "Generate Report"
    ''' <summary>
    ''' Any exception while gathering or writing is logged and shown in a message box rather than
    ''' raised, so the caller cannot tell whether a report was produced.
    ''' </summary>
    Public Sub GenerateReport(aReportTitle As String)
        Try
            ' The car profile manager is built from the project's car and session items, the
            ' category list, the connection string for the project's database engine and the
            ' track's first-lap setting, then handed to Report.
            Dim myCarProfileManagement = New DesktopCarProfileManager(myListOfCarProjectItems, myDataDistribution.CategoryList, myListOfSessionProjectItems, GetDatabaseConnectionString(myProject.DatabaseEngine), TrackAllowFirstLapAsBest())
            Dim myReport As New Report(aReportTitle, myCarProfileManagement, myDataDistribution.CurrentSessionID)

            Dim jsonChartProviderList = myDataDistribution.UIUpdateManager.GetAllIReportJsonChartProvider

            For Each aChartProvider In jsonChartProviderList
                ' Only element 0 of each returned array is examined, and its runtime type decides
                ' which Report method receives it; items of any other type are skipped.
                Dim theChartArray = aChartProvider.GetJSONChartItem
                If theChartArray IsNot Nothing Then
                    If TypeOf theChartArray(0) Is JSONLineChartItem Then
                        DirectCast(theChartArray(0), JSONLineChartItem).PageOrientation = ReportingGlobals.PageOrientation.Landscape
                        myReport.AddChart(DirectCast(theChartArray(0), JSONLineChartItem))
                    ElseIf TypeOf theChartArray(0) Is JSONStrategyOverview Then
                        DirectCast(theChartArray(0), JSONStrategyOverview).PageOrientation = ReportingGlobals.PageOrientation.Landscape
                        myReport.AddStrategyOverview(theChartArray(0))
                    ElseIf TypeOf theChartArray(0) Is JSONTrackMap Then
                        Dim t = theChartArray(0)
                        DirectCast(t, JSONTrackMap).PageOrientation = ReportingGlobals.PageOrientation.Landscape
                        myReport.AddTrackMap(t)
                    End If
                End If
            Next

            ' Unlike charts, every non-null item in each table array is added, so one provider can
            ' contribute several tables.
            Dim jsonTableProviderList = myDataDistribution.UIUpdateManager.GetAllIReportJsonTableProvider
            For Each aTableProvider In jsonTableProviderList
                Dim myTableItemArray = aTableProvider.GetJSONTableItem()
                If myTableItemArray IsNot Nothing Then
                    For Each aTableItem In myTableItemArray
                        If aTableItem IsNot Nothing Then
                            aTableItem.PageOrientation = ReportingGlobals.PageOrientation.Landscape
                            myReport.AddTable(aTableItem)
                        End If
                    Next
                End If
            Next

            ' Each provider contributes at most one scoreboard.
            Dim bestSectorScoreboardProviderList = myDataDistribution.UIUpdateManager.GetAllIBestSectorScoreboardProvider
            For Each aBestSectorScoreboardProvider In bestSectorScoreboardProviderList
                Dim bestSectorScoreboard = aBestSectorScoreboardProvider.GetJSONBestSectorScoreboard
                If bestSectorScoreboard IsNot Nothing Then
                    bestSectorScoreboard.PageOrientation = ReportingGlobals.PageOrientation.Landscape
                    myReport.AddBestSectorScoreboard(bestSectorScoreboard)
                End If
            Next

            ' A new GUID string is passed on every call, and the remaining arguments are left
            ' empty or Nothing.
            myReport.WriteHTML(aReportTitle, Guid.NewGuid.ToString, Nothing, "", {}, Nothing, Nothing)
        Catch ex As Exception
            ' The full exception goes to the log, while the user sees only a generic message.
            logger.Error(ex, "{7444351A-BAAE-4F9C-B2A0-9A3E3801D796}", "Error creating a Quick report.")
            MessageBox.Show("There was an error creating the quick report.", "Error creating report", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

#Region "New Reporting Stuff"

    ''' <summary>
    ''' Succeeds only after every chapter with IncludeInReport set passes validation; the first
    ''' chapter that fails aborts the whole report and returns a message with Successful False.
    ''' </summary>
    Public Function CreateAutoReport_Stints(aProfile As ReportProfile) As ReportCreationReturnMessage


        ' Workbooks are notified before any check runs, so each early return below must call
        ' SetAllWorkbooksToReportCreationFailed to end that state.
        For Each aWorkbook In myListOfWorkbooks
            aWorkbook.HandleReportCreationStart()
        Next

        Dim aReportName = aProfile.ReportTitle
        Dim aReportDirectoryName = $"{Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)}\BrivoVik\Reporting\{aReportName}"
        Dim myReportDataDefinitionList As New List(Of ReportDataDefinition)
        Dim aUIInterface As New BrivoVikReportUIInterface

        Dim myCarProfileManagement = New DesktopCarProfileManager(myListOfCarProjectItems, myDataDistribution.CategoryList, myListOfSessionProjectItems, GetDatabaseConnectionString(myProject.DatabaseEngine), TrackAllowFirstLapAsBest())

        Dim aTemplateLib As TemplateLibrary
        Try
            ' A missing or unreadable file, or text that cannot be deserialized, lands in the
            ' catch and returns the template error message.
            aTemplateLib = JsonConvert.DeserializeObject(Of TemplateLibrary)(File.ReadAllText(UserOptions.GetInstance.ReportTemplateLibraryPath))
        Catch ex As Exception
            SetAllWorkbooksToReportCreationFailed()
            Return New ReportCreationReturnMessage With {
                    .Successful = False,
                    .MessageToUser = "Error loading the report template.  If you have not selected a custom template please contact support.  If you have selected a custom template, please ensure you have selected the correct file."
                }
        End Try


        For Each aChapter In aProfile.ListOfChapters
            If aChapter.IncludeInReport = True Then
                ' GetReportStructureByID returns Nothing when no loaded structure has this ID,
                ' which leads to the error branch further down.
                Dim myReportStructure = GetReportStructureByID(aChapter.ReportStructureID)
                If myReportStructure IsNot Nothing Then
                    ' Session limits apply only when the maximum is above zero. For example, with a
                    ' maximum of 3 and a minimum of 1, selecting 4 sessions fails as too many.
                    If myReportStructure.MaximumNumberOfSessions > 0 Then
                        ' The minimum is tested only when the maximum passes, and only inside this
                        ' block, so a maximum of zero or less disables the minimum too.
                        If aChapter.NumberOfSelectedSessions > myReportStructure.MaximumNumberOfSessions Then
                            SetAllWorkbooksToReportCreationFailed()
                            ' This branch only picks the singular or plural wording; a maximum of
                            ' 1 gives "Only 1 session can be included".
                            If myReportStructure.MaximumNumberOfSessions = 1 Then
                                Return New ReportCreationReturnMessage With {
                                    .Successful = False,
                                    .MessageToUser = aChapter.ChapterName & " has too many sessions included.  Only " & myReportStructure.MaximumNumberOfSessions & " session can be included for the selected structure."
                                }
                            Else
                                Return New ReportCreationReturnMessage With {
                                    .Successful = False,
                                    .MessageToUser = aChapter.ChapterName & " has too many sessions included.  Only " & myReportStructure.MaximumNumberOfSessions & " sessions can be included for the selected structure."
                                }
                            End If
                        ElseIf aChapter.NumberOfSelectedSessions < myReportStructure.MinimumNumberOfSessions Then
                            SetAllWorkbooksToReportCreationFailed()
                            ' The same wording choice as above, made for the minimum.
                            If myReportStructure.MinimumNumberOfSessions = 1 Then
                                Return New ReportCreationReturnMessage With {
                                    .Successful = False,
                                    .MessageToUser = aChapter.ChapterName & " has too few sessions included.  At least " & myReportStructure.MinimumNumberOfSessions & " session must be included for the selected structure."
                                }
                            Else
                                Return New ReportCreationReturnMessage With {
                                    .Successful = False,
                                    .MessageToUser = aChapter.ChapterName & " has too few sessions included.  At least " & myReportStructure.MinimumNumberOfSessions & " sessions must be included for the selected structure."
                                }
                            End If
                        End If
                    End If
                Else
                    SetAllWorkbooksToReportCreationFailed()
                    Return New ReportCreationReturnMessage With {
                        .Successful = False,
                        .MessageToUser = "There was an error loading the report structure for " & aChapter.ChapterName & " please ensure, the file is correct.  If this problem persists, please contact support."
                    }
                End If

                Dim myIncludedCategoryIDs As New List(Of String)
                Dim myIncludedCarCodes As New List(Of String)

                ' Car codes from all category nodes are merged into one list, which can hold
                ' duplicates until the intersection below.
                For Each aCatCarNode In aChapter.SelectedCategoriesAndCars
                    myIncludedCategoryIDs.Add(aCatCarNode.CategoryID)
                    For Each aCar In aCatCarNode.ListOfCars
                        myIncludedCarCodes.Add(aCar)
                    Next
                Next


                Dim aListOfSessionsToCheck As List(Of String) = New List(Of String)
                For Each aSessionItem In aChapter.Sessions
                    If aSessionItem.IsSelected Then
                        ' For each selected session, the car codes active in it are collected;
                        ' despite its name, the list holds car codes, not sessions.
                        aListOfSessionsToCheck.AddRange(myCarProfileManagement.GetAllActiveCarsForSession(aSessionItem.SessionID.ToString))
                    End If
                Next
                ' Cars active in several sessions appear once. For example, sessions with cars
                ' {A,B} and {B,C} give {A,B,C}.
                aListOfSessionsToCheck = aListOfSessionsToCheck.Distinct.ToList

                ' Intersect keeps only the cars that are both chosen and active, without
                ' duplicates and in active-list order. For example, chosen {D,B} against active
                ' {A,B,C} gives {B}.
                myIncludedCarCodes = aListOfSessionsToCheck.Intersect(myIncludedCarCodes).ToList

                ' A chapter with no remaining cars fails the whole report instead of being
                ' dropped.
                If myIncludedCarCodes.Count = 0 Then
                    SetAllWorkbooksToReportCreationFailed()
                    Return New ReportCreationReturnMessage With {
                        .Successful = False,
                        .MessageToUser = aChapter.ChapterName & " does not have any cars that were active in the session selected.  Please select some cars, or do not include the chapter in this report."
                    }
                End If

                ' Focus cars not active in any selected session are dropped silently; an empty
                ' result does not fail the chapter.
                Dim myIncludedFocusCars = aListOfSessionsToCheck.Intersect(aChapter.FocusCars).ToList

                ' The whole Sessions collection is passed here, including unselected items, along
                ' with the filtered category, car and focus-car lists.
                Dim myReportUIInterface = Me.BuildReportUIInterface(aChapter.Sessions, myIncludedCategoryIDs, myIncludedCarCodes, myIncludedFocusCars, myCarProfileManagement)
                ' The structure is always non-null at this point, because the Nothing case
                ' returned above.
                If myReportStructure IsNot Nothing Then
                    ' A clone of the structure is passed rather than the instance held in the file
                    ' manager's list.
                    Dim myReportDefinition As New ReportDefinition(aTemplateLib, myReportStructure.Clone)
                    ' A False result means the structure could not be linked to the loaded
                    ' template library, and it is reported as a template error for this chapter.
                    If myReportDefinition.InitializeReferences = False Then
                        SetAllWorkbooksToReportCreationFailed()
                        Return New ReportCreationReturnMessage With {
                            .Successful = False,
                            .MessageToUser = "There was an error loading the template for " & aChapter.ChapterName & ".  If you have not selected a custom template please contact support.  If you have selected a custom template, please ensure you have selected the correct file."
                        }
                    End If
                    Dim aReportData As New ReportDataDefinition(myReportDefinition, myReportUIInterface, aChapter)
                    myReportDataDefinitionList.Add(aReportData)
                End If
            End If
        Next

        ' All chapter definitions are passed in profile order in one call.
        myDataDistribution.CreateReport_Local2(aReportName, myCarProfileManagement, aProfile, myReportDataDefinitionList, Nothing)

        Return New ReportCreationReturnMessage With {
            .Successful = True
        }
    End Function

    ''' <summary>
    ''' Calls HandleReportCreationFinished, the counterpart of HandleReportCreationStart, on each
    ''' workbook; there is no separate failure notification.
    ''' </summary>
    Private Sub SetAllWorkbooksToReportCreationFailed()
        For Each aWorkbook In myListOfWorkbooks
            aWorkbook.HandleReportCreationFinished()
        Next
    End Sub

    ''' <summary>
    ''' A linear search that returns the first structure whose StructureID equals the given ID, or
    ''' Nothing if none matches.
    ''' </summary>
    Private Function GetReportStructureByID(ByVal anID As Guid) As ReportStructure
        For Each aStructure In myReportStructureFileManager.ListOfReportStructures
            If aStructure.StructureID = anID Then Return aStructure
        Next
        Return Nothing
    End Function

#End Region

End Class
