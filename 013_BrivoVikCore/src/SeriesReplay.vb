''' <summary>
''' Holds a catalog of replays as a tree: a series has years, each year has events, each event has
''' sessions, and each session lists its replay files. Each level has one constructor that starts
''' with a new empty list and one that stores the caller's list itself. With the second, later
''' changes to that list show through.
''' </summary>
Public Class SeriesReplay
	Public Property Name As String
	Public Property Years As List(Of YearReplay)

	Public Sub New(ByVal aSeries As String)
		Name = aSeries
		Years = New List(Of YearReplay)
	End Sub

	Public Sub New(ByVal aSeries As String, ByVal aYears As List(Of YearReplay))
		Name = aSeries
		Years = aYears
	End Sub
End Class

Public Class YearReplay
	Public Property Year As String
	Public Property Events As List(Of EventReplay)

	Public Sub New(ByVal aYear As String)
		Year = aYear
		Events = New List(Of EventReplay)
	End Sub

	Public Sub New(ByVal aYear As String, ByVal aEvents As List(Of EventReplay))
		Year = aYear
		Events = aEvents
	End Sub
End Class

Public Class EventReplay
	Public Property Id As String
	Public Property Name As String
	Public Property Sessions As List(Of SessionReplay)

	Public Sub New(ByVal aId As String, ByVal aName As String)
		Id = aId
		Name = aName
		Sessions = New List(Of SessionReplay)
	End Sub

	Public Sub New(ByVal aId As String, ByVal aName As String, ByVal aSessions As List(Of SessionReplay))
		Id = aId
		Name = aName
		Sessions = aSessions
	End Sub
End Class

Public Class SessionReplay
	Public Property Id As String
	Public Property Name As String
	Public Property Replays As List(Of ReplayFile)

	Public Sub New(ByVal aId As String, ByVal aName As String)
		Id = aId
		Name = aName
		Replays = New List(Of ReplayFile)
	End Sub

	Public Sub New(ByVal aId As String, ByVal aName As String, ByVal aReplays As List(Of ReplayFile))
		Id = aId
		Name = aName
		Replays = aReplays
	End Sub
End Class

''' <summary>
''' Describes one replay file by its session, item and attached-file ids, its display and file
''' names, and its protocol fields. The constructor sets every property from string arguments.
''' </summary>
Public Class ReplayFile
	Public Property SessionId As String
	''' <summary>
	''' Typed Object, although the constructor only ever assigns it a String.
	''' </summary>
	Public Property ItemId As Object
	Public Property AttachedFileId As String
	Public Property Name As String
	Public Property FileName As String
	Public Property CALLEDEXProtocol As String
	Public Property ProtocolId As String
	Public Property BrivoVikProtocol As String

	''' <summary>
	''' dmProtocol is stored in CALLEDEXProtocol and hhProtocol in BrivoVikProtocol, so keep the
	''' argument order in step with these properties.
	''' </summary>
	Public Sub New(ByVal aSessionId As String, ByVal aItemId As String, ByVal aFileId As String, ByVal aName As String, ByVal aFileName As String, ByVal dmProtocol As String, ByVal aProtocolId As String, ByVal hhProtocol As String)
		SessionId = aSessionId
		' The String argument is stored into the Object-typed property, so callers reading it back
		' get a boxed String unless they set it otherwise later.
		ItemId = aItemId
		AttachedFileId = aFileId
		Name = aName
		FileName = aFileName
		CALLEDEXProtocol = dmProtocol
		ProtocolId = aProtocolId
		BrivoVikProtocol = hhProtocol
	End Sub
End Class
