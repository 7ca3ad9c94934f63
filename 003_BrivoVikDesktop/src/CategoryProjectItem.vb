Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BeldeVel.ProjectFramework.Definitions
Imports System.IO
Imports System.ComponentModel

Public Class CategoryProjectItem
                Implements IProjectObject

    Private myCategoryName As String
    Private myCategoryColor As Color
    Private myIsCustomCategory As Boolean = False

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
                myUIUpdateManager.EnqueueMessageToBothQueues(New CategoryUIUpdateMessage(myCategoryName, myCategoryColor))
            End If
        End Set
    End Property

    Public Sub New(ByVal aUIUpdateManager As Core.UIUpdateMessageManager)
        myCategoryName = ""
        myCategoryColor = Color.Red
        myUIUpdateManager = aUIUpdateManager
    End Sub

    Public Sub New(ByVal aCategoryName As String, ByVal aCategoryColour As Color, ByVal aUIUpdateManager As Core.UIUpdateMessageManager)
        myCategoryName = aCategoryName
        myCategoryColor = aCategoryColour
        myUIUpdateManager = aUIUpdateManager
    End Sub

    Public Sub SetCustomFlag()
        myIsCustomCategory = True
    End Sub

    Public Event AddObjectToProject(ByVal sender As Object, ByVal e As AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

    <Browsable(False)> _
    Public Property InMemoryID As Guid Implements IProjectObject.InMemoryID

    Public Sub Save(ByVal filePath As String)
        ' File format is three lines: the name, the same name again, and the colour as a signed
        ' ARGB integer.
        Using sWriter As StreamWriter = New StreamWriter(filePath)
            sWriter.WriteLine(Me.CategoryName)
            sWriter.WriteLine(myCategoryName)
            sWriter.WriteLine(myCategoryColor.ToArgb())
        End Using
    End Sub

    Public Function Load(filePath As String) As Boolean
        Try
            Using sReader As StreamReader = New StreamReader(filePath)
                CategoryName = sReader.ReadLine()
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
        Return CategoryName
    End Function

End Class
