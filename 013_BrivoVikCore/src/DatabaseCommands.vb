''' <summary>
''' Declares a class with no members, so it holds no state and runs no code.
''' </summary>
Public Class DatabaseCommands

End Class
