''' <summary>
''' Creates its handle on first show but stays hidden, giving a usable Invoke target.
''' </summary>
Public Class FormForInvoke
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        If Not IsHandleCreated Then
            CreateHandle()
            value = False
        End If
        MyBase.SetVisibleCore(value)
    End Sub
End Class
