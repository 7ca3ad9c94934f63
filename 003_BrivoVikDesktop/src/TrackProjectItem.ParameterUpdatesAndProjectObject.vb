' Holds the track settings panel's parameter exchange, persistence and track map selection.
' Incoming UI update messages are applied only when their plugin flag differs from this instance's
' own myIsPluginParameter, so an instance ignores its own echoes. The values are copied into
' fields or into the manual strategy entry controls, and events are then raised. LoadFromXML and
' SaveToXML read and write the same set of child elements under a "TrackInfo" root, and loading
' ends by dispatching a track options message. Every registered TrackContourSelectionTree is kept
' on the same contour file: a change in one tree is pushed to the others.
Imports System.ComponentModel
Imports System.Xml
Imports BeldeVel.Core.NETStandard.Helpers
Imports System.Globalization
Imports BeldeVel.Core.WinForms.Helpers
Imports BeldeVel.Core.NETStandard
Imports BrivoVik.Core
Imports BrivoVik.WinFormsControls.Workbook
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.DataContainers

Partial Public Class TrackProjectItem
    Inherits System.Windows.Forms.UserControl
    Implements IProjectObject
    Implements IWorksheetControlInternal

    Implements INotifyPropertyChanged

#Region "parameters"
#End Region

#Region "UI Updates"
    ''' <summary>
    ''' Copies the strategy parameters from a message into the four manual entry controls and the
    ''' safety car ratio. A Nothing message is ignored.
    ''' </summary>
    Public Sub HandlePluginParametersChanged(parameters As TrackPluginStrategyParametersChangedUIUpdateMessage)
        If parameters IsNot Nothing Then
            ' Only messages from the opposite side apply: a plugin instance takes non-plugin
            ' messages and the other way round. A message that matches this instance's own flag is
            ' dropped.
            If parameters.IsFromPlugin <> myIsPluginParameter Then
                ' The flag is cleared for the whole bulk refill and set again afterwards. The
                ' single explicit raise at the end then reports the complete set at once.
                myStrategyParametersUpdateEnabled = False
                ManualValuesForStrategyPrediction1.SafetyCarFuelConsumptionRatio = parameters.SafetyCarFuelConsumptionRatio
                ' The null-conditional passes Nothing for both category and car values when a
                ' parameter group is missing from the message. UpdateValues is still called in
                ' that case.
                ManualValuesForStrategyPrediction1.StintLengthManualParameterEntryControl1.UpdateValues(parameters.StintLengths?.GetCategoryValues, parameters.StintLengths?.GetCarValues)
                ManualValuesForStrategyPrediction1.RefuelRateManualParameterEntryControl1.UpdateValues(parameters.RefuelRates?.GetCategoryValues, parameters.RefuelRates?.GetCarValues)
                ManualValuesForStrategyPrediction1.AverageLapTimeManualParameterEntryControl1.UpdateValues(parameters.AverageLapTimes?.GetCategoryValues, parameters.AverageLapTimes?.GetCarValues)
                ManualValuesForStrategyPrediction1.LapTimeDegradationManualParameterEntryControl1.UpdateValues(parameters.LapTimeDegradation?.GetCategoryValues, parameters.LapTimeDegradation?.GetCarValues)
                myStrategyParametersUpdateEnabled = True
                ManualValuesForStrategyPrediction1.RaiseManualStrategyParametersChangedEvent()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Applies track options from the opposite side, using the same plugin flag filter as
    ''' HandlePluginParametersChanged.
    ''' </summary>
    Public Sub HandleTrackParametersChanged(parameters As TrackOptionsUIUpdateMessage)
        If parameters IsNot Nothing Then
            If parameters.IsPluginParameter <> myIsPluginParameter Then
                ' Fields are written directly rather than through the properties that LoadFromXML
                ' uses.
                myPitLaneDriveThroughTimeLoss = parameters.PitLaneDriveThroughTimeLoss
                myPitLaneTime = parameters.PitLaneDriveThroughTime
                myInLapRatio = parameters.InLapRatio
                myOutLapRatio = parameters.OutLapRatio
                myUseDefaultMapAverageForExtrapolation = parameters.UseDefaultMapAverageForExtrapolation
                ' The remaining fields are shared with HandleTrackParametersReduced, which callers
                ' may also invoke on its own. That path has no plugin filter and leaves the pit
                ' lane and lap ratio fields untouched.
                HandleTrackParametersReduced(parameters)
            End If
        End If

    End Sub
    ''' <summary>
    ''' There is no null check here, so the caller must pass a message.
    ''' </summary>
    Public Sub HandleTrackParametersReduced(parameters As TrackOptionsUIUpdateMessage)
        ' Double.MaxValue means "no cutoff supplied": the previous threshold is kept. The enabled
        ' flag below is still overwritten. For example, a message with FuelOnlyCutoffTime =
        ' Double.MaxValue and FuelOnlyCutOffEnabled = False keeps the old time but disables it.
        If parameters.FuelOnlyCutoffTime <> Double.MaxValue Then
            myTyreChangePitTimeThreshold = parameters.FuelOnlyCutoffTime
        End If
        myTyreChangePitTimeThresholdEnabled = parameters.FuelOnlyCutOffEnabled
        myMaxTotalDrivingTime = parameters.MaxTotalDrivingTime
        myMaxContinuousDrivingTime = parameters.MaxContinuousDrivingTime
        myPitlaneNotAtStartFinish = parameters.PitlaneNotAtStartFinish
        myAllowFirstLapAsBest = parameters.AllowFirstLapAsBest
        ' Only MaxTotalDrivingTime is announced, even though six fields may have changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MaxTotalDrivingTime"))
    End Sub

#End Region
    ''' <summary>
    ''' Committing any cell edit in the threshold grid pushes the current track options out at once.
    ''' </summary>
    Private Sub dgv_PitTimeThreshold_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles dgv_PitTimeThreshold.CellEndEdit
        RaisePitStopThresholdChanged()

    End Sub
    Private Sub RaisePitStopThresholdChanged()
        DispatchTrackOptionsUIUpdateMessage()
    End Sub

    ''' <summary>
    ''' Returns Nothing when threshold times are disabled or the list is empty. Otherwise it returns
    ''' clones, so callers can change the result without touching the grid's items.
    ''' </summary>
    Public Function GetListOfPitThresholdItems() As List(Of ManualPitStopDetectionThresholdItem)
        If myPitStopThresholdTimesEnabled = False Or ListOfPitTimeThresholds.Count = 0 Then Return Nothing

        Dim aOutputList As New List(Of ManualPitStopDetectionThresholdItem)
        For Each aInputItem As ManualPitStopDetectionThresholdItem In ListOfPitTimeThresholds
            aOutputList.Add(aInputItem.Clone)
        Next
        Return aOutputList
    End Function

    ''' <summary>
    ''' The checks run in a fixed order: category name, then green threshold, then yellow threshold.
    ''' The first failure shows a message and exits before anything is added.
    ''' </summary>
    Private Sub btn_AddNewPitTimeThreshold_Click(sender As Object, e As EventArgs) Handles btn_AddNewPitTimeThreshold.Click
        If tb_ClassName.Text = "" Then
            MessageBox.Show("You must enter a category name.")
            Exit Sub
        End If
        Dim aGreenThreshold As Double
        ' The one-argument Double.TryParse form uses the current culture. Text such as "abc" fails
        ' the parse, and "0" or "-5" parses but is rejected by the positive check.
        If Double.TryParse(tb_GreenLapTimeThreshold.Text, aGreenThreshold) Then
            If aGreenThreshold <= 0 Then
                MessageBox.Show("You must enter a valid number (in seconds) for the green track status pit stop lap time threshold.")
                Exit Sub
            End If
        Else
            MessageBox.Show("You must enter a valid number (in seconds) for the green track status pit stop lap time threshold.")
            Exit Sub
        End If
        Dim aYellowThreshold As Double
        If Double.TryParse(tb_YellowLapTimeThreshold.Text, aYellowThreshold) Then
            If aYellowThreshold <= 0 Then
                MessageBox.Show("You must enter a valid number (in seconds) for the yellow track status pit stop lap time threshold.")
                Exit Sub
            End If
        Else
            MessageBox.Show("You must enter a valid number (in seconds) for the yellow track status pit stop lap time threshold.")
            Exit Sub
        End If


        ' The new entry is appended and then dispatched immediately, just as a grid edit is.
        ListOfPitTimeThresholds.Add(New PitThresholdItemDescription(tb_ClassName.Text, aGreenThreshold, aYellowThreshold))
        RaisePitStopThresholdChanged()
    End Sub

