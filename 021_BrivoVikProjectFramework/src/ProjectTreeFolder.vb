' Holds a project-tree folder's display name, identifier and child sort mode, and round-trips them
' as child elements of whatever element the caller has opened. WriteXml emits three elements and
' ReadXml accepts them in any order, so a written folder reads back with the same values. The sort
' mode is stored as its integer value. ProjectTreeManagementItem derives from this class and
' overrides both XML methods with its own element set.
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports BeldeVel.ProjectFramework.Definitions

Public Class ProjectTreeFolder
Implements IXmlSerializable
    Public Property FolderName As String

    Public Property FolderID As String = ""

    Public Property ChildrenSortMode As ProjectFolderChildSortMode

	Sub New()
    End Sub

	''' <summary>
	''' The third argument becomes FolderID, which is serialized under the element name
	''' DragDropBlockID.
	''' </summary>
	Sub New(ByVal aFolderName As String, aChildSortMode As ProjectFolderChildSortMode, ByVal aDragDropBlockID As String)
        FolderName = aFolderName
        FolderID = aDragDropBlockID
        ChildrenSortMode = aChildSortMode
    End Sub

#Region "IXmlSerializable"
	Public Overridable Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        Return Nothing
    End Function

	''' <summary>
	''' Reads the content of the current element only. Unknown elements are skipped whole.
	''' </summary>
	Public Overridable Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        Dim isEmpty As Boolean = reader.IsEmptyElement
        reader.ReadStartElement()
        ' An empty element such as <Folder/> has no end tag to consume, so returning here keeps
        ' ReadEndElement from failing.
        If isEmpty Then Return
        reader.MoveToContent()
        While reader.NodeType <> XmlNodeType.EndElement AndAlso Not reader.EOF
            Select Case reader.Name
                Case "FolderName" : FolderName = reader.ReadElementContentAsString
                Case "DragDropBlockID" : FolderID = reader.ReadElementContentAsString
                ' CInt throws on text that is not a number, so a malformed sort mode aborts the
                ' read.
                Case "ChildrenSortMode" : ChildrenSortMode = CType(CInt(reader.ReadElementContentAsString), ProjectFolderChildSortMode)
                Case Else : reader.Skip()
            End Select
            reader.MoveToContent()
        End While
        reader.ReadEndElement()
    End Sub

    ' Write our object to the stream
	Public Overridable Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        writer.WriteElementString("FolderName", FolderName)
        writer.WriteElementString("DragDropBlockID", FolderID)
        writer.WriteElementString("ChildrenSortMode", CStr(CInt(ChildrenSortMode)))
    End Sub

#End Region

	''' <summary>
	''' FolderID goes in as the constructor's third argument, so the copy keeps the same identifier.
	''' </summary>
	Function Clone() As ProjectTreeFolder
        Return New ProjectTreeFolder(Me.FolderName, Me.ChildrenSortMode, Me.FolderID)
    End Function

End Class
