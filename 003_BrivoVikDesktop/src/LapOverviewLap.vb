' Represents one lap as a drawable element in the lap overview and paints either its formatted lap
' time or an IN/OUT label in its rectangle. GetDrawingColour chooses the fill from the options in
' a fixed priority, and reads BestLapTime from the stint container or the all-laps container for
' the heat maps. The formatted text lives in a StringDrawerCache. SetLapTimeString refills that
' cache when the time unit or the user options change, and HandleAdditionalDrawing writes it.
' BestType can only be raised through its setter and only lowered through DegradeBestToMaxLevel.
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.StringDrawing
Imports BrivoVik.WinFormsControls.SessionOverview
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Helpers
Imports BeldeVel.ProjectFramework.Definitions.UIUpdate
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers

''' <summary>
''' Display a lap including the lap time
''' </summary>

Public Class LapOverviewLap
    Inherits BaseItems.BaseOverviewElement(Of Guid, LapOverviewOptions)

#Region "Private Definitions"

    ''' <summary>
    ''' A rank that callers move in one direction at a time: the BestType setter only raises it and
    ''' DegradeBestToMaxLevel only lowers it.
    ''' </summary>
    Private myBestType As eBestType = eBestType.None
    Private myLapNumber As Integer
    Private myIsInLap As Boolean
    Private myIsOutLap As Boolean
    Private myLapTime As Double
    Private myLapTimeInSeconds As Boolean = True
    ''' <summary>
    ''' Holds the text drawn in the element: the formatted lap time, except that in and out laps
    ''' overwrite it with their label on each draw.
    ''' </summary>
    Private myLapTimeCache As New StringDrawerCache
    ''' <summary>
    ''' Supplies BestLapTime for the by-stint heat map; the next field does the same for the overall
    ''' heat map.
    ''' </summary>
    Private myStintContainer As LapOverviewStint
    Private myAllLapsContainer As LapOverviewStint
    Private myDriverID As String

#End Region

#Region "Properties"

    Public ReadOnly Property LapNumber As Integer
        Get
            Return myLapNumber
        End Get
    End Property

    Public ReadOnly Property IsInLap As Boolean
        Get
            Return myIsInLap
        End Get
    End Property

    Public ReadOnly Property IsOutLap As Boolean
        Get
            Return myIsOutLap
        End Get
    End Property

    Public Property BestType As eBestType
        Get
            Return myBestType
        End Get
        Set(ByVal Value As eBestType)
            ' Only upgrades: a lower or equal rank is ignored, so setting None over a stored rank
            ' leaves that rank unchanged.
            If Value > myBestType Then
                myBestType = Value
            End If
        End Set
    End Property

    Public ReadOnly Property DriverID As String
        Get
            Return myDriverID
        End Get
    End Property

    Public Property DriverReportName As String

    Public Property StintID As Guid = Guid.Empty

    Public Property LapTimeInSeconds As Boolean
        Get
            Return myLapTimeInSeconds
        End Get
        Set(ByVal value As Boolean)
            ' Reformats the cached text only when the unit really changes.
            If myLapTimeInSeconds <> value Then
                myLapTimeInSeconds = value
                SetLapTimeString()
            End If
        End Set
    End Property

    Public ReadOnly Property LapTime As Double
        Get
            Return myLapTime
        End Get
    End Property

#End Region

    Public Sub New(ByVal aLapID As Guid, ByVal aCarColour As Color, ByVal aLapNumber As Integer, ByVal anIsInLap As Boolean, ByVal anIsOutLap As Boolean, ByVal aLapTime As Double, ByVal aLapTimeInSeconds As Boolean, ByVal aDriverID As String, ByVal aStintID As Guid, ByVal aStintContainer As LapOverviewStint, ByVal anAllLapsContainer As LapOverviewStint, ByVal anOptions As LapOverviewOptions, ByVal aDriverReportName As String, lapDistance As Double)
        MyBase.New(aLapID, anOptions, lapDistance)

        Me.DrawingColour = aCarColour
        myLapNumber = aLapNumber

        myIsInLap = anIsInLap
        myIsOutLap = anIsOutLap
        ' Zero-based start with a span of one, so lap 5 occupies slot 4 only.
        StartingLap = myLapNumber - 1
        NumberOfLaps = 1

        myLapTime = aLapTime
        myLapTimeInSeconds = aLapTimeInSeconds

        myDriverID = aDriverID
        DriverReportName = aDriverReportName
        StintID = aStintID

        myStintContainer = aStintContainer
        myAllLapsContainer = anAllLapsContainer

        ' Must run after the time and unit fields are assigned, because it formats from them.
        SetLapTimeString()
    End Sub

    ''' <summary>
    ''' In and out laps are handled first, then the by-stint heat map, the overall heat map,
    ''' individual best colouring and the per-type best colours. A branch that returns nothing falls
    ''' through to the car colour, then to white on a black background, then to black.
    ''' </summary>
    Public Overrides Function GetDrawingColour(ByVal anOptions As LapOverviewOptions) As Color
        ' ColourInOutLaps paints in laps red and out laps blue; otherwise they are white or black,
        ' and ShowCarColours never applies to them.
        If IsInLap Then
            If anOptions.ColourInOutLaps Then
                Return Color.Red
            ElseIf anOptions.BlackBackground Then
                Return Color.White
            End If

            Return Color.Black

        ElseIf IsOutLap Then
            If anOptions.ColourInOutLaps Then
                Return Color.Blue
            ElseIf anOptions.BlackBackground Then
                Return Color.White
            End If

            Return Color.Black

        ElseIf anOptions.HeatMapLapsByStint Then
            ' Heat maps always return here and never fall through: the colour comes from this
            ' lap's time against the stint's best time, with LowerThresholdForHeatMap as the third
            ' argument.
            Return GetColourForDelta(myLapTime, myStintContainer.BestLapTime, anOptions.LowerThresholdForHeatMap)
        ElseIf anOptions.HeatMapLapsOverall Then
            Return GetColourForDelta(myLapTime, myAllLapsContainer.BestLapTime, anOptions.LowerThresholdForHeatMap)

        ElseIf anOptions.IndividualBestLapColouring Then
            ' Any rank above None gets the single stint colour; a lap with None falls through to
            ' the default colours.
            If myBestType > eBestType.None Then
                Return WinFormsControlsUserOptions.BestTimeForStintColour
            End If

        Else
            Dim aBestTypeColour As Color = Color.Empty

            Select Case myBestType
                Case eBestType.BestLapOverall
                    aBestTypeColour = WinFormsControlsUserOptions.BestTimeOverallColour

                Case eBestType.BestLapInClass
                    aBestTypeColour = WinFormsControlsUserOptions.BestTimeInClassColour

                Case eBestType.BestLapForCar
                    aBestTypeColour = WinFormsControlsUserOptions.BestTimeForCarColour

                Case eBestType.BestLapForDriver
                    aBestTypeColour = WinFormsControlsUserOptions.BestTimeForDriverColour

                Case eBestType.BestLapForStint
                    aBestTypeColour = WinFormsControlsUserOptions.BestTimeForStintColour

            End Select

            ' A best-type colour left Empty or Transparent means no highlight, so that lap uses
            ' the default colours below.
            If (aBestTypeColour <> Color.Empty) AndAlso (aBestTypeColour <> Color.Transparent) Then
                Return aBestTypeColour
            End If

        End If

        If anOptions.ShowCarColours Then
            Return Me.DrawingColour
        ElseIf anOptions.BlackBackground Then
            Return Color.White
        End If

        Return Color.Black
    End Function

    Protected Overrides Sub HandleAdditionalDrawing(ByVal g As Graphics, ByVal aTextColour As Color, ByVal anOptions As LapOverviewOptions)
        ' One-pixel vertical separators are drawn at both edges only when car colours are off; the
        ' pen is black on a black background and white otherwise.
        If anOptions.ShowCarColours = False Then
            Using linePen As New Pen(CType(IIf(anOptions.BlackBackground, Color.Black, Color.White), Color), 1)
                g.DrawLine(linePen, Me.LeftMostCoordinate, Me.TopMostCoordinate, Me.LeftMostCoordinate, Me.TopMostCoordinate + anOptions.HeightForRow)
                g.DrawLine(linePen, Me.RightMostCoordinate, Me.TopMostCoordinate, Me.RightMostCoordinate, Me.TopMostCoordinate + anOptions.HeightForRow)
            End Using
        End If

        Dim stintHeight As Double = anOptions.HeightForRow

        ' In/out labels replace the cached time. A lap flagged both ways shows OUT/IN with no
        ' driver, and a single flag appends the driver short name, giving for example IN/CDEFG.
        If myIsInLap OrElse myIsOutLap Then
            If myIsInLap AndAlso myIsOutLap Then
                myLapTimeCache.StringValue = "OUT/IN"
                StringWritingFunctions.WriteStringToStint(Me.Width, myLapTimeCache, stintHeight, g, Me.LeftMostCoordinate, Me.TopMostCoordinate, aTextColour, 10, HorizontalAlignment.Center, FontStyle.Bold)
            ElseIf myIsInLap Then
                Dim text = "IN"
                Dim aDriverShortName = DriverShortName()
                If Not String.IsNullOrEmpty(aDriverShortName) Then
                    text &= "/" & aDriverShortName
                End If

                myLapTimeCache.StringValue = text
                StringWritingFunctions.WriteStringToStint(Me.Width, myLapTimeCache, stintHeight, g, Me.LeftMostCoordinate, Me.TopMostCoordinate, aTextColour, 10, HorizontalAlignment.Center, FontStyle.Bold)
            ElseIf myIsOutLap Then
                Dim text = "OUT"
                Dim aDriverShortName = DriverShortName()
                If Not String.IsNullOrEmpty(aDriverShortName) Then
                    text &= "/" & aDriverShortName
                End If

                myLapTimeCache.StringValue = text
                StringWritingFunctions.WriteStringToStint(Me.Width, myLapTimeCache, stintHeight, g, Me.LeftMostCoordinate, Me.TopMostCoordinate, aTextColour, 10, HorizontalAlignment.Center, FontStyle.Bold)
            End If
        Else
            ' Normal laps draw the cached time, which is empty when the time is zero or invalid.
            StringWritingFunctions.WriteStringToStint(Me.Width, myLapTimeCache, stintHeight, g, Me.LeftMostCoordinate, Me.TopMostCoordinate, aTextColour, 10, HorizontalAlignment.Center, FontStyle.Bold)
        End If

    End Sub

    ''' <summary>
    ''' Uses the driver ID when the report name is empty. It keeps the last space-separated word,
    ''' truncates it to five characters and uppercases it, so "ab cdefgh" gives "CDEFG". A trailing
    ''' space leaves the last word empty, so the label gets no suffix.
    ''' </summary>
    Private Function DriverShortName() As String
        Dim result = DriverReportName
        If String.IsNullOrEmpty(result) Then
            result = myDriverID
        End If

        If result.Contains(" ") Then
            Dim aSplit = result.Split(" "c)
            result = aSplit(aSplit.Count - 1)
        End If

        If Not String.IsNullOrEmpty(result) Then
            result = result.Substring(0, Math.Min(5, result.Length)).ToUpper
        End If

        Return result
    End Function

    Private Sub SetLapTimeString()
        ' Speed mode wins over the unit choice and converts the time with TrackLength and
        ' _unitScheme. In seconds, 83.4567 shows as "83.457" because "0.000" rounds. A zero,
        ' negative or invalid time gives empty text.
        If myLapTime.IsValid AndAlso myLapTime > 0 Then
            If _lapTimeAsSpeed Then
                myLapTimeCache.StringValue = CalculationHelpers.ConvertTimeToSpeed(myLapTime, TrackLength, _unitScheme).ToString("0.000")
            ElseIf myLapTimeInSeconds Then
                myLapTimeCache.StringValue = myLapTime.ToString("0.000")
            Else
                myLapTimeCache.StringValue = LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(myLapTime)
            End If
        Else
            myLapTimeCache.StringValue = ""
        End If
    End Sub

    Public Overrides Sub HandleUserOptionsUIUpdateMessage(ByVal userOptionsMessage As BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.UserOptionsUIUpdateMessage)
        ' Reformats after any user options message; for in/out laps this puts the time back into
        ' the cache until the next draw restores the label.
        SetLapTimeString()
    End Sub

    Protected Overrides Sub HandleElementWidthChanged()
        MyBase.HandleElementWidthChanged()
        ' The cached text layout depends on the element width, so it is flagged for recalculation
        ' after the base class has handled the change.
        myLapTimeCache.RecalculationRequired = True
    End Sub

    ''' <summary>
    ''' Caps the rank: a stored value above aNewBestType is replaced by it, and a value at or below
    ''' it is kept.
    ''' </summary>
    Public Sub DegradeBestToMaxLevel(ByVal aNewBestType As eBestType)
        If myBestType > aNewBestType Then
            myBestType = aNewBestType
        End If
    End Sub

    ''' <summary>
    ''' Lap elements ignore this resize request.
    ''' </summary>
    Public Overrides Sub SetNewResizedWidth(ByVal aWidth As Double)
        ' Nothing to do
    End Sub

End Class
