' Shared application values: user folder paths, the four lap numeric tags, marker constants,
' enums, and two string helpers for IDs and short driver names.
Imports System.Drawing
Imports System.Globalization
Imports System.Text

Public Module Globals
   ''' <summary>
   ''' Both folder paths end in a backslash, so a file name can be appended directly.
   ''' </summary>
   Public MY_DOCUMENTS_FOLDER As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\ZENDARIX Timing\"
   Public MY_HOME_FOLDER As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\ZENDARIX Timing\"

   ''' <summary>
   ''' Literal GUIDs give each tag the same ID on every run.
   ''' </summary>
   Public P2P_REMAINING_LAP_NUMERIC_TAG_INFO As LapNumericTagInfo = New LapNumericTagInfo(Guid.Parse("{DA7684BE-9933-441D-8CA5-3D179B4F44A1}"), "Remaining P2P")
   Public ENERGY_REMAINING_LAP_NUMERIC_TAG_INFO As LapNumericTagInfo = New LapNumericTagInfo(Guid.Parse("{36E3447C-3C84-4180-90F3-8DBC6405EE91}"), "Energy Remaining")
   Public ENERGY_CONSUMED_LAP_NUMERIC_TAG_INFO As LapNumericTagInfo = New LapNumericTagInfo(Guid.Parse("{02A3BC1D-FF2C-448C-A74D-DAAB68D72547}"), "Energy Consumed")
   Public ENERGY_REFILL_TIME_NUMERIC_TAG_INFO As LapNumericTagInfo = New LapNumericTagInfo(Guid.Parse("{B3BBE92F-4859-41F7-824C-255DA6DCF22B}"), "Energy Refill Time")

   ''' <summary>
   ''' Module fields initialize in declaration order, so the four tag fields above are set before
   ''' this list is built.
   ''' </summary>
   Public LAP_NUMERIC_TAG_INFOS As List(Of LapNumericTagInfo) = New List(Of LapNumericTagInfo) From {P2P_REMAINING_LAP_NUMERIC_TAG_INFO, ENERGY_REMAINING_LAP_NUMERIC_TAG_INFO, ENERGY_CONSUMED_LAP_NUMERIC_TAG_INFO, ENERGY_REFILL_TIME_NUMERIC_TAG_INFO}

   Public Const MPH_TO_KMH As Double = 1.60934
   ''' <summary>
   ''' Marker text that the entry-list importers send in place of an empty field.
   ''' </summary>
   Public Const IGNORE_FIELD_STRING As String = "%^&*&^%"
   Public Const IGNORE_FIELD_INTEGER As Integer = -999

   Public Const WEC_QUALIFYING_NUMBER_OF_LAPS As Integer = 1

   Public Const DEFAULT_LINE_WIDTH As Integer = 2
   Public Const DEFAULT_MARKER_SIZE As Integer = 10

   Public Enum GraphType
      Basic
      RaisingAverage
   End Enum

   Public Enum ReplayType
      Database
      Textfile
      DatabaseTextfile
   End Enum

   Public Enum SelectStatementResultRouting
      BasicGraphingControl
      BasicGraphingControl2
      BestXLaps
      BestXPercentLaps
      GapGraphCalculation
   End Enum

   Public Enum SessionProcessingStatus
      ProcessingStarted
      ProcessingCompleted
      ProcessingFailed
   End Enum

   ''' <summary>
   ''' Values are distinct bits so they can be combined; NoAction is 0, and Accept and Reject share
   ''' the bits of Yes and No.
   ''' </summary>
   <Flags>
   Public Enum FunctionReturn
      NoAction
      ItemAdded = 1
      ItemActivated = 2
      ItemUpdatedDatabaseUpdateRequired = 4
      ItemUpdatedDatabaseUpdateNotRequired = 8
      Successful = 32
      UserCancelled = 64
      Yes = 128
      No = 256
      ErrorEncountered = 512
      Failed = 1024
      InternalError1 = 2048
      ' The answers Yes and No to Main's "Clear Scoreboard?" question.
      Accept = Yes
      Reject = No
      Cancel = 16384
   End Enum

   Public Enum DatabaseConnectionStatus
      NotConnected
      Connected
      ConnectionFailedOnDataReceive
      Connecting
      ConnectionFailedToInitiate
   End Enum

   Public Const PIT_IN_LOOP As String = "PitIn"
   Public Const PIT_OUT_LOOP As String = "PitOut"

   ''' <summary>
   ''' Writes each of the 16 GUID bytes as two uppercase hex digits and prefixes "a", giving a
   ''' 33-character ID that always starts with a letter. The bytes follow ToByteArray order, not the
   ''' GUID's text form.
   ''' </summary>
   Public Function GetRandomID() As String
      Dim theGuid = Guid.NewGuid()

      Dim id As New StringBuilder()

      For Each b In theGuid.ToByteArray()
         id.Append(String.Format("{0:X2}", b))
      Next

      Return "a" & id.ToString()
   End Function

   ''' <summary>
   ''' Returns the first three characters of the last space-separated word, or the whole name when
   ''' that word is shorter. For example, "Jean DUPONT" gives "DUP", and "Li Bo" stays "Li Bo".
   ''' </summary>
   Public Function GetShortDriverName(ByVal driverName As String) As String

      Dim theDriverNames() As String = driverName.Split(" ")

      Dim theLastName As String = theDriverNames.Last

      If (theLastName.Count >= 3) Then
         Return theLastName.Substring(0, 3)
      End If

      Return driverName
   End Function

   ''' <summary>
   ''' Taken from the current culture, so it is "," or ";" depending on regional settings.
   ''' </summary>
   Public ReadOnly CSVSeparator As String = CultureInfo.CurrentCulture.TextInfo.ListSeparator

   Public ClassColorArray() As Color = {Color.Purple, Color.Aqua, Color.LightBlue, Color.Maroon, Color.White, Color.Lavender, Color.Teal, Color.YellowGreen}

End Module
