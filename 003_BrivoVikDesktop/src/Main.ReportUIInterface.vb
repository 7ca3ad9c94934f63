' Fills a BrivoVikReportUIInterface with named levels of values, based on the chosen sessions, car
' lists and user options. Each selected session is registered under "mainSession" with its cars. A
' database context is opened for each of those sessions to load the names of that session's track
' sectors and speed traps. If at least one session is selected, all selected IDs are then
' registered together under "allSessions" with the same car lists. Fixed and user-configured
' best-X quantities, the clean threshold and a best-X percentage are appended last, whatever
' sessions were chosen.
Option Explicit On

Imports System.ComponentModel
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports Microsoft.EntityFrameworkCore
Imports BeldeVel.Core.Definitions
Imports BeldeVel.ReportGeneration.MathChannels
Imports BrivoVik.DAL
Imports BrivoVik.DAL.Entities

Partial Public Class Main
    Implements IUIUpdateControl, INotifyPropertyChanged


    ''' <summary>
    ''' A new interface is returned even when no session is selected; it then holds only the best-X,
    ''' threshold and percentage levels.
    ''' </summary>
    Private Function BuildReportUIInterface(ByVal aListOfSessions As List(Of ReportChapterSessionItem), ByVal aListOfCategories As List(Of String), ByVal aListOfCars As List(Of String), ByVal aListOfSpecificCars As List(Of String), ByVal aCarProfileManager As BaseCarProfileManager) As BrivoVik.Core.BrivoVikReportUIInterface

        Dim theReportUIInterface = New BrivoVik.Core.BrivoVikReportUIInterface
        Dim theSessions = New List(Of String)
        For Each theSessionItem In aListOfSessions
            If theSessionItem.IsSelected Then
                Dim theSessionID = theSessionItem.SessionID.ToString
                theSessions.Add(theSessionID)

                ' AddSession is called with the same "mainSession" name once per selected session,
                ' each time with a one-element ID array, and the cars are added against that
                ' single ID.
                theReportUIInterface.AddSession("mainSession", New String() {theSessionID})
                Me.AddToUIInterface(aListOfCars, "mainCars", theReportUIInterface, "mainSession", New String() {theSessionID}, aCarProfileManager, aListOfCategories)
                Me.AddToUIInterface(aListOfSpecificCars, "specificCars", theReportUIInterface, "mainSession", New String() {theSessionID}, aCarProfileManager, aListOfCategories)

                'Add the sector names and speed trap names
                Using theDBContext = BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.Normal)
                    ' The join reaches the track through the session, so names come from the
                    ' track's sector table. Ordering by type then index keeps the timed sectors
                    ' and the mini-sectors each in index order, grouped by the numeric type value.
                    Dim theList = (From sectors In theDBContext.TrackSectorTables
                                   Join sessions In theDBContext.SessionTables
                                  On sectors.TrackID Equals sessions.TrackID
                                   Where (sessions.ID = theSessionID) And (sectors.SectorType = CInt(TrackDefinition.SectorType.TimedSector) Or sectors.SectorType = CInt(TrackDefinition.SectorType.MiniSector))
                                   Order By sectors.SectorType, sectors.SectorIndex
                                   Select sectors.SectorName).ToList
                    If theList IsNot Nothing AndAlso theList.Count > 0 Then
                        For Each theSectorName In theList
                            ' Names are added once per selected session, so two selected sessions
                            ' on the same track add the same sector names twice.
                            theReportUIInterface.AddAtLevel("SectorName1", New String() {theSectorName}, Nothing, Nothing, -1)
                        Next
                    End If
                    If theList IsNot Nothing AndAlso theList.Count > 0 Then
                        Dim theSpecificSectorsList = New List(Of String())
                        For Each theSector In theList
                            ' Only sectors named S01, S02, S03 or S07 go to the specificSectors
                            ' level, in the order of the query above.
                            If theSector = "S01" OrElse theSector = "S02" OrElse theSector = "S03" OrElse theSector = "S07" Then
                                theReportUIInterface.AddAtLevel("specificSectors", New String() {theSector}, Nothing, Nothing, -1)
                            End If
                        Next
                    End If
                    ' Unlike the sector query, this one has no Order By, so speed-trap and
                    ' closed-sector names arrive in whatever order the database returns.
                    Dim theSpeedTrapList = (From speedTraps In theDBContext.TrackSectorTables
                                   Join sessions In theDBContext.SessionTables
                                  On speedTraps.TrackID Equals sessions.TrackID
                                   Where (sessions.ID = theSessionID) And (speedTraps.SectorType = CInt(TrackDefinition.SectorType.SpeedTrap) Or speedTraps.SectorType = CInt(TrackDefinition.SectorType.ClosedSector))
                                   Select speedTraps.SectorName).ToList
                    If theSpeedTrapList IsNot Nothing AndAlso theSpeedTrapList.Count > 0 Then
                        For Each theSpeedTrapName In theSpeedTrapList
                            theReportUIInterface.AddAtLevel("SpeedTrap1", New String() {theSpeedTrapName}, Nothing, Nothing, -1)
                        Next
                    End If

                End Using
            End If
        Next
        ' Skipped when nothing is selected, so allSessions is never registered with an empty ID
        ' array.
        If theSessions.Count > 0 Then
            theReportUIInterface.AddSession("allSessions", theSessions.ToArray())
            Me.AddToUIInterface(aListOfCars, "mainCars", theReportUIInterface, "allSessions", theSessions.ToArray, aCarProfileManager, aListOfCategories)
            Me.AddToUIInterface(aListOfSpecificCars, "specificCars", theReportUIInterface, "allSessions", theSessions.ToArray, aCarProfileManager, aListOfCategories)
        End If
        theReportUIInterface.AddAtLevel("BestX1", New String() {"5"}, Nothing, Nothing, -1)
        theReportUIInterface.AddAtLevel("BestX3", New String() {"5"}, Nothing, Nothing, -1)
        theReportUIInterface.AddAtLevel("BestX3", New String() {"10"}, Nothing, Nothing, -1)
        theReportUIInterface.AddAtLevel("BestX3", New String() {"15"}, Nothing, Nothing, -1)
        theReportUIInterface.AddAtLevel("cleanUpperThreshold", New String() {UserOptions.GetInstance().CleanFunctionThreshold.ToString()}, Nothing, Nothing, -1)

        ' For example, an option value of "5,10" adds two BestX2 entries, "5" and "10". The pieces
        ' are not trimmed, so a space after a comma stays in the value.
        For Each theBestXQuantity In UserOptions.GetInstance().BestXQuantitiesForReporting.Split(",")
            theReportUIInterface.AddAtLevel("BestX2", New String() {theBestXQuantity}, Nothing, Nothing, -1)
        Next
        ' A zero or negative option falls back to 20, and the integer literal is converted
        ' implicitly to the string "20".
        If UserOptions.GetInstance().BestXPercentQuantitiesForReporting > 0 Then
            theReportUIInterface.AddAtLevel("BestXPercent", New String() {UserOptions.GetInstance().BestXPercentQuantitiesForReporting}, Nothing, Nothing, -1)
        Else
            theReportUIInterface.AddAtLevel("BestXPercent", New String() {20}, Nothing, Nothing, -1)
        End If

        Return theReportUIInterface

    End Function

End Class
