Imports BeldeVel.ProjectFramework.Definitions

''' <summary>
''' The smallest factory a Project needs: one tree "Tree1" whose base structure is the two folders
''' that Project.SaveProject collapses ("CarConfig" and "TrackProjItems"), items of any type made
''' with their parameterless constructor and stored with the extension ".setup".
''' </summary>
Public Class TestProjectFactory
    Implements IProjectFactory

    ''' <summary>
    ''' Activator.CreateInstance needs a public parameterless constructor; a type that does not
    ''' implement IProjectObject fails at the cast.
    ''' </summary>
    Public Function CreateNewObject(objectType As Type) As IProjectObject Implements IProjectFactory.CreateNewObject
        Return CType(Activator.CreateInstance(objectType), IProjectObject)
    End Function

    ''' <summary>
    ''' The menu, image and icon members all return Nothing, because the tests use no UI.
    ''' </summary>
    Public Function GetContextMenu(objectType As Type) As ContextMenuStrip Implements IProjectFactory.GetContextMenu
        Return Nothing
    End Function

    Public Function GetFolderContextMenu(aFolderId As String) As ContextMenuStrip Implements IProjectFactory.GetFolderContextMenu
        Return Nothing
    End Function

    Public Function GetImageForObject(objectType As Type) As Image Implements IProjectFactory.GetImageForObject
        Return Nothing
    End Function

    Public Function GetIconForObject(objectType As Type) As Icon Implements IProjectFactory.GetIconForObject
        Return Nothing
    End Function

    ''' <summary>
    ''' Every object type gets ".setup", which is why ProjectTests looks for Base.setup.
    ''' </summary>
    Public Function GetFileExtensionForProjectObject(objectType As Type) As String Implements IProjectFactory.GetFileExtensionForProjectObject
        Return ".setup"
    End Function

    Public Function GetProjectIcon() As Image Implements IProjectFactory.GetProjectIcon
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates no folders on disk.
    ''' </summary>
    Public Sub CreateFolderStructure(projectBaseDirectory As String) Implements IProjectFactory.CreateFolderStructure
    End Sub

    Public Sub CreateBaseTreeStructure(aListOfTrees As List(Of ProjectTree)) Implements IProjectFactory.CreateBaseTreeStructure
        ' Only a tree named "Tree1" gets the base folders; any other tree is left empty.
        For Each lTree In aListOfTrees.Where(Function(t) t.TreeName = "Tree1")
            ' Both folders go under index path {0}, the first root node. Each gets a display name
            ' and an id ("Car Configuration"/"CarConfig", "Tracks"/"TrackProjItems"): tests look
            ' folders up by id, while paths on disk use the display name.
            lTree.AddNewFolder("Car Configuration", New List(Of Integer) From {0}, ProjectFolderChildSortMode.Alphabetical, Nothing, "CarConfig")
            lTree.AddNewFolder("Tracks", New List(Of Integer) From {0}, ProjectFolderChildSortMode.Alphabetical, Nothing, "TrackProjItems")
        Next
    End Sub

    ''' <summary>
    ''' ".tproj" is the extension the plain-file tests use for the project file.
    ''' </summary>
    Public Function GetProjectFileExtension() As String Implements IProjectFactory.GetProjectFileExtension
        Return ".tproj"
    End Function

    Public Sub FinishProjectLoad(aListOfTrees As List(Of ProjectTree)) Implements IProjectFactory.FinishProjectLoad
    End Sub

    ''' <summary>
    ''' Hands out a new ProjectTreeSorter on every call.
    ''' </summary>
    Public Function GetProjectTreeSorter() As IComparer Implements IProjectFactory.GetProjectTreeSorter
        Return New ProjectTreeSorter
    End Function

    ''' <summary>
    ''' Every object type is rooted in the "CarConfig" folder, whatever type is passed.
    ''' </summary>
    Public Function GetRootNodeIdForProjectObject(objectType As Type) As String Implements IProjectFactory.GetRootNodeIdForProjectObject
        Return "CarConfig"
    End Function

    ''' <summary>
    ''' No upgrade work is done here.
    ''' </summary>
    Public Sub UpgradeProjectFromV1toV2(aProject As Project) Implements IProjectFactory.UpgradeProjectFromV1toV2
    End Sub

    Public Sub AddIWorksheetControlManager(aWorksheetControlManager As BrivoVik.Desktop.Definitions.PlugInFramework.IWorksheetControlManager) Implements IProjectFactory.AddIWorksheetControlManager
    End Sub

    Public Function GetNewWorksheetControl(objectType As Type) As BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl Implements IProjectFactory.GetNewWorksheetControl
        Return Nothing
    End Function

    Public Function GetWorksheetControlForProjectObject(aProjectObject As IProjectObject) As BrivoVik.Desktop.Definitions.Worksheet.IWorksheetControl Implements IProjectFactory.GetWorksheetControlForProjectObject
        Return Nothing
    End Function

End Class
