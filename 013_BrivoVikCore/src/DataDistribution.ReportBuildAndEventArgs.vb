' Builds a report in the background for one session and declares the data carriers used for
' messages and worker results. BuildReportAsync2 unpacks its inputs from one positional state
' object. It then runs the report generator. Depending on the software mode, it either pauses and
' resumes the database interface's timer around the build, or queues a completed or failed status
' update and flushes the database timing messages at once. After either outcome it exits the
' database interface.
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports BeldeVel.Core.NETFramework.Network
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Native
Imports BeldeVel.ReportGeneration
Imports BeldeVel.RISServices
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.EventArgs
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Constants
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Extensions
Imports BrivoVik.Core.Definitions.Helpers
Imports BrivoVik.Core.Definitions.IO
Imports BrivoVik.Core.Definitions.Messages
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports GalveZa.Core.Definitions.Communication.Messages
Imports IRTimingSchema
Imports NLog
Imports yasException
Imports EventArgs = System.EventArgs
Imports Timer = System.Timers.Timer

Partial Public Class DataDistribution
Implements IUIUpdateControl

#Region "Events"

    Public Event ResetScoreboard()

#End Region

    ''' <summary>
    ''' State is read by index 0 to 10 through late binding, so callers must pack the values in
    ''' exactly this order and with matching types, or the assignments fail at run time.
    ''' </summary>
    Private Async Function BuildReportAsync2(state As Object) As Task
        Dim socketId As String = state(0)
        Dim sessionID As Guid = state(1)
        Dim reportName As String = state(2)
        Dim carProfileManager As BaseCarProfileManager = state(3)
        Dim softwareMode As BrivoVikCoreGlobals.eSoftwareMode = state(4)
        Dim inbox As SelectResultInbox = state(5)
        Dim databaseSharedMem As DatabaseSharedMem = state(6)
        Dim newDatabaseInterface As BaseDatabaseInterface = state(7)
        Dim reportProfile As ReportProfile = state(8)
        Dim reportDataDefinitions As List(Of ReportDataDefinition) = state(9)
        Dim ReportSummaryText As String = state(10)

        ' Outside mode 0 the database timer is paused so it does not process timing messages while
        ' the report is being built; it is resumed after the Try block.
        Select Case softwareMode
            Case 0
            Case Else
                newDatabaseInterface.StopTimer()
        End Select

        Try
            logger.Debug("Report generation started")
            Dim startTime = Date.Now
            Dim reportGenerator As New WebReportingProfile(inbox, databaseSharedMem, newDatabaseInterface, socketId, sessionID.ToString())
            ' The last four arguments are the Boolean mode flag (True for every non-zero mode),
            ' the profile and the summary text; sessionID is passed on as its string form.
            Await reportGenerator.BuildReport2(reportName, carProfileManager, reportDataDefinitions, softwareMode <> 0, mySoftwareMode, reportProfile, ReportSummaryText)

            ' Only mode 0 records the session status, then drains the queued messages right away
            ' instead of waiting for a timer.
            If softwareMode = 0 Then
                databaseSharedMem.AddUpdateMessageToQueue(New DB_ReportStatusUpdateMessage(sessionID, Globals.SessionProcessingStatus.ProcessingCompleted))
                newDatabaseInterface.ProcessAllDataBaseTimingMessages(Nothing, Nothing)
            End If

            Dim preEndTime = Date.Now

            ' Elapsed time is logged in seconds: a build starting at 10:00:00 and ending at
            ' 10:00:12.5 logs 12.5.
            logger.InfoExt("{AF8BCFFD-AA91-426F-8836-6F25F9C520D0}", "Report generation finished: " & (preEndTime - startTime).TotalSeconds)

            RaiseEvent AutoReportCreatedSuccessfully(Me, EventArgs.Empty)
        Catch ex As Exception
            ' The exception is logged and not rethrown, so the timer restart and ExitDatabase
            ' below still run after a failure.
            logger.Error(ex, "{2CE4FA9F-BB29-414B-9C8D-77635DB2AD52}", "Report Generation Failed.")
            RaiseEvent AutoReportCreationFailed(Me, EventArgs.Empty)

            If softwareMode = 0 Then
                databaseSharedMem.AddUpdateMessageToQueue(New DB_ReportStatusUpdateMessage(sessionID, Globals.SessionProcessingStatus.ProcessingFailed))
                newDatabaseInterface.ProcessAllDataBaseTimingMessages(Nothing, Nothing)
            End If
        End Try

        Select Case softwareMode
            Case 0
            Case Else
                newDatabaseInterface.StartTimer()
        End Select

        ' Runs last, after the timer has been restarted, for both successful and failed builds.
        newDatabaseInterface.ExitDatabase()
    End Function


End Class

Class MessageModel
    Public Property Message As String
    Public Property SessionID As String
    Public Property SocketId As String


    Sub New(aMessage As String, aSessionId As String, aSocketId As String)
        Message = aMessage
        SessionID = aSessionId
        SocketId = aSocketId
    End Sub


    ''' <summary>
    ''' Leaves Message, SessionID and SocketId as Nothing until they are set.
    ''' </summary>
    Public Sub New()
    End Sub

End Class



Public Class BackgroundWorkerFinishedEventArgs
    Inherits EventArgs

    Public Property MessageToShowToUser As String
    Public Property IsSuccessful As Boolean
    ''' <summary>
    ''' The three-argument constructor keeps this default of True; only the four-argument overload
    ''' can turn notifications off.
    ''' </summary>
    Public Property ShowNotification As Boolean = True
    Public Property MessageStyleToShowToUser As eMessageStyleToShowToUser

    Public Sub New(aMessageToShowToUser As String, anIsSuccessful As Boolean, aMessageStyleToShowToUser As eMessageStyleToShowToUser)
        MessageToShowToUser = aMessageToShowToUser
        IsSuccessful = anIsSuccessful
        MessageStyleToShowToUser = aMessageStyleToShowToUser
    End Sub

    Public Sub New(aMessageToShowToUser As String, anIsSuccessful As Boolean, aMessageStyleToShowToUser As eMessageStyleToShowToUser, showNotification As Boolean)
        MessageToShowToUser = aMessageToShowToUser
        IsSuccessful = anIsSuccessful
        MessageStyleToShowToUser = aMessageStyleToShowToUser
        ' Me is required because VB names are case-insensitive, so the parameter hides the
        ' property of the same name.
        Me.ShowNotification = showNotification
    End Sub
End Class
