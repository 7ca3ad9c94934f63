' Extends the standard Al Kamel protocol parser for the Le Mans feed. It intercepts $FO, $PO, $T1
' and $T2 records and turns them into sector crossings on named loops instead of passing them to
' the base parser. It also supplies a default track whose loop list carries the same four names.
' Every other record type falls through to the inherited parser. Crossing times and time of day
' arrive in milliseconds and are converted to seconds before use.
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums

<TSMessageParser("{04600FB2-D445-44F5-9C60-F5CB2356D0F3}", "Old Al Kamel Le Mans", "1.0.0")>
Public Class AlKamelLeMansProtocol
    Inherits AlKamelStandardProtocol

    Protected Overrides Property PROTOCOL_ID As Guid = Guid.Parse("{04600FB2-D445-44F5-9C60-F5CB2356D0F3}")

    ''' <summary>
    ''' Dispatches on the record tag in field 0. The sector name handed to HandleNonTrackMessage is
    ''' the same string used for a loop entry in CreateDefault3SectorTrack.
    ''' </summary>
    Protected Overrides Function ProcessSplitMessageString(ByVal aRawString As String, aSocketID As String, ByVal anArray() As String) As BaseTimingMessage()
        Select Case anArray(0)
            Case "$FO"
                'FORD;132511;2024-03-23 12:25:13.715;33392
                Return HandleNonTrackMessage(aRawString, anArray, "FORD")
            Case "$PO"
                'PORSCHE;24 525;2024-03-23 12:25:13.706;30122
                Return HandleNonTrackMessage(aRawString, anArray, "PORSCHE")
            Case "$T1"
                'PORSCHE;87 475;2024-03-23 12:25:13.706;30122
                Return HandleNonTrackMessage(aRawString, anArray, "T1")
            Case "$T2"
                'PORSCHE;87 475;2024-03-23 12:25:13.706;30122
                Return HandleNonTrackMessage(aRawString, anArray, "T2")
            Case Else
                Return MyBase.ProcessSplitMessageString(aRawString, aSocketID, anArray)
        End Select
    End Function

    ''' <summary>
    ''' Builds a raw text message, plus a sector line crossing for the transponder in field 1 when
    ''' fields 3 and 5 both parse. Field 5 is read only when field 3 parses, so such a record needs
    ''' at least six fields or the index throws to the caller. Example: field 3 "33392" and field 5
    ''' "87475" give a time of day of 33.392 s and a crossing time of 87.475 s.
    ''' </summary>
    Private Function HandleNonTrackMessage(ByVal aRawString As String, ByVal anArray() As String, ByVal aSectorName As String) As BaseTimingMessage()
        Dim lTransponder = anArray(1).Trim()
        Dim lReturnMsgs = New List(Of BaseTimingMessage)
        'Add Raw text message first
        lReturnMsgs.Add(New RawTextMessage(aRawString))
        Dim lToD = StringFunctions.ParseStringAsDouble(anArray(3).Trim())
        Dim lHeartbeat As HeartbeatMessage
        Dim lMessage As AdvSectorTimeLineCrossing
        If Not Double.IsNaN(lToD) Then
            'convert the timestamp (which is in millseconds) from the ToD to our double. This should be close enough for now
            lToD /= 1000
            lHeartbeat = New HeartbeatMessage(eTrackStatus.TrackActive, -1, -1, lToD, lToD)
            Dim lTimeLineCrossing = StringFunctions.ParseStringAsDouble(anArray(5).Trim())
            If Not Double.IsNaN(lTimeLineCrossing) Then
                lTimeLineCrossing /= 1000
                lMessage = New AdvSectorTimeLineCrossing(lTransponder, aSectorName, -1, lTimeLineCrossing, False, lToD, False)
            End If

            'Also update the ToD
            If lToD > 0 Then
                UpdateSessionTimeCorrelation(lToD)
            End If
        End If

        If Not lMessage Is Nothing Then
            lReturnMsgs.Add(lMessage)
        End If

        If lReturnMsgs.Count > 0 Then
            Return lReturnMsgs.ToArray
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The three sector lengths 1907 + 6582 + 5140 add up to the 13629 total passed to the track
    ''' message below, so keep the two in step when editing either.
    ''' </summary>
    Protected Overrides Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        'Sector info
        Dim lSectorInfo1 As SectorInfo = New SectorInfo("S1", "3", "1", 1907, False, True)
        Dim lSectorInfo2 As SectorInfo = New SectorInfo("S2", "1", "2", 6582, False, False)
        Dim lSectorInfo3 As SectorInfo = New SectorInfo("S3", "2", "3", 5140, True, False)

        Dim lSectorList As New List(Of SectorInfo)
        lSectorList.Add(lSectorInfo1)
        lSectorList.Add(lSectorInfo2)
        lSectorList.Add(lSectorInfo3)

        'Speed trap information
        Dim lTraps As New List(Of SpeedTrapInfo)
        Dim lTrap1 As New SpeedTrapInfo("Speed1", 0)
        lTraps.Add(lTrap1)

        Dim lLoopSectors As New List(Of SectorInfo)
        Dim lSpecialSectors As New List(Of SectorInfo)


        'Loop info
        Dim lT1 As New SectorInfo("T1", "T1", "T1", 1, False, False)
        Dim lT2 As New SectorInfo("T2", "T2", "T2", 1, False, False)
        Dim lPorsche As New SectorInfo("PORSCHE", "PORSCHE", "PORSCHE", 1, False, False)
        Dim lFord As New SectorInfo("FORD", "FORD", "FORD", 1, True, False)

        Dim lLoopInfo As New List(Of SectorInfo)
        lLoopInfo.Add(lT1)
        lLoopInfo.Add(lT2)
        lLoopInfo.Add(lPorsche)
        lLoopInfo.Add(lFord)

        'Create the track message
        Return New AdvTrackInformationMessage(lSectorList, lLoopSectors, lSpecialSectors, lTraps, lLoopInfo, "Le Mans", 13629, 3, "3", False)
    End Function

End Class
