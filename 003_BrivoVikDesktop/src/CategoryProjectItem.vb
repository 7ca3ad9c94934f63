Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BeldeVel.ProjectFramework.Definitions
Imports System.IO
Imports System.ComponentModel

''' <summary>
''' Holds one category's name and colour as a project object, stored in its own text file through
''' Save and Load. Name, CategoryName and WorksheetName all read and write the same name field, so
''' they always agree, and changing the name raises no event. Setting the colour to a different
''' value is the only step that notifies the UI: it queues a category message on the manager given
''' at construction. Most worksheet members return fixed values or do nothing.
''' </summary>
Public Class CategoryProjectItem
                Implements IProjectObject

    ''' <summary>
    ''' Backing field for all three name properties, and the name carried by each colour message.
    ''' </summary>
    Private myCategoryName As String
    Private myCategoryColor As Color
    ''' <summary>
    ''' Set only by SetCustomFlag. Save does not write it, so it does not survive a Save and Load.
    ''' </summary>
    Private myIsCustomCategory As Boolean = False

    ''' <summary>
    ''' The colour setter calls this without a null check, so it must be set before the colour
    ''' changes.
    ''' </summary>
    Private myUIUpdateManager As Core.UIUpdateMessageManager

    ''' <summary>
    ''' Read-only applies only in the property grid. Code and Name can still change it.
    ''' </summary>
    <[ReadOnly](True)> _
    Public Property CategoryName() As String
        Get
            Return myCategoryName
        End Get
        Set(ByVal value As String)
            myCategoryName = value
        End Set
    End Property

    Public Property CategoryColor() As Color
        Get
            Return myCategoryColor
        End Get
        Set(ByVal Value As Color)
            ' Only a real change sends a message, and it carries the current name.
            If Value <> myCategoryColor Then
                myCategoryColor = Value
                ' Example: a new item with name "" and colour Red, set to Blue, queues a message
                ' with "" and Blue; setting Blue again queues nothing.
                myUIUpdateManager.EnqueueMessageToBothQueues(New CategoryUIUpdateMessage(myCategoryName, myCategoryColor))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to an empty name and Red, so only a first colour other than Red sends a message.
    ''' </summary>
    Public Sub New(ByVal aUIUpdateManager As Core.UIUpdateMessageManager)
        myCategoryName = ""
        myCategoryColor = Color.Red
        myUIUpdateManager = aUIUpdateManager
    End Sub

    ''' <summary>
    ''' Assigns the fields directly rather than through the colour setter, so construction sends no
    ''' message.
    ''' </summary>
    Public Sub New(ByVal aCategoryName As String, ByVal aCategoryColour As Color, ByVal aUIUpdateManager As Core.UIUpdateMessageManager)
        myCategoryName = aCategoryName
        myCategoryColor = aCategoryColour
        myUIUpdateManager = aUIUpdateManager
    End Sub

    ''' <summary>
    ''' One-way: nothing in this class clears the flag.
    ''' </summary>
    Public Sub SetCustomFlag()
        myIsCustomCategory = True
    End Sub

    Public Event AddObjectToProject(ByVal sender As Object, ByVal e As AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

    <Browsable(False)> _
    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID

    Public Sub Save(ByVal filePath As String) Implements IProjectObject.Save
        ' File format is three lines: the name, the same name again, and the colour as a signed
        ' ARGB integer.
        Using sWriter As StreamWriter = New StreamWriter(filePath)
            ' Both lines read the same field, so the first two lines of the file always match.
            sWriter.WriteLine(Me.CategoryName)
            sWriter.WriteLine(myCategoryName)
            sWriter.WriteLine(myCategoryColor.ToArgb())
        End Using
    End Sub

    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        Try
            ' A missing file throws here and is caught, giving False. The colour goes to the
            ' field, not the property, so loading sends no UI message.
            Using sReader As StreamReader = New StreamReader(filePath)
                CategoryName = sReader.ReadLine()
                ' Overwrites the value just set from line one, so the second line of the file
                ' decides the name.
                myCategoryName = sReader.ReadLine()
                ' A missing line gives Nothing, so Integer.Parse throws and Load returns False.
                ' Fields read before the failure stay changed.
                myCategoryColor = Color.FromArgb(Integer.Parse(sReader.ReadLine()))
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same field as CategoryName. Setting it raises neither ObjectNameChanged nor PropertyChanged.
    ''' </summary>
    Public Property Name As String Implements IProjectObject.Name
        Get
            Return myCategoryName
        End Get
        Set(value As String)
            myCategoryName = value
        End Set
    End Property

    ''' <summary>
    ''' Always reports updated. Assignments are ignored.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return True
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' A default-built item shows as an empty string.
        Return CategoryName
    End Function


#Region " IProjectObject (worksheet members) "
    ' The item is kept in its own file through Save/Load; it opens no worksheet and is not saved in layouts.
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    <Browsable(False)>
    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject

    <Browsable(False)>
    Public Property WorksheetName As String Implements IProjectObject.WorksheetName
        Get
            ' Alias for Name.
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IProjectObject.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property RenameAllowed As Boolean Implements IProjectObject.RenameAllowed
        Get
            Return False
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property WorksheetIcon As Icon Implements IProjectObject.WorksheetIcon
        Get
            Return Nothing
        End Get
    End Property

    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements IProjectObject.LoadFromXML
    End Sub

    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements IProjectObject.SaveToXML
    End Sub

    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        ' Shallow copy: the clone keeps the same InMemoryID, the same UI update manager and the
        ' current AddObjectToProject handlers.
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IProjectObject.GetRibbonBar
        Return Nothing
    End Function

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        ' The event arguments carry the current name. If no handlers are attached, nothing
        ' happens.
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub

    Public Function CloseWorksheet() As Boolean Implements IProjectObject.CloseWorksheet
        ' Returns True because the item has no worksheet to close.
        Return True
    End Function
#End Region
End Class
