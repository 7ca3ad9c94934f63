' Keeps one car's row in the lap overview: its laps, its pit stops and its attack-mode periods,
' all fed by UI update messages. A lap message updates the lap with the same ID or creates one. A
' new lap is also registered in its stint's collection and in myAllLaps, which track best lap
' times. Pit stop messages move the end of the matching in-lap and the start of the out-lap. The
' lap path applies the same adjustment from pit stops already stored. Numeric tag messages store
' the attack-mode duration or open a new attack-mode period. Pit stops and attack modes are
' resized with the laps in UpdatePanelDimensions and painted by HandleAdditionalDrawing.
Imports System.Drawing
Imports BrivoVik.Core.Definitions
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.SessionOverview.BaseItems
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Linq
Imports BeldeVel.Core.NETStandard.Extensions

Public Class LapOverviewCar
  Inherits BaseOverviewElementOwner(Of Guid, LapOverviewOptions, LapOverviewLap)

  Public Sub New(aCarID As String, aCategoryID As String, aCarColour As Color, anOptions As BaseOverviewOptions, trackLength As Double)
    MyBase.New(aCarID, aCategoryID, aCarColour, anOptions, trackLength)
  End Sub

  ''' <summary>
  ''' Returns True when the colour or the category changed, so the caller can tell whether anything
  ''' changed. A new colour is pushed to every lap so the laps keep the car colour.
  ''' </summary>
  Public Function HandleCarMessage(aMessage As CarUIUpdateMessage) As Boolean
    Dim result As Boolean = False
    If Not (DrawingColour = aMessage.CarColor) Then
      DrawingColour = aMessage.CarColor
      For Each aLap In DrawableElements
        aLap.DrawingColour = DrawingColour
      Next
      result = True
    End If
    ' The category is left as it is when the message carries exactly the fixed literal compared
    ' here.
    If Not (CategoryID = aMessage.CategoryString) AndAlso Not aMessage.CategoryString = "%^&*&^%" Then
      CategoryID = aMessage.CategoryString
      result = True
    End If
    Return result
  End Function

  Public Sub HandleLapMessage(aMessage As LapUIUpdateMessage, anOptions As BaseOverviewOptions, aTimeInSeconds As Boolean, aYCoordinate As Double)
    ' Lap messages with a red track status are ignored entirely, both for known and for new laps.
    If Not (aMessage.TrackStatus = BrivoVik.Core.Definitions.Enums.eTrackStatus.Red) Then
      For Each aLap In DrawableElements
        If aLap.ID = aMessage.LapID Then
          ' Times come from the session clock, e.g. ElapsedTime 3600 and Laptime 95 give StartTime
          ' 3505 and EndTime 3600. Pit stop adjustments in UpdateLapStartEndTime may then
          ' overwrite them.
          aLap.StartTime = aMessage.ElapsedTime - aMessage.Laptime
          aLap.EndTime = aMessage.ElapsedTime
          aLap.StintID = aMessage.StintID
          UpdateLapStartEndTime(aLap, anOptions)
          UpdatePanelDimensions(anOptions, aYCoordinate)
          Exit Sub
        End If
      Next
      Dim aLapsByStint As LapOverviewStint = Nothing
      ' A stint's collection is created the first time any message names that stint ID.
      If Not myLapsByStint.TryGetValue(aMessage.StintID, aLapsByStint) Then
        aLapsByStint = New LapOverviewStint(aMessage.StintID)
        myLapsByStint.Add(aMessage.StintID, aLapsByStint)
      End If
      'New Message!
      Dim aNewLap As New LapOverviewLap(aMessage.LapID, DrawingColour, aMessage.LapNumber, aMessage.IsInLap, aMessage.IsOutLap, aMessage.Laptime, aTimeInSeconds, aMessage.DriverName, aMessage.StintID, aLapsByStint, myAllLaps, Options, GetDriverReportName(aMessage.DriverName), TrackLength)
      aNewLap.BestType = aMessage.LapBestType
      aNewLap.StartTime = aMessage.ElapsedTime - aMessage.Laptime
      aNewLap.EndTime = aMessage.ElapsedTime
      aNewLap.StintID = aMessage.StintID
      UpdateLapStartEndTime(aNewLap, anOptions)
      DrawableElements.Add(aNewLap)
      UpdatePanelDimensions(anOptions, aYCoordinate)
      ' The list is re-sorted after each insert, so laps stay ordered by start time even when
      ' messages arrive out of order.
      DrawableElements.Sort(Function(x1, x2) x1.StartTime.CompareTo(x2.StartTime))
      Dim aTempLap As LapOverviewLap = Nothing
      ' A lap is added to a collection only once per ID. The best time only ever decreases: with a
      ' best of 96.2, a new valid 95.8 becomes the best, while 97.0 is ignored.
      If Not aLapsByStint.Laps.TryGetValue(aMessage.LapID, aTempLap) Then
        aLapsByStint.Laps.Add(aNewLap.ID, aNewLap)
        If aNewLap.LapTime.IsValid AndAlso aNewLap.LapTime < aLapsByStint.BestLapTime Then
          aLapsByStint.BestLapTime = aNewLap.LapTime
        End If
      End If
      If Not myAllLaps.Laps.TryGetValue(aMessage.LapID, aTempLap) Then
        myAllLaps.Laps.Add(aNewLap.ID, aNewLap)
        If aNewLap.LapTime.IsValid AndAlso aNewLap.LapTime < myAllLaps.BestLapTime Then
          myAllLaps.BestLapTime = aNewLap.LapTime
        End If
      End If
    End If
  End Sub

  Private myDriverReportNames As New Dictionary(Of String, String)

  ''' <summary>
  ''' Until a driver options message supplies a report name, the driver ID itself is stored and
  ''' returned as the report name.
  ''' </summary>
  Private Function GetDriverReportName(aDriverID As String) As String
    If Not myDriverReportNames.ContainsKey(aDriverID) Then
      myDriverReportNames.Add(aDriverID, aDriverID)
    End If
    Return myDriverReportNames(aDriverID)
  End Function

  Private myLapsByStint As New Dictionary(Of Guid, LapOverviewStint)
  ''' <summary>
  ''' Guid.Empty identifies this collection, which gathers laps from every stint for the overall
  ''' best time.
  ''' </summary>
  Private myAllLaps As New LapOverviewStint(Guid.Empty)

  ''' <summary>
  ''' For a known lap only BestType is updated. Otherwise a lap is created from the best-lap data,
  ''' with start and end times of -1, neither in-lap nor out-lap. This lap is not re-sorted.
  ''' </summary>
  Public Sub HandleBestLapMessage(aMessage As BestLapUIUpdateMessage, aTimeInSeconds As Boolean)
    For Each aLap In DrawableElements
      If aLap.ID = aMessage.BestLapID Then
        aLap.BestType = aMessage.BestType
        Exit Sub
      End If
    Next
    Dim aLapsByStint As LapOverviewStint = Nothing
    If Not myLapsByStint.TryGetValue(aMessage.StintID, aLapsByStint) Then
      aLapsByStint = New LapOverviewStint(aMessage.StintID)
      myLapsByStint.Add(aMessage.StintID, aLapsByStint)
    End If
    'New Message!
    Dim aNewLap As New LapOverviewLap(aMessage.BestLapID, DrawingColour, aMessage.BestLapIn, False, False, aMessage.LapTime, aTimeInSeconds, aMessage.BestDriver, aMessage.StintID, aLapsByStint, myAllLaps, Options, GetDriverReportName(aMessage.BestDriver), TrackLength)
    aNewLap.BestType = aMessage.BestType
    aNewLap.StartTime = -1
    aNewLap.EndTime = -1
    DrawableElements.Add(aNewLap)
    Dim aTempLap As LapOverviewLap = Nothing
    If Not aLapsByStint.Laps.TryGetValue(aMessage.BestLapID, aTempLap) Then
      aLapsByStint.Laps.Add(aNewLap.ID, aNewLap)
      If aNewLap.LapTime.IsValid AndAlso aNewLap.LapTime < aLapsByStint.BestLapTime Then
        aLapsByStint.BestLapTime = aNewLap.LapTime
      End If
    End If
    If Not myAllLaps.Laps.TryGetValue(aMessage.BestLapID, aTempLap) Then
      myAllLaps.Laps.Add(aNewLap.ID, aNewLap)
      If aNewLap.LapTime.IsValid AndAlso aNewLap.LapTime < myAllLaps.BestLapTime Then
        myAllLaps.BestLapTime = aNewLap.LapTime
      End If
    End If
  End Sub

  ''' <summary>
  ''' Only pit stops whose in-lap and out-lap numbers differ are used. If several match, the last
  ''' one in the list wins.
  ''' </summary>
  Private Sub UpdateLapStartEndTime(aLap As LapOverviewLap, anOptions As BaseOverviewOptions)
    If aLap.IsInLap Then
      For Each aPitStop In myListOfPitStops.Where(Function(x) Not (x.InLapNumber = x.OutLapNumber))
        If aPitStop.InLapNumber = aLap.LapNumber Then
          aLap.EndTime = aPitStop.StartTime
        End If
      Next
    End If
    If aLap.IsOutLap Then
      For Each aPitStop In myListOfPitStops.Where(Function(x) Not (x.InLapNumber = x.OutLapNumber))
        If aPitStop.OutLapNumber = aLap.LapNumber Then
          aLap.StartTime = aPitStop.EndTime
        End If
      Next
    End If
  End Sub

  Private myListOfPitStops As New List(Of LapOverviewPitstop)

  Private myListOfAttackModes As New List(Of LapOverviewAttackMode)

  ''' <summary>
  ''' Default duration, replaced when the attack-mode time tag arrives. Every new attack mode's end
  ''' is its start plus this value.
  ''' </summary>
  Private attackModeTime As Double = 240

  ''' <summary>
  ''' A new attack mode is started only while this is 0. It is reset to 0 when no stored attack mode
  ''' ends after the incoming tag time.
  ''' </summary>
  Private timeOfLastActivation As Integer

  Private realPowerMode As String

  Public Sub HandleLapNumericTagUIUpdateMessage(ByVal aMessage As LapNumericTagUIUpdateMessage, ByVal anOptions As BaseOverviewOptions, aYCoordinate As Double)
    Dim aTagValue As Double = aMessage.TagValue
    ' Negative tag values and messages for other cars are dropped before anything else happens.
    If aTagValue < 0 OrElse String.Compare(aMessage.ItemID, CarID) <> 0 Then
      Exit Sub
    End If

    Dim theTagType As Guid = aMessage.TagTypeID
    'Attack Mode Time
    If theTagType = Guid.Parse("E1465524-30B3-41B0-9752-E5FC2A1767D6") Then
      attackModeTime = aTagValue
      Return
    End If
    'Handle Power Mode
    Dim powerElectionMode As String = WinFormsControlsUserOptions.FormulaEDefaultPower
    Dim aTagTime As Double = aTagValue
    If String.Compare(aMessage.ItemID, CarID) = 0 Then
      Select Case theTagType
        Case Guid.Parse("111B540D-9127-40F3-A7F0-BFADAE10C713")
          powerElectionMode = WinFormsControlsUserOptions.FormulaEDefaultPower
        Case Guid.Parse("E488DEBC-8C88-4340-B0F9-2B3BDCC8DAD5")
          powerElectionMode = WinFormsControlsUserOptions.FormulaEPowerMode
        Case Guid.Parse("58BFB433-2305-463C-BDBF-3C0D54AFCBFD")
          powerElectionMode = WinFormsControlsUserOptions.FormulaEPowerMode
      End Select
      'Attackmode over - Check the tag time
      Dim timeToSetLastActivation As Boolean = True
      ' Example: with a stored period 1000 to 1240, a tag at 1100 keeps the flag False, so no new
      ' period starts. A tag at 1300 leaves the flag True and resets the activation time.
      For Each aAttackMode In myListOfAttackModes
        If aAttackMode.EndTime > aTagTime Then timeToSetLastActivation = False
        UpdatePanelDimensions(anOptions, aYCoordinate)
      Next
      If timeToSetLastActivation Then timeOfLastActivation = 0
      ' Example: a qualifying tag at 1300 with a duration of 240 creates StartTime 1300, EndTime
      ' 1540 and sets timeOfLastActivation to 1300. The index is the current list count, so
      ' indices run 0, 1, 2.
      If CDbl(powerElectionMode) = WinFormsControlsUserOptions.FormulaEPowerMode AndAlso
         timeOfLastActivation = 0 Then
        Dim aAttackMode As New LapOverviewAttackMode(myListOfAttackModes.Count, attackModeTime, Options)
        aAttackMode.StartTime = aTagTime
        aAttackMode.EndTime = aTagTime + attackModeTime
        timeOfLastActivation = CInt(aTagTime)
        myListOfAttackModes.Add(aAttackMode)
        UpdatePanelDimensions(anOptions, aYCoordinate)
      End If
    End If
  End Sub

  Public Sub HandleDriverOptionsUIUpdateMessage(aMessage As DriverOptionsUIUpdateMessage)
    ' The report name is stored for laps created later and also applied now to this driver's
    ' existing laps.
    If String.Compare(aMessage.ItemID, CarID) = 0 Then
      If myDriverReportNames.ContainsKey(aMessage.DriverID) Then
        myDriverReportNames(aMessage.DriverID) = aMessage.ReportName
      Else
        myDriverReportNames.Add(aMessage.DriverID, aMessage.ReportName)
      End If
      For Each aLap In DrawableElements
        If aLap.DriverID = aMessage.DriverID Then aLap.DriverReportName = aMessage.ReportName
      Next
    End If
  End Sub

  Public Sub HandleKiloWattMessage(aMessage As KilowattUIUpdateMessage, anOptions As BaseOverviewOptions, aYCoordinate As Double)
  End Sub

  Public Sub HandlePitStopMessage(ByVal aMessage As PitstopUIUpdateMessage, ByVal anOptions As BaseOverviewOptions, aYCoordinate As Double)
    ' Only NewStop messages are handled. A stop with a known index is updated in place, e.g.
    ' pit-in 1170.0 and pit-out 1200.5 give a PitStopTime of 30.5.
    If aMessage.MessageType = PitstopUIUpdateMessage.PitStopMessageType.NewStop Then
      For Each aPitStop In myListOfPitStops
        If aPitStop.ID = aMessage.PitStopIndex Then
          aPitStop.InLapNumber = aMessage.LapNumber
          aPitStop.OutLapNumber = aMessage.PitOutLapNumber
          aPitStop.StartTime = aMessage.PitInSessionTime
          aPitStop.EndTime = aMessage.PitOutSessionTime
          aPitStop.PitStopTime = aMessage.PitOutSessionTime - aMessage.PitInSessionTime
          UpdatePitStopStartEndTime(aPitStop, anOptions)
          UpdatePanelDimensions(anOptions, aYCoordinate)
          Exit Sub
        End If
      Next
      Dim aNewPitStop As New LapOverviewPitstop(aMessage.PitStopIndex, aMessage.LapNumber, aMessage.PitOutLapNumber, aMessage.PitOutSessionTime - aMessage.PitInSessionTime, Options)
      aNewPitStop.StartTime = aMessage.PitInSessionTime
      aNewPitStop.EndTime = aMessage.PitOutSessionTime
      myListOfPitStops.Add(aNewPitStop)
      UpdatePitStopStartEndTime(aNewPitStop, anOptions)
      UpdatePanelDimensions(anOptions, aYCoordinate)
    End If
  End Sub

  Private Sub UpdatePitStopStartEndTime(aPitStop As LapOverviewPitstop, anOptions As BaseOverviewOptions)
    'InLap
    'Set the end time
    For Each aLap In DrawableElements
      ' Only the first lap with the in-lap number gets its end time (Exit For). Every lap with the
      ' out-lap number gets its start time.
      If aLap.LapNumber = aPitStop.InLapNumber Then
        aLap.EndTime = aPitStop.StartTime
        Exit For
      End If
    Next
    For Each aLap In DrawableElements
      If aLap.LapNumber = aPitStop.OutLapNumber Then
        aLap.StartTime = aPitStop.EndTime
      End If
    Next
  End Sub

  Protected Overrides Sub HandleAdditionalDrawing(ByVal g As System.Drawing.Graphics, ByVal anOptions As LapOverviewOptions, ByVal anOverallSize As System.Drawing.Size)
    'Attack modes
    If anOptions.ShowAttackModes Then
      For Each aAttackMode In myListOfAttackModes
        aAttackMode.PaintDrawableElement(g, anOptions)
      Next
    End If
    'Pitstops
    If anOptions.ShowPitStops Then
      For Each aPitStop In myListOfPitStops
        aPitStop.PaintDrawableElement(g, anOptions)
      Next
    End If
  End Sub

  Public Overrides Sub UpdatePanelDimensions(ByVal anOptions As LapOverviewOptions, aYCoordinate As Double)
    ' The base class lays out the laps first. Pit stops and attack modes then get the same options
    ' and Y coordinate.
    MyBase.UpdatePanelDimensions(anOptions, aYCoordinate)
    For Each aPitStop In myListOfPitStops
      aPitStop.UpdatePanelDimensions(anOptions, aYCoordinate)
    Next
    For Each aAttackMode In myListOfAttackModes
      aAttackMode.UpdatePanelDimensions(anOptions, aYCoordinate)
    Next
  End Sub

  Public Sub UpdateLapTimeInSeconds(ByVal anIsLapTimeInSeconds As Boolean)
    ' Attack-mode elements are not included, so their seconds flag stays at its own value.
    For Each aLap In DrawableElements
      aLap.LapTimeInSeconds = anIsLapTimeInSeconds
    Next
    For Each aPitStop In myListOfPitStops
      aPitStop.PitStopTimeInSeconds = anIsLapTimeInSeconds
    Next
  End Sub

  Public Overrides Sub SetNewResizedWidth(aWidth As Double)
    'Does nothing
  End Sub

  Protected Overrides Function ShouldDrawElement(ByVal element As LapOverviewLap, ByVal options As LapOverviewOptions) As Boolean
    ' In-laps and out-laps are hidden when ShowInOutLaps is off. All other cases are left to the
    ' base class.
    If (element.IsInLap OrElse element.IsOutLap) AndAlso Not options.ShowInOutLaps Then Return False
    Return MyBase.ShouldDrawElement(element, options)
  End Function

End Class
