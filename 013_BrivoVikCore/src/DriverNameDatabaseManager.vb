' Keeps a bindable list of driver name records, finds drivers in it with linear scans by
' identifier or by first and last name, and loads a default list from a JSON file in the
' application's Data folder.
Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports BeldeVel.Core.WinForms.Helpers

Public Class DriverNameDatabaseManager
    Public Property ListOfDrivers As System.ComponentModel.BindingList(Of DriverNameDatabaseItem)

    Public Sub New()
        ListOfDrivers = New System.ComponentModel.BindingList(Of DriverNameDatabaseItem)
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive match on FIAName; the first match wins, and Nothing comes back when
    ''' none matches.
    ''' </summary>
    Public Function GetDriverByFIAID(anFIAID As String) As DriverNameDatabaseItem
        For Each aDriver In ListOfDrivers
            If aDriver.FIAName = anFIAID Then
                Return aDriver
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Both sides are lower-cased before comparing, so input that differs only in case still
    ''' matches; the first match in list order wins.
    ''' </summary>
    Public Function GetDriverByFirstAndLastName(aFirstName As String, aLastName As String) As DriverNameDatabaseItem
        Dim firstNameLower As String = aFirstName.ToLower
        Dim lastNameLower As String = aLastName.ToLower
        For Each aDriver In ListOfDrivers
            If aDriver.FirstName.ToLower = firstNameLower AndAlso aDriver.LastName.ToLower = lastNameLower Then
                Return aDriver
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the file cannot be opened for reading; otherwise the whole file is
    ''' deserialized into a new manager, so its ListOfDrivers comes from the file.
    ''' </summary>
    Public Shared Function GetDefaultManager() As DriverNameDatabaseManager
        Dim dbFileName As String = AppDomain.CurrentDomain.BaseDirectory + "\Data\DriverDatabase.ddb"
        If FileHelperFunctionsWinForms.FileCanBeOpenedForRead(dbFileName) Then
            Return JsonConvert.DeserializeObject(Of Core.DriverNameDatabaseManager)(IO.File.ReadAllText(dbFileName))
        Else
            Return Nothing
        End If
    End Function
End Class
