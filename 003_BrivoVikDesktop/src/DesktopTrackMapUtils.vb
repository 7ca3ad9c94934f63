' Declares the drawing contracts and size constants for a circular track map drawn with GDI+. One
' renderer draws the track outline, another places labels by returning a drawing point for each
' string key, and a third draws live and ghost cars together. The Module shares the padding
' factors and pixel sizes these renderers use.
Imports System.Drawing.Drawing2D
Imports BeldeVel.StrategySimulation
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Desktop.WPF.Utils.TrackMap
Imports BrivoVik.StrategySimulation.Definitions.eNormalSpeedIndication

Public Interface ICircleTrackRenderer
    Function RenderTrack(graphics As Graphics, geometry As CircleGeometry, penColor As Color, brush As Brush, trackWidth As Double) As Boolean
End Interface

Public Interface ICircleTrackMapLabelResolver
    ''' <summary>
    ''' Callers get one PointF for each string key. The method receives the Graphics surface, the
    ''' car list, the direction of travel and the font size, so where a label lands can depend on
    ''' all of them.
    ''' </summary>
    Function GetAllLabels(aGraphics As Graphics, cars As List(Of CircleTrackMapCar), geometry As CircleGeometry, isClockwise As Boolean, fontSize As Double) As Dictionary(Of String, PointF)
End Interface

Public Interface ICircleTrackMapCarRendered
    ''' <summary>
    ''' Live cars and ghost cars arrive as separate lists in one call with a shared rendering
    ''' context, and the method returns a CircleTrackMapCar list.
    ''' </summary>
    Function RenderAllCars(graphics As Graphics, geometry As CircleGeometry, cars As List(Of CircleTrackMapCar), ghostCars As List(Of CircleTrackMapCar), context As CarRenderingContext) As List(Of CircleTrackMapCar)
End Interface

Module TrackMapConstants
''' <summary>
''' Both padding values are fractional factors, and the pit factor of 0.65 is smaller than the track
''' factor of 0.75.
''' </summary>
Public Const TRACK_CIRCLE_PADDING_FACTOR As Double = 0.75
Public Const PIT_CIRCLE_PADDING_FACTOR As Double = 0.65

Public Const TRACK_WIDTH As Integer = 8
Public Const HALF_TRACK_WIDTH As Integer = 12

Public Const DEFAULT_FONT_SIZE As Integer = 10
Public Const DEFAULT_CAR_MARKER_SIZE As Integer = 6
Public Const CIRCLE_TRACK_MAP_CAR_PEN_WIDTH As Integer = 6
End Module
