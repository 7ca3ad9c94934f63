Imports BeldeVel.Core.NETStandard.Logging

Imports GalveZa.Core.Definitions.Communication.Messages

Public Class ExternalFileReplayInterface : Inherits BaseReplayInterface

    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    Private myFilePath As String

    ''' <summary>
    ''' The constructor does all the work: it marks the interface Ok, sends any initialization
    ''' messages straight to the receiver's queue, then parses the entire file at once into the base
    ''' class's message list.
    ''' </summary>
    Public Sub New(aMessageReceiver As BrivoVik.Core.Definitions.Communication.ITandSMessageRecevier, aMessageParser As BrivoVik.Core.Definitions.Communication.ITextReplayTSMessageParser, aFilePath As String)
        MyBase.New(aMessageReceiver, aMessageParser)

        myFilePath = aFilePath

        ' Ok is set before parsing so that a parse exception can downgrade the status to
        ' ConfigError.
        SetCommunicationStatus(BrivoVik.Core.Definitions.Communication.eCommunicationInterfaceStatus.Ok)

        Dim aInitializationMessages As BaseTimingMessage() = myMessageParser.GetInitializationMessages()
        If (aInitializationMessages IsNot Nothing) Then
            myMessageReceiver.AddMessagesToQueue(aInitializationMessages.ToList)
        End If

        ' Starts as an empty array so that, if ParseFile throws, the loop below runs zero times
        ' and nothing is added.
        Dim aMessages As BaseTimingMessage() = New BaseTimingMessage() {}

        Try
            aMessages = DirectCast(myMessageParser, BrivoVik.Core.Definitions.Communication.ITextReplayTSMessageParser).ParseFile(aFilePath)
        Catch ex As Exception
            SetCommunicationStatus(BrivoVik.Core.Definitions.Communication.eCommunicationInterfaceStatus.ConfigError)
            logger.Error(ex, "{2AB07804-CAD7-4CEE-9E83-14DD639C66F0}", "Error reading file for external text file replay")
        End Try

        For Each aMessage As BaseTimingMessage In aMessages
            ' Nothing entries returned by the parser are skipped.
            If (aMessage IsNot Nothing) Then
                myBaseTimingMessageList.Add(aMessage)
            End If
        Next
    End Sub

End Class
