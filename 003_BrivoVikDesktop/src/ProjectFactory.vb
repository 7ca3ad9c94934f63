' Supplies the project framework with everything that differs per project object type: how each
' type is created, its file extension, image, icon, parent folder and context menu, and which
' worksheet control shows it. The constructor builds the shared context menus first, then
' registers worksheet control creators, then wraps the built-in types, organizational nodes and
' folders in one ProjectObjectManager. Plug-ins extend this later through AddIProjectObjectManager
' and AddIWorksheetControlManager. The lookup methods key a dictionary by exact Type, and a
' missing entry leads to Nothing, a parameterless constructor or a NullReferenceException,
' depending on the method. CreateBaseTreeStructure and FinishProjectLoad lay out and style the
' tree named Tree1 from the registered managers, and UpgradeProjectFromV1toV2 rewrites older trees
' to carry the same node and folder Ids.
Imports System.Reflection
Imports System.ComponentModel
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports BrivoVik.Core
Imports BrivoVik.Core.DAL.Abstract.Definitions
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.ProjectFramework
Imports BrivoVik.Core.Model.Data
Imports BrivoVik.StrategySimulation.Planner
Imports BeldeVel.ProjectFramework.Definitions
Imports System.IO
Imports Newtonsoft.Json
Imports BeldeVel.Core.NETStandard.Logging
Imports NLog
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Graphing.LapNumericTagGraph

''' <summary>
''' One instance is tied to one Main, whose handlers, data distribution and plug-in list are reached
''' through myMain by the creators, worksheet getters and menu handlers registered here.
''' </summary>
Public Class ProjectFactory
    Implements IProjectFactory

    ''' <summary>
    ''' Set once in the constructor. The lambdas registered below read it when they run, not when
    ''' they are registered, so they see Main's state at that moment.
    ''' </summary>
    Private myMain As Main

    ''' <summary>
    ''' Keyed by the exact runtime Type of a project object. A subclass does not match its base
    ''' type's entry, because lookups use GetType or the given Type directly. This dictionary is
    ''' filled only through AddIProjectObjectManager.
    ''' </summary>
    Private myDictionaryOfProjectObjectProperties As New Dictionary(Of Type, IProjectObjectProperties)

    ''' <summary>
    ''' Holds worksheet control creators keyed by control Type. It is seeded with three built-in
    ''' entries by RegisterBuiltInProjectObjectProperties and extended by
    ''' AddIWorksheetControlManager.
    ''' </summary>
    Private myDictionaryOfWorksheetControlProperties As New Dictionary(Of Type, IWorksheetControlProperties)

    ''' <summary>
    ''' Keeps registration order, and CreateBaseTreeStructure adds each manager's nodes and folders
    ''' in that order.
    ''' </summary>
    Private myListOfIProjectObjectManager As New List(Of Definitions.PlugInFramework.IProjectObjectManager)
#Region "Context Menus"
    ''' <summary>
    ''' Each menu is built once by InitializeContextMenus and then shared, so every tree node of a
    ''' given kind gets the same ContextMenuStrip instance.
    ''' </summary>
    Private myBasicFolderContextMenu As ContextMenuStrip
    Private myProjectItemRootNodeContextMenu As ContextMenuStrip
    Private myTrackProjectItemContextMenu As ContextMenuStrip
    Private myScoreboardContextMenu As ContextMenuStrip
    Private myTyreManufacturerContextMenu As ContextMenuStrip
    Private myChampionshipContextMenu As ContextMenuStrip
    Private myCategoryContextMenu As ContextMenuStrip
    Private myCarContextMenu As ContextMenuStrip
    Private mySessionContextMenu As ContextMenuStrip
    Private myReportProfilesContextMenu As ContextMenuStrip
    Private myCarFilterContextMenu As ContextMenuStrip
    Private myGraphContextMenu As ContextMenuStrip
    Private myLiveExcelExportProfileContextMenu As ContextMenuStrip
    ''' <summary>
    ''' Holds the strip from BuildLayoutContextMenu. It is the context menu registered for
    ''' LayoutProjectObject.
    ''' </summary>
    Private myLayoutProjectItem As ContextMenuStrip
#End Region

    ''' <summary>
    ''' Order matters here. GetDefaultProjectObjectPropertiesCollection passes the current
    ''' references in the context menu fields, so the menus must already exist. A menu built after
    ''' that call would leave the matching entries holding Nothing.
    ''' </summary>
    Public Sub New(aMain As Main)
        myMain = aMain

        'Let's initialize the context menus
        InitializeContextMenus()

        'Register all built in project object properties.
        RegisterBuiltInProjectObjectProperties()

        ' The third argument is Nothing, so this manager supplies only organizational nodes,
        ' folders and object properties. AddIProjectObjectManager both copies its properties into
        ' the dictionary and queues its tree layout for CreateBaseTreeStructure.
        Dim lManager As New Definitions.PlugInFramework.ProjectObjectManager(GetDefaultOrganizationalNodes(), GetDefaultProjectFolders(), Nothing, GetDefaultProjectObjectPropertiesCollection())
        AddIProjectObjectManager(lManager)
    End Sub

    ''' <summary>
    ''' Each creator is a lambda that runs on every GetNewWorksheetControl call. Plug-in state is
    ''' therefore read when a control is created, not at startup.
    ''' </summary>
    Private Sub RegisterBuiltInProjectObjectProperties()
        ' Every request gets a new StrategyOverviewWorksheetControl from its parameterless
        ' constructor.
        myDictionaryOfWorksheetControlProperties.Add(GetType(StrategyOverviewWorksheetControl), New WorksheetControlProperties(Function() New StrategyOverviewWorksheetControl))

        myDictionaryOfWorksheetControlProperties.Add(GetType(LapNumericTagGraphControl), New WorksheetControlProperties(
                                                         Function()
                                                             ' A new definitions list is built on each call, so
                                                             ' two graph controls never share one list.
                                                             Dim lDefinitions As New List(Of LapNumericTagItemDefinition)

                                                             ' The built-in tags from the global list always come
                                                             ' first, ahead of any plug-in definitions.
                                                             For Each lInfo In Core.Globals.LAP_NUMERIC_TAG_INFOS
                                                                 lDefinitions.Add(New LapNumericTagItemDefinition(lInfo.ID, lInfo.Name))
                                                             Next

                                                             For Each lPlugIn As PlugInInformation In myMain.DictionaryOfKnownPlugins.Values
                                                                 ' A known plug-in entry can have no loaded Plugin
                                                                 ' object. Both the null check and Enabled must pass
                                                                 ' before its definitions are read, so a plug-in
                                                                 ' enabled after startup is included in the next
                                                                 ' graph created.
                                                                 If lPlugIn.Plugin IsNot Nothing _
                                                                     AndAlso lPlugIn.Enabled Then

                                                                     ' A Nothing list is skipped rather than passed to
                                                                     ' AddRange, which throws ArgumentNullException for
                                                                     ' Nothing.
                                                                     If lPlugIn.Plugin.LapNumericTagsDefinitions IsNot Nothing Then
                                                                         lDefinitions.AddRange(lPlugIn.Plugin.LapNumericTagsDefinitions)
                                                                     End If
                                                                 End If
                                                             Next

                                                             Return New LapNumericTagGraphControl(lDefinitions)
                                                         End Function
                                                     ))

        ' Delegates to Main instead of constructing the planner control here.
        myDictionaryOfWorksheetControlProperties.Add(GetType(StrategyPlannerWorksheetControl), New WorksheetControlProperties(Function() myMain.GetStrategyPlanner()))

    End Sub

    ''' <summary>
    ''' A Nothing manager is ignored without error. The manager is stored before its properties are
    ''' copied, so a Type that is already registered makes Dictionary.Add throw ArgumentException.
    ''' By then the manager is in the list, and any earlier pairs from the same collection are in
    ''' the dictionary.
    ''' </summary>
    Public Sub AddIProjectObjectManager(aProjectObjectManager As Definitions.PlugInFramework.IProjectObjectManager)
        If aProjectObjectManager Is Nothing Then
            Exit Sub
        End If

        myListOfIProjectObjectManager.Add(aProjectObjectManager)

        'Add the project object properties
        Dim lProjectObjectPropertiesDefinitions = aProjectObjectManager.GetProjectObjectPropertiesCollection
        ' A manager may return Nothing here and still contribute organizational nodes and folders
        ' to the tree.
        If lProjectObjectPropertiesDefinitions IsNot Nothing Then

            For Each kvp In lProjectObjectPropertiesDefinitions
                myDictionaryOfProjectObjectProperties.Add(kvp.Key, kvp.Value)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Same shape as AddIProjectObjectManager, but the manager itself is not kept; only its
    ''' creators are merged. A plug-in that registers a control Type already present, such as one of
    ''' the three built-ins, makes Add throw ArgumentException.
    ''' </summary>
    Public Sub AddIWorksheetControlManager(aWorksheetControlManager As Definitions.PlugInFramework.IWorksheetControlManager) Implements IProjectFactory.AddIWorksheetControlManager
        If aWorksheetControlManager Is Nothing Then
            Exit Sub
        End If

        Dim lProjectObjectPropertiesDefinitions = aWorksheetControlManager.GetWorksheetControlPropertiesCollection
        If lProjectObjectPropertiesDefinitions IsNot Nothing Then

            For Each kvp In lProjectObjectPropertiesDefinitions
                myDictionaryOfWorksheetControlProperties.Add(kvp.Key, kvp.Value)
            Next

        End If
    End Sub

    'NOTE:  IF MORE THAN THIS IS TO BE DONE WITHIN THE NEW PROJECT OBJECT, PLEASE ENSURE THAT THAT OPERATION IS DONE IN THE IProjectObject.Initialize() Sub.
    Private Function GetDefaultProjectObjectPropertiesCollection() As List(Of KeyValuePair(Of Type, IProjectObjectProperties))
        ' Builds a list of pairs, not a dictionary, so a repeated Type here is only rejected when
        ' AddIProjectObjectManager copies the pairs into myDictionaryOfProjectObjectProperties.
        Dim lReturnValue As New List(Of KeyValuePair(Of Type, IProjectObjectProperties))

        ' Created once per call and captured by the live export creator below. That creator logs
        ' through it whenever it catches a NotImplementedException.
        Dim lLogger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

