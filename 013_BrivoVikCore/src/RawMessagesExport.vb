' Dumps a session's stored raw messages to a text file in ID order. The first line is !!! followed
' by the gzipped, base64 JSON of a RawMessageExportInfo holding the protocol id. Each later line
' is one message: either the base64 of its UTF-8 bytes with its receive time and optional socket
' id, or plain text decoded according to the session protocol. When the session has no messages,
' no file is created.
Imports System.Data.Common

Public Class RawMessageExport

#Region "Subs & Functions"

  Public Sub New()
  End Sub

  Public Sub ProcessExport(aConnectionString As String,
                           aSessionID As Guid,
                           aSessionProtocolID As Guid,
                           aTargetFile As String,
                           aEncodeData As Boolean)

    Dim objExportInfo As RawMessageExportInfo = New RawMessageExportInfo
    objExportInfo.SessionProtocolIDString = aSessionProtocolID.ToString

    ' Build the command.
    Using Connection As IxbeRenConnection = New IxbeRenConnection(aConnectionString)
      Connection.Open()
      Dim commandSelect As String = "SELECT * FROM RawMessagesTable WHERE SessionId='" & aSessionID.ToString & "' ORDER BY ID"
      Using command As IxbeRenCommand = New IxbeRenCommand(commandSelect, Connection)
        ' Setup the info.
        Dim ReceiveTime As String = ""
        Dim MessageString As String = ""
        Dim SocketId As String = Nothing
        ' Read the items.
        Using reader As DbDataReader = command.ExecuteReader()
          ' The first row is read before the writer is opened, so no file is created for an empty
          ' session; the Do ... Loop While handles that row before advancing.
          If reader.Read() = True Then
            ' Create the streamwriter.
            Dim Encoder As System.Text.Encoding = System.Text.Encoding.Default
            ' The file encoding changes only for unencoded output of two specific protocols;
            ' encoded output and every other protocol keep the platform default.
            If aEncodeData = False Then
              If aSessionProtocolID = System.Guid.Parse("{55259FE3-6817-4592-AC04-06FCD32182E2}") Then
                Encoder = MultiloopProtocol.MsgStringEncoding
              ElseIf aSessionProtocolID = System.Guid.Parse("{3D875A7E-2432-4AA9-9300-5BE0E972DC98}") Then
                Encoder = System.Text.Encoding.GetEncoding(28591)
              End If
            End If
            Using writer As System.IO.StreamWriter = New System.IO.StreamWriter(aTargetFile, False, Encoder)
              Dim settings As New Newtonsoft.Json.JsonSerializerSettings
              ' TypeNameHandling.Auto writes type names only where an object's runtime type
              ' differs from its declared type.
              settings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
              ' Write the first line information with the sesion protocol id.
              writer.WriteLine("!!!|" & BeldeVel.Core.NETStandard.Serialization.SerializationHelpers.SerializeToJsonGzipBase64(objExportInfo, settings))
              ' Start reading the info.
              Do
                ReceiveTime = reader.GetValue(reader.GetOrdinal("ReceiveTime"))
                MessageString = reader.GetValue(reader.GetOrdinal("MessageString"))
                Dim socketIdDB As Object = reader.GetValue(reader.GetOrdinal("SocketId"))
                ' A NULL socket id becomes Nothing, so it is left out of encoded lines.
                If IsDBNull(socketIdDB) = False Then
                  SocketId = socketIdDB.ToString()
                Else
                  SocketId = Nothing
                End If
                Dim lineToWrite As String
                If aEncodeData = True Then
                  ' Encoded lines have two or three pipe-separated fields: receive time, base64 of
                  ' the message's UTF-8 bytes and, when present, the socket id.
                  If Not String.IsNullOrEmpty(SocketId) Then
                    lineToWrite = $"{ReceiveTime}|{Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(MessageString))}|{SocketId}"
                  Else
                    lineToWrite = $"{ReceiveTime}|{Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(MessageString))}"
                  End If
                Else
                  ' Unencoded output drops the receive time and writes only message text; for
                  ' these two protocols, or rows whose socket id is IMSATelemGzipped, the trimmed
                  ' text is passed through GetUnGzippedString first.
                  If aSessionProtocolID = System.Guid.Parse("{6ADEAFEF-D2AC-4D6C-8DFC-C1B6BC5D3648}") OrElse aSessionProtocolID = System.Guid.Parse("{6A6FE3D0-99D4-4D62-B15A-EB8A2FE4C614}") _
                  OrElse SocketId = "IMSATelemGzipped" Then
                    lineToWrite = CS.Utilities.Compression.GetUnGzippedString(MessageString.Trim)
                  ElseIf aSessionProtocolID = System.Guid.Parse("{CAF7608F-FB53-4A77-BC91-4C4FB212FB77}") Then
                    ' After <EOM> markers are removed, text not starting with { is deserialized as
                    ' a compressed message and rendered through GetStringForMessage, while text
                    ' starting with { is written as it is.
                    MessageString = MessageString.Replace("<EOM>", "")
                    If Not MessageString.StartsWith("{") Then
                      lineToWrite = CommunicationServer.GetStringForMessage(MessageSerialization.MessageSerializer.DeserializeCompressedMessage(MessageString), 1)
                    Else
                      lineToWrite = MessageString
                    End If
                  Else
                    lineToWrite = MessageString.Trim
                  End If
                End If
                writer.WriteLine(lineToWrite)
              Loop While reader.Read
            End Using
          End If
        End Using
      End Using
      Connection.Close()
    End Using
  End Sub  'ProcessExport

#End Region

End Class

''' <summary>
''' Serialized into the export's first line to record the session protocol id as a string.
''' </summary>
Public Class RawMessageExportInfo

  Public Property SessionProtocolIDString As String

End Class
