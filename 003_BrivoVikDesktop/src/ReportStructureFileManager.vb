''' <summary>
''' Keeps a live, bindable list of report structures loaded from .tstr files under one or more base
''' directories. The constructor starts a recursive FileSystemWatcher per directory and then runs a
''' full scan. Watcher events are posted to the UI synchronization context when one exists, and then
''' patch the list one file at a time. The list and a path-to-structure dictionary are updated
''' together so each event can find the entry to change. Files are read as JSON with embedded type
''' names, but only after every "$type" in them passes the allowed-type check.
''' </summary>
Public Class ReportStructureFileManager
  Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)
  Private myListOfWatchers As List(Of IO.FileSystemWatcher)
  ''' <summary>
  ''' Base directories are recorded even when their watcher fails to start, so full rescans still
  ''' cover them.
  ''' </summary>
  Private myListOfFilePaths As List(Of String)
  Private myListOfReportStructures As ComponentModel.BindingList(Of Core.ReportStructure)
  ''' <summary>
  ''' Maps a full file path to the structure loaded from it; watcher events use it to find the list
  ''' entry to update, remove or re-key.
  ''' </summary>
  Private myFilePathDictionary As Dictionary(Of String, Core.ReportStructure)

  ''' <summary>
  ''' This is the one list instance for the object's lifetime: rescans clear and refill it rather
  ''' than replace it, so existing bindings stay attached.
  ''' </summary>
  Public ReadOnly Property ListOfReportStructures() As ComponentModel.BindingList(Of Core.ReportStructure)
    Get
      Return myListOfReportStructures
    End Get
  End Property

  ''' <summary>
  ''' Watchers are enabled before the initial scan, so files written while the scan runs still raise
  ''' events.
  ''' </summary>
  Public Sub New(aBaseDirectories() As String)

    myListOfWatchers = New List(Of IO.FileSystemWatcher)
    myListOfFilePaths = New List(Of String)
    myListOfReportStructures = New ComponentModel.BindingList(Of Core.ReportStructure)
    myFilePathDictionary = New Dictionary(Of String, Core.ReportStructure)

    For Each MyPath In aBaseDirectories
      AddWatcher(MyPath)
    Next

    BuildListOfReportProfiles()
  End Sub

  Private Sub AddWatcher(aFilePath As String)

    ' The path is stored before the Try, so a directory whose watcher cannot be created is still
    ' scanned by BuildListOfReportProfiles, which logs its own failure.
    myListOfFilePaths.Add(aFilePath)
    Try

      ' No Filter is set, so events arrive for every file and folder in the subtree;
      ' ReadReportStructureFile discards non-.tstr paths.
      Dim myWatcher As New System.IO.FileSystemWatcher With
      {
        .Path = aFilePath,
        .IncludeSubdirectories = True,
        .NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.Size Or IO.NotifyFilters.LastWrite
      }
      AddHandler myWatcher.Changed, AddressOf HandleFileWatcherEvent
      AddHandler myWatcher.Created, AddressOf HandleFileWatcherEvent
      AddHandler myWatcher.Deleted, AddressOf HandleFileWatcherEvent
      AddHandler myWatcher.Renamed, AddressOf HandleFileWatcherEvent

      myWatcher.EnableRaisingEvents = True
      myListOfWatchers.Add(myWatcher)

    Catch ex As Exception
      logger.Error(ex, "{1415EE9B-1090-4EA5-872A-D6E37F319F52}", "There was an error setting up the file system watcher for the Report Structures")
    End Try

  End Sub

  ''' <summary>
  ''' FileSystemWatcher raises events on worker threads; posting them to the UI context keeps
  ''' BindingList changes on the UI thread. Without a context, the handler runs inline on the
  ''' watcher thread.
  ''' </summary>
  Private Sub HandleFileWatcherEvent(sender As Object, e As IO.FileSystemEventArgs)
    If MainModule.UISyncContext Is Nothing Then
      HandleFileWatcherEventOnUI(sender, e)
    Else
      MainModule.UISyncContext.Post(Sub() HandleFileWatcherEventOnUI(sender, e), Nothing)
    End If
  End Sub

  Private Sub HandleFileWatcherEventOnUI(sender As Object, e As IO.FileSystemEventArgs)

    Select Case e.ChangeType

      Case IO.WatcherChangeTypes.Changed
        ' A Changed event can name a directory or a file that has been removed meanwhile, so
        ' existence is checked before reading.
        If IO.File.Exists(e.FullPath) Then
          Dim myReportStructure As Core.ReportStructure = ReadReportStructureFile(e.FullPath)
          If myReportStructure IsNot Nothing Then
            Dim mySourceStructure As Core.ReportStructure = Nothing
            If myFilePathDictionary.TryGetValue(e.FullPath, mySourceStructure) Then
              'Instead of deleting and adding a new one, we will update the source in case it is linked to
              mySourceStructure.StructureName = myReportStructure.StructureName
              mySourceStructure.ReportElements = myReportStructure.ReportElements
            Else
              myListOfReportStructures.Add(myReportStructure)
              myFilePathDictionary.Add(e.FullPath, myReportStructure)
            End If
          End If
        End If
      Case IO.WatcherChangeTypes.Deleted
        Dim mySourceStructure As Core.ReportStructure = Nothing
        ' Untracked paths, such as non-.tstr or unparsable files, are ignored.
        If myFilePathDictionary.TryGetValue(e.FullPath, mySourceStructure) Then
          myFilePathDictionary.Remove(e.FullPath)
          myListOfReportStructures.Remove(mySourceStructure)
        End If
      Case IO.WatcherChangeTypes.Created
        If IO.File.Exists(e.FullPath) Then
          Dim myReportStructure As Core.ReportStructure = ReadReportStructureFile(e.FullPath)
          If myReportStructure IsNot Nothing Then
            myListOfReportStructures.Add(myReportStructure)
            myFilePathDictionary.Add(e.FullPath, myReportStructure)
          End If
        End If
      Case IO.WatcherChangeTypes.Renamed
        If IO.File.Exists(e.FullPath) Then
          Dim myRenamedEventArgs As IO.RenamedEventArgs = CType(e, IO.RenamedEventArgs)

          Dim mySourceStructure As Core.ReportStructure = Nothing

          ' A tracked file keeps its existing structure object. For example, a.tstr renamed to
          ' b.tstr is re-keyed under b.tstr, while a.tstr renamed to a.bak drops out of the list.
          If myFilePathDictionary.TryGetValue(myRenamedEventArgs.OldFullPath, mySourceStructure) Then
            myFilePathDictionary.Remove(myRenamedEventArgs.OldFullPath)
            If IO.Path.GetExtension(myRenamedEventArgs.FullPath) = ".tstr" Then
              myFilePathDictionary.Add(myRenamedEventArgs.FullPath, mySourceStructure)
            Else
              myListOfReportStructures.Remove(mySourceStructure)
            End If
          ElseIf Not myFilePathDictionary.TryGetValue(e.FullPath, mySourceStructure) Then
            Dim myReportStructure As Core.ReportStructure = ReadReportStructureFile(e.FullPath)
            If myReportStructure IsNot Nothing Then
              myListOfReportStructures.Add(myReportStructure)
              myFilePathDictionary.Add(e.FullPath, myReportStructure)
            End If
          End If
        ElseIf IO.Directory.Exists(e.FullPath) Then
          Dim myRenamedEventArgs As IO.RenamedEventArgs = CType(e, IO.RenamedEventArgs)
          ' The trailing separator keeps siblings out. Renaming C:\R\A gives the prefix C:\R\A\,
          ' so C:\R\AB\x.tstr is not moved.
          Dim myOldPrefix As String = myRenamedEventArgs.OldFullPath.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
          ' Keys are collected first because the dictionary cannot be modified while its Keys
          ' collection is being enumerated.
          Dim myMovedPaths As New List(Of String)
          For Each myOldPath In myFilePathDictionary.Keys
            If myOldPath.StartsWith(myOldPrefix, StringComparison.Ordinal) Then myMovedPaths.Add(myOldPath)
          Next
          For Each myOldPath In myMovedPaths
            Dim myMovedStructure As Core.ReportStructure = myFilePathDictionary(myOldPath)
            myFilePathDictionary.Remove(myOldPath)
            ' Keeps the path relative to the folder, so C:\R\A\x.tstr with the new folder C:\R\B
            ' becomes C:\R\B\x.tstr.
            myFilePathDictionary(IO.Path.Combine(e.FullPath, myOldPath.Substring(myOldPrefix.Length))) = myMovedStructure
          Next
        End If
      ' Any other change type falls back to a full rescan.
      Case Else
        BuildListOfReportProfiles()
    End Select


  End Sub

  ''' <summary>
  ''' Rebuilds from scratch by clearing the list and dictionary, then reading every file under each
  ''' base directory recursively. An error enumerating one directory is logged, and scanning
  ''' continues with the next directory.
  ''' </summary>
  Private Sub BuildListOfReportProfiles()
    myListOfReportStructures.Clear()
    myFilePathDictionary.Clear()
    For Each myPath In myListOfFilePaths
      Try
        For Each myFile In IO.Directory.GetFiles(myPath, "*", IO.SearchOption.AllDirectories)
          Dim myReportStructure As Core.ReportStructure = ReadReportStructureFile(myFile)
          If myReportStructure IsNot Nothing Then
            myListOfReportStructures.Add(myReportStructure)
            myFilePathDictionary.Add(myFile, myReportStructure)
          End If
        Next
      Catch ex As Exception
        logger.Error(ex, "{8B794D2F-43CD-4596-BA58-E7B693E37E1A}", "Error reading report structure from: " & myPath)
      End Try
    Next
  End Sub

  ''' <summary>
  ''' Returns Nothing for anything that is not a usable report structure: a wrong extension, an
  ''' unreadable file, a disallowed "$type" or invalid JSON. Callers skip the file on Nothing. The
  ''' extension test is case-sensitive, so Report.TSTR is skipped.
  ''' </summary>
  Private Function ReadReportStructureFile(aPath As String) As Core.ReportStructure
    If IO.Path.GetExtension(aPath) <> ".tstr" Then Return Nothing
    Try
      Dim myContent As String = IO.File.ReadAllText(aPath)
      ' Type names are checked before deserializing, because TypeNameHandling.All lets the JSON
      ' choose which types get constructed.
      If Not HasOnlyReportTypes(myContent) Then Return Nothing
      Dim mySettings As New Newtonsoft.Json.JsonSerializerSettings
      mySettings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.All 'We want to reconstruct the report elements that derive from ReportElement
      Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Core.ReportStructure)(myContent, mySettings)
    Catch ex As Exception
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Visits every token of the parsed JSON and returns False if any "$type" value is not a string,
  ''' cannot be resolved by Type.GetType, or fails IsReportType. A scalar root has no properties, so
  ''' it passes and is left to the deserializer. Parse errors propagate to the caller's Catch.
  ''' </summary>
  Private Shared Function HasOnlyReportTypes(aContent As String) As Boolean
    Dim myRoot As Newtonsoft.Json.Linq.JContainer = TryCast(Newtonsoft.Json.Linq.JToken.Parse(aContent), Newtonsoft.Json.Linq.JContainer)
    If myRoot Is Nothing Then Return True
    For Each myToken In myRoot.DescendantsAndSelf()
      Dim myProperty As Newtonsoft.Json.Linq.JProperty = TryCast(myToken, Newtonsoft.Json.Linq.JProperty)
      If myProperty IsNot Nothing AndAlso myProperty.Name = "$type" Then
        Dim myValue As Newtonsoft.Json.Linq.JValue = TryCast(myProperty.Value, Newtonsoft.Json.Linq.JValue)
        Dim myTypeName As String = If(myValue Is Nothing, Nothing, TryCast(myValue.Value, String))
        If myTypeName Is Nothing Then Return False
        ' With throwOnError False, an unresolvable name yields Nothing instead of an exception,
        ' and the content is rejected.
        Dim myType As Type = Type.GetType(myTypeName, False)
        If myType Is Nothing OrElse Not IsReportType(myType) Then Return False
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Allows types from the assembly that defines Core.ReportStructure, value types and String;
  ''' arrays are judged by their element type. A closed generic also needs every type argument to
  ''' pass. For example, List(Of String) passes as enumerable, while Dictionary(Of String, Object)
  ''' fails on Object.
  ''' </summary>
  Private Shared Function IsReportType(aType As Type) As Boolean
    If aType.IsArray Then Return IsReportType(aType.GetElementType())
    If aType.IsGenericType AndAlso Not aType.IsGenericTypeDefinition Then
      For Each myArgument In aType.GetGenericArguments()
        If Not IsReportType(myArgument) Then Return False
      Next
      Return aType.Assembly Is GetType(Core.ReportStructure).Assembly OrElse aType.IsValueType OrElse GetType(System.Collections.IEnumerable).IsAssignableFrom(aType)
    End If
    Return aType.Assembly Is GetType(Core.ReportStructure).Assembly OrElse aType.IsValueType OrElse aType Is GetType(String)
  End Function

End Class
