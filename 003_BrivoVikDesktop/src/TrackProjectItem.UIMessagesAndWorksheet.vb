' Worksheet user control that bundles the current strategy parameters, custom ghosts and track
' options into UI update messages. It re-raises change notifications from its entry forms as its
' own events. Manual parameter changes pass through only while myStrategyParametersUpdateEnabled
' is set. It also supplies its worksheet identity: its name is the control's Name, its ID is a
' Guid, it has no ribbon bars, it can be renamed and it is not kept open.
Imports System.ComponentModel
Imports BeldeVel.ProjectFramework.Definitions
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop.Definitions.PlugInFramework
Imports BrivoVik.Desktop.Definitions.Worksheet
Imports BrivoVik.WinFormsControls.Workbook

Partial Public Class TrackProjectItem
    Inherits UserControl
    Implements IProjectObject, IWorksheetControlInternal, INotifyPropertyChanged


    Public Delegate Sub GhostSectorAddedEventHandler(aGhostSectorDescription As GhostSectorDescription)

    Public Delegate Sub TrackContourChangedEventHandler(sender As TrackProjectItem)


    Public Delegate Sub TrackContourSelectionChangedEventHandler(path As String)


    ''' <summary>
    ''' Returns three messages in a fixed order, all addressed "All": the manual parameter snapshot,
    ''' then the custom ghosts, then the track options.
    ''' </summary>
    Public Function GetUIInitializationMessages(aTargetControlID As Guid, aSourceID As Guid) As List(Of IUIUpdateMessage)
        Dim lInitializationMessages As New List(Of IUIUpdateMessage)
        ' Each entry control contributes its LastSentContainer, the values it last sent. The
        ' safety car ratio is instead read directly from the prediction control.
        Dim lMessage As New ManualStrategyParameterUIUpdateMessage(
            "All",
            aTargetControlID,
            aSourceID,
            ManualValuesForStrategyPrediction1.StintLengthManualParameterEntryControl1.LastSentContainer,
            ManualValuesForStrategyPrediction1.RefuelRateManualParameterEntryControl1.LastSentContainer,
            ManualValuesForStrategyPrediction1.AverageLapTimeManualParameterEntryControl1.LastSentContainer,
            ManualValuesForStrategyPrediction1.SafetyCarFuelConsumptionRatio,
            ManualValuesForStrategyPrediction1.LapTimeDegradationManualParameterEntryControl1.LastSentContainer
        )
        lInitializationMessages.Add(lMessage)
        lInitializationMessages.Add(New CustomGhostsUIUpdateMessage("All", CustomGhostsEntryForm.CustomGhosts.ToList))
        ' The callee takes the source ID before the target ID, the reverse of this method's
        ' parameters.
        lInitializationMessages.Add(GetTrackOptionsUIUpdateMessage(aSourceID, aTargetControlID))
        Return lInitializationMessages
    End Function


    Public Function GetCustomGhostChangedEventArgs() As CustomGhostChangedEventArgs
        ' ToList builds a new list from the current ghosts on every call, so each event argument
        ' reflects the state at raise time.
        Return New CustomGhostChangedEventArgs(CustomGhostsEntryForm.CustomGhosts.ToList())
    End Function


    Private Sub HandleCustomGhostChanged(sender As Object, e As EventArgs)
        RaiseEvent CustomGhostsChanged(Me, GetCustomGhostChangedEventArgs())
    End Sub

    Private Sub HandleTechnicalPitStopsChanged(sender As Object, e As EventArgs)
        RaiseEvent TechnicalPitStopsChanged(Me, New TechnicalPitStopChangedEventArgs(TechnicalPitStopsEntryForm.TechnicalPitStops.ToList()))
    End Sub

    ''' <summary>
    ''' While the flag is off, changes are dropped rather than queued, so listeners miss them unless
    ''' they re-request the state.
    ''' </summary>
    Private Sub HandleParameterCollectionChanged(sender As Object, e As ManualStrategyParametersChangedEventArgs)
        If (myStrategyParametersUpdateEnabled) Then
            RaiseEvent StrategyParametersChanged(Me, e)
        End If
    End Sub

    Public Function GetRibbonBars() As HHRibbonBar() Implements IWorksheetControl.GetRibbonBars
        ' Returns an empty array rather than Nothing, so callers can enumerate the result without
        ' a null check.
        Return {}
    End Function


    Public ReadOnly Property RenameAllowed As Boolean Implements IProjectObject.RenameAllowed, IWorksheetControl.RenameAllowed
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property KeepOpen As Boolean Implements IProjectObject.KeepOpen
        Get
            Return False
        End Get
    End Property

    Public Property WorksheetName As String Implements IProjectObject.WorksheetName, IWorksheetControl.WorksheetName
        Get
            Return Me.Name
        End Get
        Set(value As String)
            ' An ordinal comparison means a case-only rename counts as a change. An identical name
            ' raises no PropertyChanged.
            If String.Equals(WorksheetName, value, StringComparison.Ordinal) Then
                Exit Property
            End If
            Me.Name = value
            NotifyPropertyChanged(New PropertyChangedEventArgs("WorksheetName"))
        End Set
    End Property
    Public ReadOnly Property WorksheetControl As Control Implements IWorksheetControl.WorksheetControl
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ControlID As Guid Implements IWorksheetControlInternal.ControlID
        Get
            Return myControlID
        End Get
    End Property

    Protected Sub NotifyPropertyChanged(eventArgs As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, eventArgs)
    End Sub

End Class
