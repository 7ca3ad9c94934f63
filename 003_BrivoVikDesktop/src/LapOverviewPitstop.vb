' Represents a pit stop as a drawable element between an in lap and an out lap, keyed by its pit
' stop index, and draws the stop duration centred in its rectangle. SetLapTimeString formats the
' duration into a StringDrawerCache whenever the time or its unit changes, and
' HandleAdditionalDrawing writes that cached text. Its colour depends only on the background
' option.
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.SessionOverview.BaseItems
Imports BrivoVik.WinFormsControls.StringDrawing
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers

''' <summary>
''' Display a pit stop between two laps. Usually ignored but can be shown for easy visual detection of
''' pitstops
''' </summary>

Public Class LapOverviewPitstop
    Inherits BaseOverviewElement(Of Integer, LapOverviewOptions)

#Region "Private Definitions"

    Private myInLapNumber As Integer
    Private myOutLapNumber As Integer
    Private myPitStopTime As Double
    Private myPitStopTimeInSeconds As Boolean = True
    Private myPitStopTimeCache As New StringDrawerCache

#End Region

#Region "Properties"

    Public Property PitStopTime As Double
        Get
            Return myPitStopTime
        End Get
        Set(ByVal value As Double)
            ' Reformats the cached text only on a real change.
            If myPitStopTime <> value Then
                myPitStopTime = value
                SetLapTimeString()
            End If
        End Set
    End Property

    Public Property PitStopTimeInSeconds As Boolean
        Get
            Return myPitStopTimeInSeconds
        End Get
        Set(ByVal value As Boolean)
            If myPitStopTimeInSeconds <> value Then
                myPitStopTimeInSeconds = value
                SetLapTimeString()
            End If
        End Set
    End Property

    Public Property InLapNumber As Integer
        Get
            Return myInLapNumber
        End Get
        Set(ByVal Value As Integer)
            myInLapNumber = Value
        End Set
    End Property

    Public Property OutLapNumber As Integer
        Get
            Return myOutLapNumber
        End Get
        Set(ByVal Value As Integer)
            myOutLapNumber = Value
        End Set
    End Property

#End Region

    Public Sub New(ByVal aPitStopIndex As Integer, ByVal anInLapNumber As Integer, ByVal anOutLapNumber As Integer, ByVal aPitStopTime As Double, ByVal anOptions As BaseOverviewOptions)
        ' CType throws InvalidCastException unless the options are a LapOverviewOptions; the third
        ' base argument is fixed at 1.
        MyBase.New(aPitStopIndex, CType(anOptions, LapOverviewOptions), 1)

        Me.DrawingColour = Color.Black

        myInLapNumber = anInLapNumber
        myOutLapNumber = anOutLapNumber
        ' Goes through the property, but a time of 0 equals the field's default, so the setter
        ' skips formatting; the explicit call below covers that case.
        Me.PitStopTime = aPitStopTime

        SetLapTimeString()
    End Sub

    Public Overrides Function GetDrawingColour(ByVal anOptions As LapOverviewOptions) As Color
        ' Black on a black background and white otherwise; the pit stop data plays no part.
        If anOptions.BlackBackground Then
            Return Color.Black
        Else
            Return Color.White
        End If
    End Function

    ''' <summary>
    ''' Uses the same rules as laps: 24.5 seconds shows as "24.500", and a zero or invalid time
    ''' gives empty text, so nothing is written.
    ''' </summary>
    Private Sub SetLapTimeString()
        If PitStopTime.IsValid AndAlso PitStopTime > 0 Then
            If myPitStopTimeInSeconds Then
                myPitStopTimeCache.StringValue = PitStopTime.ToString("0.000")
            Else
                myPitStopTimeCache.StringValue = LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(PitStopTime)
            End If
        Else
            myPitStopTimeCache.StringValue = ""
        End If
    End Sub

    Protected Overrides Sub HandleAdditionalDrawing(ByVal g As Graphics, ByVal aTextColour As Color, ByVal anOptions As LapOverviewOptions)
        Dim stintHeight As Double = anOptions.HeightForRow

        ' Bold size-10 text centred over the element's width and the configured row height.
        StringWritingFunctions.WriteStringToStint(Me.Width, myPitStopTimeCache, stintHeight, g, Me.LeftMostCoordinate, Me.TopMostCoordinate, aTextColour, 10, HorizontalAlignment.Center, FontStyle.Bold)
    End Sub

    ''' <summary>
    ''' Pit stop elements ignore this resize request.
    ''' </summary>
    Public Overrides Sub SetNewResizedWidth(ByVal aWidth As Double)
        ' Nothing to do
    End Sub

End Class
