' Holds one yellow-flag or neutralisation period as a scoreboard row: start, end and length times,
' time-of-day versions of the start and end, start and end laps, location, and the kind of period.
' Plain setters and UpdateYellowType raise NotifyColumnChangedEvent with the column's name only
' when the value actually changes. The TimeDataType columns are objects that are updated through
' their own members. The row is identified by ID and ordered secondarily by the text of
' YellowStartTime.
Imports System.ComponentModel
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.Core.Definitions.Enums

Public Class YellowFlagDataContainer
    Implements INotifyColumnChanged, IIdentifiableDataContainer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Browsable(False) keeps ID and the Original values out of property grids. ID is the row
    ''' identity returned by ItemID and stays unchanged unless a caller assigns a new Guid.
    ''' </summary>
    <Browsable(False)> Public Property ID As New Guid

    Public Property YellowStartTime As New TimeDataType("YellowStartTime", True, True, True)

    Public Property YellowEndTime As New TimeDataType("YellowEndTime", True, True, True)

    Public Property YellowLength As New TimeDataType("YellowLength", True, True, True)

    ''' <summary>
    ''' Time-of-day columns with display names set through DisplayName. They are built through an
    ''' initializer container that sets IsTimeOfDay and IsTruncated instead of passing positional
    ''' flags.
    ''' </summary>
    <DisplayName("Start Time Of Day")> Public Property YellowStartTimeOfDay As New TimeDataType("YellowStartTimeOfDay", New TimeDataTypeInitializationContainer() With {.IsTimeOfDay = True, .IsTruncated = True})

    <DisplayName("End Time Of Day")> Public Property YellowEndTimeOfDay As New TimeDataType("YellowEndTimeOfDay", New TimeDataTypeInitializationContainer() With {.IsTimeOfDay = True, .IsTruncated = True})

    ''' <summary>
    ''' Starts at Double.MinValue until a caller stores a value.
    ''' </summary>
    <Browsable(False)> Public Property OriginalYellowStartTimeOfDay As Double = Double.MinValue

    <Browsable(False)> Public Property OriginalYellowEndTimeOfDay As Double = Double.MinValue

    <Description("hidden")> Public Property ExtraTimeLength As New TimeDataType("ExtraTimeLength", True, True, False)

    ''' <summary>
    ''' The Integer default makes the starting lap 0, and the setter raises the change event only
    ''' when the value differs.
    ''' </summary>
    Private _startLap As Integer = Nothing
    <DisplayName("Start Lap")> Public Property StartLap As Integer
        Get
            Return _startLap
        End Get
        Set(value As Integer)
            If _startLap <> value Then
                _startLap = value
                RaiseNotifyColumnChangedEvent("StartLap")
            End If
        End Set
    End Property

    Private _endLap As Integer = Nothing
    <DisplayName("End Lap")> Public Property EndLap As Integer
        Get
            Return _endLap
        End Get
        Set(value As Integer)
            If _endLap <> value Then
                _endLap = value
                RaiseNotifyColumnChangedEvent("EndLap")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts empty, so Location is not Nothing unless a caller assigns Nothing.
    ''' </summary>
    Private _location As String = ""

    Public Property Location As String
        Get
            Return _location
        End Get
        Set(value As String)
            If _location IsNot value Then
                _location = value
                RaiseNotifyColumnChangedEvent("Location")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Computed from myTrackStatus, so it has no setter and its change is announced by
    ''' UpdateYellowType. Any status not listed here, including NOT_DEFINED, gives an empty label;
    ''' for example, eTrackStatus.FCY gives "Full Course Yellow".
    ''' </summary>
    Public ReadOnly Property YellowType As String
        Get
            Select Case myTrackStatus
                Case eTrackStatus.SAFETYCAR
                    Return "Safety Car"
                Case eTrackStatus.VIRTUALSAFETYCAR
                    Return "Virtual Safety Car"
                Case eTrackStatus.SLOWZONE
                    Return "Slow Zone"
                Case eTrackStatus.CODE120
                    Return "Code 120"
                Case eTrackStatus.CODE60
                    Return "Code 60"
                Case eTrackStatus.LOCALYELLOW
                    Return "Local Yellow"
                Case eTrackStatus.PREPAREFORFCY
                    Return "Prepare For FCY"
                Case eTrackStatus.FCY
                    Return "Full Course Yellow"
                Case eTrackStatus.RED
                    Return "Red"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Private myTrackStatus As eTrackStatus = eTrackStatus.NOT_DEFINED

    ''' <summary>
    ''' The only way to change the kind of period. Because YellowType is raised only when the status
    ''' differs, repeated updates with the same status raise no event.
    ''' </summary>
    Public Sub UpdateYellowType(aTrackStatus As eTrackStatus)
        If myTrackStatus <> aTrackStatus Then
            myTrackStatus = aTrackStatus
            RaiseNotifyColumnChangedEvent("YellowType")
        End If
    End Sub

    Public ReadOnly Property ItemID As String Implements IIdentifiableDataContainer.ItemID
        Get
            Return Me.ID.ToString()
        End Get
    End Property

    Public ReadOnly Property SecondarySortID As String Implements IIdentifiableDataContainer.SecondarySortID
        Get
            Return Me.YellowStartTime.ToString()
        End Get
    End Property

    Public Event NotifyColumnChangedEvent(ByVal aName As String) Implements INotifyColumnChanged.NotifyColumnChangedEvent

    Public Sub RaiseNotifyColumnChangedEvent(ByVal aName As String) Implements INotifyColumnChanged.RaiseNotifyColumnChangedEvent
        RaiseEvent NotifyColumnChangedEvent(aName)
    End Sub
End Class