#Region "Implementation of IProjectObject"
    ''' <summary>
    ''' Each ProjectObject has an Id Guid that unambiguously identifies it in memory.
    ''' </summary>
    Public Property InMemoryID As System.Guid Implements IProjectObject.InMemoryID
        Get
            Return _InMemoryId
        End Get
        Set(value As System.Guid)
            ' Assigning the same Guid again raises no notification.
            If _InMemoryId = value Then Exit Property
            _InMemoryId = value
            NotifyPropertyChanged(PropertyNames.InMemoryId)
        End Set
    End Property

    ''' <summary>
    ''' Reads the file and hands its "TrackInfo" element to LoadFromXML. It returns True whenever no
    ''' exception is thrown; a missing file or malformed XML surfaces as an exception from
    ''' XmlDocument.Load.
    ''' </summary>
    Public Function Load(filePath As String) As Boolean Implements IProjectObject.Load

        Dim aDoc As New XmlDocument
        aDoc.Load(filePath)
        Dim aElem As XmlElement = aDoc.SelectSingleNode("TrackInfo")
        LoadFromXML(aElem)
        Return True
    End Function

    ''' <summary>
    ''' This method saves the serializable content of the current ProjectItem
    ''' </summary>
    Public Sub Save(filePath As String) Implements IProjectObject.Save
        ' Indented output keeps the file readable. CloseOutput makes the writer close the file
        ' stream it creates.
        Dim aSetting As New XmlWriterSettings
        aSetting.Indent = True
        aSetting.CloseOutput = True

        Using writer As XmlWriter = XmlWriter.Create(filePath, aSetting)
            Dim aDoc As New XmlDocument()
            Dim Root As XmlElement = aDoc.CreateElement("TrackInfo")
            aDoc.AppendChild(Root)
            ' The root element must be attached to the document before SaveToXML runs, because
            ' SaveToXML creates children through OwnerDocument.
            SaveToXML(Root)

            aDoc.WriteTo(writer)
            writer.Close()

        End Using

    End Sub

    ''' <summary>
    ''' The getter always returns True and nothing is stored. The setter therefore raises a
    ''' notification only when it is given False.
    ''' </summary>
    Public Property UpdatedSinceOpen As Boolean Implements IProjectObject.UpdatedSinceOpen
        Set(value As Boolean)
            If UpdatedSinceOpen = value Then Exit Property

            NotifyPropertyChanged(PropertyNames.UpdatedSinceOpen)
        End Set
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Serves both interfaces with the same embedded icon.
    ''' </summary>
    Public ReadOnly Property WorksheetIcon As System.Drawing.Icon Implements IProjectObject.WorksheetIcon, IWorksheetControl.WorksheetIcon
        Get
            Return My.Resources.TrackInformationIcon
        End Get
    End Property

    Public Function GetRibbonBar() As DevComponents.DotNetBar.RibbonBar() Implements IProjectObject.GetRibbonBar, IWorksheetControl.GetRibbonBar
    End Function

    Public Function GetWorksheetProjectControl() As IProjectObject Implements IProjectObject.GetWorksheetProjectControl, IWorksheetControl.GetWorksheetProjectControl
        Return Me
    End Function

    Public Event ObjectNameChanged As ObjectNameChangedEventHandler Implements IProjectObject.ObjectNameChanged

    ''' <summary>
    ''' MemberwiseClone is a shallow copy, so the clone shares child controls, lists and event
    ''' wiring with this instance.
    ''' </summary>
    Public Function Clone() As IProjectObject Implements IProjectObject.Clone
        Return DirectCast(MemberwiseClone(), IProjectObject)
    End Function

    Public Sub RaiseAddObjectToProjectEvent() Implements IProjectObject.RaiseAddObjectToProjectEvent
        ' The event carries this control and its Name.
        RaiseEvent AddObjectToProject(Me, New AddObjectToProjectEventArgs(Me, Name))
    End Sub

    Public ReadOnly Property CanBeSavedInLayout As Boolean Implements IProjectObject.CanBeSavedInLayout, IWorksheetControl.CanBeSavedInLayout
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The getter always returns True, so only assigning False reaches the notification.
    ''' </summary>
    Public Property IsAddedToProject As Boolean Implements IProjectObject.IsAddedToProject, IWorksheetControl.IsAddedToProject
        Set(value As Boolean)
            If IsAddedToProject = value Then Exit Property

            NotifyPropertyChanged(PropertyNames.IsAddedToProject)
        End Set
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each child element is matched by name, and unknown names are ignored. Elements that are
    ''' absent leave their current values, so the order of elements in the file does not matter.
    ''' Ghost sectors and pit thresholds are appended to the lists as they stand, without clearing
    ''' them first. Numbers are parsed with InvariantCulture to match the invariant strings
    ''' SaveToXML writes.
    ''' </summary>
    Public Sub LoadFromXML(parentXMLElement As XmlElement) Implements IProjectObject.LoadFromXML, IWorksheetControl.LoadFromXML

        Dim aNrOfChildNodes As Integer = parentXMLElement.ChildNodes.Count - 1
        For i As Integer = 0 To aNrOfChildNodes
            Select Case parentXMLElement.ChildNodes.Item(i).Name
                Case "FuelOnlyPitThreshold"
                    ' The element name "FuelOnlyPitThreshold" maps to TyreChangePitTimeThreshold.
                    ' This pairing must stay identical in SaveToXML.
                    TyreChangePitTimeThreshold = Double.Parse(parentXMLElement.ChildNodes.Item(i).InnerText, CultureInfo.InvariantCulture)
                Case "FuelOnlyPitThresholdEnabled"
                    ' CType from String accepts the "True"/"False" text that SaveToXML produces
                    ' from Boolean values.
                    TyreChangePitTimeThresholdEnabled = CType(parentXMLElement.ChildNodes.Item(i).InnerText, Boolean)
                Case "TrackContourFileName"
                    myTrackContourFileName = parentXMLElement.ChildNodes.Item(i).InnerText
                Case "PitStopThresholdTimesEnabled"
                    PitStopThresholdTimesEnabled = CType(parentXMLElement.ChildNodes.Item(i).InnerText, Boolean)
                Case "GhostSectorList"
                    Dim aGhostSectorListRoot As XmlElement = parentXMLElement.ChildNodes.Item(i)
                    For j As Integer = 0 To aGhostSectorListRoot.ChildNodes.Count - 1
                        Dim aNewElem As GhostSectorDescription = New GhostSectorDescription
                        aNewElem.LoadFromXML(aGhostSectorListRoot.ChildNodes.Item(j))
                        ListOfGhostSectors.Add(aNewElem)
                    Next
                    dgv_ListOfGhostSectors.Refresh()
                ' The element name comes from PitThresholdItemDescription.XMLName, the same
                ' constant SaveToXML uses.
                Case PitThresholdItemDescription.XMLName
                    Dim aPitThresholdItemRoot As XmlElement = parentXMLElement.ChildNodes.Item(i)
                    For j As Integer = 0 To aPitThresholdItemRoot.ChildNodes.Count - 1
                        Dim aNewElem As PitThresholdItemDescription = New PitThresholdItemDescription
                        aNewElem.LoadFromXML(aPitThresholdItemRoot.ChildNodes.Item(j))
                        ListOfPitTimeThresholds.Add(aNewElem)
                    Next
                    dgv_PitTimeThreshold.Refresh()
                    ' Dispatches once here and again after the loop, so a file with thresholds
                    ' sends two track options messages.
                    RaisePitStopThresholdChanged()
                Case "ManualStintLengths"
                    ManualValuesForStrategyPrediction1.StintLengthManualParameterEntryControl1.LoadFromXML(parentXMLElement.ChildNodes.Item(i))
                Case "MaxTotalDrivingTime"
                    MaxTotalDrivingTime = Double.Parse(parentXMLElement.ChildNodes.Item(i).InnerText, CultureInfo.InvariantCulture)
                Case "MaxContinuousDrivingTime"
                    MaxContinuousDrivingTime = Double.Parse(parentXMLElement.ChildNodes.Item(i).InnerText, CultureInfo.InvariantCulture)
                Case "ManualRefuelRates"
                    ManualValuesForStrategyPrediction1.RefuelRateManualParameterEntryControl1.LoadFromXML(parentXMLElement.ChildNodes.Item(i))
                Case "PitLaneDriveThroughTimeLoss"
                    PitLaneDriveThroughTimeLoss = Double.Parse(parentXMLElement.ChildNodes.Item(i).InnerText, CultureInfo.InvariantCulture)
                Case "PitLaneTime"
                    PitLaneTime = Double.Parse(parentXMLElement.ChildNodes.Item(i).InnerText, CultureInfo.InvariantCulture)
                ' Stored under the name "YellowFlagScalingFactor" but applied as the safety car
                ' fuel consumption ratio. SaveToXML writes it under the same name.
                Case "YellowFlagScalingFactor"
                    Dim aYellowFlagScalingFactor As Double = Double.Parse(parentXMLElement.ChildNodes.Item(i).InnerText, CultureInfo.InvariantCulture)
                    ManualValuesForStrategyPrediction1.SafetyCarFuelConsumptionRatio = aYellowFlagScalingFactor
                Case "ManualAverageLapTimes"
                    ManualValuesForStrategyPrediction1.AverageLapTimeManualParameterEntryControl1.LoadFromXML(parentXMLElement.ChildNodes.Item(i))
                Case "CustomGhosts"
                    CustomGhostsEntryForm.LoadFromXML(parentXMLElement.ChildNodes.Item(i))
                Case "TechnicalPitStops"
                    TechnicalPitStopsEntryForm.LoadFromXML(parentXMLElement.ChildNodes.Item(i))
                Case "LapTimeDegradation"
                    ManualValuesForStrategyPrediction1.LapTimeDegradationManualParameterEntryControl1.LoadFromXML(parentXMLElement.ChildNodes.Item(i))
                Case "PitlaneNotAtStartFinish"
                    PitlaneNotAtStartFinish = CType(parentXMLElement.ChildNodes.Item(i).InnerText, Boolean)
                Case "AllowFirstLapAsBest"
                    AllowFirstLapAsBest = CType(parentXMLElement.ChildNodes.Item(i).InnerText, Boolean)
                Case "InLapRatio"
                    InLapRatio = Double.Parse(parentXMLElement.ChildNodes.Item(i).InnerText, CultureInfo.InvariantCulture)
                Case "OutLapRatio"
                    OutLapRatio = Double.Parse(parentXMLElement.ChildNodes.Item(i).InnerText, CultureInfo.InvariantCulture)
                Case "UseDefaultMapAverageForExtrapolation"
                    UseDefaultMapAverageForExtrapolation = CType(parentXMLElement.ChildNodes.Item(i).InnerText, Boolean)
            End Select
        Next

        ' Runs only after all elements are read, so the trees, the dispatched message and
        ' listeners all see the complete loaded state.
        UpdateSelectedTrackContour()
        DispatchTrackOptionsUIUpdateMessage()

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MaxTotalDrivingTime"))
    End Sub


    ''' <summary>
    ''' Writes the element set that LoadFromXML reads. The ghost sector and pit threshold containers
    ''' are written only when non-empty, which LoadFromXML tolerates because absent elements are
    ''' skipped.
    ''' </summary>
    Public Sub SaveToXML(aTopElem As System.Xml.XmlElement) Implements IProjectObject.SaveToXML, IWorksheetControl.SaveToXML
        Dim aChildElem As XmlElement

        aChildElem = aTopElem.OwnerDocument.CreateElement("FuelOnlyPitThreshold")
        ' Written in invariant form so that LoadFromXML's InvariantCulture parse reads it back
        ' regardless of the machine's culture.
        aChildElem.InnerText = PropertyHelper.ToStringInvariant(TyreChangePitTimeThreshold)
        aTopElem.AppendChild(aChildElem)

        aChildElem = aTopElem.OwnerDocument.CreateElement("FuelOnlyPitThresholdEnabled")
        ' Assigning a Boolean to InnerText converts it implicitly to "True" or "False".
        aChildElem.InnerText = TyreChangePitTimeThresholdEnabled
        aTopElem.AppendChild(aChildElem)


        aChildElem = aTopElem.OwnerDocument.CreateElement("TrackContourFileName")
        aChildElem.InnerText = myTrackContourFileName
        aTopElem.AppendChild(aChildElem)

        ' Each description appends its own element into the container, which is attached to the
        ' root after filling.
        If ListOfGhostSectors.Count > 0 Then
            aChildElem = aTopElem.OwnerDocument.CreateElement("GhostSectorList")
            For Each aGhostSectorDescription As GhostSectorDescription In ListOfGhostSectors
                aGhostSectorDescription.SaveToXML(aChildElem)
            Next
            aTopElem.AppendChild(aChildElem)
        End If

        If ListOfPitTimeThresholds.Count > 0 Then
            aChildElem = aTopElem.OwnerDocument.CreateElement(PitThresholdItemDescription.XMLName)
            For Each aPitThresholdItemDescription As PitThresholdItemDescription In ListOfPitTimeThresholds
                aPitThresholdItemDescription.SaveToXML(aChildElem)
            Next
            aTopElem.AppendChild(aChildElem)
        End If
        aChildElem = aTopElem.OwnerDocument.CreateElement("PitStopThresholdTimesEnabled")
        aChildElem.InnerText = PitStopThresholdTimesEnabled
        aTopElem.AppendChild(aChildElem)

        aChildElem = aTopElem.OwnerDocument.CreateElement("ManualStintLengths")
        ManualValuesForStrategyPrediction1.StintLengthManualParameterEntryControl1.SaveToXML(aChildElem)
        aTopElem.AppendChild(aChildElem)

        aChildElem = aTopElem.OwnerDocument.CreateElement("MaxTotalDrivingTime")
        aChildElem.InnerText = PropertyHelper.ToStringInvariant(MaxTotalDrivingTime)
        aTopElem.AppendChild(aChildElem)

        aChildElem = aTopElem.OwnerDocument.CreateElement("ManualRefuelRates")
        ManualValuesForStrategyPrediction1.RefuelRateManualParameterEntryControl1.SaveToXML(aChildElem)
        aTopElem.AppendChild(aChildElem)

        aChildElem = aTopElem.OwnerDocument.CreateElement("ManualAverageLapTimes")
        ManualValuesForStrategyPrediction1.AverageLapTimeManualParameterEntryControl1.SaveToXML(aChildElem)
        aTopElem.AppendChild(aChildElem)

        aChildElem = aTopElem.OwnerDocument.CreateElement("LapTimeDegradation")
        ManualValuesForStrategyPrediction1.LapTimeDegradationManualParameterEntryControl1.SaveToXML(aChildElem)
        aTopElem.AppendChild(aChildElem)


        aChildElem = aTopElem.OwnerDocument.CreateElement("MaxContinuousDrivingTime")
        aChildElem.InnerText = PropertyHelper.ToStringInvariant(MaxContinuousDrivingTime)
        aTopElem.AppendChild(aChildElem)

        aChildElem = aTopElem.OwnerDocument.CreateElement("CustomGhosts")
        CustomGhostsEntryForm.SaveToXML(aChildElem)
        aTopElem.AppendChild(aChildElem)

        aChildElem = aTopElem.OwnerDocument.CreateElement("TechnicalPitStops")
        TechnicalPitStopsEntryForm.SaveToXML(aChildElem)
        aTopElem.AppendChild(aChildElem)


        ' Reads the backing fields directly, while LoadFromXML restores these values through the
        ' PitLaneDriveThroughTimeLoss and PitLaneTime properties.
        XMLHelperFunctions.WriteToXML("PitLaneDriveThroughTimeLoss", PropertyHelper.ToStringInvariant(myPitLaneDriveThroughTimeLoss), aTopElem)
        XMLHelperFunctions.WriteToXML("PitLaneTime", PropertyHelper.ToStringInvariant(myPitLaneTime), aTopElem)

        XMLHelperFunctions.WriteToXML("YellowFlagScalingFactor", PropertyHelper.ToStringInvariant(ManualValuesForStrategyPrediction1.SafetyCarFuelConsumptionRatio), aTopElem)
        ' These Boolean values are passed to the helper without the invariant conversion that is
        ' applied to the numbers.
        XMLHelperFunctions.WriteToXML("PitlaneNotAtStartFinish", PitlaneNotAtStartFinish, aTopElem)
        XMLHelperFunctions.WriteToXML("AllowFirstLapAsBest", AllowFirstLapAsBest, aTopElem)
        XMLHelperFunctions.WriteToXML("InLapRatio", PropertyHelper.ToStringInvariant(InLapRatio), aTopElem)
        XMLHelperFunctions.WriteToXML("OutLapRatio", PropertyHelper.ToStringInvariant(OutLapRatio), aTopElem)
        XMLHelperFunctions.WriteToXML("UseDefaultMapAverageForExtrapolation", UseDefaultMapAverageForExtrapolation, aTopElem)

    End Sub
    ''' <summary>
    ''' Returns the stored contour path unchanged, but only if that file exists. An empty name
    ''' returns "" without any file system check, and a missing file also yields "".
    ''' </summary>
    Public Function GetFullTrackMapFilePath() As String
        If myTrackContourFileName = "" Then
            Return ""
        Else
            If IO.File.Exists(myTrackContourFileName) Then
                Return myTrackContourFileName
            Else
                Return ""
            End If
        End If
    End Function

#End Region
    ''' <summary>
    ''' Subscribes to the tree, shows the current contour in it and collapses it, then adds it to
    ''' the list that HandleSelectedTrackChanged and UpdateSelectedTrackContour iterate.
    ''' </summary>
    Public Sub RegisterTrackContourSelectionTree(aTree As TrackContourSelectionTree)
        AddHandler aTree.SelectedTrackChanged, AddressOf HandleSelectedTrackChanged

        aTree.SetSelectedTrack(myTrackContourFileName)
        aTree.CollapseAll()
        myListOfTrackContourSelectionTrees.Add(aTree)
    End Sub

    ''' <summary>
    ''' Stores the new path and mirrors it into every other registered tree; the sender is skipped
    ''' because it already shows the selection.
    ''' </summary>
    Private Sub HandleSelectedTrackChanged(sender As TrackContourSelectionTree, aTrackContourFilePath As String)
        myTrackContourFileName = aTrackContourFilePath
        For Each aTree In myListOfTrackContourSelectionTrees
            If Object.ReferenceEquals(aTree, sender) = False Then
                ' The handler is detached around SetSelectedTrack. If the other tree raises
                ' SelectedTrackChanged while its selection is being set, this method is therefore
                ' not re-entered for it.
                RemoveHandler aTree.SelectedTrackChanged, AddressOf HandleSelectedTrackChanged
                aTree.SetSelectedTrack(myTrackContourFileName)
                AddHandler aTree.SelectedTrackChanged, AddressOf HandleSelectedTrackChanged
            End If
        Next
        ' TrackContourChanged is raised on both sides. TrackContourSelectionChanged, which carries
        ' only the path, is raised only by the plugin instance.
        RaiseEvent TrackContourChanged(Me)
        If myIsPluginParameter Then
            RaiseEvent TrackContourSelectionChanged(aTrackContourFilePath)
        End If
    End Sub
    ''' <summary>
    ''' Pushes the stored contour into all registered trees without detaching handlers. LoadFromXML
    ''' calls it after reading "TrackContourFileName".
    ''' </summary>
    Private Sub UpdateSelectedTrackContour()
        For Each aTree In myListOfTrackContourSelectionTrees
            aTree.SetSelectedTrack(myTrackContourFileName)
            aTree.CollapseAll()
        Next
    End Sub

    Public Sub DeregisterTrackContourSelectionTree(aTree As TrackContourSelectionTree)
        ' List.Remove returns False for a tree that was never registered, and then no handler is
        ' removed.
        If myListOfTrackContourSelectionTrees.Remove(aTree) Then
            RemoveHandler aTree.SelectedTrackChanged, AddressOf HandleSelectedTrackChanged
        End If
    End Sub

    ''' <summary>
    ''' Always allows the worksheet to close.
    ''' </summary>
    Private Function CloseWorksheet() As Boolean Implements IWorksheetControlInternal.CloseWorksheet, IProjectObject.CloseWorksheet
        Return True
    End Function

    ''' <summary>
    ''' Resets the last sent container of each of the four manual entry controls, which
    ''' GetParameterContainerChangedEventArgs reads.
    ''' </summary>
    Public Sub ResetLastSentContainers()
        ManualValuesForStrategyPrediction1.StintLengthManualParameterEntryControl1.ResetLastSentContainer()
        ManualValuesForStrategyPrediction1.RefuelRateManualParameterEntryControl1.ResetLastSentContainer()
        ManualValuesForStrategyPrediction1.AverageLapTimeManualParameterEntryControl1.ResetLastSentContainer()
        ManualValuesForStrategyPrediction1.LapTimeDegradationManualParameterEntryControl1.ResetLastSentContainer()
    End Sub

    Public Function GetTechnicalPitStopChangedEventArgs() As TechnicalPitStopChangedEventArgs
        ' ToList takes a snapshot, so later edits in the entry form do not change the event
        ' arguments.
        Return New TechnicalPitStopChangedEventArgs(TechnicalPitStopsEntryForm.TechnicalPitStops.ToList)
    End Function
    ''' <summary>
    ''' Builds the arguments from each entry control's LastSentContainer rather than its current
    ''' values. It adds the pit lane time and the tyre and driver change time from the UserOptions
    ''' singleton.
    ''' </summary>
    Public Function GetParameterContainerChangedEventArgs() As ManualStrategyParametersChangedEventArgs
        Return New ManualStrategyParametersChangedEventArgs(ManualValuesForStrategyPrediction1.SafetyCarFuelConsumptionRatio,
                                                            ManualValuesForStrategyPrediction1.StintLengthManualParameterEntryControl1.LastSentContainer,
                                                            ManualValuesForStrategyPrediction1.RefuelRateManualParameterEntryControl1.LastSentContainer,
                                                            ManualValuesForStrategyPrediction1.AverageLapTimeManualParameterEntryControl1.LastSentContainer,
                                                            ManualValuesForStrategyPrediction1.LapTimeDegradationManualParameterEntryControl1.LastSentContainer,
                                                            PitLaneTime, UserOptions.GetInstance.TimeForTyreAndDriverChange)
    End Function
End Class
