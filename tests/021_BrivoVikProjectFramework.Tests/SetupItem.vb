Imports System.ComponentModel
Imports System.Xml
Imports BeldeVel.ProjectFramework.Definitions

''' <summary>
''' A project item made for the tests: its file holds its Content as plain text.
''' </summary>
Public Class SetupItem
    Implements IProjectObject

    ''' <summary>
    ''' Of the three events, only AddObjectToProject is raised, in RaiseAddObjectToProjectEvent.
    ''' </summary>
    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Content is the item's whole stored state and starts as an empty string.
    ''' </summary>
    Public Property Content As String = ""

    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
    Public Property Name As String Implements IProjectObject.Name
    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject
    Public Property WorksheetName As String Implements IProjectObject.WorksheetName

    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IProjectObject.CanBeSavedInLayout
    ''' <summary>
    ''' RenameAllowed is True; the other read-only members keep their default values, False or
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property RenameAllowed As Boolean = True Implements IProjectObject.RenameAllowed
    Public ReadOnly Property WorksheetIcon As Icon Implements IProjectObject.WorksheetIcon

    ''' <summary>
    ''' Reads the whole file into Content and always returns True; a missing file throws instead of
    ''' returning False.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        Content = File.ReadAllText(filePath)
        Return True
    End Function

    ''' <summary>
    ''' Writes Content and clears UpdatedSinceOpen, the flag ProjectTests sets before calling
    ''' SaveProject.
    ''' </summary>
    Public Sub Save(filePath As String) Implements IProjectObject.Save
        File.WriteAllText(filePath, Content)
        UpdatedSinceOpen = False
    End Sub

    ''' <summary>
    ''' Both XML members do nothing, since all state lives in the item's own file.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements IProjectObject.LoadFromXML
    End Sub

    Public Sub SaveToXML(parentXMLElement As XmlElement) Implements IProjectObject.SaveToXML
    End Sub

    ''' <summary>
    ''' Copies only Content and Name; InMemoryID and the flags keep their defaults in the copy.
    ''' </summary>
    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        Return New SetupItem With {.Content = Content, .Name = Name}
    End Function

    ''' <summary>
    ''' The item serves as its own worksheet project control.
    ''' </summary>
    Public Function GetWorksheetProjectControl() As IProjectObject Implements IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub

    Public Function CloseWorksheet() As Boolean Implements IProjectObject.CloseWorksheet
        Return True
    End Function

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IProjectObject.GetRibbonBar
        Return New DevComponents.DotNetBar.RibbonBar() {}
    End Function

End Class
