' Describes one project object in the tree: its type, file name and extension, an in-memory id
' while the file is open, and per-activity active flags. SaveObject writes the object to disk only
' when this item marks the file as loaded and the object reports changes since it was opened.
' ReadXml accepts the current element set and also older forms, either a single Datafilepath or a
' numeric ObjectTypeId, while WriteXml always emits the current form. Clone sets FileLoaded False
' and ReadXml never sets it. WriteXml writes InMemId only when FileLoaded is True, so such items
' carry no in-memory id in their XML.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.ProjectFramework.Definitions

Public Class ProjectTreeNodeItem
Implements IXmlSerializable

#Region "Logging"
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
#End Region

#Region "Properties"
    Public Property FileLoaded As Boolean
    ''' <summary> Technical ID of the project object while its file is open. </summary>
    Public Property InMemoryId As Guid
    ''' <summary>
    ''' Raw type name as read from XML, kept so WriteXml can write it back unchanged when the type
    ''' could not be resolved.
    ''' </summary>
    Private _objectTypeString As String
    ''' <summary> The Type of the Projectobject. </summary>
    Public Property ObjectType As Type
    Public Property CutMode As Boolean
    ''' <summary> The Name of the Projectobject File without extension.
    ''' <example> If the filename is  MatchConfiguration.tim the ObjectFileName=MatchConfiguration and ObjectFileExtension=.tim</example>
    ''' </summary>
    Public Property ObjectFileName As String
    Public Property ObjectFileExtension As String
    ''' <summary>
    ''' IsNodeActive in ProjectUtilities returns the flag of the first entry whose ActivityID
    ''' matches, so with duplicate IDs only the first entry counts.
    ''' </summary>
    Public Property ActiveNodeInformationList As New List(Of ActiveNodeInformation)

#End Region

#Region "Object new"
	Sub New()
    End Sub

	''' <summary>
	''' Used for an object whose file has just been opened, hence FileLoaded True and CutMode False.
	''' </summary>
	Sub New(ByVal anObjectType As Type, ByVal instanceId As Guid, ByVal aFileName As String, ByVal aFileExtension As String)
        Me.ObjectType = anObjectType
        Me.InMemoryId = instanceId
        Me.FileLoaded = True
        Me.CutMode = False
        Me.ObjectFileName = aFileName
        Me.ObjectFileExtension = aFileExtension
    End Sub

#End Region

	Sub SaveObject(ByVal anObject As IProjectObject, ByVal aFilePath As String)
        ' Unloaded items and a Nothing object are ignored without notice, and unchanged objects
        ' are not rewritten.
        If FileLoaded And (anObject IsNot Nothing) Then
            If anObject.UpdatedSinceOpen Then
                Try
                    anObject.Save(aFilePath)
                Catch ex As Exception
                    ' The exception is logged and not rethrown, so the caller cannot tell that the
                    ' save failed.
                    logger.Error(ex, "{01C0CBE9-4066-4459-9135-0EC1185F4E2C}", "Error saving project object")
                End Try
            End If
        End If
    End Sub

	Function Clone() As ProjectTreeNodeItem
        ' The copy gets neither InMemoryId nor any ActiveNodeInformationList entries, so it stands
        ' for the file rather than an open instance.
        Return New ProjectTreeNodeItem With {.FileLoaded = False, .ObjectType = Me.ObjectType, .CutMode = Me.CutMode _
                                             , .ObjectFileName = Me.ObjectFileName, .ObjectFileExtension = Me.ObjectFileExtension}
    End Function


