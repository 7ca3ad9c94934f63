' Configures the shared car-profile manager base for server mode, stores the profile identifier it
' is created with, and flags the instance as asynchronous. It overrides the base lookups for car
' profiles, drivers, categories, sessions and class membership.
Imports BeldeVel.Core.NETStandard.Enums
Imports BrivoVik.Core.Definitions.BrivoVikCoreGlobals

Public Class ServerCarProfileManager
    Inherits BaseCarProfileManager

#Region "Implementation Details"
    Private myCarProfileID As Integer

#End Region

    ''' <summary>
    ''' Every instance uses Server mode with the same other two base settings; only the profile
    ''' identifier varies.
    ''' </summary>
    Public Sub New(aCarProfileID As Integer)
        MyBase.New(eSoftwareMode.Server, 15, False)
        myCarProfileID = aCarProfileID
        ' This is assigned after the base constructor has run, so it replaces any IsAsync value
        ' set there.
        IsAsync = True
    End Sub

    Public Overrides Function GetCarProfiles() As List(Of CarProfileItem)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetAllCarsForClass(aClassID As String) As List(Of String)

    End Function

    Public Overrides Function GetClassForCar(aCarID As String) As String

    End Function

    Public Overrides Function GetCarForDriver(aDriverID As String) As String
        Throw New NotImplementedException()
    End Function


    Public Overrides Function GetCarProfile(aCarID As String) As CarProfileItem
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetDriverByID(aDriverID As String) As DriverProfileItem
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetAllDriversForCar(aCarID As String) As List(Of String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetCategoryByID(aCategoryID As String) As CategoryProfileItem
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetSessionByID(aSessionID As String) As SessionProfileItem
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GettAllActiveDriversForCarForSession(aSessionID As String, aCarID As String) As List(Of String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetAllActiveCarsForSession(aSessionID As String) As List(Of String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Async Function GetCarProfilesAsync() As Task(Of List(Of CarProfileItem))

    End Function
End Class
