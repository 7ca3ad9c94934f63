' Holds one driver's identifier with first and last names, and builds a display name from them as
' the first name followed by the upper-cased last name.
Imports System.IO.Compression
Imports Newtonsoft.Json

Public Class DriverNameDatabaseItem
    Public Property FIAName As String = ""
    Public Property FirstName As String = ""
    Public Property LastName As String = ""

    Public Sub New()

    End Sub

    Public Sub New(anFIAName As String)
        FIAName = anFIAName
    End Sub

    Public Sub New(anFIAName As String, aFirstName As String, aLastName As String)
        FIAName = anFIAName
        FirstName = aFirstName
        LastName = aLastName
    End Sub

    ''' <summary>
    ''' For FirstName "first" and LastName "last" this returns "first LAST"; an empty first name
    ''' leaves a leading space.
    ''' </summary>
    Public Function GetAlKamelName() As String
        Return FirstName & " " & LastName.ToUpper
    End Function
End Class
