' Collects manual strategy inputs on a user control and republishes them as one event. Four
' parameter entry controls and a bound safety-car fuel text box each lead to
' RaiseManualStrategyParametersChangedEvent. That method gathers every current value, the track's
' pit lane time and a user option into a ManualStrategyParametersChangedEventArgs.
' TrackProjectItem must be assigned before any input changes, because each raise reads its
' PitLaneTime.
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions.DataContainers

Public Class ManualValuesForStrategyPrediction : Implements INotifyPropertyChanged

    Private Class RaiseEventSubject

        Public Property EventArgs As EventArgs

    End Class

    Public Property TrackProjectItem As TrackProjectItem

    Public Event PropertyChanged(obj As Object, args As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Defaults to 1.0, so the bound text box shows this value when the control first appears.
    ''' </summary>
    Private mySafetyCarFuelConsumptionRatio As Double = 1.0

    Public Property SafetyCarFuelConsumptionRatio As Double
        Get
            Return mySafetyCarFuelConsumptionRatio
        End Get
        Set(value As Double)
            ' The equality guard stops the binding round trip from looping: going from 1.0 to 0.8
            ' raises both events once, while writing 0.8 again raises nothing.
            If (mySafetyCarFuelConsumptionRatio <> value) Then
                mySafetyCarFuelConsumptionRatio = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SafetyCarFuelConsumptionRatio)))
                RaiseManualStrategyParametersChangedEvent()
            End If

        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' A collection change in any of the four controls leads to the same aggregate event. The
        ' three Double-typed controls share one handler because it ignores the event data.
        AddHandler Me.StintLengthManualParameterEntryControl1.ParameterCollectionChanged, AddressOf Me.HandleStintLengthParameterCollectionChanged
        AddHandler Me.RefuelRateManualParameterEntryControl1.ParameterCollectionChanged, AddressOf Me.HandleRefuelRateParameterCollectionChanged
        AddHandler Me.AverageLapTimeManualParameterEntryControl1.ParameterCollectionChanged, AddressOf Me.HandleRefuelRateParameterCollectionChanged
        AddHandler Me.LapTimeDegradationManualParameterEntryControl1.ParameterCollectionChanged, AddressOf Me.HandleRefuelRateParameterCollectionChanged

        ' Add any initialization after the InitializeComponent() call.
        ' To initially hide the lap time degradation control, we will collapse its row in the TableLayoutPanel
        Me.LapTimeDegradationManualParameterEntryControl1.Visible = False
        ' A height of zero on the fifth row collapses it, so the hidden degradation control leaves
        ' no gap; the control's size is then set explicitly.
        Me.TableLayoutPanel1.RowStyles.Item(4).Height = 0F
        ' and set the size ourselves

        Me.Size = New Drawing.Size(818, 800)

        ' Passing True for formatting lets the binding convert between text and Double.
        ' OnPropertyChanged pushes each edit into the property as it is typed, and the
        ' PropertyChanged event refreshes the box when code sets the property.
        Me.tb_SafetyCarFuelFactor.DataBindings.Add("Text", Me, NameOf(SafetyCarFuelConsumptionRatio), True, DataSourceUpdateMode.OnPropertyChanged)

    End Sub

    Private Sub HandleStintLengthParameterCollectionChanged(sender As Object, e As CarCategoryValueChangedEventArgs(Of Integer))
        RaiseManualStrategyParametersChangedEvent()
    End Sub

    Private Sub HandleRefuelRateParameterCollectionChanged(sender As Object, e As CarCategoryValueChangedEventArgs(Of Double))
        RaiseManualStrategyParametersChangedEvent()
    End Sub

    ''' <summary>
    ''' Public so callers can force a resend. Each call builds a fresh snapshot from the controls'
    ''' LastSentContainer objects, the ratio field, PitLaneTime and the tyre and driver change time
    ''' from UserOptions, read at this moment. A later option change therefore reaches subscribers
    ''' only on the next raise.
    ''' </summary>
    Public Sub RaiseManualStrategyParametersChangedEvent()

        RaiseEvent ManualStrategyParametersChanged(Me, New ManualStrategyParametersChangedEventArgs(
            mySafetyCarFuelConsumptionRatio,
            Me.StintLengthManualParameterEntryControl1.LastSentContainer,
            Me.RefuelRateManualParameterEntryControl1.LastSentContainer,
            Me.AverageLapTimeManualParameterEntryControl1.LastSentContainer,
            Me.LapTimeDegradationManualParameterEntryControl1.LastSentContainer,
            Me.TrackProjectItem.PitLaneTime,
            UserOptions.GetInstance().TimeForTyreAndDriverChange
        ))

    End Sub

    Public Event ManualStrategyParametersChanged As EventHandler(Of ManualStrategyParametersChangedEventArgs)


End Class

''' <summary>
''' Carries one snapshot of all manual strategy inputs. The constructor's argument order differs
''' from the property order, with pit lane time passed sixth.
''' </summary>
Public Class ManualStrategyParametersChangedEventArgs : Inherits EventArgs

    Public Property PitLaneTime As Double
    Public Property SafetyCarFuelConsumptionRatio As Double
    Public Property StintLengths As StrategyParameterContainer(Of Integer)
    Public Property RefuelRates As StrategyParameterContainer(Of Double)
    Public Property AverageLapTimes As StrategyParameterContainer(Of Double)
    Public Property LapTimeDegradation As StrategyParameterContainer(Of Double)
    Public Property TimeForDriverAndTyreChange As Double

    Public Sub New(
        aSafetyCarFuelConsumptionRatio As Double,
        aStintLengths As StrategyParameterContainer(Of Integer),
        aRefuelRates As StrategyParameterContainer(Of Double),
        anAverageLapTimes As StrategyParameterContainer(Of Double),
        aLapTimeDegradation As StrategyParameterContainer(Of Double),
        aPitLaneTime As Double,
        aTimeForDriverAndTyreChange As Double
    )
        Me.SafetyCarFuelConsumptionRatio = aSafetyCarFuelConsumptionRatio
        Me.StintLengths = aStintLengths
        Me.RefuelRates = aRefuelRates
        Me.AverageLapTimes = anAverageLapTimes
        Me.LapTimeDegradation = aLapTimeDegradation
        Me.PitLaneTime = aPitLaneTime
        Me.TimeForDriverAndTyreChange = aTimeForDriverAndTyreChange
    End Sub

End Class
