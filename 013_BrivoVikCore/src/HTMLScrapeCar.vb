''' <summary>
''' Holds one car's scraped timing state: its identity, driver, lap and sector times, pit status and
''' update flags. Lap times and the completed-lap count start at -1 until they are known.
''' </summary>
Public Class HTMLScrapeCar
  Public Property ID As String
  Public Property CarMake As String
  Public Property ClassID As String = "Unknown"
  Public Property Team As String
  Public Property DriverName As String = ""
  Public Property LastLapTime As Double = -1
  Public Property BestLapTime As Double = -1
  Public Property BestLapIncorrectCounter As Integer = 0
  Public Property IsInPits As Boolean = false
  Public Property NumberOfPitStops As Integer = 0
  Public Property LastSectorTimes As List(Of Double) = new List(Of Double)
  Public Property NumberOfLapsCompleted As Integer = -1
  Public Property TotalLapsIncorrectCounter As Integer = 0
  Public Property ResultUpdated As Boolean = False
  Public Property IsInOutlap As Boolean = False
  Public Property LastResultsUpdate As DateTime = DateTime.Now
  Public Sub New( anID As String,  
                  aCarMake As String,  
                  aTeam As String)
    ID = anID
    CarMake = aCarMake
    Team = aTeam
  End Sub
  
  Public Sub UpdateNumberOfSectors( aNumber As Integer)
    ' LastSectorTimes only grows here; a smaller target leaves the list unchanged.
    If Me.LastSectorTimes.Count <> aNumber Then
      ' Each padded sector gets an even share of 800. For example, 4 sectors gives 200 each, so an
      ' empty list becomes four entries of 200.
      Dim sectorTime = CDbl(IIf(aNumber > 0, 800/aNumber, 800))
      If aNumber > Me.LastSectorTimes.Count Then
        Do While Me.LastSectorTimes.Count < aNumber
          Me.LastSectorTimes.Add(sectorTime)
        Loop
      End If
    End If
  End Sub
End Class
