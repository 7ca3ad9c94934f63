' A push-to-pass scoreboard control that owns a binding list of per-car containers and the grid
' bound to it, and fills them from UI update messages. HandleUIUpdateMessage dispatches by message
' type. Car messages add or restyle containers, and driver and position messages set fields on the
' container with the same car ID. Timed sector messages count push-to-pass uses against per-sector
' time thresholds the user sets in a config dialog. The thresholds are written to and read from
' XML together with the grid, appearance and filter settings.
Imports System.Drawing
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Options
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.Scoreboards
Imports NLog
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions
Imports BeldeVel.Core.NETStandard.Extensions
Imports System.Xml
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging

Public Class Push2PassScoreboardControl
    Inherits BaseScoreboardControl(Of PushToPassScoreboardDataContainer)

#Region "Fields"
    Private myList As AdvBindingList(Of PushToPassScoreboardDataContainer)
    Private myDGV As ScoreboardDGVInternal(Of PushToPassScoreboardDataContainer)
    Private myListOfCars As New List(Of BaseUICar)
    ''' <summary>
    ''' Shared with the grid through its constructor, and cleared whenever a reset message arrives.
    ''' </summary>
    Private myUICarManager As New BasicUICarManager(Color.Empty)
    ''' <summary>
    ''' Holds the per-sector thresholds read by HandleSectorUIUpdateMessage; it is edited by the
    ''' config dialog and filled by LoadXML.
    ''' </summary>
    Private myListOfSectors As New BindingList(Of PushToPassSectorItem)
    Private Shared logger As ExtendedLogger = DirectCast(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()

        myList = New AdvBindingList(Of PushToPassScoreboardDataContainer)("Position", New PushToPassScoreboardDataContainer("", Color.White, ""))
        ' Arguments follow the base grid's order: "\g" as the default sector column name, timer
        ' refresh on, no row numbers, smart column updating on.
        myDGV = New ScoreboardDGVInternal(Of PushToPassScoreboardDataContainer)(myList, "\g", myUICarManager, True, False, True)
        ' List and grid are handed to the base first, because appearance options and filtering are
        ' set up against them in the next two calls.
        MyBase.SetListAndDGV(myList, myDGV)
        MyBase.SetAppearanceOptions()
        MyBase.InitializeFiltering()

    End Sub
#End Region

    Public Sub ShowConfigForm()
        ' The dialog is modal and gets the same sector list the scoreboard reads thresholds from.
        Using aConfigForm As New ConfigureP2PScoreboardForm(myListOfSectors)
            aConfigForm.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Message types not matched by any branch are ignored. The reset branch does the same two
    ''' steps as the HandleResetUIUpdateMessage override.
    ''' </summary>
    Public Sub HandleUIUpdateMessage(anUpdateMessage As BaseUIUpdateMessage)
        If TypeOf anUpdateMessage Is CarUIUpdateMessage Then
            HandleCarUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is SectorUIUpdateMessage Then
            Dim aMessage = DirectCast(anUpdateMessage, SectorUIUpdateMessage)
            HandleSectorUIUpdateMessage(aMessage)
        ElseIf TypeOf anUpdateMessage Is TrackUIUpdateMessage Then
            Dim aMessage = DirectCast(anUpdateMessage, TrackUIUpdateMessage)
            HandleTrackUIUpdateMessage(aMessage)
        ElseIf TypeOf anUpdateMessage Is DriverUIUpdateMessage Then
            HandleDriverUIUpdateMessage(anUpdateMessage)
        ElseIf TypeOf anUpdateMessage Is PositionUIUpdateMessage Then
            Dim aMessage = DirectCast(anUpdateMessage, PositionUIUpdateMessage)
            ' Linear search by car ID that stops at the first match. Overall position goes through
            ' UpdateTimeDataTypeValue under the property name "Position", while class position is
            ' assigned directly.
            For Each aContainer In myList.OriginalList
                If aContainer.CarID = aMessage.ItemID Then
                    If aMessage.PosType = PositionUIUpdateMessage.PositionType.Overall Then
                        UpdateTimeDataTypeValue(aContainer.Position, aContainer, "Position", aMessage.Position)
                    Else
                        aContainer.PositionInClass = aMessage.Position
                    End If

                    Exit For
                End If
            Next
        ElseIf TypeOf anUpdateMessage Is CategoryUIUpdateMessage Then
            HandleCategoryUIUpdateMessage(DirectCast(anUpdateMessage, CategoryUIUpdateMessage))
        ElseIf TypeOf anUpdateMessage Is ResetUIUpdateMessage Then
            MyBase.HandleResetUIUpdateMessage()
            Me.myUICarManager.Reset()
        ElseIf TypeOf anUpdateMessage Is UserOptionsUIUpdateMessage Then
            HandleUserOptionsUIUpdateMessage(DirectCast(anUpdateMessage, UserOptionsUIUpdateMessage))
        End If
    End Sub

    Public Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage)
        Select Case aMessage.CarMessageType
            Case CarUIUpdateMessage.MessageType.Add
                'only add the car if it is not already in the list...
                For Each aContainer In myList.OriginalList
                    If aContainer.CarID = aMessage.ItemID Then
                        'container already exists - do not try to add it again...
                        Return
                    End If
                Next
                ' The item ID serves as both car ID and car number, and the car is registered with
                ' the car manager before the base adds it to the list.
                Dim aNewCar As New PushToPassScoreboardDataContainer(aMessage.ItemID, aMessage.CarColor, aMessage.CategoryString)
                aNewCar.CarNumber = aMessage.ItemID
                Me.myUICarManager.AddCar(aNewCar)
                MyBase.AddNewItem(aNewCar)
            ' Neither message type removes a container; both only refresh colour and, unless the
            ' message carries the exact marker string, the category.
            Case CarUIUpdateMessage.MessageType.CarDeleted, CarUIUpdateMessage.MessageType.OnlyUpdateCarOptions
                For Each aContainer In myList.OriginalList
                    If aContainer.CarID = aMessage.ItemID Then
                        aContainer.CarColor = aMessage.CarColor
                        If aMessage.CategoryString <> "%^&*&^%" Then

                            aContainer.Category = aMessage.CategoryString
                        End If
                        Exit For
                    End If
                Next
            Case Else

        End Select

    End Sub
    Public Sub HandleDriverUIUpdateMessage(aMessage As DriverUIUpdateMessage)
        For Each aContainer In myList.OriginalList
            If aContainer.CarID = aMessage.ItemID Then
                aContainer.DriverName = aMessage.DriverName
                Exit For
            End If
        Next
    End Sub
    Public Sub HandleCategoryUIUpdateMessage(message As CategoryUIUpdateMessage)
        Me.myUICarManager.SetCategoryColour(message.ItemID, message.CategoryColour)
    End Sub

    ''' <summary>
    ''' Only positive times in timed-sector mode are counted. For the matching car, each configured
    ''' sector with the same name and a time below its threshold alternates the LastSectorFast flag,
    ''' and uses are counted only when the flag was clear. Example with threshold S1 = 10.0: fast
    ''' times 9.5, 9.0 and 9.2 give counts 1, 1 and 2. A slow sector leaves the flag as it is, and
    ''' two entries with the same name toggle it twice for one message.
    ''' </summary>
    Public Sub HandleSectorUIUpdateMessage(aMessage As SectorUIUpdateMessage)
        If aMessage.SectorTime > 0 Then
            Select Case aMessage.SectorMode
                Case Enums.eSectorTypes.eTimedSectors
                    For Each aContainer In myList.OriginalList
                        If aContainer.CarID = aMessage.ItemID Then
                            For Each aListItem In myListOfSectors
                                If aListItem.SectorName = aMessage.SectorName AndAlso aMessage.SectorTime < aListItem.SectorTimeThreshold Then
                                    If aContainer.LastSectorFast Then
                                        aContainer.LastSectorFast = False
                                    Else
                                        Dim aSectorCorrelationItem = aContainer.SectorList.GetSectorCorrelationItem(aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.eSectorTimedCount)
                                        ' An unset count is seeded with 0 so the first use becomes
                                        ' 1 and not an invalid value plus one.
                                        If aSectorCorrelationItem.Value.IsValid = False Then
                                            aSectorCorrelationItem.SetValue(0)
                                        End If
                                        Dim aValue = aSectorCorrelationItem.Value
                                        UpdateSectorListElement(aContainer, "SectorList", aContainer.SectorList, aMessage.SectorName, aMessage.SectorIndex, Enums.eSectorTypes.eSectorTimedCount, aValue + 1)

                                        ' The running total is seeded the same way before it is
                                        ' incremented.
                                        aValue = aContainer.TotalP2PUsed.Value
                                        If aValue.IsValid = False Then aValue = 0
                                        UpdateTimeDataTypeValue(aContainer.TotalP2PUsed, aContainer, "TotalP2PUsed", aValue + 1)
                                        aContainer.LastSectorFast = True
                                    End If
                                End If
                            Next
                        End If
                    Next
                Case Else


            End Select
        End If
    End Sub
    ''' <summary>
    ''' Options are forwarded only to the grid; the list and car manager are not involved.
    ''' </summary>
    Public Sub HandleOptionsUIMessage(anOptionsUIMessage As UserOptionsUIUpdateMessage)

        Me.myDGV.HandleOptionsUIMessage(anOptionsUIMessage)
    End Sub


    Public Overrides Sub HandleResetUIUpdateMessage()
        MyBase.HandleResetUIUpdateMessage()
        Me.myUICarManager.Reset()
    End Sub

    Protected Overrides Function GetNewDataContainer() As PushToPassScoreboardDataContainer
        Return Nothing
    End Function

    ''' <summary>
    ''' Sector columns in this scoreboard show timed counts rather than sector times.
    ''' </summary>
    Protected Overrides Function GetSectorListColumns() As Enums.eSectorTypes
        Return Enums.eSectorTypes.eSectorTimedCount
    End Function

    ''' <summary>
    ''' Layout: a SectorList element holding one SectorItem per threshold, each with SectorName and
    ''' SectorTimeThreshold children, followed by the grid, appearance and filter settings on the
    ''' same parent.
    ''' </summary>
    Public Sub SaveXML(aParentXMLElement As System.Xml.XmlElement)
        Dim aXMLDoc As XmlDocument = aParentXMLElement.OwnerDocument
        Dim aSectorListElement As XmlElement = aXMLDoc.CreateElement("SectorList")
        aParentXMLElement.AppendChild(aSectorListElement)
        For Each aSectorItem In myListOfSectors
            Dim aSectorItemElement = aXMLDoc.CreateElement("SectorItem")
            aSectorListElement.AppendChild(aSectorItemElement)
            XMLHelperFunctions.WriteToXML(aParentXMLElement.OwnerDocument, "SectorName", aSectorItem.SectorName, aSectorItemElement)
            XMLHelperFunctions.WriteToXML(aParentXMLElement.OwnerDocument, "SectorTimeThreshold", CStr(aSectorItem.SectorTimeThreshold), aSectorItemElement)
        Next
        myDGV.SaveToXML(aParentXMLElement)
        If (myAppearanceOptions IsNot Nothing) Then myAppearanceOptions.SaveToXML(aParentXMLElement)
        If (Me.FilterObject IsNot Nothing) Then
            Me.FilterObject.SaveXML(aParentXMLElement)
        End If

    End Sub

    ''' <summary>
    ''' Loaded sectors are appended to the current list without clearing it. Unknown child names are
    ''' skipped. An item without a SectorTimeThreshold keeps 0, so no positive sector time is ever
    ''' below it and that sector never counts. A non-numeric threshold makes CDbl throw, so the
    ''' function returns True only when loading completes.
    ''' </summary>
    Public Function LoadXML(aParentXMLElement As System.Xml.XmlElement) As Boolean

        For i = 0 To aParentXMLElement.ChildNodes.Count - 1
            Dim aNodeName = aParentXMLElement.ChildNodes(i).Name
            Select Case aNodeName
                Case "SectorList"
                    Dim aSectorListItem = DirectCast(aParentXMLElement.ChildNodes(i), XmlElement)
                    For j = 0 To aSectorListItem.ChildNodes.Count - 1
                        Dim anItemName = aSectorListItem.ChildNodes(j).Name
                        Select Case anItemName
                            Case "SectorItem"
                                Dim aSectorItem = DirectCast(aSectorListItem.ChildNodes(j), XmlElement)

                                Dim aSectorListEntry = New PushToPassSectorItem
                                For l = 0 To aSectorItem.ChildNodes.Count - 1
                                    Dim aSectorChild = aSectorItem.ChildNodes(l).Name
                                    Select Case aSectorChild
                                        Case "SectorName"
                                            aSectorListEntry.SectorName = aSectorItem.ChildNodes(l).InnerText
                                        Case "SectorTimeThreshold"
                                            aSectorListEntry.SectorTimeThreshold = CDbl(aSectorItem.ChildNodes(l).InnerText)
                                    End Select
                                Next

                                Me.myListOfSectors.Add(aSectorListEntry)
                        End Select

                    Next

            End Select


        Next


        ' The grid, appearance and filter read their own elements from the same parent. Appearance
        ' options are pushed after loading and the filter is reapplied so the loaded settings take
        ' effect at once.
        myDGV.LoadFromXML(aParentXMLElement)
        If (myAppearanceOptions IsNot Nothing) Then
            myAppearanceOptions.LoadFromXML(aParentXMLElement)
            myAppearanceOptions.PushOptions()
        End If

        If (Me.FilterObject IsNot Nothing) Then
            Me.FilterObject.LoadXML(aParentXMLElement)
            UpdateFilter()
        End If
        Return True
    End Function
End Class
''' <summary>
''' One sector's push-to-pass threshold. The DisplayName attributes supply the labels shown by
''' components that read them, such as the config dialog.
''' </summary>
Public Class PushToPassSectorItem

    <DisplayName("Sector Name")>
    Public Property SectorName As String

    <DisplayName("Sector Time Threshold")>
    Public Property SectorTimeThreshold As Double


End Class
