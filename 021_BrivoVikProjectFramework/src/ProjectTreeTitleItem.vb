Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

''' <summary>
''' A title entry holding only a name and an ID.
''' </summary>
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
	''' Reads until the reader is exhausted. Unknown element names are skipped one node at a time.
	''' </summary>
	Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        While Not reader.EOF
            Select Case reader.Name
                Case "TitleItemName" : TitleItemName = reader.ReadElementContentAsString
                Case "TitleItemId" : TitleItemId = reader.ReadElementContentAsString
                Case Else : reader.Read()
            End Select
        End While
    End Sub

    ' Write our object to the stream
	Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        writer.WriteElementString("TitleItemName", TitleItemName)
        writer.WriteElementString("TitleItemId", TitleItemId)
    End Sub
#End Region

End Class
