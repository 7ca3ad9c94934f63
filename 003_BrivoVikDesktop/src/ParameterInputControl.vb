' Provides a labelled free-text parameter input for the IUserInputControl contract. The textbox is
' bound to UserEnteredParameter. Validation passes the description and the current value to a
' caller-supplied test delegate and turns any exception into a logged failure.
Imports System.ComponentModel
Imports BeldeVel.Core
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports NLog

Public Class ParameterInputControl
    Implements IUserInputControl
    Private Shared logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    Private myDescription As String
    ''' <summary>
    ''' Receives the description and the entered value; its Boolean result is the validation result.
    ''' </summary>
    Private myInputTestFunction As ProtocolImportParameterDescription.TestValidityOfInput

#Region "Property Definitions"
    Public Property UserEnteredParameter As String = ""
#End Region

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(aDescription As String, anInputTestFunction As ProtocolImportParameterDescription.TestValidityOfInput)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        myDescription = aDescription
        myInputTestFunction = anInputTestFunction
        lbl_FileDescription.Text = aDescription + ": "
        ' OnPropertyChanged pushes each edit into UserEnteredParameter, so validation sees the
        ' text as typed.
        tb_FileLocation.DataBindings.Add(New Binding("Text", Me, "UserEnteredParameter", False,
            DataSourceUpdateMode.OnPropertyChanged))
    End Sub

    Public Sub SetAppearance() Implements IUserInputControl.SetAppearance
        lbl_FileDescription.Height = tb_FileLocation.Height
    End Sub

    Public Function ValidateUserInput() As Boolean Implements IUserInputControl.ValidateUserInput
        Try
            Return myInputTestFunction.Invoke(myDescription, UserEnteredParameter)
        Catch ex As Exception
            logger.Error(ex, "{A49D881C-E222-4315-B0D0-D32FEA9434AA}",
                         "Error validating user input in ParameterInputControl")
            Return False
        End Try

    End Function

    Public Function GetUserInput() As String Implements IUserInputControl.GetUserInput
        Return UserEnteredParameter
    End Function
End Class
