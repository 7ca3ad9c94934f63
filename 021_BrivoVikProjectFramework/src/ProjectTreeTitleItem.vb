' Holds a title node's name and identifier and serializes them as TitleItemName and TitleItemId
' elements under the caller's element. ReadXml accepts the two elements in any order and leaves a
' property unchanged when its element is absent.
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Public Class ProjectTreeTitleItem
Implements IXmlSerializable

#Region "Properties"
    Public Property TitleItemName As String
    Public Property TitleItemId As String
#End Region

#Region "Object new"
    Sub New()
    End Sub

	Sub New(ByVal aTitleName As String, ByVal aTitleItemId As String)
		TitleItemName = aTitleName
        TitleItemId = aTitleItemId
    End Sub

#End Region

#Region "IXmlSerializable"
	Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        Return Nothing
    End Function

	''' <summary>
	''' Reads the content of the current element only. Unknown elements are skipped whole.
	''' </summary>
	Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        Dim isEmpty As Boolean = reader.IsEmptyElement
        reader.ReadStartElement()
        ' A self-closing element has no content or end tag, so returning before the loop avoids
        ' reading past it.
        If isEmpty Then Return
        reader.MoveToContent()
        While reader.NodeType <> XmlNodeType.EndElement AndAlso Not reader.EOF
            Select Case reader.Name
                Case "TitleItemName" : TitleItemName = reader.ReadElementContentAsString
                Case "TitleItemId" : TitleItemId = reader.ReadElementContentAsString
                Case Else : reader.Skip()
            End Select
            reader.MoveToContent()
        End While
        reader.ReadEndElement()
    End Sub

    ' Write our object to the stream
	Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        ' WriteElementString with a Nothing value still writes an empty element, which ReadXml
        ' reads back as an empty string rather than Nothing.
        writer.WriteElementString("TitleItemName", TitleItemName)
        writer.WriteElementString("TitleItemId", TitleItemId)
    End Sub
#End Region

End Class