#Region "Add Project Object Properties"
        ' Each entry supplies the file extension, small image, icon, creator, context menu,
        ' worksheet getter and parent folder ID that the Get methods below return for that exact
        ' type. CarConfig matches the Id of the Car Configuration folder in
        ' GetDefaultProjectFolders.
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(CarProjectItem), New ProjectObjectProperties(".car", My.Resources.Resources.Car_16x16, My.Resources.Resources.CarIcon,
                                                                   Function()
                                                                       ' A new car is built from Main's data distribution
                                                                       ' and control ID. Main is subscribed to its category
                                                                       ' changes before the car is returned, so every car
                                                                       ' made through CreateNewObject reports category
                                                                       ' changes to Main.
                                                                       Dim lCar As New CarProjectItem(myMain.DataDistribution.UIUpdateManager, myMain.DataDistribution.DbInbox, myMain.ControlID)
                                                                       AddHandler lCar.CurrentCategoryChanged, AddressOf myMain.HandleCarProjectItemCurrentCategoryChanged
                                                                       Return lCar
                                                                   End Function,
                                                                   myCarContextMenu,
                             Function(x As BeldeVel.ProjectFramework.Definitions.IProjectObject)
                                 ' Opening a car shows a new CarScoreboard3 built from its CarID,
                                 ' not the car item itself. The cast holds when called through
                                 ' GetWorksheetControlForProjectObject, because that lookup keys
                                 ' on the object's exact type.
                                 Return New CarScoreboard3(DirectCast(x, CarProjectItem).CarID)
                             End Function, "CarConfig")))

        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(CategoryProjectItem), New ProjectObjectProperties(".cat", My.Resources.Resources.Category_16x16, My.Resources.Resources.CategoryIcon,
                                                                   Function() New CategoryProjectItem(myMain.UIUpdateManager), myCategoryContextMenu,
                             Function(x As BeldeVel.ProjectFramework.Definitions.IProjectObject)
                                 ' Categories are shown in a generic control from Main, labelled
                                 ' with the object's name and the category icon.
                                 Return myMain.HandleCreateGenericControl(x, x.Name, My.Resources.Resources.CategoryIcon)
                             End Function, "CategoryConfig")))
        ' Has no worksheet getter, so GetWorksheetControlForProjectObject returns the championship
        ' object itself cast to IWorksheetControl.
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(ChampionshipProjectItem), New ProjectObjectProperties(".cha", My.Resources.Resources.Championship_16, My.Resources.Resources.Championship_161,
                                                                   Function() New ChampionshipProjectItem, myChampionshipContextMenu,
                             Nothing, "ChampConfig")))
        ' Each new session is given Main's database shared memory. Opening one wraps it in a
        ' SessionProjectItemUI.
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(SessionProjectItem), New ProjectObjectProperties(".ses", My.Resources.Resources.Flag_16, My.Resources.Resources.Flag,
                                                                   Function() New SessionProjectItem(myMain.DataDistribution.DatabaseSharedMem), mySessionContextMenu,
                             Function(x As BeldeVel.ProjectFramework.Definitions.IProjectObject)
                                 Return New SessionProjectItemUI(DirectCast(x, SessionProjectItem))
                             End Function, "Sessions")))
        ' Takes the same generic control path as categories, but with the tyre manufacturer image.
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(TyreManufacturerItem), New ProjectObjectProperties(".tyr", My.Resources.Resources.TyreManufacturer_16x16,
                                                                         My.Resources.Resources.TyreManufacturer,
                                                                   Function() New TyreManufacturerItem(myMain.UIUpdateManager), myTyreManufacturerContextMenu,
                                                                       Function(x As BeldeVel.ProjectFramework.Definitions.IProjectObject)
                                                                           Return myMain.HandleCreateGenericControl(x, x.Name, My.Resources.Resources.TyreManufacturer)
                                                                       End Function, "TyreManu")))
        ' A new track item starts from Main's timing line list. With no getter, the track item
        ' itself is cast and shown as the worksheet control.
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(TrackProjectItem), New ProjectObjectProperties(".tra", My.Resources.Resources.TrackInformation_16,
                                                                   My.Resources.Resources.TrackInformationIcon,
                                                                   Function() New TrackProjectItem(myMain.DataDistribution.GetTrackInfoTimingLineList, False), myTrackProjectItemContextMenu,
                                                                   Nothing, "TrackProjItems")))
        ' Layouts have no icon and no creator. CreateNewObject therefore falls back to
        ' Activator.CreateInstance and needs a parameterless constructor, and GetIconForObject
        ' returns Nothing for this type.
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(LayoutProjectObject), New ProjectObjectProperties(".lay", My.Resources.Resources.Layout_16x16, Nothing,
                                                                   Nothing, myLayoutProjectItem, Function(x As BeldeVel.ProjectFramework.Definitions.IProjectObject)
                                                                                                     ' Opening a layout loads it through Main and returns
                                                                                                     ' Nothing, so the caller receives no worksheet
                                                                                                     ' control to show.
                                                                                                     myMain.LoadLayout(x)
                                                                                                     Return Nothing
                                                                                                 End Function, "LayoutRootNode")))
        ' The creator asks Main for the control instead of constructing it. With no getter, that
        ' control is itself shown as the worksheet control.
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(ReportProfileControl), New ProjectObjectProperties(".rep", My.Resources.Resources.ReportProfile_16,
                                                                   My.Resources.Resources.ReportProfile,
                             Function() myMain.GetReportProfileControl(), myReportProfilesContextMenu,
                                                                   Nothing, "ReportProfiles")))
        ' Filter objects are both created and opened through Main. Whatever LoadFilterObject
        ' returns is the control that gets shown.
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(Filtering.FilterObject), New ProjectObjectProperties(".fil", My.Resources.Resources.FilterCars_16x16,
                                                                   My.Resources.Resources.CarFilterIcon,
                                                                   Function() myMain.GetNewFilterObject(), myCarFilterContextMenu,
                             Function(x As BeldeVel.ProjectFramework.Definitions.IProjectObject)
                                 Return myMain.LoadFilterObject(x)
                             End Function, "CarFilters")))
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(LiveExcelExportProfile), New ProjectObjectProperties(".lep", My.Resources.Resources.Excel_16, My.Resources.Resources.Excel,
                                                                   Function()
                                                                       ' Starts from the same built-in tag list that seeds
                                                                       ' the graph control's definitions.
                                                                       Dim lDefinitions As New List(Of LapNumericTagItemDefinition)
                                                                       For Each lInfo In Core.Globals.LAP_NUMERIC_TAG_INFOS
                                                                           lDefinitions.Add(New LapNumericTagItemDefinition(lInfo.ID, lInfo.Name))
                                                                       Next
                                                                       Try
                                                                           ' Plug-ins are read here without checking Enabled.
                                                                           ' Those whose list is Nothing or empty are skipped.
                                                                           For Each lPlugIn As PlugInInformation In myMain.DictionaryOfKnownPlugins.Values
                                                                               If lPlugIn.Plugin IsNot Nothing _
                                                                             AndAlso lPlugIn.Plugin.LapNumericTagsDefinitions IsNot Nothing AndAlso lPlugIn.Plugin.LapNumericTagsDefinitions.Count > 0 Then
                                                                                   lDefinitions.AddRange(lPlugIn.Plugin.LapNumericTagsDefinitions)
                                                                               End If
                                                                           Next
                                                                       Catch aEx As System.NotImplementedException
                                                                           ' If any plug-in's definitions property throws
                                                                           ' NotImplementedException, the loop stops there.
                                                                           ' Built-in definitions and those from earlier
                                                                           ' plug-ins stay, later plug-ins are skipped, and the
                                                                           ' profile is still created. Other exception types
                                                                           ' are not caught and propagate out of the creator.
                                                                           lLogger.Error(aEx, "{CF587675-16B9-40B4-8403-1E73056957F3}", "Error creating lap numeric tag definitions when creating a project.")
                                                                           'Nothing to really do here.
                                                                       End Try

                                                                       ' Built from whatever definitions were gathered,
                                                                       ' even when the catch above ended the loop early.
                                                                       Return New LiveExcelExportProfile(lDefinitions)
                                                                   End Function, myLiveExcelExportProfileContextMenu,
                                                                   Nothing, "LiveExcelExportProfiles")))
        ' This entry and the nine after it share one context menu and the Scoreboard Templates
        ' folder, and have neither creator nor getter. CreateNewObject uses each type's
        ' parameterless constructor, and the object itself is shown as its worksheet control. Only
        ' the extensions and images tell these types apart.
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(UIScoreboard), New ProjectObjectProperties(".scr", My.Resources.Resources.Scoreboard_16x16, My.Resources.Resources.ScoreboardIcon,
                                                                   Nothing, myScoreboardContextMenu,
                                                                   Nothing, "Scoreboard Templates")))
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(BestSectorScoreboard), New ProjectObjectProperties(".bss", My.Resources.Resources.BestSectorScoreboard_16x16,
                                                                                    My.Resources.Resources.BestSectorScoreboard, Nothing, myScoreboardContextMenu,
                                                                                    Nothing, "Scoreboard Templates")))
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(CrossingOrderScoreboard), New ProjectObjectProperties(".cos", My.Resources.Resources.Scoreboard_16x16,
                                                                                    My.Resources.Resources.ScoreboardIcon, Nothing, myScoreboardContextMenu,
                                                                                    Nothing, "Scoreboard Templates")))
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(DriverScoreboard), New ProjectObjectProperties(".dri", My.Resources.Resources.DriverScoreboard_16,
                                                                   My.Resources.Resources.DriverScoreboard, Nothing, myScoreboardContextMenu,
                                                                   Nothing, "Scoreboard Templates")))
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(LapAnalysisScoreboard), New ProjectObjectProperties(".las", My.Resources.Resources.Scoreboard_16x16,
                                                                         My.Resources.Resources.ScoreboardIcon, Nothing, myScoreboardContextMenu,
                                                                         Nothing, "Scoreboard Templates")))
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(LapChartScoreboard), New ProjectObjectProperties(".lcs", My.Resources.Resources.Scoreboard_16x16,
                                                                         My.Resources.Resources.ScoreboardIcon, Nothing, myScoreboardContextMenu,
                                                                         Nothing, "Scoreboard Templates")))
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(MainPitStopScoreboard), New ProjectObjectProperties(".pit", My.Resources.Resources.PitStopScoreboard_16,
                                                                         My.Resources.Resources.PitStopScoreboard, Nothing, myScoreboardContextMenu,
                                                                         Nothing, "Scoreboard Templates")))
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(WECQualiScoreboard), New ProjectObjectProperties(".wqs", My.Resources.Resources.Scoreboard_16x16,
                                                                         My.Resources.Resources.ScoreboardIcon, Nothing, myScoreboardContextMenu,
                                                                         Nothing, "Scoreboard Templates")))
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(InOutLapScoreboard), New ProjectObjectProperties(".ino", My.Resources.Resources.Scoreboard_16x16,
                                                                         My.Resources.Resources.ScoreboardIcon, Nothing, myScoreboardContextMenu,
                                                                         Nothing, "Scoreboard Templates")))
        lReturnValue.Add(New KeyValuePair(Of Type, IProjectObjectProperties)(
                         GetType(TLWsDisplay), New ProjectObjectProperties(".tlw", My.Resources.Resources.Scoreboard_16x16,
                                                                         My.Resources.Resources.ScoreboardIcon, Nothing, myScoreboardContextMenu,
                                                                         Nothing, "Scoreboard Templates")))
