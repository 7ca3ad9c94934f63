' Describes one plugin for a property grid and keeps its identity and on/off state across
' sessions. The grid shows Name, Version, LicenseStatus and the editable EnabledUI, while Enabled
' itself stays hidden and changes only through EnabledUI, the constructor or LoadFromXML.
' SaveToXML and LoadFromXML round-trip only Name, Version, ID and Enabled as named child elements;
' Plugin and LicenseStatus are never stored.
Imports BeldeVel.Core.NETStandard.Helpers
Imports System.ComponentModel
Imports System.Xml
Imports BrivoVik.Desktop.Definitions.PlugInFramework

Public Class PlugInInformation
    Implements ISaveableToXML

#Region "Propertiess"

    <[ReadOnly](True)>
    Public Property Name As String

    <[ReadOnly](True)>
    Public Property Version As String

    <Browsable(False)>
    Public Property ID As Guid

    <Browsable(False)>
    Public Property Enabled As Boolean

    <Browsable(False)>
    Public Property Plugin As IBrivoVikPlugin

    <DisplayName("License Status")>
    <[ReadOnly](True)>
    Public Property LicenseStatus As String

    ''' <summary>
    ''' Setting the same value does nothing; a real change updates Enabled and tells the user to
    ''' restart, since the running plugin is not touched here.
    ''' </summary>
    <DisplayName("Enabled")>
    Public Property EnabledUI As Boolean
        Get
            Return Enabled
        End Get
        Set(value As Boolean)
            'Never raise an event or do further processing
            If value <> Enabled Then
                Enabled = value
                MessageBox.Show("The software needs to be restarted for this change to take effect", "Restart software", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Set
    End Property

#End Region

#Region "Class Lifetime"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Plugin and LicenseStatus stay unset and must be filled in by the caller if needed.
    ''' </summary>
    Public Sub New(aName As String, aVersion As String, anIsEnabled As Boolean, anID As Guid)
        Name = aName
        Version = aVersion
        ID = anID
        Enabled = anIsEnabled
    End Sub

#End Region

#Region "XML Save/Load"

    ''' <summary>
    ''' ID is written as text so LoadFromXML can read it back with Guid.Parse.
    ''' </summary>
    Public Sub SaveToXML(anElement As XmlElement) Implements ISaveableToXML.SaveToXML
        XMLHelperFunctions.WriteToXML("Name", Name, anElement)
        XMLHelperFunctions.WriteToXML("Version", Version, anElement)
        XMLHelperFunctions.WriteToXML("ID", ID.ToString, anElement)
        XMLHelperFunctions.WriteToXML("Enabled", Enabled, anElement)
    End Sub

    ''' <summary>
    ''' Children are matched by name, so their order is free; unknown names are ignored and missing
    ''' ones keep the current value. Malformed ID or Enabled text makes the Parse calls throw.
    ''' </summary>
    Public Sub LoadFromXML(anElement As XmlElement) Implements ISaveableToXML.LoadFromXML
        For Each Child As XmlElement In anElement.ChildNodes
            Select Case Child.Name
                Case "Name"
                    Me.Name = Child.InnerText
                Case "Version"
                    Me.Version = Child.InnerText
                Case "ID"
                    Me.ID = Guid.Parse(Child.InnerText)
                Case "Enabled"
                    Me.Enabled = Boolean.Parse(Child.InnerText)
            End Select
        Next
    End Sub

#End Region

End Class
