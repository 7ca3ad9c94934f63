' Extends the folder node with a management identifier and three blocking flags, which are set by
' the constructor overloads and persisted through its own XML overrides. Each overload sets the
' flags itself: for example, the two-string overload gives BlockFolderChild False, BlockFileChild
' False and BlockAllMod True. Its XML form carries FolderName, ManagementID and the three flags,
' but not FolderID or ChildrenSortMode. After a round trip, those two therefore keep their initial
' values: an empty FolderID and the enum's zero value. Because the class inherits
' ProjectTreeFolder, ProjectTreeSorter orders these items as folders.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Public Class ProjectTreeManagementItem
Inherits ProjectTreeFolder

#Region "Properties"
    Private _ManagementID As String
    Public Property ManagementID() As String
        Get
            Return _ManagementID
        End Get
		Set(value As String)
			_ManagementID = value
		End Set
    End Property
    Private _BlockFolderChild As Boolean
    Public Property BlockFolderChild() As Boolean
        Get
            Return _BlockFolderChild
        End Get
		Set(value As Boolean)
			_BlockFolderChild = value
		End Set
    End Property
    Private _BlockFileChild As Boolean
    Public Property BlockFileChild() As Boolean
        Get
            Return _BlockFileChild
        End Get
		Set(value As Boolean)
			_BlockFileChild = value
		End Set
    End Property
    Private _BlockAllMod As Boolean
    Public Property BlockAllMod() As Boolean
        Get
            Return _BlockAllMod
        End Get
		Set(value As Boolean)
			_BlockAllMod = value
		End Set
    End Property
#End Region

#Region "Object new"
	Sub New()
    End Sub

    Sub New(ByVal myName As String)
    End Sub

    Sub New(ByVal myName As String, ByVal myStringId As String, ByVal blockAll As Boolean)
        ' Chaining to the parameterless constructor also runs the base class initializers, so
        ' FolderID starts as an empty string before the fields below are set.
        Me.New()
        ManagementID = myStringId
        BlockFolderChild = False
        BlockFileChild = True
        BlockAllMod = True
        FolderName = myName
    End Sub


    Sub New(ByVal myName As String, ByVal myStringId As String, ByVal myBlockFolderChild As Boolean, ByVal myBlockFileChild As Boolean, ByVal myId As Guid)
        Me.New()
        ManagementID = myStringId
        BlockFolderChild = True
        BlockFileChild = True
        BlockAllMod = False
        FolderName = myName
    End Sub

    Sub New(ByVal myName As String, ByVal myStringId As String)
        Me.New()
        ManagementID = myStringId
        BlockFolderChild = False
        BlockFileChild = False
        BlockAllMod = True
        FolderName = myName
    End Sub

#End Region

#Region "IXmlSerializable"
	Overrides Function GetSchema() As XmlSchema
        Return Nothing
    End Function

	Overrides Sub ReadXml(ByVal reader As XmlReader)
        Dim isEmpty As Boolean = reader.IsEmptyElement
        reader.ReadStartElement()
        ' A self-closing element carries none of the fields and has no end tag, so the loop and
        ' ReadEndElement must not run for it.
        If isEmpty Then Return
        reader.MoveToContent()
        While reader.NodeType <> XmlNodeType.EndElement AndAlso Not reader.EOF
            Select Case reader.Name
                Case "FolderName" : FolderName = reader.ReadElementContentAsString
                Case "ManagementID" : ManagementID = reader.ReadElementContentAsString()
                ' CType from String to Boolean accepts the "True"/"False" text that WriteXml
                ' produces, and throws InvalidCastException on text that is neither a boolean word
                ' nor a number.
                Case "BlockFolderChild" : BlockFolderChild = CType(reader.ReadElementContentAsString, Boolean)
                Case "BlockFileChild" : BlockFileChild = CType(reader.ReadElementContentAsString, Boolean)
                Case "BlockAllMod" : BlockAllMod = CType(reader.ReadElementContentAsString, Boolean)
                ' Elements written by a plain ProjectTreeFolder, such as DragDropBlockID and
                ' ChildrenSortMode, land here and are skipped, so reading base-class XML into this
                ' type keeps only FolderName.
                Case Else : reader.Skip()
            End Select
            reader.MoveToContent()
        End While
        reader.ReadEndElement()
    End Sub

    ' Write our object to the stream
	Overrides Sub WriteXml(ByVal writer As XmlWriter)
        writer.WriteElementString("FolderName", FolderName)
        writer.WriteElementString("ManagementID", ManagementID)
        ' CStr of a Boolean yields "True" or "False", the same text ReadXml converts back.
        writer.WriteElementString("BlockFolderChild", CStr(Me.BlockFolderChild))
        writer.WriteElementString("BlockFileChild", CStr(Me.BlockFileChild))
        writer.WriteElementString("BlockAllMod", CStr(Me.BlockAllMod))
    End Sub
#End Region

End Class