#End Region

        Return lReturnValue
    End Function

    Private Function GetDefaultOrganizationalNodes() As List(Of Definitions.PlugInFramework.OrganizationalNodeDescriptor)
        ' Each descriptor carries a display name, an image and an Id. Folder descriptors name
        ' these Ids as their ParentId, and CreateBaseTreeStructure adds the nodes under the root
        ' in this list order.
        Dim lReturnValue As New List(Of Definitions.PlugInFramework.OrganizationalNodeDescriptor)

#Region "Add Organizational Node Descriptors"
        ' UpgradeProjectTree assigns these same three names and Ids by child position 0, 1 and 2,
        ' which matches this order.
        lReturnValue.Add(New Definitions.PlugInFramework.OrganizationalNodeDescriptor("DISPLAYS", My.Resources.Resources.Display_16, "DisplaysOrganizationalNode"))
        lReturnValue.Add(New Definitions.PlugInFramework.OrganizationalNodeDescriptor("COMPONENTS", My.Resources.Resources.User_16, "ComponentsOrganizationalNode"))
        lReturnValue.Add(New Definitions.PlugInFramework.OrganizationalNodeDescriptor("DATA", My.Resources.Resources.Configuration_16, "DataOrganizationalNode"))
#End Region

        Return lReturnValue

    End Function

    'NOTE:  While the folder names and IDs are somewhat customizable by this plugin, the names CarConfig, CategoryConfig, and ChampConfig ID folders
    '       are currently hard coded to the project control.
    Private Function GetDefaultProjectFolders() As List(Of Definitions.PlugInFramework.ProjectFolderDescriptor)
        ' Each folder Id here is a parent folder ID used in
        ' GetDefaultProjectObjectPropertiesCollection. The third argument selects the
        ' organizational node by its Id.
        Dim lReturnValue As New List(Of Definitions.PlugInFramework.ProjectFolderDescriptor)