#Region "IXmlSerializable"
	Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        Dim setting As XmlWriterSettings = New XmlWriterSettings With {.OmitXmlDeclaration = True}
        Dim ns As XmlSerializerNamespaces = New XmlSerializerNamespaces
        ns.Add("", "")

        ' The reader records its start depth, and the loop ends only at the end tag at that depth,
        ' so an end tag of a nested element does not end the item.
        reader.MoveToContent()
        Dim isEmptyItem As Boolean = reader.IsEmptyElement
        Dim startDepth As Integer = reader.Depth
        reader.ReadStartElement()
        If isEmptyItem Then Return

        While Not reader.EOF AndAlso Not (reader.NodeType = XmlNodeType.EndElement AndAlso reader.Depth = startDepth)
            Select Case reader.Name
                ' Older single-path form: for example, "Data\MatchConfiguration.tim" yields
                ' ObjectFileExtension ".tim" and ObjectFileName "MatchConfiguration".
                Case "Datafilepath"
                    Dim aDataFilePath As String = reader.ReadElementContentAsString
                    Me.ObjectFileExtension = System.IO.Path.GetExtension(aDataFilePath)
                    Me.ObjectFileName = System.IO.Path.GetFileNameWithoutExtension(aDataFilePath)
                Case "ObjectType"
                    Me._objectTypeString = reader.ReadElementContentAsString
                    ' The resolver matches loaded assemblies by simple name only, so a type name
                    ' recorded with a different assembly version still resolves. With throwOnError
                    ' False, an unknown type leaves ObjectType Nothing instead of throwing.
                    Me.ObjectType = Type.GetType(_objectTypeString, Function(x)
                                                                        Return AppDomain.CurrentDomain.GetAssemblies().
                                                                                          Where(Function(y) y.GetName().Name = x.Name).FirstOrDefault()
                                                                    End Function, Nothing, False, False)
                Case "ObjectTypeId"
                    Dim anObjectTypeId As Integer = CType(reader.ReadElementContentAsInt, Integer)
                    ' Older numeric form: the shared Project.ObjectIDUpgrader delegate maps the id
                    ' to a Type. Whichever of ObjectType and ObjectTypeId appears last wins.
                    ObjectType = Project.ObjectIDUpgrader.Invoke(anObjectTypeId)
                Case "InMemId"
                    ' Guid.Parse throws on malformed text, which aborts the whole read.
                    Me.InMemoryId = Guid.Parse(reader.ReadElementContentAsString)
                Case "ObjectFileName"
                    ObjectFileName = reader.ReadElementContentAsString
                Case "ObjectFileExtension"
                    ObjectFileExtension = reader.ReadElementContentAsString
                Case "ActiveList"
                    ' Clearing first makes the file's list replace any entries already present
                    ' rather than add to them.
                    Me.ActiveNodeInformationList.Clear()
                    If reader.IsEmptyElement Then
                        reader.Read()
                        Exit Select
                    End If
                    reader.ReadStartElement()
                    Dim cont As Boolean = True
                    While cont
                        ' Entries are read by position, ActivityID first and IsActive second,
                        ' matching the order WriteXml emits; element names inside an entry are not
                        ' checked.
                        If reader.IsStartElement AndAlso reader.Name = "ActiveNodeInformation" Then
                            reader.ReadStartElement()
                            Dim activityId As String = reader.ReadElementContentAsString
                            Dim isActive As Boolean = CBool(reader.ReadElementContentAsString)
                            ActiveNodeInformationList.Add(New ActiveNodeInformation(isActive, activityId))
                            reader.ReadEndElement()
                        Else
                            cont = False
                        End If
                    End While
                    ' Consumes the ActiveList end tag once a node that is not an entry is reached.
                    reader.ReadEndElement()
                ' Unrecognised nodes are stepped over one node at a time, so the children of an
                ' unknown element are visited by this same loop rather than skipped as a block.
                Case Else : reader.Read()
            End Select
        End While
        reader.ReadEndElement()
    End Sub

	Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        ' When the type could not be resolved on read, the original type text is written back so
        ' the reference survives a load-save cycle.
        If ObjectType Is Nothing Then
            writer.WriteElementString("ObjectType", _objectTypeString)
		Else
            writer.WriteElementString("ObjectType", ObjectType.AssemblyQualifiedName)
		End If

        If FileLoaded Then
            writer.WriteElementString("InMemId", InMemoryId.ToString)
        End If
        writer.WriteElementString("ObjectFileName", ObjectFileName)
        writer.WriteElementString("ObjectFileExtension", ObjectFileExtension)

        ' ActiveList is written even when empty; ReadXml handles that case through its
        ' IsEmptyElement check.
        writer.WriteStartElement("ActiveList")
        For Each activeNode As ActiveNodeInformation In ActiveNodeInformationList
            writer.WriteStartElement("ActiveNodeInformation")
            writer.WriteElementString("ActivityID", activeNode.ActivityID)
            writer.WriteElementString("IsActive", CStr(activeNode.IsActive))
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()
    End Sub

	Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        Return Nothing
    End Function

#End Region
End Class
