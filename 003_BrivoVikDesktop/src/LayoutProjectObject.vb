' Saves and loads a window layout for a set of workbooks as one zip archive, and exposes it to the
' project framework as a project object. Save writes two things into a temporary folder: an XML
' list of each workbook's window placement, and one layout text file per workbook ID. It then zips
' that folder and puts the archive at the target path, keeping the previous file as a "~"-prefixed
' copy in case this fails. Load extracts the archive and rebuilds the workbook entries; after a
' normal load succeeds, it copies the file to a backup in the application data folder. If a load
' fails, it tries that backup once. Both paths share the in-memory workbook list, which callers
' can also replace or merge between them.
Imports System.IO.Compression
Imports System.Windows.Forms
Imports BeldeVel.Core.NETFramework.Helpers
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.ProjectFramework.Definitions
Imports Newtonsoft.Json
Imports PropertyChanged

Public Class LayoutProjectObject
  Implements IProjectObject

  ''' <summary>
  ''' The workbook entries that Save writes and Load refills; Nothing until a constructor, a setter,
  ''' a merge or a load sets it.
  ''' </summary>
  Private myListOfWorkbookInformation As List(Of WorkbookInformation)
  Private myLayoutName As String

  Property Name() As String Implements IProjectObject.Name
    Get
      Return myLayoutName
    End Get
    Set(Value As String)
      ' The change event is raised only on an actual change; VB string comparison treats Nothing
      ' and "" as equal, so switching between them raises nothing.
      If Value <> myLayoutName Then
        myLayoutName = Value
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LayoutName"))
      End If
    End Set
  End Property

  ReadOnly Property ListOfWorkbookInformation As List(Of WorkbookInformation)
    Get
      Return myListOfWorkbookInformation
    End Get
  End Property

  Public Sub New()

  End Sub

  Public Sub New(aListOfWorkbookInformation As List(Of WorkbookInformation))
    ' The caller's list object itself is kept, not a copy, so later changes through either
    ' reference are seen by both.
    myListOfWorkbookInformation = aListOfWorkbookInformation
  End Sub

  Public Sub SetListOfWorkbookInformation(aListOfWorkbookInformation As List(Of WorkbookInformation))
    ' Replaces the list outright, unlike UpdateListOfWorkbookInformation, which merges by workbook
    ' ID.
    myListOfWorkbookInformation = aListOfWorkbookInformation
  End Sub

  Public Sub UpdateListOfWorkbookInformation(aListOfWorkbookInformation As List(Of WorkbookInformation))
    ' With no list yet, the incoming list object itself is adopted.
    If myListOfWorkbookInformation Is Nothing Then
      myListOfWorkbookInformation = aListOfWorkbookInformation
    Else
      ' Merges by workbook ID: entries whose ID appears in the incoming list are dropped, then all
      ' incoming entries are appended, so incoming versions win. Walking backwards keeps RemoveAt
      ' from shifting indices not yet visited. Example: existing [A, B, C] and incoming [B2, D],
      ' where B2 has B's ID, gives [A, C, B2, D].
      For i As Integer = myListOfWorkbookInformation.Count - 1 To 0 Step -1
        If aListOfWorkbookInformation.Contains(myListOfWorkbookInformation(i), New WorkbookInformationComparer()) Then
          myListOfWorkbookInformation.RemoveAt(i)
        End If
      Next

      myListOfWorkbookInformation.AddRange(aListOfWorkbookInformation)
    End If
  End Sub

  Private Function SaveLayout(aFilePath As String) As Object
    ' The trailing backslash lets file names be appended directly by concatenation below; both
    ' lines ask the helper for the same folder name.
    Dim aTempDirectory As String = WindowsFileHelpers.GetTemporaryDirectory("BrivoVik").TrimEnd("\"c) & "\"
    Dim aZipFile As String = System.IO.Path.Combine(WindowsFileHelpers.GetTemporaryDirectory("BrivoVik"), "TEMP_ZIP.zip")

    Dim ProjectFolderName As String = System.IO.Path.GetDirectoryName(aFilePath)
    Dim ProjectFileNameWithoutExt = System.IO.Path.GetFileNameWithoutExtension(aFilePath)
    Dim ProjectFileNameWithoutDir = System.IO.Path.GetFileName(aFilePath)

    Dim HHWriterSettings As New Xml.XmlWriterSettings
    With HHWriterSettings
      .Indent = True
      .CloseOutput = True
    End With

    Try
      ' With CloseOutput set, disposing the writer also closes the underlying file, so the list is
      ' complete on disk before the archive is built.
      Using xw As Xml.XmlWriter = Xml.XmlWriter.Create(aTempDirectory & "WorkbookList.txt", HHWriterSettings)
        Dim aXMLDoc As New Xml.XmlDocument
        Dim aXMLNode As Xml.XmlElement

        Dim RootNode As Xml.XmlElement = aXMLDoc.CreateElement("WorkbookList")
        aXMLDoc.AppendChild(RootNode)

        ' A list that is still Nothing makes this loop throw; the catch below then ends the save.
        For Each aReportNode In myListOfWorkbookInformation
          Dim aAppInfoNode As Xml.XmlElement = aXMLDoc.CreateElement("Workbook")

          aXMLNode = aXMLDoc.CreateElement("WorkbookName")
          aXMLNode.InnerText = aReportNode.WorkbookName
          aAppInfoNode.AppendChild(aXMLNode)

          aXMLNode = aXMLDoc.CreateElement("WorkbookFormWindowState")
          ' Numbers, booleans and the enum become text through VB's implicit conversion, which
          ' Load reverses with implicit conversion back.
          aXMLNode.InnerText = aReportNode.WorkbookFormWindowState
          aAppInfoNode.AppendChild(aXMLNode)

          aXMLNode = aXMLDoc.CreateElement("WorkbookScreenLocationX")
          aXMLNode.InnerText = aReportNode.WorkbookScreenLocation.X
          aAppInfoNode.AppendChild(aXMLNode)

          aXMLNode = aXMLDoc.CreateElement("WorkbookScreenLocationY")
          aXMLNode.InnerText = aReportNode.WorkbookScreenLocation.Y
          aAppInfoNode.AppendChild(aXMLNode)

          aXMLNode = aXMLDoc.CreateElement("WorkbookSizeWidth")
          aXMLNode.InnerText = aReportNode.WorkbookSize.Width
          aAppInfoNode.AppendChild(aXMLNode)

          aXMLNode = aXMLDoc.CreateElement("WorkbookSizeHeight")
          aXMLNode.InnerText = aReportNode.WorkbookSize.Height
          aAppInfoNode.AppendChild(aXMLNode)

          aXMLNode = aXMLDoc.CreateElement("WorkbookSizeHeight")
          aXMLNode.InnerText = aReportNode.WorkbookSize.Height
          aAppInfoNode.AppendChild(aXMLNode)

          aXMLNode = aXMLDoc.CreateElement("IsExpanded")
          aXMLNode.InnerText = aReportNode.IsExpanded
          aAppInfoNode.AppendChild(aXMLNode)

          aXMLNode = aXMLDoc.CreateElement("SplitterDistance")
          aXMLNode.InnerText = aReportNode.SplitterDistance
          aAppInfoNode.AppendChild(aXMLNode)

          ' Load reads this back by the element name "WorkbookID" and treats a missing or
          ' unparsable value as no ID.
          XMLHelperFunctions.WriteToXML(aXMLDoc, "WorkbookID", aReportNode.WorkbookID.ToString, aAppInfoNode)

          RootNode.AppendChild(aAppInfoNode)
        Next

        aXMLDoc.WriteTo(xw)
      End Using

    Catch ex As Exception
      ' A failed list write is shown and logged, and saving stops so the existing file is left as
      ' it was.
      System.Windows.Forms.MessageBox.Show(ex.Message, "Error saving workbooks. Please check you have enough space on your disk.", MessageBoxButtons.OK, MessageBoxIcon.Error)
      logger.Error(ex, "{1FC394F2-818A-46A2-8970-7960F1A7E008}", "Error writing workbook list file")
      Return True
    End Try

    ' Each workbook's layout text goes into a file named "<WorkbookID>.wbd", the name Load looks
    ' up when every entry had an ID.
    For Each aWorkbookInformation In myListOfWorkbookInformation
      Using sw As New IO.StreamWriter(aTempDirectory & aWorkbookInformation.WorkbookID.ToString & ".wbd")
        sw.Write(aWorkbookInformation.LayoutString)
      End Using
    Next

    Dim movedBackup As String = Nothing
    ' The existing file is moved aside as "~" plus its name in the same folder, replacing any
    ' older such copy; for example a.lay becomes ~a.lay. If the move fails, saving goes on without
    ' a copy to restore from.
    If IO.File.Exists(aFilePath) Then
      Dim newFileName As String = "~" & ProjectFileNameWithoutDir
      Dim tempProjectLocation As String = ProjectFolderName.TrimEnd("\"c) & "\" & newFileName
      If IO.File.Exists(tempProjectLocation) Then
        Try
          IO.File.Delete(tempProjectLocation)
        Catch ex As Exception
          logger.Error(ex, "{12B60D8B-A7E5-4A95-89CB-8D730EC4198B}", "Error deleting temp layout file: " & tempProjectLocation)
        End Try
      End If
      Try
        IO.File.Move(aFilePath, tempProjectLocation)
        movedBackup = tempProjectLocation
      Catch ex As Exception
        logger.Error(ex, "{C5019C1A-5FED-4621-ACF3-0E2A0817510D}", "Error renaming layout file to create backup: " & aFilePath & ", " & tempProjectLocation)
      End Try
    End If
    Try
      ' The copy overwrites the target path with the archive; on any failure here the moved-aside
      ' copy, if any, is copied back so the target is not left missing.
      ZipFile.CreateFromDirectory(aTempDirectory, aZipFile)
      IO.File.Copy(aZipFile, aFilePath, True)
    Catch ex As Exception
      logger.Error(ex, "{A392DF91-71A4-4738-B030-FB71C881FAD0}", "Error creating zip from directory: " & aFilePath)
      If movedBackup IsNot Nothing Then
        Try
          IO.File.Copy(movedBackup, aFilePath, True)
        Catch restoreEx As Exception
          logger.Error(restoreEx, "{A392DF91-71A4-4738-B030-FB71C881FAD0}", "Error restoring layout file from backup: " & movedBackup & ", " & aFilePath)
        End Try
      End If
    End Try


    ' Returns True whether or not the archive step succeeded; errors there are only logged.
    Return True

  End Function


  Private Function LoadLayout(aFilePath As String, isRestore As Boolean) As Boolean
    ' Ensures a list exists for Clear and AddRange below. Entries are built in a separate list, so
    ' the current list changes only after all reading has finished.
    If myListOfWorkbookInformation Is Nothing Then myListOfWorkbookInformation = New List(Of WorkbookInformation)

    Dim aTempListOfWorkbookInformation As New List(Of WorkbookInformation)


    Dim TempDirectory As String = WindowsFileHelpers.GetTemporaryDirectory("BrivoVik")

    Dim requireIDCreation As Boolean = False

    Try
      ' Any exception from here on, including text in the XML that does not convert, lands in the
      ' catch, which may retry with the backup.
      ZipFile.ExtractToDirectory(aFilePath, TempDirectory)
      ' get the workbooklist

      If IO.File.Exists(TempDirectory.TrimEnd("\"c) & "\WorkbookList.txt") Then
        Dim aXMLDoc As New Xml.XmlDocument
        aXMLDoc.Load(TempDirectory.TrimEnd("\"c) & "\WorkbookList.txt")

        Dim aRootElement As Xml.XmlElement = aXMLDoc.SelectSingleNode("WorkbookList")
        For Each aElement As Xml.XmlElement In aRootElement.ChildNodes
          If aElement.Name = "Workbook" Then
            ' Defaults used for any element absent from a workbook entry.
            Dim aWorkbookName As String = ""
            Dim aFormWindowState As FormWindowState = FormWindowState.Normal
            Dim aXPosition As Integer = 2
            Dim aYPosition As Integer = 2
            Dim aWindowWidth As Integer = 800
            Dim aWindowHeight As Integer = 500
            Dim IsExpanded As Boolean = True
            Dim aSplitterDistance As Integer = 200
            ' Nothing for a Guid is Guid.Empty, which later marks the entry as having no ID.
            Dim aWorkbookID As Guid = Nothing
            For Each aSubElement As Xml.XmlElement In aElement.ChildNodes
              Select Case aSubElement.Name
                Case "WorkbookName"
                  aWorkbookName = aSubElement.InnerText
                Case "WorkbookFormWindowState"
                  ' These assignments convert the text implicitly; text that does not convert
                  ' throws and fails the whole load.
                  aFormWindowState = aSubElement.InnerText
                Case "WorkbookScreenLocationX"
                  aXPosition = aSubElement.InnerText
                Case "WorkbookScreenLocationY"
                  aYPosition = aSubElement.InnerText
                Case "WorkbookSizeWidth"
                  aWindowWidth = aSubElement.InnerText
                Case "WorkbookSizeHeight"
                  aWindowHeight = aSubElement.InnerText
                Case "IsExpanded"
                  IsExpanded = aSubElement.InnerText
                Case "SplitterDistance"
                  aSplitterDistance = aSubElement.InnerText
                Case "WorkbookID"
                  ' When parsing fails, TryParse leaves Guid.Empty, so the entry gets a fresh ID
                  ' below.
                  Guid.TryParse(aSubElement.InnerText, aWorkbookID)
              End Select
            Next

            ' A single generated ID sets requireIDCreation, which switches the layout file lookup
            ' for every entry from ID to workbook name.
            If Object.Equals(aWorkbookID, Guid.Empty) Then
              aWorkbookID = Guid.NewGuid
              requireIDCreation = True
            End If

            aTempListOfWorkbookInformation.Add(New WorkbookInformation(aWorkbookName, aFormWindowState, New Point(aXPosition, aYPosition), New Size(aWindowWidth, aWindowHeight), IsExpanded, aSplitterDistance, aWorkbookID))
          End If
        Next

        ' With any generated ID, layout files are read as "<WorkbookName>.wbd"; otherwise as
        ' "<WorkbookID>.wbd". An entry with no matching file keeps an empty layout string.
        If requireIDCreation Then
          For Each aWorkbookInformation In aTempListOfWorkbookInformation
            If IO.File.Exists(TempDirectory & "\" & aWorkbookInformation.WorkbookName & ".wbd") Then
              aWorkbookInformation.SetLayoutString(System.IO.File.ReadAllText(TempDirectory.TrimEnd("\"c) & "\" & aWorkbookInformation.WorkbookName & ".wbd"))

            End If
          Next
        Else
          For Each aWorkbookInformation In aTempListOfWorkbookInformation
            If IO.File.Exists(TempDirectory & "\" & aWorkbookInformation.WorkbookID.ToString & ".wbd") Then
              aWorkbookInformation.SetLayoutString(System.IO.File.ReadAllText(TempDirectory.TrimEnd("\"c) & "\" & aWorkbookInformation.WorkbookID.ToString & ".wbd"))

            End If
          Next
        End If
      End If

      Try
        ' A failure to delete the extracted folder is ignored so it cannot fail an otherwise good
        ' load.
        IO.Directory.Delete(TempDirectory, True)
      Catch ex As Exception

      End Try

      ' The contents are replaced in place, so anyone holding the list reference sees the loaded
      ' entries.
      myListOfWorkbookInformation.Clear()
      myListOfWorkbookInformation.AddRange(aTempListOfWorkbookInformation)

      ' Only a successful normal load refreshes the backup copy; a restore never copies the backup
      ' over itself.
      If Not isRestore Then
        System.IO.Directory.CreateDirectory(APP_DATA_FOLDER)
        System.IO.File.Copy(aFilePath, System.IO.Path.Combine(APP_DATA_FOLDER, "BackupLayout.lay"), True)
      End If

      Return True
    Catch ex As Exception
      ' The isRestore flag stops recursion: a failed restore only shows a message, so at most one
      ' retry happens. The outer call still returns False even when the restore succeeds.
      If isRestore Then
        MessageBox.Show("There was an error restoring the backup layout.")
      Else
        If System.IO.File.Exists(System.IO.Path.Combine(APP_DATA_FOLDER, "BackupLayout.lay")) Then
          MessageBox.Show("There was an error loading layout.  A backup will attempt to be restored.")
          LoadLayout(System.IO.Path.Combine(APP_DATA_FOLDER, "BackupLayout.lay"), True)
        Else
          MessageBox.Show("There was an error loading layout.")
        End If
      End If

      logger.Error(ex, "{999B6F1C-DB7D-409E-B2DD-8216316101F4}", "Error loading layout")
      Return False
    End Try
  End Function

  Private _InMemoryId As Guid

  ''' <summary>
  ''' Shared by all instances and used for every error logged here.
  ''' </summary>
  Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))
  ''' <summary>
  ''' Plain storage for the framework's in-memory identifier; nothing in this class reads it.
  ''' </summary>
  Property InMemoryID() As Guid Implements IProjectObject.InMemoryID
    Get
      Return _InMemoryId
    End Get
    Set(Value As Guid)
      _InMemoryId = Value
    End Set
  End Property

  Function Load(filePath As String) As Boolean Implements IProjectObject.Load


    Return LoadLayout(filePath, False)
  End Function

  Sub Save(filePath As String) Implements IProjectObject.Save


    SaveLayout(filePath)

  End Sub

  ''' <summary>
  ''' Always reports True; assignments are ignored.
  ''' </summary>
  Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
    Get
      Return True
    End Get
    Set(value As Boolean)

    End Set
  End Property

  Public Event AddObjectToProject(sender As Object, e As AddObjectToProjectEventArgs) Implements IProjectObject.AddObjectToProject

  Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
    Get
      Return False
    End Get
  End Property


  Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements IProjectObject.PropertyChanged

#Region " IProjectObject (worksheet members) "
  ' The layout is kept in its own file through Save/Load; it opens no worksheet of its own and is not saved in layouts.
  Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged

  Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject

  ''' <summary>
  ''' Forwards to Name, so setting it raises PropertyChanged in the same way.
  ''' </summary>
  Public Property WorksheetName As String Implements IProjectObject.WorksheetName
    Get
      Return Name
    End Get
    Set(value As String)
      Name = value
    End Set
  End Property

  Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IProjectObject.CanBeSavedInLayout
    Get
      Return False
    End Get
  End Property

  Public ReadOnly Property RenameAllowed As Boolean Implements IProjectObject.RenameAllowed
    Get
      Return False
    End Get
  End Property

  Public ReadOnly Property WorksheetIcon As Icon Implements IProjectObject.WorksheetIcon
    Get
      Return Nothing
    End Get
  End Property

  Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements IProjectObject.LoadFromXML
  End Sub

  Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements IProjectObject.SaveToXML
  End Sub

  Public Function Clone() As IProjectObject Implements IProjectObject.Clone
    ' MemberwiseClone is shallow, so the clone shares the same workbook list object with this
    ' instance.
    Return DirectCast(MemberwiseClone(), IProjectObject)
  End Function

  Public Function GetWorksheetProjectControl() As IProjectObject Implements IProjectObject.GetWorksheetProjectControl
    Return Me
  End Function

  Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IProjectObject.GetRibbonBar
    Return Nothing
  End Function

  Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
    ' Passes this object and its current Name to any AddObjectToProject handlers.
    RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
  End Sub

  Public Function CloseWorksheet() As Boolean Implements IProjectObject.CloseWorksheet
    Return True
  End Function
#End Region
End Class
