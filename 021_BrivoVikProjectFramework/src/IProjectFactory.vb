' Declares the contract a project type implements so a generic project framework can work with it.
' Through it the framework gets new project objects, their menus, images and file extensions, sets
' up folders and trees, finishes loading, sorts and upgrades projects, and obtains worksheet
' controls. Most members take the object's Type, so one implementation serves every kind of object
' it knows. A Friend module adds an enumeration for classifying project items.
Imports System.Windows.Forms
Imports BeldeVel.ProjectFramework.Definitions

Public Interface IProjectFactory

    Function CreateNewObject(objectType As Type) As IProjectObject

    Function GetContextMenu(objectType As Type) As ContextMenuStrip

    Function GetFolderContextMenu(aFolderId As String) As ContextMenuStrip

    Function GetImageForObject(objectType As Type) As Image

    Function GetIconForObject(objectType As Type) As Icon

    Function GetFileExtensionForProjectObject(objectType As Type) As String

    Function GetProjectIcon() As Image

    Sub CreateFolderStructure(projectBaseDirectory As String)

    ''' <summary>
    ''' As a Sub, an implementation can only deliver its base trees by changing the passed list or
    ''' other state.
    ''' </summary>
    Sub CreateBaseTreeStructure(aListOfTrees As List(Of ProjectTree))

    Function GetProjectFileExtension() As String

    Sub FinishProjectLoad(aListOfTrees As List(Of ProjectTree))

    ''' <summary>
    ''' The comparer is non-generic, so comparisons receive Object arguments that an implementation
    ''' must cast itself.
    ''' </summary>
    Function GetProjectTreeSorter() As IComparer

    Function GetRootNodeIdForProjectObject(objectType As Type) As String

    Sub UpgradeProjectFromV1toV2(aProject As Project)

    Sub AddIWorksheetControlManager(aWorksheetControlManager As BrivoVik.Desktop.Definitions.PlugInFramework.IWorksheetControlManager)

    Function GetNewWorksheetControl(objectType As Type) As BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl

    Function GetWorksheetControlForProjectObject(aProjectObject As IProjectObject) As BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl


End Interface

Friend Module Globals

    ''' <summary>
    ''' Four categories; Unrecognised gives items that fit no other category a value of their own.
    ''' </summary>
    Public Enum ProjectItemTypes
        ManagementItem
        Folder
        File
        Unrecognised
    End Enum

End Module