#Region "Add Project Folder Descriptors"
        ' Only the car folder states a sort mode; the other folders use the descriptor's default.
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Car Configuration", "CarConfig", "ComponentsOrganizationalNode", ProjectFolderChildSortMode.Alphabetical))
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Category Configuration", "CategoryConfig", "ComponentsOrganizationalNode"))
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Tyre Manufacturer", "TyreManu", "ComponentsOrganizationalNode"))
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Car Filters", "CarFilters", "ComponentsOrganizationalNode"))
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Tracks", "TrackProjItems", "ComponentsOrganizationalNode"))
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Championship Configuration", "ChampConfig", "ComponentsOrganizationalNode"))
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Sessions", "Sessions", "DataOrganizationalNode"))
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Report Profiles", "ReportProfiles", "DataOrganizationalNode"))
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Excel Export Profiles", "LiveExcelExportProfiles", "DataOrganizationalNode"))
        ' Name and Id are the same string here, and ten registered scoreboard types use this Id as
        ' their parent folder.
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Scoreboard Templates", "Scoreboard Templates", "DisplaysOrganizationalNode"))
        ' No type registered in this file uses the Graphs or FullTrackMaps Ids as its parent
        ' folder.
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Graph Templates", "Graphs", "DisplaysOrganizationalNode"))
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Full Track Maps", "FullTrackMaps", "DisplaysOrganizationalNode"))
        ' UpgradeProjectTree sets LayoutRootNode, Graphs and CarConfig on V1 folders by name,
        ' which matches these Ids.
        lReturnValue.Add(New Definitions.PlugInFramework.ProjectFolderDescriptor("Layouts", "LayoutRootNode", "DisplaysOrganizationalNode"))
