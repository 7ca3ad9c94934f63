' Abstract base that keeps protected car fields for subclasses, which must implement the number,
' color and read-only ID properties.
Imports System.Drawing

Public MustInherit Class BaseCarItem

    Protected myCarID As String

    Protected myCarNumber As String

    Protected myCarColor As Color


    ''' <summary>
    ''' Team name and make start as empty strings, while the other fields start unset.
    ''' </summary>
    Protected myTeamName As String = ""
    Protected myCarMake As String = ""


    Public MustOverride Property CarNumber As String
    Public MustOverride Property CarColor As Color
    Public MustOverride ReadOnly Property CarID As String

End Class
