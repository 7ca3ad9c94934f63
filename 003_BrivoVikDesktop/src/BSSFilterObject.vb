' Keeps two lists of object names, known and selected, and round-trips them through XML. LoadXML
' rebuilds both lists from ListOfKnownObjects and ListOfSelectedObjects child elements, each
' holding ObjectString children. SaveXML writes the same shape back under a given element.
' Membership queries are exact, case-sensitive string matches against the lists.
Imports System.Xml
Public Class BSSFilterObject


    Property ListOfKnownObjects As New List(Of String)
    Property ListOfSelectedObjects As New List(Of String)


    Public Function IsObjectSelected(ByVal anObjectName As String) As Boolean
        Return ListOfSelectedObjects.Contains(anObjectName)
    End Function

    Public Function IsObjectKnown(ByVal anObjectName As String) As Boolean
        Return ListOfKnownObjects.Contains(anObjectName)
    End Function

    Public Sub LoadXML(ByVal anElem As XmlElement)
        ' Both lists are cleared first, so a load replaces rather than merges, and an element
        ' lacking either section leaves that list empty.
        ListOfSelectedObjects.Clear()
        ListOfKnownObjects.Clear()
        For i As Integer = 0 To anElem.ChildNodes.Count - 1
            ' Only element names are matched, so unrecognised children are skipped. Repeated
            ' sections append to the same list and keep duplicates.
            Select Case anElem.ChildNodes.Item(i).Name
                Case "ListOfKnownObjects"
                    For j = 0 To CType(anElem.ChildNodes.Item(i), XmlElement).ChildNodes.Count - 1
                        Select Case CType(anElem.ChildNodes.Item(i), XmlElement).ChildNodes.Item(j).Name
                            Case "ObjectString"
                                ListOfKnownObjects.Add(CType(anElem.ChildNodes.Item(i), XmlElement).ChildNodes.Item(j).InnerText)
                        End Select
                    Next
                Case "ListOfSelectedObjects"
                    For j = 0 To CType(anElem.ChildNodes.Item(i), XmlElement).ChildNodes.Count - 1
                        Select Case CType(anElem.ChildNodes.Item(i), XmlElement).ChildNodes.Item(j).Name
                            Case "ObjectString"
                                ListOfSelectedObjects.Add(CType(anElem.ChildNodes.Item(i), XmlElement).ChildNodes.Item(j).InnerText)
                        End Select
                    Next
            End Select

        Next
    End Sub

    Public Sub SaveXML(ByVal anElem As XmlElement)
        Dim aDoc As XmlDocument = anElem.OwnerDocument
        ' An empty list writes no element at all, which LoadXML reads back as an empty list, so
        ' the round trip still holds.
        If ListOfSelectedObjects.Count > 0 Then
            Dim aListNode As XmlElement = aDoc.CreateElement("ListOfSelectedObjects")
            For j = 0 To ListOfSelectedObjects.Count - 1
                Dim aObjectNode As XmlElement = aDoc.CreateElement("ObjectString")
                aObjectNode.InnerText = ListOfSelectedObjects.Item(j)
                aListNode.AppendChild(aObjectNode)
            Next
            ' Sections are appended after any existing children of anElem, so calling SaveXML
            ' twice on one element writes each section twice.
            anElem.AppendChild(aListNode)
        End If
        If ListOfKnownObjects.Count > 0 Then
            Dim aListNode As XmlElement = aDoc.CreateElement("ListOfKnownObjects")
            For j = 0 To ListOfKnownObjects.Count - 1
                Dim aObjectNode As XmlElement = aDoc.CreateElement("ObjectString")
                aObjectNode.InnerText = ListOfKnownObjects.Item(j)
                aListNode.AppendChild(aObjectNode)
            Next
            anElem.AppendChild(aListNode)
        End If
    End Sub
End Class
