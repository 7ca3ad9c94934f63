''' <summary>
''' Routes save requests from two buttons to callbacks supplied by the creator. SetValues stores a
''' file path and marks the item as added. After that, the Save button hands the stored path to the
''' save callback. Before that, Save raises the add-to-project callback instead, and the other
''' button always does.
''' </summary>
Public Class SaveSaveAsController

    Private myIsAddedToProject As Boolean
    Private myFilePath As String

    Public Sub New(aSaveFunction As SaveDelegate, aRaiseAddToProjectEventDelegate As RaiseAddToProjectEventDelegate)

        InitializeComponent()

        mySaveDelegate = aSaveFunction
        myRaiseAddToProjectEventDelegate = aRaiseAddToProjectEventDelegate
    End Sub

    Public Property IsAddedToProject As Boolean
        Get
            Return myIsAddedToProject
        End Get
        Set(ByVal value As Boolean)
            myIsAddedToProject = value
        End Set
    End Property

    ''' <summary>
    ''' Must run before Save can reach the save callback. Calling it again replaces the path used by
    ''' later saves.
    ''' </summary>
    Public Sub SetValues(aFilePath As String)

        myFilePath = aFilePath
        myIsAddedToProject = True
    End Sub

    Private mySaveDelegate As SaveDelegate
    Private myRaiseAddToProjectEventDelegate As RaiseAddToProjectEventDelegate

    Private Sub btn_SaveToProject_Click(sender As Object, e As EventArgs) Handles btn_SaveToProject.Click

        myRaiseAddToProjectEventDelegate.Invoke()
    End Sub

    Private Sub btn_Save_Click(sender As Object, e As EventArgs) Handles btn_Save.Click

        ' The flag chooses the branch. Setting IsAddedToProject to True without SetValues passes
        ' whatever path is stored, possibly Nothing.
        If myIsAddedToProject Then
            mySaveDelegate.Invoke(myFilePath)
        Else
            myRaiseAddToProjectEventDelegate.Invoke()
        End If
    End Sub

    Public Delegate Sub SaveDelegate(aFilePath As String)
    Public Delegate Sub RaiseAddToProjectEventDelegate()
End Class
