' Shows, for each lap row, which car crossed the line in each crossing-order slot. Lap messages
' add lap rows and pad every row's crossing list to one shared width, then either refresh one
' column or mark a full binding-source rebuild for a jittered timer to run. A bulk refresh replays
' its messages without that deferral and rebuilds once at the end. Car and category messages go to
' a car manager that the grid also holds. FocusCarID is passed through to the grid and saved to
' and loaded from XML.
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.WinFormsControls.ElementConfiguration
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class CrossingOrderScoreboardControl
    Inherits BaseScoreboardControl(Of CrossingOrderScoreboardDataContainer)

    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
    Private myList As AdvBindingList(Of CrossingOrderScoreboardDataContainer)
    Private myDGV As CrossingOrderScoreboardDGV

    Private myListOfCars As List(Of BaseUICar) = New List(Of BaseUICar)
    ''' <summary>
    ''' Also handed to the grid in the constructor, so car and category updates handled here reach
    ''' the rendered cells.
    ''' </summary>
    Private myUICarManager As BasicUICarManager = New BasicUICarManager(Color.Empty)

    ''' <summary>
    ''' Set by lap handling when the grid's shape changed, and cleared by ResetBS; the timer polls
    ''' it.
    ''' </summary>
    Private myIsBSResetRequired As Boolean = False
    Private myBSResetTimer As Timer
    ''' <summary>
    ''' Only the leader's messages advance this; every crossing is written into this lap's row.
    ''' </summary>
    Private myCurrentLapNumber As Integer = 1
    ''' <summary>
    ''' Widest crossing list seen across all rows; new rows are padded to at least this many slots.
    ''' </summary>
    Private myMaxNumberOfCrossings As Integer = 0

    Public Sub New()
        MyBase.New()
        myList = New AdvBindingList(Of CrossingOrderScoreboardDataContainer)("LapNumber")
        myDGV = New CrossingOrderScoreboardDGV(myList, myUICarManager)
        SetListAndDGV(myList, myDGV)
        SetAppearanceOptions()

        myBSResetTimer = New Timer
        ' Random offset of -300 to 300 added to 3000 ms.
        myBSResetTimer.Interval = 3000 + BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next(-300, 300)
        AddHandler myBSResetTimer.Tick, AddressOf HandleBSResetTimer
        myBSResetTimer.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped during the rebuild and restarted with a fresh interval, so the next
    ''' tick counts from after ResetBS finishes.
    ''' </summary>
    Private Sub HandleBSResetTimer()
        myBSResetTimer.Stop()
        If myIsBSResetRequired Then
            myIsBSResetRequired = False
            ResetBS()
        End If
        myBSResetTimer.Interval = 3000 + BeldeVel.Core.NETStandard.Helpers.RandomNumberGenerator.GLOBAL_RANDOM_OBJECT.Next(-300, 300)
        myBSResetTimer.Start()
    End Sub

    Public Sub HandleLapUIUpdateMessage(ByVal message As LapUIUpdateMessage)
        HandleLapUIUpdateMessage(message, aBlockDGVReset:=False)
    End Sub

    Private Sub HandleLapUIUpdateMessage(ByVal message As LapUIUpdateMessage, ByVal aBlockDGVReset As Boolean)

        Dim crossingOrderIndex = message.LineCrossingOrder
        Dim carID = message.ItemID
        Dim isBSResetRequired As Boolean = False

        ' A leader message on lap 5 makes lap 5 current, and a later message from a car still
        ' finishing lap 4 is also written into the lap 5 row.
        If message.Position = 1 AndAlso message.LapNumber > 0 Then
            myCurrentLapNumber = message.LapNumber
        End If

        ' Both values are 1-based; a message with either at 0 changes nothing beyond the current
        ' lap.
        If message.LapNumber > 0 AndAlso crossingOrderIndex > 0 Then
            Dim isNewLap As Boolean = False

            Dim scrollStatus = New ScrollStatus(myDGV)

            ' With crossing 12 and a previous widest of 10, new or current rows are padded to 12
            ' slots.
            Dim maxCrossingsInNewLap As Integer = Math.Max(crossingOrderIndex, myMaxNumberOfCrossings)

            If crossingOrderIndex > myMaxNumberOfCrossings Then
                isBSResetRequired = True
            End If

            ' Adds one row per missing lap, numbered Count + 1; with 3 rows and current lap 5,
            ' rows 4 and 5 are added.
            While myList.Count < myCurrentLapNumber
                Dim newItem = New CrossingOrderScoreboardDataContainer(myList.Count + 1)
                myList.Add(newItem)
                isNewLap = True
                While newItem.ListOfCrossingOrders.Count < maxCrossingsInNewLap
                    newItem.ListOfCrossingOrders.Add(New CrossingOrderItem)
                End While
                ' The first row ever added needs a full rebuild before the grid has anything to
                ' bind to.
                If myList.OriginalList.Count = 1 Then
                    isBSResetRequired = True
                End If
            End While

            Dim lapNumberItem = myList.Item(myCurrentLapNumber - 1)
            While lapNumberItem.ListOfCrossingOrders.Count < maxCrossingsInNewLap
                lapNumberItem.ListOfCrossingOrders.Add(New CrossingOrderItem)
                isBSResetRequired = True
            End While

            lapNumberItem.LapTrackStatus = message.TrackStatus

            ' Slot index is crossingOrderIndex - 1, which the padding above guarantees exists.
            lapNumberItem.ListOfCrossingOrders.Item(crossingOrderIndex - 1).CarID = carID
            lapNumberItem.ListOfCrossingOrders.Item(crossingOrderIndex - 1).CrossOrder = CStr(crossingOrderIndex)
            lapNumberItem.ListOfCrossingOrders.Item(crossingOrderIndex - 1).PIC = message.PositionInClass


            ' Binding path of the changed slot's column, used for a single-column refresh.
            Dim columnName = "ListOfCrossingOrders[" & (crossingOrderIndex - 1) & "]"

            Dim listOfDataContainers = myList.OriginalList
            Dim verticalCount As Integer = 0
            ' Recomputes the widest row, then pads every row to it so all rows expose the same set
            ' of columns; any padding changes the columns and forces a rebuild.
            For intern_Index As Integer = 0 To listOfDataContainers.Count - 1
                If listOfDataContainers(intern_Index).ListOfCrossingOrders.Count > verticalCount Then
                    verticalCount = listOfDataContainers(intern_Index).ListOfCrossingOrders.Count
                End If
            Next

            myMaxNumberOfCrossings = verticalCount


            For intern_Index As Integer = 0 To listOfDataContainers.Count - 1
                While listOfDataContainers(intern_Index).ListOfCrossingOrders.Count < verticalCount
                    listOfDataContainers(intern_Index).ListOfCrossingOrders.Add(New CrossingOrderItem)
                    isBSResetRequired = True
                End While
            Next


            ' Outside bulk mode a shape change defers to the timer and skips the column refresh,
            ' since the rebuild will show the new value.
            If aBlockDGVReset = False Then
                If isBSResetRequired = True Then
                    myIsBSResetRequired = True
                    Return
                End If
            End If

            ' No shape change: only the touched column is refreshed, and scroll positions are
            ' restored when a row was added.
            If aBlockDGVReset = False Then
                myDGV.NotifyColumnChanged(columnName)
                If isNewLap Then
                    scrollStatus.ResetScrollLocations(myDGV)
                End If
            End If
        End If

    End Sub

    Public Sub HandleCarUIUpdateMessage(aMessage As CarUIUpdateMessage)
        myUICarManager.HandleCarUIUpdateMessage(aMessage)
    End Sub

    Public Sub HandleCategoryUIUpdateMessage(ByVal message As CategoryUIUpdateMessage)
        myUICarManager.SetCategoryColour(message.ItemID, message.CategoryColour)
    End Sub

    Public Sub HandleBulkRefreshDataUIUpdateMessage(ByVal message As BulkRefreshDataUIUpdateMessage)
        ' Select Case True runs the first branch whose type test matches; other message types are
        ' ignored.
        For Each currentMessage In message.ListOfUIUpdateMessages
            Select Case True
                Case TypeOf currentMessage Is CarUIUpdateMessage
                    HandleCarUIUpdateMessage(currentMessage)
                Case TypeOf currentMessage Is LapUIUpdateMessage
                    ' Passes the bulk flag so no per-message refresh or deferral happens; the
                    ' single ResetBS below covers the whole batch.
                    HandleLapUIUpdateMessage(currentMessage, aBlockDGVReset:=True)
                Case TypeOf currentMessage Is CategoryUIUpdateMessage
                    HandleCategoryUIUpdateMessage(currentMessage)
                Case TypeOf currentMessage Is ResetUIUpdateMessage
                    HandleResetUIUpdateMessage()
            End Select
        Next

        ResetBS()
    End Sub

    Public Overridable Overloads Sub HandleResetUIUpdateMessage()
        MyBase.HandleResetUIUpdateMessage()
        ' Clears the counters so the next lap message rebuilds rows starting from lap 1.
        myMaxNumberOfCrossings = 0
        myCurrentLapNumber = 1
    End Sub

    Public Property FocusCarID As String
        Get
            Return myDGV.FocusCarID
        End Get
        Set(value As String)
            ' Ordinal comparison skips redundant grid updates and change notifications.
            If String.Equals(FocusCarID, value, StringComparison.Ordinal) = True Then Return
            myDGV.FocusCarID = value
            OnPropertyChanged("FocusCarID")
        End Set
    End Property

    Public Overrides Sub UpdateFilter()
    End Sub

    ''' <summary>
    ''' Clearing the flag first stops the timer from running a second rebuild for changes this one
    ''' already covers.
    ''' </summary>
    Public Overrides Sub ResetBS()
        myIsBSResetRequired = False

        Dim firstDisplayedScrollingColumnIndex = myDGV.FirstDisplayedScrollingColumnIndex
        Dim firstDisplayedScrollingRowIndex = myDGV.FirstDisplayedScrollingRowIndex

        Dim wasLastRowDisplayed = False
        ' Counts as at the bottom when the first visible row index reaches rows minus visible
        ' rows; with 20 rows and 8 visible, a first index of 12 or more qualifies.
        If myDGV.RowCount - myDGV.DisplayedRowCount(True) <= myDGV.FirstDisplayedScrollingRowIndex Then
            wasLastRowDisplayed = True
        End If

        myDGV.ResetBS()

        Try
            ' Keeps the previous top row unless the view was at the bottom, in which case it
            ' scrolls to the last row so new laps stay visible.
            If firstDisplayedScrollingRowIndex >= 0 And firstDisplayedScrollingRowIndex < myDGV.RowCount And wasLastRowDisplayed = False Then
                myDGV.FirstDisplayedScrollingRowIndex = firstDisplayedScrollingRowIndex
            ElseIf myDGV.RowCount > 0 Then
                myDGV.FirstDisplayedScrollingRowIndex = myDGV.RowCount - 1
            End If
        Catch ex As Exception
            logger.Error(ex, "{D7CCC736-8722-45B0-861C-45A7B783DB9D}", "Error resetting binding source in crossing order scoreboard control")
        End Try
    End Sub

    Protected Overrides Function GetNewDataContainer() As CrossingOrderScoreboardDataContainer
        ' Rows are created only by lap handling, never through this factory.
        Return Nothing
    End Function

#Region "Save / Load"
    Public Overrides Sub LoadFromXML(ByVal parentXMLElement As System.Xml.XmlElement)
        MyBase.LoadFromXML(parentXMLElement)

        For i As Integer = 0 To parentXMLElement.ChildNodes.Count - 1
            Select Case parentXMLElement.ChildNodes(i).Name
                Case "FocusCarID"
                    ' Goes through the property so the grid is updated and the change is raised.
                    FocusCarID = parentXMLElement.ChildNodes(i).InnerText
            End Select
        Next
    End Sub

    Public Overrides Sub SaveToXML(ByVal parentXMLElement As System.Xml.XmlElement)
        MyBase.SaveToXML(parentXMLElement)
        XMLHelperFunctions.WriteToXML(parentXMLElement.OwnerDocument, "FocusCarID", FocusCarID, parentXMLElement)
    End Sub
#End Region

End Class
