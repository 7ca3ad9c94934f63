''' <summary>
''' Values of the session's yes/no text columns, such as whether a driver is in the car. Readers
''' compare them without regard to letter case.
''' </summary>
Public NotInheritable Class Session
    Public Const myYes As String = "Yes"
    Public Const myNo As String = "No"
End Class
