' Holds one recorded session as a project item: its identity, the name and ID reported from the
' network, its protocol, its start time, and the line and marker styling used when it is drawn.
' Property setters compare the old and new value and raise PropertyChanged only on a real change,
' through OnPropertyChanged, which takes the property name from the caller. Only the
' SessionStartTime setter also queues a database update, through the shared DatabaseSharedMem
' given to the constructor. The item is stored in its own XML file, written by Save and read back
' by Load, while the worksheet and layout members of the project-object interface return fixed
' answers or do nothing.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class SessionProjectItem
    Implements Definitions.ProjectItems.ISessionProjectItem
    Implements BeldeVel.ProjectFramework.Definitions.IProjectObject
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' One logger shared by every instance, fetched from the logging library's manager and cast to
    ''' the extended logger type so that Save and Load can log with an identifier string.
    ''' </summary>
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)
    ''' <summary>
    ''' Used by the SessionStartTime setter, so an instance built with Nothing here throws as soon
    ''' as a different start time is assigned.
    ''' </summary>
    Private myDatabaseSharedMem As Core.DatabaseSharedMem

    Public Event NameChanged(sender As SessionProjectItem)
    Private mySessionID As Guid
    Public ReadOnly Property SessionID As Guid Implements Definitions.ProjectItems.ISessionProjectItem.SessionID
        Get
            Return mySessionID
        End Get
    End Property
    Private mySessionName As String
    Private mySessionNameFromNetwork As String
    ''' <summary>
    ''' The ReadOnly attribute only blocks editing in property-grid style editors; code, including
    ''' Load, still assigns through the setter.
    ''' </summary>
    <ComponentModel.ReadOnly(True)>
    Public Property SessionNameFromNetwork As String
        Get
            Return mySessionNameFromNetwork
        End Get
        Set(value As String)
            ' The ordinal comparison is case-sensitive, so changing "abc" to "ABC" counts as a
            ' change and raises a notification.
            If String.Equals(mySessionNameFromNetwork, value, StringComparison.Ordinal) Then Return
            mySessionNameFromNetwork = value
            OnPropertyChanged()
        End Set
    End Property
    Private _SessionIDFromNetwork As String
    <ComponentModel.ReadOnly(True)>
    Public Property SessionIDFromNetwork As String
        Get
            Return _SessionIDFromNetwork
        End Get
        Set(value As String)
            If String.Equals(_SessionIDFromNetwork, value, StringComparison.Ordinal) Then Return
            _SessionIDFromNetwork = value
            OnPropertyChanged()
        End Set
    End Property
    Private _SessionProtocolID As Guid
    <ComponentModel.ReadOnly(True)>
    Public Property SessionProtocolID As Guid Implements Definitions.ProjectItems.ISessionProjectItem.SessionProtocolID
        Get
            Return _SessionProtocolID
        End Get
        Set(value As Guid)
            If _SessionProtocolID = value Then Return
            _SessionProtocolID = value
            OnPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' The one-argument constructor leaves this value at the moment of construction; the full
    ''' constructor and Load overwrite the field directly, which queues no database update.
    ''' </summary>
    Private mySessionStartTime As DateTime = DateTime.Now
    <ComponentModel.ReadOnly(True)>
    Public Property SessionStartTime As DateTime Implements Definitions.ProjectItems.ISessionProjectItem.SessionStartTime
        Get
            Return mySessionStartTime
        End Get
        Set(Value As DateTime)
            ' The ElseIf always holds once the first test fails, so every real change is stored,
            ' announced and then written to the database.
            If mySessionStartTime = (Value) Then
                Return
            ElseIf mySessionStartTime <> Value Then
                mySessionStartTime = (Value)
                OnPropertyChanged()
                ' The update goes into a queue rather than straight to the database; it sets
                ' SessionStartTime on the SessionTable row whose ID equals the session GUID as
                ' text.
                myDatabaseSharedMem.AddUpdateMessageToQueue(New Core.DB_GeneralUpdateMessage("SessionTable", "SessionStartTime=@SessionStartTime", "ID=@ID", {New Core.GenericParameter("@SessionStartTime", mySessionStartTime), New Core.GenericParameter("@ID", mySessionID.ToString)}))
            End If

        End Set
    End Property
    Private myReportName As String
    Public Property ReportName As String Implements Definitions.ProjectItems.ISessionProjectItem.ReportName
        Get
            Return myReportName
        End Get
        Set(value As String)
            If String.Equals(myReportName, value, StringComparison.Ordinal) Then Return
            myReportName = value
            OnPropertyChanged()
        End Set
    End Property

    Private _MarkerStyle As BeldeVel.ReportGeneration.Globals.eMarkerStyle
    Public Property MarkerStyle As BeldeVel.ReportGeneration.Globals.eMarkerStyle
        Get
            Return _MarkerStyle
        End Get
        Set(value As BeldeVel.ReportGeneration.Globals.eMarkerStyle)
            If _MarkerStyle = value Then Return
            _MarkerStyle = value
            OnPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Default marker size; Load and Clone rely on these defaults when no stored value replaces
    ''' them.
    ''' </summary>
    Private _MarkerSize As Integer = 10
    Public Property MarkerSize As Integer
        Get
            Return _MarkerSize
        End Get
        Set(value As Integer)
            If _MarkerSize = value Then Return
            _MarkerSize = value
            OnPropertyChanged()
        End Set
    End Property

    Private _MarkerColour As Color
    Public Property MarkerColour As Color
        Get
            Return _MarkerColour
        End Get
        Set(value As Color)
            If _MarkerColour = value Then Return
            _MarkerColour = value
            OnPropertyChanged()
        End Set
    End Property

    Private _LineColour As Color
    Public Property LineColour As Color
        Get
            Return _LineColour
        End Get
        Set(value As Color)
            If _LineColour = value Then Return
            _LineColour = value

            OnPropertyChanged()
        End Set
    End Property
    Private _LineWidth As Integer = 2
    Public Property LineWidth As Integer
        Get
            Return _LineWidth
        End Get
        Set(value As Integer)
            If _LineWidth = value Then Return
            _LineWidth = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Solid is the default dash style; Save writes it as its integer value and Load converts the
    ''' text back.
    ''' </summary>
    Private _LineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle = BeldeVel.Core.NETStandard.Enums.eDashStyle.Solid
    Public Property LineStyle As BeldeVel.Core.NETStandard.Enums.eDashStyle
        Get
            Return _LineStyle
        End Get
        Set(value As BeldeVel.Core.NETStandard.Enums.eDashStyle)
            If _LineStyle = value Then Return
            _LineStyle = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Leaves the session ID, protocol and name at their defaults and the colours empty, so this
    ''' form is meant to be followed by Load.
    ''' </summary>
    Public Sub New(aDatabaseSharedMem As Core.DatabaseSharedMem)

        Me.myDatabaseSharedMem = aDatabaseSharedMem
    End Sub
    Public Sub New(aDatabaseSharedMem As Core.DatabaseSharedMem, aSessionID As Guid, aSessionName As String, aSessionNameFromNetwork As String, aSessionProtocolID As Guid, aSessionStartTime As DateTime, aSessionIDFromNetwork As String)
        Me.myDatabaseSharedMem = aDatabaseSharedMem
        Me.mySessionID = aSessionID
        Me.mySessionName = aSessionName
        ' ReportName starts equal to the session name, which lets the Name setter carry later
        ' renames through to the report name.
        Me.ReportName = Me.mySessionName
        ' The network name is written to the field, and the start time below likewise, so
        ' construction queues no database update; the other values go through setters and raise
        ' PropertyChanged.
        Me.mySessionNameFromNetwork = aSessionNameFromNetwork
        Me.SessionIDFromNetwork = aSessionIDFromNetwork
        Me.SessionProtocolID = aSessionProtocolID
        Me.mySessionStartTime = aSessionStartTime
        ' Each new session gets a random colour, and the markers start in the same colour as the
        ' line.
        Me.LineColour = BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetRandomColour
        Me.MarkerColour = Me.LineColour

    End Sub

    ''' <summary>
    ''' The copy keeps the identity, names, protocol and start time, but goes through the full
    ''' constructor, so it gets a new random colour, the default width, size and styles, a
    ''' ReportName reset to the session name and an empty InMemoryID.
    ''' </summary>
    Public Function Clone() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.Clone
        Return New SessionProjectItem(Me.myDatabaseSharedMem, Me.mySessionID, Me.mySessionName, Me.mySessionNameFromNetwork, Me.SessionProtocolID, Me.mySessionStartTime, SessionIDFromNetwork)
    End Function

    Private _InMemoryId As Guid
    <ComponentModel.Browsable(False)> Public Property InMemoryID As Guid Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.InMemoryID
        Get
            Return _InMemoryId
        End Get
        Set(value As Guid)
            If _InMemoryId = value Then Return
            _InMemoryId = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' The getter always returns True, so assigning True returns at once, while assigning False
    ''' raises a change notification and stores nothing.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.UpdatedSinceOpen
        Get
            Return True
        End Get
        Set(value As Boolean)
            If UpdatedSinceOpen = value Then Return
            OnPropertyChanged()
        End Set
    End Property

    Public ReadOnly Property KeepOpen As Boolean Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.KeepOpen
        Get
            Return True
        End Get
    End Property


    Public Property Name As String Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.Name
        Get
            Return mySessionName
        End Get
        Set(value As String)
            ' The ordinal check ends the setter early; the inequality test below then holds for
            ' any value that gets past it.
            If String.Equals(mySessionName, value, StringComparison.Ordinal) Then Return
            If mySessionName <> (value) Then
                ' The report name follows a rename only while it still matches the old name: with
                ' both "Run A", renaming to "Run B" makes the report "Run B", but a report renamed
                ' "Summary" stays as it is.
                If ReportName = mySessionName Then
                    ReportName = value
                End If
                mySessionName = value
                ' SessionName reads the same field, so listeners bound to it are told as well as
                ' those bound to Name.
                OnPropertyChanged(NameOf(SessionName))
                OnPropertyChanged(NameOf(Name))
                RaiseEvent NameChanged(Me)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
            End If
        End Set
    End Property

    Public ReadOnly Property SessionName As String Implements Definitions.ProjectItems.ISessionProjectItem.SessionName
        Get
            Return mySessionName
        End Get
    End Property

    Public Event AddObjectToProject(obj As Object, e As BeldeVel.ProjectFramework.Definitions.AddObjectToProjectEventArgs) Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.AddObjectToProject
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills in the name of the calling property, so a setter that calls this with
    ''' no argument reports itself, for example "LineWidth".
    ''' </summary>
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region "IO-------------------------------------------------------------------------------------"
    ''' <summary>
    ''' save this item to a XML file
    ''' </summary>
    ''' <param name="filePath"></param>
    Public Sub Save(filePath As String) Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.Save
        Try
            Dim settings As New System.Xml.XmlWriterSettings With {
                    .Indent = True,
                    .CloseOutput = True
                }
            ' The writer opens the file when it is created and disposes of it at the end of the
            ' Using block, and with CloseOutput set that also closes the file.
            Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(filePath, settings)
                Dim xmlDoc As New System.Xml.XmlDocument()
                ' Session ID, network name and protocol ID are written as plain child elements,
                ' and the rest through the helper; the session name itself is never written.
                Dim nodeSession = xmlDoc.CreateElement("Session")
                Dim node As System.Xml.XmlElement
                node = xmlDoc.CreateElement("SessionID")
                node.InnerText = Me.SessionID.ToString
                nodeSession.AppendChild(node)
                node = xmlDoc.CreateElement("SessionNameFromNetwork")
                node.InnerText = mySessionNameFromNetwork
                nodeSession.AppendChild(node)
                node = xmlDoc.CreateElement("SessionProtocolID")
                node.InnerText = Me.SessionProtocolID.ToString
                nodeSession.AppendChild(node)

                ' Colours are stored as signed ARGB integers, so opaque red is written as -65536,
                ' and Load turns that back with Color.FromArgb.
                BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, NameOf(Me.LineColour), Me.LineColour.ToArgb, nodeSession)
                BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, NameOf(Me.LineStyle), CInt(Me.LineStyle), nodeSession)
                BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, NameOf(Me.LineWidth), Me.LineWidth, nodeSession)
                BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, NameOf(Me.SessionIDFromNetwork), Me.SessionIDFromNetwork, nodeSession)
                BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, NameOf(Me.MarkerColour), Me.MarkerColour.ToArgb, nodeSession)
                BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, NameOf(Me.MarkerSize), Me.MarkerSize, nodeSession)
                BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, NameOf(Me.MarkerStyle), CInt(Me.MarkerStyle), nodeSession)
                ' The round-trip "o" format keeps the full precision and the kind of the DateTime,
                ' which Load reads back.
                BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, NameOf(Me.SessionStartTime), Me.SessionStartTime.ToString("o"), nodeSession)
                BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, NameOf(Me.ReportName), Me.ReportName, nodeSession)

                xmlDoc.AppendChild(nodeSession)
                xmlDoc.WriteTo(writer)
            End Using
        Catch ex As Exception
            ' Failures are logged and then rethrown, so the caller learns that the file was not
            ' written.
            logger.Error(ex, "{AB494AB7-54BD-4843-9A40-68124B80DB0A}", "Error saving session item")
            ' Unlike Load, which reports failure by returning False, Save passes the exception on
            ' after logging it.
            Throw
        End Try
    End Sub

    Public Function Load(filePath As String) As Boolean Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.Load
        Try
            Dim xmlDoc As New System.Xml.XmlDocument()

            ' The whole file is read into memory and parsed in one step, so any read or parse
            ' error ends in the Catch block below.
            xmlDoc.LoadXml(System.IO.File.ReadAllText(filePath))

            ' The element is looked up under the document root; if there is no Session element
            ' this gives Nothing, and reading its children throws, which ends in the Catch block
            ' and a False result.
            Dim nodeSession As Xml.XmlElement = xmlDoc.SelectSingleNode("Session")
            For Each nodeProt As Xml.XmlElement In nodeSession.ChildNodes
                ' Element names match the ones Save writes; unknown elements are skipped, and any
                ' value that is absent keeps its current value.
                Select Case nodeProt.Name
                    Case "SessionID"
                        ' The ID and the network name are written to their fields, so neither
                        ' raises PropertyChanged, while the other values go through their setters
                        ' and do.
                        mySessionID = System.Guid.Parse(nodeProt.InnerText)
                    Case "SessionNameFromNetwork"
                        mySessionNameFromNetwork = nodeProt.InnerText
                    Case "SessionIDFromNetwork"
                        SessionIDFromNetwork = nodeProt.InnerText
                    Case "SessionProtocolID"
                        SessionProtocolID = System.Guid.Parse(nodeProt.InnerText)
                    Case "LineColour"
                        LineColour = Color.FromArgb(Int32.Parse(nodeProt.InnerText))
                    Case "LineStyle"
                        ' The text is converted implicitly to an integer and then to the enum, so
                        ' the numeric form Save writes loads back, and non-numeric text throws and
                        ' makes Load return False.
                        LineStyle = nodeProt.InnerText
                    Case "LineWidth"
                        LineWidth = nodeProt.InnerText
                    Case "MarkerColour"
                        MarkerColour = System.Drawing.Color.FromArgb(Int32.Parse(nodeProt.InnerText))
                    Case "MarkerSize"
                        Me.MarkerSize = nodeProt.InnerText
                    Case "MarkerStyle"
                        Me.MarkerStyle = nodeProt.InnerText
                    Case "SessionStartTime"
                        ' The field is passed by reference, so text that does not parse sets the
                        ' start time to DateTime.MinValue rather than leaving the old value, and
                        ' no database update is queued.
                        DateTime.TryParse(nodeProt.InnerText, mySessionStartTime)
                    Case "ReportName"
                        Me.ReportName = nodeProt.InnerText

                End Select
            Next
            ' Values assigned before a failing element keep their new values, because Load does
            ' not undo them on error.
            Return True
        Catch ex As Exception
            logger.Error(ex, "{78993F3D-E89F-4E41-86BA-B98726D146EB}", "Error loading session item")
            Return False
        End Try
    End Function

