' Routes Al Kamel double-feed records. Each supported tag except $PASSING is still handed to the
' caller-supplied base parser. Its transponder and timestamp are also fed to the inherited
' ProcessExternalLoopCrossing under a loop name, and those results are merged into the returned
' array. Field 3 holds milliseconds relative to the session start and becomes absolute seconds by
' adding the start timestamp. A start of Double.MaxValue suppresses these extra crossings.
' Failures in the extra processing are logged, and the messages gathered so far are still
' returned.
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Helpers
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BeldeVel.Core.NETStandard.Extensions

Public Class AlkamelDoubleFeedManager
    Inherits BaseDoubleFeedManager

    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' aBaseMessageProcessFunction is called outside the try blocks, so an exception it raises
    ''' reaches the caller. Failures in the loop-crossing part are only logged.
    ''' </summary>
    Public Function ProcessMessage(ByVal aRawString As String, ByVal aSocketID As String, ByVal line() As String, ByVal aSessionStartTimeStamp As Double, ByVal aBaseMessageProcessFunction As Func(Of String, String, String(), BaseTimingMessage())) As BaseTimingMessage()
        Select Case line(0)
            ' $CH maps to loop I3. Unlike the $I1, $I2, $FO and $PO branches, the base parser's
            ' output is appended after the extra crossing messages. Example: start 1000 and field
            ' 3 "33392" give a crossing at 1033.392.
            Case "$CH"
                Dim lReturnMsgs = New List(Of BaseTimingMessage)
                Dim lBaseMessages() = aBaseMessageProcessFunction(aRawString, aSocketID, line)

                Try
                    Dim lTransponder = line(1).Trim()
                    Dim lTimestampMs = StringFunctions.ParseStringAsDouble(line(3).Trim())
                    If Not Double.IsNaN(lTimestampMs) Then
                        lTimestampMs /= 1000
                        ' Double.MaxValue marks an unknown session start, so adding an offset to
                        ' it would give no usable time and the crossing is skipped.
                        If Not aSessionStartTimeStamp = Double.MaxValue Then
                            Dim lTimeStamp = aSessionStartTimeStamp + lTimestampMs
                            Dim lAdditionalMsgs = ProcessExternalLoopCrossing(lTransponder, "I3", aSessionStartTimeStamp, lTimeStamp)
                            If Not lAdditionalMsgs Is Nothing Then
                                lReturnMsgs.AddRange(lAdditionalMsgs)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    logger.Error(ex, "{FFCBA79B-D833-4B57-AE8A-09C59017EED7}", "Error processing $CH message")
                End Try
                If Not lBaseMessages Is Nothing AndAlso lBaseMessages.Count > 0 Then
                    lReturnMsgs.AddRange(lBaseMessages)
                End If
                Return lReturnMsgs.ToArray()
            ' $I1 and $I2 follow the same path as $CH with loop names I1 and I2, but keep the base
            ' parser's messages first.
            Case "$I1"
                Dim lReturnMsgs = New List(Of BaseTimingMessage)
                Dim lBaseMessages() = aBaseMessageProcessFunction(aRawString, aSocketID, line)
                If Not lBaseMessages Is Nothing AndAlso lBaseMessages.Count > 0 Then
                    lReturnMsgs.AddRange(lBaseMessages)
                End If

                Try
                    Dim lTransponder = line(1).Trim()
                    Dim lTimestampMs = StringFunctions.ParseStringAsDouble(line(3).Trim())
                    If Not Double.IsNaN(lTimestampMs) Then
                        lTimestampMs /= 1000
                        If Not aSessionStartTimeStamp = Double.MaxValue Then
                            Dim lTimeStamp = aSessionStartTimeStamp + lTimestampMs
                            Dim lAdditionalMsgs = ProcessExternalLoopCrossing(lTransponder, "I1", aSessionStartTimeStamp, lTimeStamp)
                            If Not lAdditionalMsgs Is Nothing Then
                                lReturnMsgs.AddRange(lAdditionalMsgs)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    logger.Error(ex, "{B4A26373-E6E7-49EC-9B62-AAE50DC1E848}", "Error processing $I1 message")
                End Try

                Return lReturnMsgs.ToArray()
            Case "$I2"
                Dim lReturnMsgs = New List(Of BaseTimingMessage)
                Dim lBaseMessages() = aBaseMessageProcessFunction(aRawString, aSocketID, line)
                If Not lBaseMessages Is Nothing AndAlso lBaseMessages.Count > 0 Then
                    lReturnMsgs.AddRange(lBaseMessages)
                End If

                Try
                    Dim lTransponder = line(1).Trim()
                    Dim lTimestampMs = StringFunctions.ParseStringAsDouble(line(3).Trim())
                    If Not Double.IsNaN(lTimestampMs) Then
                        lTimestampMs /= 1000
                        If Not aSessionStartTimeStamp = Double.MaxValue Then
                            Dim lTimeStamp = aSessionStartTimeStamp + lTimestampMs
                            Dim lAdditionalMsgs = ProcessExternalLoopCrossing(lTransponder, "I2", aSessionStartTimeStamp, lTimeStamp)
                            If Not lAdditionalMsgs Is Nothing Then
                                lReturnMsgs.AddRange(lAdditionalMsgs)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    logger.Error(ex, "{F7082723-D435-4C3A-839E-202DA3EB218E}", "Error processing $I2 message")
                End Try

                Return lReturnMsgs.ToArray()
            ' $FO produces two crossings: FO-IN, back-dated by the duration in field 5, and FO at
            ' the record time. Example: start 1000, field 3 "33392" and field 5 "12000" give FO-IN
            ' at 1021.392 and FO at 1033.392. Both fields must parse or neither crossing is
            ' emitted.
            Case "$FO"
                Dim lReturnMsgs = New List(Of BaseTimingMessage)
                Dim lBaseMessages() = aBaseMessageProcessFunction(aRawString, aSocketID, line)
                If Not lBaseMessages Is Nothing AndAlso lBaseMessages.Count > 0 Then
                    lReturnMsgs.AddRange(lBaseMessages)
                End If

                Try
                    Dim lTransponder = line(1).Trim()
                    Dim lTimestampMs = StringFunctions.ParseStringAsDouble(line(3).Trim())
                    Dim lLapTimeMs = StringFunctions.ParseStringAsDouble(line(5).Trim())
                    If Not Double.IsNaN(lTimestampMs) AndAlso Not Double.IsNaN(lLapTimeMs) Then
                        lTimestampMs /= 1000
                        lLapTimeMs /= 1000
                        If Not aSessionStartTimeStamp = Double.MaxValue Then
                            Dim lTimeStamp = aSessionStartTimeStamp + lTimestampMs
                            ' The earlier entry crossing is processed before the exit one, so the
                            ' two reach ProcessExternalLoopCrossing in time order.
                            Dim lAdditionalMsgs = ProcessExternalLoopCrossing(lTransponder, "FO-IN", aSessionStartTimeStamp, lTimeStamp - lLapTimeMs)
                            If Not lAdditionalMsgs Is Nothing Then
                                lReturnMsgs.AddRange(lAdditionalMsgs)
                            End If
                            lAdditionalMsgs = ProcessExternalLoopCrossing(lTransponder, "FO", aSessionStartTimeStamp, lTimeStamp)
                            If Not lAdditionalMsgs Is Nothing Then
                                lReturnMsgs.AddRange(lAdditionalMsgs)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    logger.Error(ex, "{53EC2E36-170D-4070-BDD4-C5EADCB95FDA}", "Error processing $FO message")
                End Try
                Return lReturnMsgs.ToArray()
            ' $PO mirrors $FO with loop names PO-IN and PO.
            Case "$PO"
                Dim lReturnMsgs = New List(Of BaseTimingMessage)
                Dim lBaseMessages() = aBaseMessageProcessFunction(aRawString, aSocketID, line)
                If Not lBaseMessages Is Nothing AndAlso lBaseMessages.Count > 0 Then
                    lReturnMsgs.AddRange(lBaseMessages)
                End If

                Try
                    Dim lTransponder = line(1).Trim()
                    Dim lTimestampMs = StringFunctions.ParseStringAsDouble(line(3).Trim())
                    Dim lLapTimeMs = StringFunctions.ParseStringAsDouble(line(5).Trim())
                    If Not Double.IsNaN(lTimestampMs) AndAlso Not Double.IsNaN(lLapTimeMs) Then
                        lTimestampMs /= 1000
                        lLapTimeMs /= 1000
                        If Not aSessionStartTimeStamp = Double.MaxValue Then
                            Dim lTimeStamp = aSessionStartTimeStamp + lTimestampMs
                            Dim lAdditionalMsgs = ProcessExternalLoopCrossing(lTransponder, "PO-IN", aSessionStartTimeStamp, lTimeStamp - lLapTimeMs)
                            If Not lAdditionalMsgs Is Nothing Then
                                lReturnMsgs.AddRange(lAdditionalMsgs)
                            End If
                            lAdditionalMsgs = ProcessExternalLoopCrossing(lTransponder, "PO", aSessionStartTimeStamp, lTimeStamp)
                            If Not lAdditionalMsgs Is Nothing Then
                                lReturnMsgs.AddRange(lAdditionalMsgs)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    logger.Error(ex, "{1BE28ED8-5CEF-47FF-929D-25B97B41C3B6}", "Error processing $PO message")
                End Try
                Return lReturnMsgs.ToArray()
            ' $PASSING carries the loop name in field 3, the transponder in field 4 and an
            ' absolute UTC time in field 2. The base parser is not called, so the raw text message
            ' added here is the record's only passthrough.
            Case "$PASSING"
                Dim lReturnMsgs = New List(Of BaseTimingMessage)
                'Add Raw text message first
                lReturnMsgs.Add(New RawTextMessage(aRawString))
                Try
                    ' Records with fewer than five fields return just the raw text message instead
                    ' of throwing on the field lookups.
                    If line.Count < 5 Then
                        Return lReturnMsgs.ToArray
                    End If
                    Dim lPrefix = line(3).Trim()
                    Dim lTransponder = line(4).Trim()
                    Dim lTime As DateTime
                    ' The time must match yyyy-MM-dd HH:mm:ss.fff exactly and is read as UTC. Any
                    ' other format leaves only the raw message. The session start is passed on
                    ' here without the Double.MaxValue check used by the other branches.
                    If DateTime.TryParseExact(line(2), "yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal, lTime) Then
                        Dim lTimestamp = lTime.GetUnixTimestampMillisecond()
                        'we have a lap
                        Try
                            ' The inner handler keeps a failure in crossing processing from
                            ' discarding the raw message. The outer one covers the field lookups
                            ' and date parsing.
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

                Return lReturnMsgs.ToArray
            ' Unrecognised tags are left entirely to the base parser, including a Nothing result.
            Case Else
                Return aBaseMessageProcessFunction(aRawString, aSocketID, line)
        End Select
    End Function

End Class