#End Region

        Return lReturnValue

    End Function

    ''' <summary>
    ''' There are three outcomes. A registered creator is invoked. A registered entry that is
    ''' Nothing or has no creator, or a Type with no entry at all, falls back to the parameterless
    ''' constructor. Otherwise a NullReferenceException is thrown. For example,
    ''' LapNumericTagGraphControl uses its registered lambda, while an unregistered control with a
    ''' parameterless constructor is made by Activator.
    ''' </summary>
    Public Function GetNewWorksheetControl(objectType As Type) As IWorksheetControl Implements IProjectFactory.GetNewWorksheetControl
        Dim lProperties As Definitions.PlugInFramework.IWorksheetControlProperties = Nothing
        Dim lReturnValue As IWorksheetControl

        ' objectType must not be Nothing, because TryGetValue throws ArgumentNullException for a
        ' Nothing key.
        If myDictionaryOfWorksheetControlProperties.TryGetValue(objectType, lProperties) Then
            If lProperties Is Nothing Then
                If objectType.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                    ' DirectCast throws InvalidCastException if the created type does not
                    ' implement IWorksheetControl.
                    lReturnValue = DirectCast(Activator.CreateInstance(objectType), IWorksheetControl)
                Else
                    Throw New NullReferenceException($"The Worksheet Control Properties object for Type {objectType.Name} has not been defined, and the type has no empty constructor.  Please provide an empty constructor on the type, or define an IWorksheetControlProperties instance to instantiate this object type.")
                End If
            ElseIf lProperties.NewControlCreator Is Nothing Then
                If objectType.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                    lReturnValue = DirectCast(Activator.CreateInstance(objectType), IWorksheetControl)
                Else
                    Throw New NullReferenceException($"The type {objectType.Name} has no empty constructor, and no IWorksheetControlProperties.NewControlCreator Func is provided.  Please provide an empty constructor on the type, or define an IWorksheetControlProperties.NewControlCreator to instantiate this object type.")
                End If
            Else
                ' Whatever the creator returns is passed back unchecked, including Nothing.
                lReturnValue = lProperties.NewControlCreator.Invoke
            End If
        Else
            'Let's check to see if it has a constructor with no arguments:
            If objectType.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                lReturnValue = DirectCast(Activator.CreateInstance(objectType), IWorksheetControl)
            Else
                Throw New NullReferenceException($"The Worksheet Control Properties object for Type {objectType.Name} has not been defined, and the type has no empty constructor.  Please provide an empty constructor on the type, or define an IWorksheetControlProperties instance to instantiate this object type.")
            End If
        End If

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Returns Nothing for an unregistered type or a Nothing entry. With no getter, the object is
    ''' cast to IWorksheetControl, and InvalidCastException follows if it does not implement that
    ''' interface. Otherwise the getter decides, and it may return Nothing, as the layout getter
    ''' does.
    ''' </summary>
    Public Function GetWorksheetControlForProjectObject(aProjectObject As BeldeVel.ProjectFramework.Definitions.IProjectObject) As IWorksheetControl Implements IProjectFactory.GetWorksheetControlForProjectObject

        Dim lProperties As IProjectObjectProperties = Nothing
        Dim lReturnValue As IWorksheetControl

        ' The object must not be Nothing, because its runtime Type is the key. An instance of a
        ' subclass of a registered type finds no entry and yields Nothing.
        If myDictionaryOfProjectObjectProperties.TryGetValue(aProjectObject.GetType, lProperties) Then
            If lProperties Is Nothing Then
                lReturnValue = Nothing
            Else
                If lProperties.GetWorksheetControlForProjectControl Is Nothing Then
                    lReturnValue = DirectCast(aProjectObject, IWorksheetControl)
                Else
                    lReturnValue = lProperties.GetWorksheetControlForProjectControl.Invoke(aProjectObject)
                End If
            End If
        Else
            lReturnValue = Nothing
        End If

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Unlike GetNewWorksheetControl, a missing entry returns Nothing instead of falling back to a
    ''' constructor, so only registered types can be created. A Nothing type also returns Nothing.
    ''' </summary>
    Public Function CreateNewObject(objectType As Type) As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements IProjectFactory.CreateNewObject
        If objectType Is Nothing Then
            Return Nothing
        End If

        'Iterate through Dictionary of PlugIn Properties to obtain the "New Object" method for this project object.
        Dim lProperties As IProjectObjectProperties = Nothing
        If myDictionaryOfProjectObjectProperties.TryGetValue(objectType, lProperties) Then

            If lProperties Is Nothing Then
                Return Nothing
            Else

                If lProperties.NewObjectCreator Is Nothing Then
                    ' With no creator registered, Activator needs a public parameterless
                    ' constructor and throws MissingMethodException otherwise. This applies to the
                    ' layout entry and all the scoreboard template entries.
                    Return DirectCast(Activator.CreateInstance(objectType), BeldeVel.ProjectFramework.Definitions.IProjectObject)
                Else
                    ' The creator runs on every call, so each call returns a separate new object,
                    ' with any wiring the creator adds, such as the car's category handler.
                    Return lProperties.NewObjectCreator.Invoke
                End If

            End If

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing type, an unregistered type or a Nothing entry. Otherwise it
    ''' returns the shared strip built in InitializeContextMenus, the same instance for every object
    ''' of that type.
    ''' </summary>
    Public Function GetContextMenu(objectType As Type) As ContextMenuStrip Implements IProjectFactory.GetContextMenu

        If objectType Is Nothing Then
            Return Nothing
        End If

        Dim lProperties As IProjectObjectProperties = Nothing

        If myDictionaryOfProjectObjectProperties.TryGetValue(objectType, lProperties) Then
            If lProperties Is Nothing Then
                Return Nothing
            Else
                Return lProperties.ContextMenu
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns the small image, or Nothing when the type is unregistered. There is no Nothing check
    ''' on objectType here, so a Nothing type reaches TryGetValue and throws ArgumentNullException.
    ''' </summary>
    Public Function GetImageForObject(objectType As Type) As Drawing.Image Implements IProjectFactory.GetImageForObject

        Dim lProperties As IProjectObjectProperties = Nothing

        If myDictionaryOfProjectObjectProperties.TryGetValue(objectType, lProperties) Then
            If lProperties Is Nothing Then
                Return Nothing
            Else
                Return lProperties.Image_16
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Unlike the image lookup, a missing registration throws NullReferenceException rather than
    ''' returning Nothing. A registered entry whose icon is Nothing, such as the layout entry, still
    ''' returns Nothing.
    ''' </summary>
    Public Function GetIconForObject(objectType As Type) As System.Drawing.Icon Implements IProjectFactory.GetIconForObject

        Dim lProperties As IProjectObjectProperties = Nothing

        If myDictionaryOfProjectObjectProperties.TryGetValue(objectType, lProperties) Then
            If lProperties Is Nothing Then
                Throw New NullReferenceException($"The Object Properties object for Type {objectType.Name} has not been defined.")
            Else
                Return lProperties.Icon
            End If
        Else
            Throw New NullReferenceException($"The Object Properties object for Type {objectType.Name} has not been defined.")
        End If

    End Function

    ''' <summary>
    ''' Returns the parent folder ID registered for the type, for example CarConfig for
    ''' CarProjectItem. An unregistered type throws the same NullReferenceException as
    ''' GetIconForObject.
    ''' </summary>
    Public Function GetRootNodeIdForProjectObject(objectType As Type) As String Implements IProjectFactory.GetRootNodeIdForProjectObject

        Dim lProperties As IProjectObjectProperties = Nothing

        If myDictionaryOfProjectObjectProperties.TryGetValue(objectType, lProperties) Then
            If lProperties Is Nothing Then
                Throw New NullReferenceException($"The Object Properties object for Type {objectType.Name} has not been defined.")
            Else
                Return lProperties.ParentFolderId
            End If
        Else
            Throw New NullReferenceException($"The Object Properties object for Type {objectType.Name} has not been defined.")
        End If

    End Function

    ''' <summary>
    ''' For example, SessionProjectItem yields .ses and each scoreboard type yields its own
    ''' three-letter extension. An unregistered type throws.
    ''' </summary>
    Public Function GetFileExtensionForProjectObject(objectType As Type) As String Implements IProjectFactory.GetFileExtensionForProjectObject

        Dim lProperties As IProjectObjectProperties = Nothing

        If myDictionaryOfProjectObjectProperties.TryGetValue(objectType, lProperties) Then
            If lProperties Is Nothing Then
                Throw New NullReferenceException($"The Object Properties object for Type {objectType.Name} has not been defined.")
            Else
                Return lProperties.FileExtension
            End If
        Else
            Throw New NullReferenceException($"The Object Properties object for Type {objectType.Name} has not been defined.")
        End If
    End Function

    ''' <summary>
    ''' Trailing backslashes are trimmed before the suffix is appended, so a base directory given
    ''' with or without a final backslash gets exactly one separator before DatabaseData.
    ''' Directory.CreateDirectory creates any missing parent folders and does nothing if the folder
    ''' already exists.
    ''' </summary>
    Public Sub CreateFolderStructure(projectBaseDirectory As String) Implements IProjectFactory.CreateFolderStructure

        System.IO.Directory.CreateDirectory(projectBaseDirectory.TrimEnd("\"c) & "\DatabaseData")

    End Sub

    Public Function GetProjectFileExtension() As String Implements IProjectFactory.GetProjectFileExtension

        ' The project file itself always uses this fixed extension, separate from the per-object
        ' extensions registered above.
        Return ".hhproj"

    End Function

    Public Function GetProjectTreeSorter() As IComparer Implements IProjectFactory.GetProjectTreeSorter

        ' A new sorter instance is returned on each call.
        Return New ProjectTreeSorter

    End Function

    ''' <summary>
    ''' Only a tree named Tree1 is populated; any other tree in the list is left untouched. For each
    ''' manager in registration order, its organizational nodes are added first and then its
    ''' folders. A folder's parent is found by Id, so it may name a node added by the same manager
    ''' or an earlier one.
    ''' </summary>
    Public Sub CreateBaseTreeStructure(ByVal aListOfTrees As List(Of ProjectTree)) Implements IProjectFactory.CreateBaseTreeStructure
        For Each lTree As ProjectTree In aListOfTrees
            Select Case lTree.TreeName
                Case "Tree1"
                    ' The root is expected at index 0. It is expanded so that the organizational
                    ' nodes added under it show.
                    lTree.MainTree.Nodes(0).Expand()

                    'Add first Organizational Nodes (handled by IProjectObjectManagers)
                    For Each lManager In myListOfIProjectObjectManager
                        Dim lListOfOrganizationalNodeDescriptors = lManager.GetOrganizationalNodes

                        If lListOfOrganizationalNodeDescriptors IsNot Nothing Then
                            For Each lDescriptor In lListOfOrganizationalNodeDescriptors
                                ' The index list {0} places each organizational node directly
                                ' under the root node. The descriptor's Id is stored so that
                                ' folder descriptors can reference it as ParentId.
                                lTree.AddEmptyNodeToTree(lDescriptor.Name, (New Integer() {0}).ToList(), lDescriptor.NodeImage, lDescriptor.Id)
                            Next
                        End If

                        'Add the Project Folders based on the descriptors.
                        Dim lListOfProjectFolderDescriptors = lManager.GetProjectFolders

                        If lListOfProjectFolderDescriptors IsNot Nothing Then
                            For Each lFolder In lListOfProjectFolderDescriptors
                                ' Looks up the parent among the folder and title nodes already in
                                ' the tree, then turns that node into the index path that
                                ' AddNewFolder expects.
                                Dim lParentNode As Node = lTree.GetFolderOrTitleNodeById(lFolder.ParentId)
                                ' Every folder created here gets the project item root node menu,
                                ' which offers New Folder and Show In Windows Explorer, not delete
                                ' or rename.
                                lTree.AddNewFolder(lFolder.Name, ProjectUtilities.GenerateNodeIndexList(lParentNode), lFolder.ChildSortMode, myProjectItemRootNodeContextMenu, lFolder.Id)
                            Next
                        End If
                    Next
            End Select
        Next
    End Sub

    Public Function GetProjectIcon() As Drawing.Image Implements IProjectFactory.GetProjectIcon

        Return My.Resources.Resources.July26_2_16

    End Function

    Public Sub FinishProjectLoad(aListOfTrees As List(Of ProjectTree)) Implements IProjectFactory.FinishProjectLoad
        ' One style object is shared by all the nodes styled below; 8.25! is a Single literal
        ' giving the point size.
        Dim lElementStyle As New ElementStyle With {.Font = New Drawing.Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold)}

        ' Bolds the first node of the main tree and of every sub tree in Tree1. Each of those
        ' trees must hold at least one node, or Nodes(0) fails.
        For Each lTree As ProjectTree In aListOfTrees
            Select Case lTree.TreeName
                Case "Tree1"
                    'First node should be empty...but there should be one element.
                    lTree.MainTree.Nodes(0).Style = lElementStyle

                    For Each lSubTree As AdvTree In lTree.Trees
                        lSubTree.Nodes(0).Style = lElementStyle
                    Next
            End Select
        Next
    End Sub

    Public Function GetFolderContextMenu(aFolderId As String) As ContextMenuStrip Implements IProjectFactory.GetFolderContextMenu
        ' An empty ID selects the basic folder menu, which has Delete and Rename. Any non-empty
        ' ID, such as the fixed folder Ids from GetDefaultProjectFolders, gets the root node menu
        ' with only New Folder and Show In Windows Explorer.
        If aFolderId = "" Then
            Return myBasicFolderContextMenu
        Else
            Return myProjectItemRootNodeContextMenu
        End If
    End Function

    ''' <summary>
    ''' Initializes this application's context menus.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeContextMenus()

        'Assign the basic folder context menu
        myBasicFolderContextMenu = BuildBasicFolderContextMenu()

        'Assign the Project Item root node context menu
        myProjectItemRootNodeContextMenu = BuildProjectItemRootNodeContextMenu()

        'Assign the Track Information context menu
        myTrackProjectItemContextMenu = BuildTrackInformationContextMenu()

        'Assign the scoreboard context menu
        myScoreboardContextMenu = BuildScoreboardContextMenu()

        'Assign the Tyre Manufacturer context menu
        myTyreManufacturerContextMenu = BuildTyreManufacturerContextMenu()

        'Assign the Championship context menu
        myChampionshipContextMenu = BuildChampionshipContextMenu()

        'Assign the Category context menu
        myCategoryContextMenu = BuildCategoryContextMenu()

        'Assign the Car context menu
        myCarContextMenu = BuildCarContextMenu()

        'Assign the Session context menu
        mySessionContextMenu = BuildSessionContextMenu()

        'Assign the Report Profiles context menu
        myReportProfilesContextMenu = BuildReportContextMenu()

        'Assign the Global Filter context menu
        myCarFilterContextMenu = BuildGlobalFilterContextMenu()

        'Assign the Graph context menu
        myGraphContextMenu = BuildGraphContextMenu()

        'Assign the Live Excel profile context menu
        myLiveExcelExportProfileContextMenu = BuildLiveExcelExportProfileContextMenu()

        'Assign the Layout Item context menu
        myLayoutProjectItem = BuildLayoutContextMenu()

    End Sub

    ''' <summary>
    ''' Builds a TyreManufacturer ContextMenu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a TyreManufacturer Project Item.</returns>
    ''' <remarks></remarks>
    Private Function BuildTyreManufacturerContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        ' Holds each menu item in turn; every item is wired to a Main handler before it is added
        ' to the strip.
        Dim lItem As ToolStripMenuItem

        'Add the Open option
        lItem = New ToolStripMenuItem
        ' In Windows Forms the ampersand marks the following letter as the item's access key. Tyre
        ' manufacturers are offered Open only.
        lItem.Text = "&Open"
        ' The handler is bound to this Main instance, so the shared strip always calls back into
        ' the Main that built the factory.
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenItem
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds a Basic Folder Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a Basic Folder.</returns>
    ''' <remarks></remarks>
    Private Function BuildBasicFolderContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the new Folder option
        lItem = New ToolStripMenuItem
        lItem.Text = "&New Folder"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuNewFolder
        lReturnValue.Items.Add(lItem)

        'Add the open in Windows Explorer Folder option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Show In Windows Explorer"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenFolderInExplorer
        lReturnValue.Items.Add(lItem)

        'Add the delete Folder option
        lItem = New ToolStripMenuItem
        ' Delete and Rename exist only on this basic folder menu; the fixed folders get the
        ' shorter root node menu.
        lItem.Text = "&Delete"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteFolder
        lReturnValue.Items.Add(lItem)

        'Add the rename folder option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Rename"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameFolder
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Project Item RootNode Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a ProjectItemRootNode.</returns>
    ''' <remarks></remarks>
    Private Function BuildProjectItemRootNodeContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the new Folder option
        lItem = New ToolStripMenuItem
        ' The same New Folder handler serves both this menu and the basic folder menu.
        lItem.Text = "&New Folder"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuNewFolder
        lReturnValue.Items.Add(lItem)

        'Add the open in Windows Explorer Folder option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Show In Windows Explorer"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenFolderInExplorer
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the TrackInformation Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a TrackInformation.</returns>
    ''' <remarks></remarks>
    Private Function BuildTrackInformationContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the Open option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Open"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenItem
        lReturnValue.Items.Add(lItem)

        'Add the Activate Track option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Activate Track"
        ' Activating a track uses a track-specific handler on Main.
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuActivateTrack
        lReturnValue.Items.Add(lItem)

        'Add the rename option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Rename"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameProjectItem
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        ' Deletion goes through a track-specific handler, while rename uses the shared project
        ' item handler.
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteTrackProjectItem
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Scoreboard Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a Scoreboard.</returns>
    ''' <remarks></remarks>
    Private Function BuildScoreboardContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        ' This one strip is shared by all ten scoreboard template types, so the same Open, Rename
        ' and Delete handlers serve each of them.
        Dim lItem As ToolStripMenuItem

        'Add the Open option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Open"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenItem
        lReturnValue.Items.Add(lItem)

        'Add the rename option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Rename"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameProjectItem
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteProjectItem
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Report Profile Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a Report Profile.</returns>
    ''' <remarks></remarks>
    Private Function BuildReportContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        ' Offers the same three items and handlers as the scoreboard menu.
        Dim lItem As ToolStripMenuItem

        'Add the Open option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Open"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenItem
        lReturnValue.Items.Add(lItem)

        'Add the rename option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Rename"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameProjectItem
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteProjectItem
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Live Excel Export Profile Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a Live Excel Export Profile.</returns>
    ''' <remarks></remarks>
    Private Function BuildLiveExcelExportProfileContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        ' Offers the same Open, Rename and Delete handlers as the scoreboard and report menus.
        Dim lItem As ToolStripMenuItem

        'Add the Open option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Open"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenItem
        lReturnValue.Items.Add(lItem)

        'Add the rename option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Rename"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameProjectItem
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteProjectItem
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Championship Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a ChampionshipProjectItem.</returns>
    ''' <remarks></remarks>
    Private Function BuildChampionshipContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the Open option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Open"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenItem
        lReturnValue.Items.Add(lItem)

        'Add the Activate Championship option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Activate Championship"
        ' Besides the shared Open, Rename and Delete, championships get three
        ' championship-specific actions, wired in the order they appear.
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuActivateChampionship
        lReturnValue.Items.Add(lItem)

        'Add the connect using championship option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Connect Using Championship"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuConnectUsingChampionship
        lReturnValue.Items.Add(lItem)

        'Add the replay using championship option
        lItem = New ToolStripMenuItem
        lItem.Text = "&External Replay Using Championship"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuLoadReplayUsingChampionship
        lReturnValue.Items.Add(lItem)

        'Add the rename option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Rename"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameProjectItem
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteProjectItem
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Global Filter Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a Global Filter.</returns>
    ''' <remarks></remarks>
    Private Function BuildGlobalFilterContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the Open option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Open"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenItem
        lReturnValue.Items.Add(lItem)

        'Add the rename option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Rename"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameProjectItem
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteProjectItem
        lReturnValue.Items.Add(lItem)

        'Add the Activate Filter option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Activate Filter"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuActivateFilter
        lReturnValue.Items.Add(lItem)

        'Add the apply filter to all option
        lItem = New ToolStripMenuItem
        ' This text has no ampersand, so unlike the other items it has no access key.
        lItem.Text = "Apply To All"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuApplyFilterToAll
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Category Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a Category.</returns>
    ''' <remarks></remarks>
    Private Function BuildCategoryContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the Open option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Open"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenItem
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        ' Categories use a category-specific delete handler and have no Rename item.
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteCategory
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Car Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a Car.</returns>
    ''' <remarks></remarks>
    Private Function BuildCarContextMenu() As ContextMenuStrip

        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the Open option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Open"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenItem
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        ' Cars use a car-specific delete handler and, like categories, have no Rename item.
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteCar
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Layout Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a Layout.</returns>
    ''' <remarks></remarks>
    Private Function BuildLayoutContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the Load option
        lItem = New ToolStripMenuItem
        ' Layouts offer Load in place of Open, through a layout-specific handler; Rename and
        ' Delete are the shared ones.
        lItem.Text = "&Load"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuLoadLayout
        lReturnValue.Items.Add(lItem)

        'Add the rename option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Rename"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameProjectItem
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteProjectItem
        lReturnValue.Items.Add(lItem)

        Return lReturnValue
    End Function

    ''' <summary>
    ''' Builds the Session Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a Session.</returns>
    ''' <remarks></remarks>
    Private Function BuildSessionContextMenu() As ContextMenuStrip

        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the Activate option
        lItem = New ToolStripMenuItem
        ' Activate is listed first. Rename and Delete at the end use session-specific handlers
        ' rather than the shared project item ones.
        lItem.Text = "&Activate"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuActivateSession
        lReturnValue.Items.Add(lItem)

        'Add the replay option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Replay"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuReplaySession
        lReturnValue.Items.Add(lItem)

        'Add the recover option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Recover"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRecoverDatabase
        lReturnValue.Items.Add(lItem)

        'Add the Export Replay option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Export Replay"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuExportReplay
        lReturnValue.Items.Add(lItem)

        'Add the IMSA Export option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Export (IMSA Format)"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuExportSessionImsa
        lReturnValue.Items.Add(lItem)

        'Add the Export Tyre option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Export (Tyres)"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuExportSessionImsa
        lReturnValue.Items.Add(lItem)

        'Add the Export Telemetry option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Export (Telemetry)"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuExportSessionImsa
        lReturnValue.Items.Add(lItem)

        'Add the Export Supercars Export option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Export (Supercars Format)"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuExportSessionImsa
        lReturnValue.Items.Add(lItem)


        'Add the Al Kamel Export option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Export (Al Kamel Format)"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuExportSessionAlKamel
        lReturnValue.Items.Add(lItem)

        'Add the Export Raw messages
        lItem = New ToolStripMenuItem
        lItem.Text = "&Export Raw Messages"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuExportSessionRawMessages
        lReturnValue.Items.Add(lItem)

        'Add the Copy Loops option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Copy Track Loops"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuCopyTrackLoops
        lReturnValue.Items.Add(lItem)

        'Add the rename option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Rename"
        ' The session rename handler differs from the HandleContextMenuRenameProjectItem used by
        ' the other item menus.
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameSession
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        ' Deleting a session goes through the database removal handler on Main.
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteDatabaseFromProject
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Graph Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a Graph.</returns>
    ''' <remarks></remarks>
    Private Function BuildGraphContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the Open option
        lItem = New ToolStripMenuItem
        ' Offers the same Open, Rename and Delete items and handlers as the scoreboard menu.
        lItem.Text = "&Open"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuOpenItem
        lReturnValue.Items.Add(lItem)

        'Add the rename option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Rename"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameProjectItem
        lReturnValue.Items.Add(lItem)

        'Add the Delete option
        lItem = New ToolStripMenuItem
        lItem.Text = "&Delete"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuDeleteProjectItem
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Builds the Generic Item Context Menu.
    ''' </summary>
    ''' <returns>ContextMenuStrip for a generic project item.</returns>
    ''' <remarks></remarks>
    Private Function BuildGenericItemContextMenu() As ContextMenuStrip
        'Create the menu
        Dim lReturnValue As New ContextMenuStrip
        Dim lItem As ToolStripMenuItem

        'Add the rename option
        lItem = New ToolStripMenuItem
        ' Has a single Rename item bound to the shared project item handler.
        lItem.Text = "&Rename"
        AddHandler lItem.Click, AddressOf myMain.HandleContextMenuRenameProjectItem
        lReturnValue.Items.Add(lItem)

        Return lReturnValue

    End Function

    ''' <summary>
    ''' The steps run in order. First the new minimum version and the version number are stamped.
    ''' Then the Tree1 organizational nodes and folder IDs are rewritten. Finally every child of the
    ''' ChampConfig folder is deleted and Main adds its default championships. If ChampConfig is not
    ''' found, the delete is skipped but the defaults are still added.
    ''' </summary>
    Public Sub UpgradeProjectFromV1toV2(aProject As Project) Implements IProjectFactory.UpgradeProjectFromV1toV2

        'Reset the minimum software version
        aProject.MinimumSoftwareVersion = "0.5"

        'Set the new version number
        aProject.Version = 2

        ' The result goes straight to UpgradeProjectTree, which indexes into it without a Nothing
        ' check, so the project must contain a tree named Tree1.
        Dim aTree = aProject.GetProjectTreeByName("Tree1")
        'Upgrade the project tree structure
        UpgradeProjectTree(aTree)

        'In V1, this code set up a set of default championships/events.  It's no longer necessary.  Besides, it's a big typing task, and error prone.
        'Thus, remove all of the championship from the project
        Dim lNode As Node = aProject.GetFolderNodeById("Tree1", "ChampConfig")
        ' A missing ChampConfig folder skips only the delete step.
        If lNode IsNot Nothing Then
            aProject.DeleteAllChildItems("Tree1", lNode)
        End If

        'and add them back "from scratch", so we get the most recent version of car numbers for the 24h of Le Mans, Daytona, etc.
        myMain.AddDefaultChampionshipProjectItems(aProject)

    End Sub

    ''' <summary>
    ''' Assumes the root node's first three children are the DISPLAYS, COMPONENTS and DATA nodes, in
    ''' that order, matching GetDefaultOrganizationalNodes. Fewer than three children makes the
    ''' Nodes(lIndex) indexing fail.
    ''' </summary>
    Private Sub UpgradeProjectTree(aProjectTree As ProjectTree)
        ' Uses the same bold style that FinishProjectLoad applies to first nodes.
        Dim lElementStyle As New ElementStyle With {.Font = New Drawing.Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold)}

        ' Index 0, 1 and 2 map in turn to DISPLAYS, COMPONENTS and DATA in the branches below.
        For lIndex As Integer = 0 To 2
            If lIndex = 0 Then
                ' Each V1 node, identified only by position, is tagged as a title item carrying
                ' the Id that new projects get from GetDefaultOrganizationalNodes.
                aProjectTree.MainTree.Nodes(0).Nodes(lIndex).Tag = New ProjectTreeTitleItem("DISPLAYS", "DisplaysOrganizationalNode")
            ElseIf lIndex = 1 Then
                aProjectTree.MainTree.Nodes(0).Nodes(lIndex).Tag = New ProjectTreeTitleItem("COMPONENTS", "ComponentsOrganizationalNode")
            ElseIf lIndex = 2 Then
                aProjectTree.MainTree.Nodes(0).Nodes(lIndex).Tag = New ProjectTreeTitleItem("DATA", "DataOrganizationalNode")
            End If
            ' DataKey records the tag's Type, so the node is marked as a title item like the ones
            ' new projects create.
            aProjectTree.MainTree.Nodes(0).Nodes(lIndex).DataKey = GetType(ProjectTreeTitleItem)
            aProjectTree.MainTree.Nodes(0).Nodes(lIndex).Style = lElementStyle

            'First handle individual cases
            For Each lNode As Node In aProjectTree.MainTree.Nodes(0).Nodes(lIndex).Nodes
                ' Only direct children whose tag is a ProjectTreeFolder are examined; deeper
                ' folders are left alone.
                If lNode.Tag IsNot Nothing AndAlso TypeOf lNode.Tag Is ProjectTreeFolder Then
                    Dim lFolder As ProjectTreeFolder = lNode.Tag
                    ' Folders are matched by display name. A folder whose name differs from these
                    ' three strings keeps its existing FolderID. The three IDs set here match
                    ' GetDefaultProjectFolders.
                    Select Case lFolder.FolderName
                        Case "Car Configuration"
                            lFolder.FolderID = "CarConfig"
                        Case "Graph Templates"
                            lFolder.FolderID = "Graphs"
                        Case "Layouts"
                            lFolder.FolderID = "LayoutRootNode"
                    End Select
                End If
            Next
        Next
    End Sub
