''' <summary>
''' A row of four flag buttons in a one-row table, each 25% wide.
''' </summary>
Public Class ForceSessionStatus
  Public Sub New()

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()
  End Sub
End Class
