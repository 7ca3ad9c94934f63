' Parses the premium Al Kamel feed and turns each $PASSING record into a plain loop crossing, plus
' whatever the inherited ProcessExternalLoopCrossing adds. Incoming text goes to a receive buffer
' built with "#" as separator, and each string it returns is split on ";". Records of other types
' are dropped.
Imports BeldeVel.Core.NETStandard.Logging
Imports GalveZa.Core.Definitions.Communication.Messages

Public Class AlKamelPremiumDoubleFeedManager
    Inherits BaseDoubleFeedManager

    ''' <summary>
    ''' Held per instance, so its state carries from one ProcessMessage call to the next.
    ''' </summary>
    Private myBuffer As New BeldeVel.Core.NETStandard.Communication.StringReceiveBuffer("#")

    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    Public Function ProcessMessage(ByVal aMessageString As String, aSessionStartTimeStamp As Double) As BaseTimingMessage()
        Dim lStrings = myBuffer.ReceiveData(aMessageString)
        Dim lReturnMsgs As New List(Of BaseTimingMessage)

        For Each lString In lStrings
            Dim anArray = lString.Split(";")
            ' Contains rather than equality, so a tag with leading characters still matches.
            If anArray.Count > 0 AndAlso anArray(0).Contains("$PASSING") Then
                Try
                    If anArray.Count < 5 Then
                        Continue For
                    End If
                    Dim lPrefix = anArray(3).Trim()
                    Dim lTransponder = anArray(4).Trim()
                    ' Field 1 is a millisecond timestamp on the same clock as the session start.
                    ' Example: start 500 and field 1 "533392" give 533.392 s and a session time of
                    ' 33.392 s. With a start of Double.MaxValue the session time stays
                    ' Double.MaxValue.
                    Dim lTimestamp = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(anArray(1))
                    If Not Double.IsNaN(lTimestamp) Then
                        lTimestamp /= 1000
                        Dim lSessionTime As Double = Double.MaxValue
                        If Not aSessionStartTimeStamp = Double.MaxValue Then
                            lSessionTime = lTimestamp - aSessionStartTimeStamp
                        End If
                        ' The plain crossing is added before the extra messages and is kept even
                        ' if the extra processing throws.
                        lReturnMsgs.Add(New LoopCrossingMessage(lTransponder, lPrefix, lTimestamp, lSessionTime, False))

                        'we have a lap
                        Try
                            Dim lMsgs = ProcessExternalLoopCrossing(lTransponder, lPrefix, aSessionStartTimeStamp, lTimestamp) 'use standard processing
                            If Not lMsgs Is Nothing Then
                                lReturnMsgs.AddRange(lMsgs)
                            End If
                        Catch ex As Exception
                            logger.Warn(ex, "{6C3B0F10-44A9-4342-986B-38EE3C806D7F}", "Error processing $PASSING message")
                        End Try
                    End If

                Catch ex As Exception
                    logger.Warn(ex, "{C2B3FFA3-2337-4E17-B918-0D4E9FD27FD9}", "Error processing $PASSING message")
                End Try
            End If
        Next

        Return lReturnMsgs.ToArray
    End Function

End Class
