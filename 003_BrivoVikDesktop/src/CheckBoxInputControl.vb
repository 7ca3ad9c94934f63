Imports System.ComponentModel
Imports BrivoVik.Core

Public Class CheckBoxInputControl
    Implements IUserInputControl

    Private myDescription As String

    Public Property ParameterValue As Boolean = False


    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(aDescription As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myDescription = aDescription
        Me.CheckBoxX1.Text = aDescription

        Me.CheckBoxX1.DataBindings.Add(New Binding("Checked", Me, "ParameterValue", False, DataSourceUpdateMode.OnPropertyChanged))
    End Sub

    Public Sub SetAppearance() Implements IUserInputControl.SetAppearance

    End Sub

    Public Function ValidateUserInput() As Boolean Implements IUserInputControl.ValidateUserInput

        Return True

    End Function

    Public Function GetUserInput() As String Implements IUserInputControl.GetUserInput
        Return Me.ParameterValue.ToString()
    End Function
End Class
