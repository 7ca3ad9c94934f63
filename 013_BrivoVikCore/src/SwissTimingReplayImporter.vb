' Reads a two-part SwissTiming import by handing both files to SwissTimingFtpMessageParser, one as
' an entry list and one as timing data, and returns their messages in a single successful result.
' Timed and race sessions declare the same two ZIP inputs. StartDataImport relies on the caller
' passing the file paths in that declared order.
Imports BrivoVik.Core.CS

Imports BrivoVik.Core.Definitions.DataImport.Interfaces
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums

<DataImporter("{BAD8EA8B-6425-4676-A4ED-EB258E0301A0}", "SwissTiming FTP Feed", "1.0.0")>
Public Class SwissTimingReplayImporter
    Implements IDataImporter


    ''' <summary>
    ''' Declares the file slots for a timed session. Their order fixes the aFilePaths indexes used
    ''' by StartDataImport: the entry list is at 0 and the total event list is at 1.
    ''' </summary>
    Public Overridable ReadOnly Property ProtocolImportDescriptionsTimedSession As Object() Implements IDataImporter.ProtocolImportDescriptionsTimedSession
        Get

            Return {
                New ProtocolFileDescription(
                    "Entry List File",
                    "ZIP|*.zip",
                    True),
                New ProtocolFileDescription(
                    "Total Event List",
                    "ZIP|*.zip",
                    True)
                }

        End Get
    End Property

    ''' <summary>
    ''' Declares the same two slots as the timed session, so both session types go through one
    ''' import path.
    ''' </summary>
    Public Overridable ReadOnly Property ProtocolImportDescriptionsRaceSession As Object() Implements IDataImporter.ProtocolImportDescriptionsRaceSession
        Get

            Return {
                New ProtocolFileDescription(
                    "Entry List File",
                    "ZIP|*.zip",
                    True),
                New ProtocolFileDescription(
                    "Total Event List",
                    "ZIP|*.zip",
                    True)
                }

        End Get
    End Property

    ''' <summary>
    ''' Needs at least two paths, since indexes 0 and 1 are read without a length check. The entry
    ''' list is parsed first, then the timing data, each through a new parser instance.
    ''' </summary>
    Public Function StartDataImport(aFilePaths As String(), aStartNewSession As Boolean, aSessionType As eSessionType, aMergeSessions As Boolean) As DataImportResult Implements IDataImporter.StartDataImport
        Dim entryListFile As String = aFilePaths(0)
        Dim csvFile As String = aFilePaths(1)
        Dim _parser As New SwissTimingFtpMessageParser()
        Dim entryList As BaseTimingMessage() = _parser.ParseEntryListFile(entryListFile, Nothing)
        Dim timingList As BaseTimingMessage() = _parser.ParseTimingDataFile(csvFile, Nothing, False, False)

        If entryList IsNot Nothing Then
        End If

        ' Entry-list messages are placed ahead of all timing messages in the returned list.
        Dim result As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)
        result.AddRange(entryList)
        result.AddRange(timingList)

        Return New DataImportResult() With {
            .IsSuccessful = True,
            .TimingMessages = result,
            .ImportInformation = Nothing
            }

    End Function

End Class
