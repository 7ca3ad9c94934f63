' Loads replay messages from a text file, each line holding pipe-separated fields, and appends the
' parsed timing messages to the base list for replay. The constructor marks the interface
' connected, queues the parser's initialization messages and then reads the whole file
' synchronously.
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports NLog
Imports System.IO
Imports System.Windows.Forms

Public Class DatabaseTextFileReplayInterface
  Inherits BaseReplayInterface

  Protected myFilePath As String
  Protected myBaseTimingMessageContainerList As New List(Of BaseTimingMessageContainer)

  Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

  Public Sub New(aMessageReceiver As ITandSMessageRecevier, aMessageParser As IDatabaseReplayTSMessageParser, aFilePath As String)
    MyBase.New(aMessageReceiver, aMessageParser)
    myFilePath = aFilePath

    SetCommunicationStatus(eCommunicationInterfaceStatus.Connected)

    Dim InitMessages() As BaseTimingMessage = myMessageParser.GetInitializationMessages
    If Not InitMessages Is Nothing Then
      myMessageReceiver.AddMessagesToQueue(InitMessages.ToList)
    End If

    ParseFile()
  End Sub

  ''' <summary>
  ''' Line format: a first field of "!!!" skips the line; otherwise field 1 is the message and field
  ''' 2, if present, is the tag, so "a|b|c" gives message "b" and tag "c". Any exception, including
  ''' one from a line with no pipe, ends the read and keeps the messages parsed so far.
  ''' </summary>
  Protected Sub ParseFile()
    Try
      Using reader As New StreamReader(File.OpenRead(myFilePath))
        Do While reader.Peek() >= 0
          ' StringSplitOptions.None keeps empty fields, so the field positions stay fixed.
          Dim MessageSplit() As String = reader.ReadLine.Split({"|"}, StringSplitOptions.None)
          If MessageSplit(0) = "!!!" Then
            Continue Do
          End If
          Dim MessageString As String = MessageSplit(1)
          Dim MessageTag As String = ""
          If MessageSplit.Count > 2 Then
            MessageTag = MessageSplit(2)
          End If
          Dim NewMessages = CType(myMessageParser, IDatabaseReplayTSMessageParser).ProcessDatabaseStream(DecodeString(MessageString), MessageTag)
          If Not NewMessages Is Nothing AndAlso NewMessages.Count > 0 Then
            For Each NewMessage In NewMessages
              If Not NewMessage Is Nothing Then
                myBaseTimingMessageList.Add(NewMessage)
              End If
            Next
          End If
        Loop
      End Using
    Catch ex As Exception
      ' Shown on the constructing thread; construction still completes.
      MessageBox.Show("Unable to open replay file.  It may be open in another program.", "Cannot open replay file", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
  End Sub

  ''' <summary>
  ''' Decodes Base64 text as UTF-8; text that is not valid Base64 is returned unchanged, so plain
  ''' and encoded lines can be mixed in one file.
  ''' </summary>
  Private Function DecodeString(encodedString As String) As String
    Dim DecodedString As String
    Dim DecodedByteArray As Byte()
    Try
      DecodedByteArray = Convert.FromBase64String(encodedString)
    Catch ex As Exception
      Return encodedString
    End Try
    DecodedString = System.Text.Encoding.UTF8.GetString(DecodedByteArray)
    Return DecodedString
  End Function

End Class
