Partial Class NLSStopTimeSelectionTree
    Inherits DevComponents.AdvTree.AdvTree

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(container As System.ComponentModel.IContainer)
        MyClass.New()

        If container IsNot Nothing Then
            container.Add(Me)
        End If
    End Sub

    '''<summary> 
    '''Clean up any resources being used. 
    '''</summary> 
    '''<param name="disposing">true if managed resources should be disposed; otherwise, false.</param> 
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    '''<summary> 
    '''Required method for Designer support - do not modify 
    '''the contents of this method with the code editor. 
    '''</summary> 
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

End Class
