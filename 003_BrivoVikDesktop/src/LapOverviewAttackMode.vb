' Holds one attack-mode period as an overview element, together with a display string of its
' duration kept in a StringDrawerCache. Changing AttackModeTime or AttackModeTimeInSeconds
' rebuilds that string through SetLapTimeString. The constructor sets the element's vertical
' placement with the arguments 0 and 0.2. LapOverviewCar creates these elements and sets their
' start and end times.
Imports System.Drawing
Imports BrivoVik.WinFormsControls.SessionOverview.BaseItems
Imports BrivoVik.WinFormsControls.StringDrawing
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers

Public Class LapOverviewAttackMode
  Inherits BaseOverviewElement(Of Integer, LapOverviewOptions)

  Public Property AttackModeTime As Double
    Get
      Return myAttackModeTime
    End Get
    Set
      ' The string is rebuilt only when the value actually changes, so assigning the same time
      ' again costs nothing.
      If Not myAttackModeTime = Value Then
        myAttackModeTime = Value
        SetLapTimeString()
      End If
    End Set
  End Property

  Private myAttackModeTime As Double

  Public Property AttackModeTimeInSeconds As Boolean
    Get
      Return myAttackModeTimeInSeconds
    End Get
    Set
      If myAttackModeTimeInSeconds <> Value Then
        myAttackModeTimeInSeconds = Value
        SetLapTimeString()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Defaults to True, so a new element shows plain seconds with three decimals, e.g. 240 becomes
  ''' "240.000".
  ''' </summary>
  Private myAttackModeTimeInSeconds As Boolean = True
  Private myAttackModeTimeCache As New StringDrawerCache()

  Public Sub New(ByVal anAttackModeIndex As Integer, ByVal anAttackModeTime As Double, ByVal anOptions As BaseOverviewOptions)
    MyBase.New(anAttackModeIndex, anOptions, 1)
    DrawingColour = Color.Black
    AttackModeTime = anAttackModeTime
    SetLapTimeString()
    BaseOverviewElementType = New BaseOverviewElementVerticalPlacement(0, 0.2)
  End Sub

  ''' <summary>
  ''' Returns green for every options value, whatever DrawingColour was set to in the constructor.
  ''' </summary>
  Public Overrides Function GetDrawingColour(anOptions As LapOverviewOptions) As Color
    GetDrawingColour = Color.Green
  End Function

  Private Sub SetLapTimeString()
    ' A time that fails IsValid, or is zero or negative, leaves the cached string empty, so no
    ' duration text is held for it.
    If AttackModeTime.IsValid AndAlso AttackModeTime > 0 Then
      If myAttackModeTimeInSeconds Then
        myAttackModeTimeCache.StringValue = AttackModeTime.ToString("0.000")
      Else
        ' Otherwise the seconds value is formatted by LapTimeStrings' truncated time format.
        myAttackModeTimeCache.StringValue = LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(AttackModeTime)
      End If
    Else
      myAttackModeTimeCache.StringValue = ""
    End If
  End Sub

  Protected Overrides Sub HandleAdditionalDrawing(ByVal g As System.Drawing.Graphics, ByVal aTextColour As System.Drawing.Color, ByVal anOptions As LapOverviewOptions)
    Dim aMonitorHeight As Double = anOptions.HeightForRow
  End Sub

  Public Overrides Sub SetNewResizedWidth(ByVal aWidth As Double)
    'Does nothing
  End Sub

End Class