#Region "Shared Methods"
    ''' <summary>
    ''' Maps each enum member to its control or item type. NetworkProfile, BasicGraphControl,
    ''' ProjectItemRootNode, BasicFolder and StrategyPlanner have no case and return
    ''' Nothing. A returned type is not necessarily registered in the properties dictionary, so
    ''' CreateNewObject can still return Nothing for it.
    ''' </summary>
    Public Shared Function GetProjectObjectTypeFromID(anID As IProjectObjectTypes) As Type
        Select Case anID
            Case IProjectObjectTypes.Category
                Return GetType(CategoryProjectItem)
            Case IProjectObjectTypes.CarProjectItem
                Return GetType(CarProjectItem)
            Case IProjectObjectTypes.Scoreboard
                Return GetType(UIScoreboard)
            Case IProjectObjectTypes.Layout
                Return GetType(LayoutProjectObject)
            Case IProjectObjectTypes.SessionProjectItem
                Return GetType(SessionProjectItem)
            Case IProjectObjectTypes.GlobalFilter
                Return GetType(Filtering.FilterObject)
            Case IProjectObjectTypes.RaceControlMessages
                Return GetType(RaceControlMessagesDisplay)
            Case IProjectObjectTypes.TLWs
                Return GetType(TLWsDisplay)
            Case IProjectObjectTypes.GapTrackMap
                Return GetType(WinFormsControls.TrackMaps.GapTrackMap.GapTrackMapControl)
            Case IProjectObjectTypes.CircleTrackMap
                Return GetType(CircleTrackMap2)
            Case IProjectObjectTypes.FullTrackMap
                Return GetType(FullTrackMap2)
            Case IProjectObjectTypes.TrackInformation
                Return GetType(TrackProjectItem)
            Case IProjectObjectTypes.TyreManufacturer
                Return GetType(TyreManufacturerItem)
            Case IProjectObjectTypes.DriverScoreboard
                Return GetType(DriverScoreboard)
            Case IProjectObjectTypes.InOutLapScoreboard
                Return GetType(InOutLapScoreboard)
            Case IProjectObjectTypes.CarStopwatch
                Return GetType(CarStopwatch)
            Case IProjectObjectTypes.SessionClock
                Return GetType(SessionClock)
            Case IProjectObjectTypes.ChampionshipProjectObject
                Return GetType(ChampionshipProjectItem)
            Case IProjectObjectTypes.ReportProfile
                Return GetType(ReportProfileControl)
            Case IProjectObjectTypes.PitStopScoreboard
                Return GetType(MainPitStopScoreboard)
            Case IProjectObjectTypes.BestSectorScoreboard
                Return GetType(BestSectorScoreboard)
            Case IProjectObjectTypes.StrategyOverview
                Return GetType(StrategyOverviewWorksheetControl)
            Case IProjectObjectTypes.WECQualiScoreboard
                Return GetType(WECQualiScoreboard)
            Case IProjectObjectTypes.CrossingOrder
                Return GetType(CrossingOrderScoreboard)
            Case IProjectObjectTypes.LiveExcelExportProfile
                Return GetType(LiveExcelExportProfile)
            Case IProjectObjectTypes.LapChart
                Return GetType(LapChartScoreboard)
            Case IProjectObjectTypes.Browser
                Return GetType(BrowserControl)
            Case IProjectObjectTypes.ExternalExeHoster
                Return GetType(ExternalExeHoster)
            Case IProjectObjectTypes.LapAnalysisScoreboard
                Return GetType(LapAnalysisScoreboard)
            Case IProjectObjectTypes.CarScoreboard
                Return GetType(CarScoreboard3)
            Case IProjectObjectTypes.YellowFlag
                Return GetType(YellowflagScoreboardUI)
            Case IProjectObjectTypes.LapOverview
                Return GetType(LapOverviewWorksheetControl)
            Case IProjectObjectTypes.WeatherConditions
                Return GetType(WeatherDisplay)
            Case IProjectObjectTypes.LiveCrossingOrder
                Return GetType(BrivoVik.WinFormsControls.LiveCrossingOrder.LiveCrossingOrderControl)
            Case IProjectObjectTypes.P2PScoreboard
                Return GetType(PushToPassScoreboard)
            ' Also reached by any integer cast to the enum that matches no member.
            Case Else
                Return Nothing
        End Select
    End Function