#End Region


#Region " IProjectObject (worksheet members) "
    ' The session is kept in its own file through Save/Load; it opens no worksheet and is not saved in layouts.
    Public Event ObjectNameChanged As BeldeVel.ProjectFramework.Definitions.ObjectNameChangedEventHandler Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.ObjectNameChanged

    ''' <summary>
    ''' A plain auto-property that the project framework sets and reads.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    Public Property IsAddedToProject As Boolean Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.IsAddedToProject

    ''' <summary>
    ''' Reads and writes the session name, so setting it runs the same rename logic as the Name
    ''' setter, including the ReportName follow-up.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    Public Property WorksheetName As String Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.WorksheetName
        Get
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property RenameAllowed As Boolean Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.RenameAllowed
        Get
            Return False
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property WorksheetIcon As Icon Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.WorksheetIcon
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Left empty, matching CanBeSavedInLayout returning False.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement) Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.LoadFromXML
    End Sub

    Public Sub SaveToXML(parentXMLElement As System.Xml.XmlElement) Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.SaveToXML
    End Sub

    ''' <summary>
    ''' The item is its own project control and opens no separate worksheet.
    ''' </summary>
    Public Function GetWorksheetProjectControl() As BeldeVel.ProjectFramework.Definitions.IProjectObject Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.GetWorksheetProjectControl
        Return Me
    End Function

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.GetRibbonBar
        Return Nothing
    End Function

    Public Sub RaiseAddObjectToProjectEvent() Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.RaiseAddObjectToProjectEvent
        ' The event carries this item together with its current Name.
        RaiseEvent AddObjectToProject(Me, New BeldeVel.ProjectFramework.Definitions.AddObjectToProjectEventArgs(Me, Name))
    End Sub

    Public Function CloseWorksheet() As Boolean Implements BeldeVel.ProjectFramework.Definitions.IProjectObject.CloseWorksheet
        ' Always agrees to close, since no worksheet is open and KeepOpen stays True.
        Return True
    End Function
#End Region
End Class
