' Serializes a report identity to JSON and builds the HTML report behind it. The full constructor
' wraps the inbox, shared memory and database interface in a container that BuildReport2 uses to
' create series and flush results. BuildReport2 runs in stages: it loads car profiles, then
' handles each report definition in turn. For each one it creates all series, flushes the database
' results, optionally writes a chapter divider, writes the elements and releases their data. It
' ends by writing the report either locally or to S3.
Imports System.Runtime.CompilerServices
Imports BrivoVik.Core.Definitions
Imports BeldeVel.Core
Imports NLog
Imports BeldeVel.Core.NETStandard.Logging
Imports Newtonsoft.Json

''' <summary>
''' With opt-in serialization, only ReportID and ReportName are written, so the database container
''' and the logger never reach the JSON.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class WebReportingProfile

    <JsonProperty>
    Public Property ReportID As String

    <JsonProperty>
    Public Property ReportName As String = "Server Generated Report"

    Private myDBContainter As ReportDatabaseClassContainer

    Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)


    ''' <summary>
    ''' Gets a fresh GUID and replaces the default name. It leaves myDBContainter as Nothing, so
    ''' BuildReport2 throws at FlushDBResults on an instance built this way.
    ''' </summary>
    Public Sub New()
        ReportID = Guid.NewGuid.ToString
        ReportName = "test serialize"
    End Sub


    Public Sub New(anInbox As SelectResultInbox, aSharedMem As DatabaseSharedMem, aDBInterface As BaseDatabaseInterface, aReportName As String, aReportID As String)
        myDBContainter = New ReportDatabaseClassContainer(anInbox, aSharedMem, aDBInterface)
        ReportID = aReportID
        ReportName = aReportName
    End Sub


    ''' <summary>
    ''' Runs in two passes per definition: every element creates its series before any element
    ''' writes. Then the definition's shared evaluators and series are dropped before the next
    ''' definition starts.
    ''' </summary>
    Public Async Function BuildReport2(anHTMLTemplateLocation As String, aCarProfileManager As BaseCarProfileManager, aListOfReportDefinitions As List(Of ReportDataDefinition), aSaveLocally As Boolean, aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode, aReportProfile As ReportProfile, aCreationID As String) As Task
        logger.Trace("Starting series construction")
        ' The software mode is stamped on every channel template before any series is created or
        ' written.
        For Each itemReportDefinition In aListOfReportDefinitions
            For Each itemChannelTemplate In itemReportDefinition.StructureDefinition.ListOfReportChannelTemplates
                itemChannelTemplate.SoftwareMode = aSoftwareMode
            Next
        Next

        Dim CarProfileList As List(Of CarProfileItem)

        If aCarProfileManager.IsAsync = True Then
            CarProfileList = Await aCarProfileManager.GetCarProfilesAsync
        Else
            CarProfileList = aCarProfileManager.GetCarProfiles
        End If

        Dim Report As New Report(ReportName, aCarProfileManager)
        Dim TOCList As New List(Of JSONReportTableOfContentsItem)
        ' Both variables start as the same top-level list. With one definition, elements write
        ' straight into it. With more, TOCList is redirected to each chapter divider's children,
        ' so entries nest under their chapter.
        Dim TOCListAll = TOCList
        For Each itemReportDefinition In aListOfReportDefinitions
            Dim allCarsStringList As New List(Of String)

            For Each itemReportChapterSelection In itemReportDefinition.ReportChapter.SelectedCategoriesAndCars
                For Each itemCarNumber In itemReportChapterSelection.ListOfCars
                    allCarsStringList.Add(itemCarNumber)
                Next
            Next
            Dim CarProfilesWithOnlyDefinedReportCars = CarProfileList.Where(Function(x) allCarsStringList.Contains(x.Number) = True).ToList 'Filters out cars based on user's UI selection
            ' A new dictionary per definition, shared by all of its elements. Because it uses a
            ' custom comparer, evaluators that compare equal can be reused within one chapter but
            ' not across chapters.
            Dim BaseFunctionEvaluatorContainerDict As New Dictionary(Of BaseFunctionEvaluatorContainer, BaseFunctionEvaluatorContainer)(New BaseFunctionEvaluatorEqualityComparer)
            For Each ItemReportElement In itemReportDefinition.StructureDefinition.ListOfElements
                'New chapter, create some new containers
                ItemReportElement.ListOfBaseEvaluators = BaseFunctionEvaluatorContainerDict
                ItemReportElement.CreateAllSeries(itemReportDefinition.ContentSelection, myDBContainter, CarProfilesWithOnlyDefinedReportCars, aCarProfileManager)
            Next
            myDBContainter.FlushDBResults()
            ' A divider is written only when there are two or more definitions.
            If aListOfReportDefinitions.Count > 1 Then
                Dim chapterDividerID As String = Globals.GetRandomID()
                Dim ChapterDivider As New ReportSectionDivider(itemReportDefinition.ReportChapter.ChapterName, chapterDividerID)
                ChapterDivider.WriteToReport(Report, aCarProfileManager, aSoftwareMode, TOCListAll)
                TOCList = ChapterDivider.TOCEntry.children
            End If

            For Each itemReportElement In itemReportDefinition.StructureDefinition.ListOfElements
                If TypeOf (itemReportElement) Is ReportTableElement Then
                    Dim itemTableElement As ReportTableElement = itemReportElement
                    ' Flattens every value set for the highlighting alias into one list. If no
                    ' values come back, the element gets an empty array.
                    Dim IDValues As List(Of String()) = itemReportDefinition.ContentSelection.GetAllValuesForAGivenAlias(itemTableElement.AliasForIDForRowHighlighting)
                    Dim IDList As New List(Of String)
                    If IDValues Is Nothing = False Then
                        For Each itemIDSet As String() In IDValues
                            For Each itemID In itemIDSet
                                IDList.Add(itemID)
                            Next
                        Next
                    End If
                    itemTableElement.IDForRowHighlighting = IDList.ToArray
                End If

                itemReportElement.WriteToReport(Report, aCarProfileManager, aSoftwareMode, TOCList)
            Next
            For Each itemReportElement In itemReportDefinition.StructureDefinition.ListOfElements
                itemReportElement.ListOfBaseEvaluators = Nothing
                itemReportElement.ListOfSeries = Nothing
            Next
        Next
        Report.SetTableOfContentsList(TOCListAll)
        ' The caller's list is emptied, so the definitions cannot be reused after this call.
        aListOfReportDefinitions.Clear()

        If aSaveLocally = True Then
            ' The local copy gets a newly generated ID rather than ReportID. The S3 path below
            ' uses ReportID and the HTML template location.
            Report.WriteHTML(ReportName, Guid.NewGuid.ToString, aReportProfile, "", {}, ReportTrackingData.eReportSource.AutoReport, aCreationID)
        Else
            Report.WriteHTMLReportToS3(ReportName, ReportID, anHTMLTemplateLocation)
        End If

    End Function

End Class
