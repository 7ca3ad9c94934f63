' Shows a WEC qualifying scoreboard in which each car row holds a qualifying result, per-driver
' lap times and derived per-driver 1-lap times measured against a chosen focus car. Incoming UI
' update messages go to the Handle methods, which find the car's container in the list's
' OriginalList by ID, change its values and ask the grid to redraw. The focus car is the shared
' reference: changing it, or receiving a new result for it, recomputes the derived times of every
' other row through SetTimeFor1Lap. A dictionary of driver short names is shared with every
' container, and the focus car is saved and restored through the XML pair.
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages

Public Class WECQualiScoreboardControl
    Inherits WinFormsControls.Scoreboards.BaseScoreboardControl(Of WECQualiScoreboardDataContainer)
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Driver ID to report name. The same instance is handed to every container, including the
    ''' template, so an entry added here is visible to all rows without copying.
    ''' </summary>
    Private myDictionaryOfDriverShortNames As New Dictionary(Of String, String)

    Private myList As WinFormsControls.Scoreboards.AdvBindingList(Of WECQualiScoreboardDataContainer)
    Private myDGV As WECQualiScoreboardDGV

    Private myUICarManager As New WinFormsControls.ElementConfiguration.BasicUICarManager(Color.Empty)
    ''' <summary>
    ''' Field initializers run before the constructor body, so the saved reference car is already
    ''' set when it is passed to the grid below.
    ''' </summary>
    Private myFocusCar As String = UserOptions.GetInstance().GapMapReferenceCar

    Public Property FocusCar As String
        Get
            Return myFocusCar
        End Get
        Set(value As String)
            ' Only a real change does the work, so setting the same car again raises no events and
            ' triggers no recalculation.
            If Not String.Equals(myFocusCar, value) Then
                If myFocusCar <> value Then
                    ' The old row is unhighlighted before the field changes, because the highlight
                    ' is looked up by the car ID stored at that moment.
                    myDGV.SetRowHighlighted(myFocusCar, False)
                    myFocusCar = value
                    OnPropertyChanged("FocusCar")
                    If (myDGV IsNot Nothing) Then
                        myDGV.ReferenceCarID = value
                    End If
                    myDGV.SetRowHighlighted(myFocusCar, True)

                    'Update 1-lap times for all rows
                    For Each cont As WECQualiScoreboardDataContainer In myList.OriginalList
                        If (cont.ItemID <> myFocusCar) Then
                            SetTimeFor1Lap(cont, 1)
                            SetTimeFor1Lap(cont, 2)
                        End If
                    Next

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FocusCar"))
                    myDGV.ForceScoreboardRedraw()
                End If
            End If
        End Set
    End Property

    Public Sub New()
        ' The template container has an empty ID but receives the shared name dictionary like the
        ' real rows.
        myList = New WinFormsControls.Scoreboards.AdvBindingList(Of WECQualiScoreboardDataContainer)("Position", New WECQualiScoreboardDataContainer("", Color.White, "", myDictionaryOfDriverShortNames))
        myDGV = New WECQualiScoreboardDGV(myList, _
                                     "\g",
                                     myUICarManager,
                                     True,
                                     False,
                                     myFocusCar)

        SetListAndDGV(myList, myDGV)

        SetAppearanceOptions()
        InitializeFiltering()
    End Sub

    Public Sub HandleWECQualiUIUpdateMessage(aMessage As WECQualifyingResultUIUpdateMessage)
        ' The first row whose CarID matches is updated, then Exit For stops the scan; a message
        ' for an unknown car changes nothing.
        For Each aContainer In myList.OriginalList
            If (aContainer.CarID = aMessage.ItemID) Then
                ' The result cell turns green for a valid result and red otherwise.
                If aMessage.IsResultValid Then
                    aContainer.WECQualiResult.SetCustomBackgroundColour(Color.Green)
                Else
                    aContainer.WECQualiResult.SetCustomBackgroundColour(Color.Red)
                End If

                UpdateTimeDataTypeValue(aContainer.WECQualiResult, aContainer, NameOf(WECQualiScoreboardDataContainer.WECQualiResult), aMessage.LapTime)

                For Each driverTimesForOneLap In aMessage.ListOfDriverWECQualiResults
                    ' Entries with no laps are skipped, so an empty driver entry never clears
                    ' times already shown.
                    If (driverTimesForOneLap.Laps.Count > 0) Then
                        aContainer.HandleDriverUpdate(driverTimesForOneLap)
                    End If
                Next

                ' A new result for the focus car changes the reference for every row, so all
                ' others are recalculated; for any other car only its own row depends on the
                ' change.
                If (aMessage.ItemID = myFocusCar) Then
                    'Update 1-lap times for all rows
                    For Each cont As WECQualiScoreboardDataContainer In myList.OriginalList
                        If (cont.ItemID <> myFocusCar) Then
                            SetTimeFor1Lap(cont, 1)
                            SetTimeFor1Lap(cont, 2)
                        End If
                    Next
                Else
                    SetTimeFor1Lap(aContainer, 1)
                    SetTimeFor1Lap(aContainer, 2)
                End If

                myDGV.ForceScoreboardRedraw()
                Exit For
            End If
        Next
    End Sub

    Public Sub HandleDriverOptionsUIUpdateMessage(anUpdateMessage As DriverOptionsUIUpdateMessage)
        ' Adds or overwrites, so a repeated driver ID keeps only the latest report name.
        If Not myDictionaryOfDriverShortNames.ContainsKey(anUpdateMessage.DriverID) Then
            myDictionaryOfDriverShortNames.Add(anUpdateMessage.DriverID, anUpdateMessage.ReportName)
        Else
            myDictionaryOfDriverShortNames(anUpdateMessage.DriverID) = anUpdateMessage.ReportName
        End If
        Dim driverContainer As WECQualiScoreboardDataContainer = myList.OriginalList.FirstOrDefault(Function(x) x.CarID = anUpdateMessage.ItemID)
        ' The null-conditional call makes a message for a car not yet listed a no-op after the
        ' name is stored.
        driverContainer?.UpdateDriverColumns()
    End Sub

    ''' <summary>
    ''' Fills one driver's 1-lap time on anOtherCar as twice the faster car's qualifying result
    ''' minus the other driver's first lap, taken from whichever car is faster. Example for driver
    ''' 1: other car 100.0, reference 101.0 with Driver2LapTime1 100.6 gives 2 × 100.0 − 100.6 =
    ''' 99.4. Values of 0 or less, or Double.MaxValue, count as unset, and any unset input leaves
    ''' the existing value untouched.
    ''' </summary>
    Private Sub SetTimeFor1Lap(anOtherCar As WECQualiScoreboardDataContainer, aDriverNumber As Integer)
        ' Without a focus car in the list there is no reference, and nothing is written.
        Dim aReferenceCar As WECQualiScoreboardDataContainer = GetReferenceCar()
        If (aReferenceCar IsNot Nothing) Then
            If anOtherCar.WECQualiResult.Value > 0 AndAlso anOtherCar.WECQualiResult.Value <> Double.MaxValue AndAlso aReferenceCar.WECQualiResult.Value > 0 AndAlso aReferenceCar.WECQualiResult.Value <> Double.MaxValue Then
                Dim aCorrespondingTime As Double
                If aDriverNumber = 1 Then
                    'It's the driver's 2nd lap and we need to use the other driver's first times
                    If (anOtherCar.WECQualiResult.Value < aReferenceCar.WECQualiResult.Value) Then
                        If aReferenceCar.Driver2LapTime1.Value > 0 AndAlso aReferenceCar.Driver2LapTime1.Value <> Double.MaxValue Then
                            aCorrespondingTime = aReferenceCar.Driver2LapTime1.Value
                            Dim aTimeFor1Lap As Double = 2 * anOtherCar.WECQualiResult.Value - aCorrespondingTime
                            anOtherCar.Driver1TimeFor1Lap.SetValue(aTimeFor1Lap)
                        End If
                    Else
                        If anOtherCar.Driver2LapTime1.Value > 0 AndAlso anOtherCar.Driver2LapTime1.Value <> Double.MaxValue Then
                            aCorrespondingTime = anOtherCar.Driver2LapTime1.Value
                            Dim aTimeFor1Lap As Double = 2 * aReferenceCar.WECQualiResult.Value - aCorrespondingTime
                            anOtherCar.Driver1TimeFor1Lap.SetValue(aTimeFor1Lap)
                        End If
                    End If
                ElseIf aDriverNumber = 2 Then
                    'It's the driver's 2nd lap and we need to use the other driver's first times
                    If (anOtherCar.WECQualiResult.Value < aReferenceCar.WECQualiResult.Value) Then
                        If aReferenceCar.Driver1LapTime1.Value > 0 AndAlso aReferenceCar.Driver1LapTime1.Value <> Double.MaxValue Then
                            aCorrespondingTime = aReferenceCar.Driver1LapTime1.Value
                            Dim aTimeFor1Lap As Double = 2 * anOtherCar.WECQualiResult.Value - aCorrespondingTime
                            anOtherCar.Driver2TimeFor1Lap.SetValue(aTimeFor1Lap)
                        End If
                    Else
                        If anOtherCar.Driver1LapTime1.Value > 0 AndAlso anOtherCar.Driver1LapTime1.Value <> Double.MaxValue Then
                            aCorrespondingTime = anOtherCar.Driver1LapTime1.Value
                            Dim aTimeFor1Lap As Double = 2 * aReferenceCar.WECQualiResult.Value - aCorrespondingTime
                            anOtherCar.Driver2TimeFor1Lap.SetValue(aTimeFor1Lap)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Linear search by CarID; returns Nothing when the focus car has not been added yet.
    ''' </summary>
    Private Function GetReferenceCar() As WECQualiScoreboardDataContainer
        For Each aContainer In myList.OriginalList
            If aContainer.CarID = myFocusCar Then
                Return aContainer
            End If
        Next
        Return Nothing
    End Function

    Public Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage)
        Select Case aMessage.CarMessageType
            Case CarUIUpdateMessage.MessageType.Add
                ' A car that is already present is ignored, so repeated Add messages never create
                ' duplicate rows.
                For Each aScoreboardDataContainer As WECQualiScoreboardDataContainer In myList.OriginalList
                    If aScoreboardDataContainer.CarID = aMessage.ItemID Then
                        Exit Sub
                    End If
                Next
                Dim aDataContainer = New WECQualiScoreboardDataContainer(aMessage.ItemID, aMessage.CarColor, aMessage.CategoryString, myDictionaryOfDriverShortNames)

                AddNewItem(aDataContainer)
                myUICarManager.AddCar(aDataContainer)
                ' Restores the highlight when the focus car, for example one loaded from XML,
                ' arrives after it was chosen.
                If aDataContainer.CarID = myFocusCar Then
                    myDGV.SetRowHighlighted(myFocusCar, True)
                End If

            Case CarUIUpdateMessage.MessageType.Edit, CarUIUpdateMessage.MessageType.OnlyUpdate

                For Each element In myList.OriginalList
                    If element.CarID = aMessage.ItemID Then
                        element.CarColor = aMessage.CarColor
                        ' The category is left unchanged when the message carries exactly this
                        ' marker string; the colour is always taken.
                        If aMessage.CategoryString <> "%^&*&^%" Then
                            element.Category = aMessage.CategoryString
                        End If
                        Exit Sub
                    End If
                Next

        End Select
    End Sub

    Public Sub HandleCategoryUIUpdateMessage(message As CategoryUIUpdateMessage)
        myUICarManager.SetCategoryColour(message.ItemID, message.CategoryColour)
    End Sub

    Public Sub HandleOptionsUIMessage(anOptionsUIMessage As UserOptionsUIUpdateMessage)
        myDGV.HandleOptionsUIMessage(anOptionsUIMessage)
    End Sub

    Public Sub HandlePositionUIUpdateMessage(message As PositionUIUpdateMessage)
        ' The scan does not stop at the first match, so every row with that ID gets the position.
        For Each val As WECQualiScoreboardDataContainer In myList.OriginalList
            If (val.CarID = message.ItemID) Then
                Select Case message.PosType
                    Case PositionUIUpdateMessage.PositionType.Overall
                        UpdateTimeDataTypeValue(val.Position, val, NameOf(WECQualiScoreboardDataContainer.Position), message.Position)
                    Case PositionUIUpdateMessage.PositionType.Category
                        ' Class position is assigned directly, while overall position goes through
                        ' UpdateTimeDataTypeValue like the other timed values.
                        val.PositionInClass = message.Position
                End Select
            End If
        Next
    End Sub

    Protected Overrides Function GetNewDataContainer() As WECQualiScoreboardDataContainer
        Return Nothing
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Overrides Sub LoadFromXML(parentXMLElement As System.Xml.XmlElement)
        MyBase.LoadFromXML(parentXMLElement)

        For i = 0 To parentXMLElement.ChildNodes.Count - 1
            ' Only the WECQualiScoreboard child is read; if several exist, the last FocusCar wins.
            If parentXMLElement.ChildNodes(i).Name = "WECQualiScoreboard" Then
                Dim childNode = parentXMLElement.ChildNodes(i)
                For j = 0 To childNode.ChildNodes.Count - 1
                    Dim nodeName = childNode.ChildNodes(j).Name
                    Select Case nodeName
                        Case "FocusCar"
                            ' Assigning through the property, not the field, so highlighting and
                            ' the 1-lap recalculation run on load too.
                            FocusCar = childNode.ChildNodes(j).InnerText
                    End Select
                Next
            End If
        Next
    End Sub

    Public Overrides Sub SaveToXML(parentXMLElement As System.Xml.XmlElement)
        MyBase.SaveToXML(parentXMLElement)

        Dim doc = parentXMLElement.OwnerDocument
        ' The element and child names must match the ones LoadFromXML looks for, or the focus car
        ' is lost on reload.
        Dim pluginParent = doc.CreateElement("WECQualiScoreboard")
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(doc, "FocusCar", FocusCar, pluginParent)
        parentXMLElement.AppendChild(pluginParent)
    End Sub
End Class
