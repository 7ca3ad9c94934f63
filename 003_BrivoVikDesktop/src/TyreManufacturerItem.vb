' Represents a tyre manufacturer as a project object with a name, a colour and a Guid identity,
' kept in its own small text file. Cars are registered through Subscribe and Unsubscribe, and
' changing the colour sends a TyreUIUpdateMessage through the UI update manager given to the
' constructor. Most IProjectObject members return fixed answers, since the item opens no
' worksheet. Name, WorksheetName and TyreManufacturerName all read and write the same name field.
' TyreTypeConverter lets property grids show the item as its manufacturer name.
Imports System.ComponentModel
Imports System.IO
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

''' <summary>
''' Makes property grids show the manufacturer name instead of the class name.
''' </summary>
<TypeConverter(GetType(TyreTypeConverter))>
Public Class TyreManufacturerItem
    Implements IProjectObject
    Dim myName As String
    Dim myID As Guid
    Dim myColor As Color
    ''' <summary>
    ''' Cars subscribed to this manufacturer, kept free of duplicates by Subscribe.
    ''' </summary>
    Dim myListOfCars As New List(Of CarProjectItem)
    Dim myUIUpdateManager As UIUpdateMessageManager

    <Browsable(False)> Public ReadOnly Property ID As Guid
        Get
            Return myID
        End Get
    End Property
    <DisplayName("Name")> Public Property TyreManufacturerName As String
        Get
            Return myName
        End Get
        Set(value As String)
            myName = value
            For Each aCar As CarProjectItem In myListOfCars
            Next
        End Set
    End Property
    <DisplayName("Colour")> Public Property TyreManufacturerColor As Color
        Get
            Return myColor
        End Get
        Set(value As Color)
            myColor = value
            For Each aCar As CarProjectItem In myListOfCars
            Next
            ' Every colour change enqueues a message on both queues of the manager, carrying the
            ' name, an empty Guid and the new colour.
            myUIUpdateManager.EnqueueMessageToBothQueues(New TyreUIUpdateMessage(myName, Guid.Empty, myColor))
        End Set
    End Property
    Public Sub Subscribe(aCar As CarProjectItem)
        If myListOfCars.Contains(aCar) = False Then
            myListOfCars.Add(aCar)
        End If
    End Sub
    Public Sub Unsubscribe(aCar As CarProjectItem)
        myListOfCars.Remove(aCar)
    End Sub
    Public Sub New(aUIUpdateManager As UIUpdateMessageManager)
        myName = "New Manufacturer"
        myID = Guid.NewGuid
        myColor = Color.Black
        myUIUpdateManager = aUIUpdateManager
    End Sub
    Public Sub New(aName As String, aColor As Color, aUIUpdateManager As UIUpdateMessageManager)
        ' The <Unknown> manufacturer is the one case given Guid.Empty as its ID; every other name
        ' gets a new Guid.
        If aName = "<Unknown>" Then   'This type does not have an ID (and should only exist once in the application).
            myName = aName
            myID = Guid.Empty
            myColor = aColor
        Else
            myName = aName
            myID = Guid.NewGuid
            myColor = aColor
        End If

        myUIUpdateManager = aUIUpdateManager
    End Sub
    Public Overrides Function ToString() As String
        Return myName
    End Function

    <Browsable(False)> Public Property InMemoryID As System.Guid Implements IProjectObject.InMemoryID

    ''' <summary>
    ''' Reads back the three lines Save writes, in the same order: the Guid, the name, and the
    ''' colour as a signed ARGB integer. A short or malformed file makes a parse call throw rather
    ''' than return False, so True is the only result this returns.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load
        Using aReader As New StreamReader(filePath)
            myID = Guid.Parse(aReader.ReadLine)
            myName = aReader.ReadLine
            myColor = Color.FromArgb(Integer.Parse(aReader.ReadLine))

            aReader.Close()
        End Using
        Return True
    End Function

    Public Sub Save(filePath As String) Implements IProjectObject.Save
        Using aWriter As New StreamWriter(filePath, False)
            aWriter.WriteLine(myID)
            aWriter.WriteLine(myName)
            ' The colour is stored via ToArgb; for example, Color.Black becomes -16777216, which
            ' Color.FromArgb in Load turns back into opaque black.
            aWriter.WriteLine(myColor.ToArgb)
        End Using
    End Sub

    Public Property Name As String Implements IProjectObject.Name
        Get
            Return myName
        End Get
        Set(value As String)
            myName = value
        End Set
    End Property
    ''' <summary>
    ''' Always True, and assignments are ignored.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property
    Public Event AddObjectToProject As EventHandler(Of AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject
    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

#Region " IProjectObject (worksheet members) "
    ' The item is kept in its own file through Save/Load; it opens no worksheet and is not saved in layouts.
    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    <Browsable(False)>
    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject

    <Browsable(False)>
    Public Property WorksheetName As String Implements IProjectObject.WorksheetName
        Get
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
        ' MemberwiseClone is shallow: the copy shares the subscribed-car list and the UI update
        ' manager with the original, so subscriptions made through either affect both.
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IProjectObject.GetWorksheetProjectControl
        ' Returns the item itself, since it has no separate worksheet control.
        Return Me
    End Function

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IProjectObject.GetRibbonBar
        Return Nothing
    End Function

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub

    Public Function CloseWorksheet() As Boolean Implements IProjectObject.CloseWorksheet
        Return True
    End Function
#End Region
End Class
''' <summary>
''' Converts a TyreManufacturerItem to its display text; conversion to String is the only one
''' advertised.
''' </summary>
Public Class TyreTypeConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
        If (destinationType Is GetType(String)) Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' A Nothing value, or any destination other than String, yields &lt;NONE&gt;; a value of
    ''' another type makes CType throw InvalidCastException.
    ''' </summary>
    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
        If (destinationType Is GetType(String)) Then
            Dim aTMI As TyreManufacturerItem = CType(value, TyreManufacturerItem)
            If aTMI IsNot Nothing Then Return aTMI.TyreManufacturerName
        End If

        Return "<NONE>"
    End Function
End Class