#End Region

#Region "Public Enumerations"
    ''' <summary>
    ''' Members take implicit values from 0 in declaration order, so NetworkProfile is 0 and
    ''' InOutLapScoreboard is 39. Inserting or reordering members changes the numbers of every later
    ''' member, and anything holding these values as integers would then read them differently.
    ''' </summary>
    Public Enum IProjectObjectTypes
        NetworkProfile
        CarProjectItem
        SessionProjectItem
        Scoreboard
        TyreManufacturer
        Category
        BasicGraphControl
        ProjectItemRootNode
        BasicFolder
        Layout
        SessionClock
        GlobalFilter
        CarStopwatch
        RaceControlMessages
        TLWs
        TrackInformation
        GapTrackMap
        CircleTrackMap
        FullTrackMap
        DriverScoreboard
        ChampionshipProjectObject
        ReportProfile
        PitStopScoreboard
        BestSectorScoreboard
        StrategyOverview
        WECQualiScoreboard
        CrossingOrder
        LiveExcelExportProfile
        LapChart
        Browser
        StrategyPlanner
        ExternalExeHoster
        LapAnalysisScoreboard
        CarScoreboard
        YellowFlag
        LapOverview
        WeatherConditions
        LiveCrossingOrder
        P2PScoreboard
        InOutLapScoreboard
    End Enum
#End Region

End Class
