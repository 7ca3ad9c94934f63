' Adapts the generic multiloop timing parser by filling in default line names and a configurable
' list of start/finish loop names. The constructor reads the connection options before any message
' is handled. That list then drives two overrides: track messages add every listed name to the
' known timelines, and a line counts as end of lap only when its name is in the list.
Imports System.Text
Imports GalveZa.Core
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages

<Definitions.Communication.TSMessageParser("{3D875A7E-2432-4AA9-9300-5BE0E972DC98}", "NASCAR Multiloop Timing Protocol", "1.0.0")>
Public Class NASCARMultiloopProtocol
    Inherits GenericMultiloopProtocol

    Private myListOfSF As New List(Of String) From {"SF", "L11", "L8", "L18", "L7", "L9", "L19"}

    Protected Overrides Property TIME_PRECISION As Integer = 1000

    Protected Overrides Property PROTOCOL_ID As Guid = Guid.Parse("{3D875A7E-2432-4AA9-9300-5BE0E972DC98}")

    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        MyBase.New(aConnectionOptions)

        ' Keys are compared in lower case, and the default applies only when the key is absent, so
        ' a key that is present with an empty value still skips it.
        If Not aConnectionOptions.AdditionalConnectionInformation.Keys.Any(Function(x) x.ToLower() = "pitin name") Then
            Me.myPitInLineName = "PI"
        End If

        If Not aConnectionOptions.AdditionalConnectionInformation.Keys.Any(Function(x) x.ToLower() = "pitout name") Then
            Me.myPitOutLineName = "PO"
        End If

        If Not aConnectionOptions.AdditionalConnectionInformation.Keys.Any(Function(x) x.ToLower() = "in pits sf name") Then
            Me.mySFInPitsName = "SFP"
        End If

        For Each myItem In aConnectionOptions.AdditionalConnectionInformation
            If myItem.Key.ToLower() = "sf lines" AndAlso Not String.IsNullOrEmpty(myItem.Value) Then
                ' Replaces the whole default list. Entries are trimmed, so "SF, L11" gives "SF"
                ' and "L11".
                myListOfSF = myItem.Value.Split(",").Select(Function(s) s.Trim()).ToList()
                ' Only the first "sf lines" key with a non-empty value is used.
                Exit For
            End If
        Next

        myUpdateCrossingMessageStatus = "U"

        'Nascar multiloop handles this itself
        myLapTimeThreshold = 10
    End Sub

    Protected Overrides Function GetEncodingForReplay() As Encoding
        ' Code page 28591 is ISO-8859-1, one byte per character.
        Return Encoding.GetEncoding(28591)
    End Function

    Protected Overrides Function HandleTrackMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Dim retVal = MyBase.HandleTrackMessage(aMessage, splitMessage)
        Me.myKnownTimelines.AddRange(myListOfSF)
        Return retVal
    End Function

    Protected Overrides Function IsLineEOL(lineName As String) As Boolean
        ' Matching is exact and case-sensitive, so "sf" does not match "SF".
        Return myListOfSF.Contains(lineName)
    End Function

End Class
