' Defines an abstract manager for car, driver, class, category and session profile lookups, and
' supplies shared queries that classify a session's stints. Derived classes implement the profile
' lookups. The stint queries here work only through a database context chosen by the software mode
' given to the constructor. The lap-count threshold, also given to the constructor, divides a
' driver's stints into qualifying-length and race-length groups.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.DAL

Public MustInherit Class BaseCarProfileManager


  ''' <summary>
  ''' Concrete managers implement these lookups. The stint queries below do not call them, so they
  ''' can be overridden separately.
  ''' </summary>
  Public MustOverride Function GetCarProfilesAsync() As Task(Of List(Of CarProfileItem))
  Public MustOverride Function GetCarProfiles() As List(Of CarProfileItem)
  Public MustOverride Function GetCarProfile(aCarID As String) As CarProfileItem
  Public MustOverride Function GetAllCarsForClass(aClassID As String) As List(Of String)
  Public MustOverride Function GetClassForCar(aCarID As String) As String
  Public MustOverride Function GetCarForDriver(aDriverID As String) As String
  Public MustOverride Function GetDriverByID(aDriverID As String) As DriverProfileItem
  Public MustOverride Function GetAllDriversForCar(aCarID As String) As List(Of String)

  Public MustOverride Function GetAllActiveCarsForSession(aSessionID As String) As List(Of String)
  Public MustOverride Function GettAllActiveDriversForCarForSession(aSessionID As String, aCarID As String) As List(Of String)

  Public MustOverride Function GetCategoryByID(aCategoryID As String) As CategoryProfileItem

  Public MustOverride Function GetSessionByID(aSessionID As String) As SessionProfileItem

  ''' <summary>
  ''' Passed to BaseDatabaseInterface.GetDBContext in every query, so it decides which database
  ''' context each query opens.
  ''' </summary>
  Private mySoftwareMode As BrivoVikCoreGlobals.eSoftwareMode
  Private _IsAsync As Boolean = False
  Public Property IsAsync As Boolean
    Get
      Return _IsAsync
    End Get
    Set(value As Boolean)
      _IsAsync = value
    End Set
  End Property

  Private myAllowFirstLapAsBest As Boolean

  ''' <summary>
  ''' Set only through the constructor, so it stays fixed for the lifetime of the manager.
  ''' </summary>
  Public ReadOnly Property AllowFirstLapAsBest
    Get
      Return myAllowFirstLapAsBest
    End Get
  End Property


  ''' <summary>
  ''' Minimum TotalNumberOfLaps for a stint to count as a race stint. Qualifying stints must stay
  ''' below it.
  ''' </summary>
  Private myNumberOfLapsForRaceStint As Integer

  ''' <summary>
  ''' All three settings are captured here. Only IsAsync can be changed afterwards.
  ''' </summary>
  Public Sub New(aSoftwareMode As BrivoVikCoreGlobals.eSoftwareMode, aNumberOfLapsForRaceStint As Integer, aAllowFirstLapAsBest As Boolean)
    mySoftwareMode = aSoftwareMode
    myNumberOfLapsForRaceStint = aNumberOfLapsForRaceStint
    myAllowFirstLapAsBest = aAllowFirstLapAsBest
  End Sub

  Public Overridable Function GetAllStintIDsForCar(aSessionID As String, aCarID As String) As List(Of String)
    Dim myStintIDList As List(Of String)

    ' Each query opens its own context and disposes it before returning. ToList runs the query
    ' inside the Using block, so the returned list no longer depends on the context.
    Using myDBContext As IBrivoVikContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
      myStintIDList = myDBContext.Stints.Where(
        Function(stints) stints.SessionID = aSessionID And stints.CarID = aCarID).Select(
        Function(stints) stints.StintID).ToList()
  End Using

  Return myStintIDList

  End Function

  Public Overridable Function GetAllStintIDsForDriver(aSessionID As String, aCarID As String, aDriverID As String) As List(Of String)
    Dim myStintIDList As List(Of String)

    Using myDBcontext As IBrivoVikContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
      ' Unlike the car-level query above, this one drops stints with fewer than two laps.
      myStintIDList = myDBcontext.Stints.
      Where(
        Function(stints) stints.SessionID = aSessionID _
                         And stints.CarID = aCarID _
                         And stints.DriverID = aDriverID _
                         And stints.TotalNumberOfLaps >= 2).
      Select(
        Function(stints) stints.StintID).ToList()
    End Using
    Return myStintIDList
  End Function

  Public Overridable Function GetIDsForStint(aStintID As String) As String()
    Dim myIDs As String()

    Using myDBcontext As IBrivoVikContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
      ' Builds an array in the fixed order SessionID, CarID, DriverID. Callers index it by that
      ' position. First throws when no stint has the given ID.
      myIDs = myDBcontext.Stints.
        Where(
          Function(stints) stints.StintID = aStintID).
        Select(
          Function(stints) New List(Of String)() _
      From {stints.SessionID, stints.CarID, stints.DriverID}).
      First.
      ToArray

    End Using
    Return myIDs
  End Function

  Public Overridable Function GetIndexForStint(aStintID As String) As String
    Dim myStintNumber As String

    Using myDBcontext As IBrivoVikContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
      ' Adds one to the stored StintNumber, so a stint stored as 0 is reported as 1. When no stint
      ' matches, FirstOrDefault yields the default of the projected value, and that value is
      ' converted to the String result.
      myStintNumber = myDBcontext.Stints.
        Where(
          Function(stints) stints.StintID = aStintID).
        Select(
          Function(stints) stints.StintNumber + 1).
        FirstOrDefault

    End Using

    Return myStintNumber
  End Function

  Public Overridable Function GetSessionType(aSessionID As String) As Enums.eSessionType
    Dim myNullableType As Integer?
    Dim mySessionType As Enums.eSessionType

    Using myDbcontext As IBrivoVikContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
      myNullableType = myDbcontext.SessionTables.
        Where(
          Function(sessions) sessions.ID = aSessionID).
        Select(
          Function(sessions) sessions.SessionType).
        FirstOrDefault
    End Using
    ' A missing session, or a session whose type column is null, falls back to Unknown instead of
    ' failing the cast.
    If Not IsDBNull(myNullableType) AndAlso Not myNullableType Is Nothing Then
      mySessionType = CType(myNullableType, Enums.eSessionType)
    Else
      mySessionType = Enums.eSessionType.Unknown
    End If
    Return mySessionType
  End Function

  Public Overridable Function GetAllRaceStintIDsForCar(aSessionID As String, aCarID As String, aDriverID As String) As List(Of String)
    Dim myStintIDList As List(Of String)

    Using myDBContext As IBrivoVikContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
      ' With a threshold of 10, a stint of 10 or more laps counts as a race stint.
      myStintIDList = myDBContext.Stints.Where(
        Function(stints) stints.SessionID = aSessionID _
                         And stints.CarID = aCarID _
                         And stints.DriverID = aDriverID _
                         And stints.TotalNumberOfLaps >= myNumberOfLapsForRaceStint).Select(
                         Function(stints) stints.StintID).ToList()
    End Using

    Return myStintIDList
  End Function

  Public Overridable Function GetAllQualiStintIDsForCar(aSessionID As String, aCarID As String, aDriverID As String) As List(Of String)
    Dim myStintIDList As List(Of String)

    Using myDBContext As IBrivoVikContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
      ' With a threshold of 10, stints of 2 to 9 laps count as qualifying stints. A one-lap stint
      ' appears in neither this list nor the race list. With a threshold of 2 or less, this list
      ' is always empty.
      myStintIDList = myDBContext.Stints.Where(
        Function(stints) stints.SessionID = aSessionID _
                         And stints.CarID = aCarID _
                         And stints.DriverID = aDriverID _
                         And stints.TotalNumberOfLaps >= 2 _
                         And stints.TotalNumberOfLaps < myNumberOfLapsForRaceStint).Select(
        Function(stints) stints.StintID).ToList()

    End Using

    Return myStintIDList
  End Function

End Class
