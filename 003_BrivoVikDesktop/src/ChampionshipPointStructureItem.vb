Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Helpers

Imports System.Globalization
Imports System.Xml

Public Class ChampionshipPointStructureItem
    Implements Helpers.ISaveableToXML
#Disable Warning CA2211 ' Non-constant fields should not be visible
    ''' <summary>
    ''' Position in the class that this ChampionshipPoints-Object applies to
    ''' </summary>
    <System.ComponentModel.DisplayName("PIC")>
    Public Property PositionInClass() As Integer = 0

    ''' <summary>
    ''' The amount of points that this ChampionshipPoints-Object gives out for its position
    ''' </summary>
    <System.ComponentModel.DisplayName("Points")>
    Public Property Points() As Double = 0.0

    Public Sub New()

    End Sub

    Public Sub New(aPositionInClass As Integer, aPoints As Double)
        PositionInClass = aPositionInClass
        Points = aPoints
    End Sub


    Public Sub SaveToXML(anElement As XmlElement) Implements Helpers.ISaveableToXML.SaveToXML
        XMLHelperFunctions.WriteToXML("PIC", PositionInClass, anElement)
        ' Points is written culture-invariant so the invariant parse on load reads it back on any
        ' machine, e.g. 12.5 is stored as "12.5", never "12,5".
        XMLHelperFunctions.WriteToXML("Points", PropertyHelper.ToStringInvariant(Points), anElement)
    End Sub


    ''' <summary>
    ''' Unknown child elements are ignored and missing ones keep the current value, so a new item
    ''' without "Points" loads as 0 points.
    ''' </summary>
    Public Sub LoadFromXML(anElement As XmlElement) Implements Helpers.ISaveableToXML.LoadFromXML
        For Each aNode As XmlElement In anElement.ChildNodes
            Select Case aNode.Name
                Case "PIC"
                    ' Integer.Parse throws on empty or non-numeric text.
                    PositionInClass = Integer.Parse(aNode.InnerText)
                Case "Points"
                    Points = Double.Parse(aNode.InnerText, CultureInfo.InvariantCulture)
            End Select
        Next
    End Sub
#Enable Warning CA2211 ' Non-constant fields should not be visible
End Class
