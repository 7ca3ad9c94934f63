' Restores this track map control's saved settings from XML, and handles the buttons for resetting
' the track appearance and entering extra cars. LoadFromXML lets the base control read its own
' settings first, then matches each child element by name to a property or backing field. Numbers
' are parsed with the invariant culture and enums with TryParse. The extra-cars toggle shows a
' text box; closing it, by button or Enter, splits the typed list, stores it in myExtraCars,
' updates the class highlighting and repaints.
Imports BrivoVik.Core
Imports BrivoVik.Core.BaseTrack
Imports BrivoVik.WinFormsControls.TrackMaps
Imports System.Drawing.Drawing2D
Imports System.Globalization


Partial Public Class FullTrackMap2
    Inherits BaseTrackMap.BaseTrackMapControl
    Implements IReportJsonChartProvider

#Region "Local properties"

#End Region

    ''' <summary>
    ''' Children are read in document order, so if an element name appears twice, the later one
    ''' wins; element names not listed below are ignored.
    ''' </summary>
    Public Overrides Sub LoadFromXML(ByVal parentXMLElement As System.Xml.XmlElement)
        MyBase.LoadFromXML(parentXMLElement)

        For i As Integer = 0 To parentXMLElement.ChildNodes.Count - 1
            ' Each element has its own Try, so a value that fails to parse or convert is skipped
            ' silently, that setting keeps its current value, and loading continues with the next
            ' element.
            Try
                Dim tNode As String = parentXMLElement.ChildNodes(i).Name
                Select Case tNode
                    Case "RotationAngleDegrees"
                        ' The raw text is assigned through Visual Basic's implicit conversion
                        ' rather than the invariant-culture Double.Parse used for the numeric
                        ' settings below.
                        RotationAngleDegrees = parentXMLElement.ChildNodes(i).InnerText
                    Case "XScale"
                        ' With the invariant culture, a saved "1.5" reads as one and a half
                        ' whatever the user's regional decimal separator is.
                        XScale = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, CultureInfo.InvariantCulture)
                    Case "YScale"
                        YScale = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, CultureInfo.InvariantCulture)
                    Case "ZoomValue"
                        ZoomValue = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, CultureInfo.InvariantCulture)
                    Case "ZoomCenterWorldX"
                        ' The zoom centre is written to its backing fields directly, so any logic
                        ' in a property setter is not run here.
                        myZoomCenterWorldX = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, CultureInfo.InvariantCulture)
                    Case "ZoomCenterWorldY"
                        myZoomCenterWorldY = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, CultureInfo.InvariantCulture)
                    Case "HighlightClassLeaders"
                        ' The text of these settings goes through implicit conversion; text that
                        ' does not convert throws and is swallowed by the Catch.
                        HighlightClassLeaders = parentXMLElement.ChildNodes(i).InnerText
                    Case "HighlightMyClasses"
                        HighlightMyClasses = parentXMLElement.ChildNodes(i).InnerText
                    Case "HighlightClasses"
                        HighlightClasses = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowSectorLabels"
                        ShowSectorLabels = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowCornerLabels"
                        ShowCornerLabels = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowMarshalSectorLabels"
                        ShowMarshalSectorLabels = parentXMLElement.ChildNodes(i).InnerText
                    Case "FocusOnCarRef"
                        FocusOnCarRef = parentXMLElement.ChildNodes(i).InnerText
                    Case "ReferenceCar"
                        ReferenceCar = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowMarshalSectors"
                        ShowMarshalSectors = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowSlowZoneSectorLabels"
                        ShowSlowZoneSectorLabels = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowSlowZoneSectors"
                        ShowSlowZoneSectors = parentXMLElement.ChildNodes(i).InnerText
                    Case "CarScalingValue"
                        CarScalingValue = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, Globalization.CultureInfo.InvariantCulture)
                    Case "RefCarScalingValue"
                        RefCarScalingValue = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, Globalization.CultureInfo.InvariantCulture)
                    Case "ArrowSize"
                        ArrowSize = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, Globalization.CultureInfo.InvariantCulture)
                    Case "CornerScaling"
                        CornerScaling = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, Globalization.CultureInfo.InvariantCulture)
                    Case "SectorLabelSize"
                        SectorLabelSize = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, Globalization.CultureInfo.InvariantCulture)
                    ' The saved element names and the properties differ: "HeatMapReferenceCarNew"
                    ' fills HeatMapReferenceCar, while both "HeatMapReferenceCar" and
                    ' "HeatMapDeltaCar" fill HeatMapDeltaCar, so whichever of those two comes
                    ' later is kept.
                    Case "HeatMapReferenceCarNew"
                        HeatMapReferenceCar = parentXMLElement.ChildNodes(i).InnerText
                    Case "HeatMapReferenceCar"
                        HeatMapDeltaCar = parentXMLElement.ChildNodes(i).InnerText
                    Case "HeatMapDeltaCar"
                        HeatMapDeltaCar = parentXMLElement.ChildNodes(i).InnerText
                    Case "HeatMapModeReference"
                        Dim currEnum As eFullTrackMapHeatMapType = eFullTrackMapHeatMapType.Best
                        ' Enum.TryParse accepts a member name or a numeric string; on failure the
                        ' property is left unchanged, and the Best default in currEnum is never
                        ' assigned.
                        If [Enum].TryParse(Of eFullTrackMapHeatMapType)(parentXMLElement.ChildNodes(i).InnerText, currEnum) Then
                            HeatMapModeReference = currEnum
                        End If
                    Case "HeatMapModeDelta"
                        Dim currEnum As eFullTrackMapHeatMapType = eFullTrackMapHeatMapType.Best
                        If [Enum].TryParse(Of eFullTrackMapHeatMapType)(parentXMLElement.ChildNodes(i).InnerText, currEnum) Then
                            HeatMapModeDelta = currEnum
                        End If
                    Case "ShowHeatMapText"
                        ShowHeatMapText = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowHeatMapValuesAsPercent"
                        ShowHeatMapValuesAsPercent = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowHeatMapValuesOnTrack"
                        ShowHeatMapValuesOnTrack = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowStoppedCarsArrow"
                        ShowStoppedCarsArrow = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowDeployAndRegen"
                        ShowDeployAndRegen = parentXMLElement.ChildNodes(i).InnerText
                    Case "FullTrackMapSectorColourMode"
                        Dim retVal As eFullTrackMapSectorColourMode = eFullTrackMapSectorColourMode.Sectors
                        If [Enum].TryParse(Of eFullTrackMapSectorColourMode)(parentXMLElement.ChildNodes(i).InnerText, retVal) Then
                            Me.FullTrackMapSectorColourMode = retVal
                        End If
                    Case "CarPositionMode"
                        Dim retVal As eFullTrackMapCarPositionMode = eFullTrackMapCarPositionMode.Extrapolated
                        If [Enum].TryParse(Of eFullTrackMapCarPositionMode)(parentXMLElement.ChildNodes(i).InnerText, retVal) Then
                            Me.CarPositionMode = retVal
                        Else
                            Me.CarPositionMode = eFullTrackMapCarPositionMode.Extrapolated
                        End If
                    Case "HighlightLeadersUnderYellow"
                        Me.HighlightLeadersUnderYellow = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowVirtualFinishCar"
                        Me.ShowVirtualFinishCar = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowVirtualCarLapOnDot"
                        Me.ShowVirtualCarLapOnDot = parentXMLElement.ChildNodes(i).InnerText
                    Case "ShowVirtualCarLapTopLeft"
                        Me.ShowVirtualCarLapTopLeft = parentXMLElement.ChildNodes(i).InnerText
                    Case "VirtualCarAverageLapTime"
                        Me.VirtualCarAverageLapTime = Double.Parse(parentXMLElement.ChildNodes(i).InnerText, CultureInfo.InvariantCulture)
                End Select
            Catch ex As Exception

            End Try
        Next
    End Sub

    Public Overrides ReadOnly Property WorksheetIcon As Drawing.Icon
        Get
            Return My.Resources.FullTrackMap
        End Get
    End Property

    ''' <summary>
    ''' Puts rotation and both axis scales back to neutral, then pulls the new values into the
    ''' sliders.
    ''' </summary>
    Private Sub btn_ResetTrackAppearance_Click(sender As Object, e As EventArgs) Handles btn_ResetTrackAppearance.Click
        ' These are the backing fields: rotation 0 radians, and both log-scale values 1.0.
        myRotationAngleRadians = 0.0
        myXScaleLog = 1.0
        myYScaleLog = 1.0

        ' Because the fields were changed without going through the bindings, ReadValue copies the
        ' bound value back into each slider; the Count check skips sliders that have no binding.
        If Me.sli_TrackRotation.DataBindings.Count > 0 Then
            Me.sli_TrackRotation.DataBindings(0).ReadValue()
        End If
        If Me.sli_XScale.DataBindings.Count > 0 Then
            Me.sli_XScale.DataBindings(0).ReadValue()
        End If
        If Me.sli_YScale.DataBindings.Count > 0 Then
            Me.sli_YScale.DataBindings(0).ReadValue()
        End If

        ' Called with True after the fields and sliders are updated, so the map is laid out again
        ' with the reset values.
        Me.HandleResize(True)
    End Sub

    ''' <summary>
    ''' Works as a toggle: while the text box is open, a click commits the list; otherwise the box
    ''' opens with its text selected and focused, the label is hidden, and the button shows "-".
    ''' </summary>
    Private Sub btn_ShowExtra_Click(sender As Object, e As EventArgs) Handles btn_ShowExtra.Click
        If Me.tb_ShowExtra.Visible Then
            CloseExtraCars()
            Exit Sub
        End If
        Me.tb_ShowExtra.Visible = True
        Me.tb_ShowExtra.SelectAll()
        Me.ActiveControl = Me.tb_ShowExtra
        Me.lbl_ShowExtra.Visible = False
        Me.btn_ShowExtra.Text = "-"
    End Sub

    Private Sub CloseExtraCars()

        ' Semicolons and commas both separate cars, and each entry is trimmed. Empty text still
        ' yields one empty entry, and "1; ,2" yields "1", "" and "2".
        Dim tSplit() As String = Me.tb_ShowExtra.Text.Split(New Char() {";"c, ","c})
        Dim carList() As String = tSplit.Select(Function(c) c.Trim).ToArray

        ' UpdateExtraCars joins the entries back with ", ", so both the label and the box show the
        ' normalised list.
        UpdateExtraCars(carList)

        Me.tb_ShowExtra.Visible = False
        Me.lbl_ShowExtra.Visible = True
        Me.btn_ShowExtra.Text = "+"
    End Sub


    ''' <summary>
    ''' Enter commits the list the same way as the toggle button.
    ''' </summary>
    Private Sub tb_ShowExtra_KeyDown(sender As Object, e As KeyEventArgs) Handles tb_ShowExtra.KeyDown
        If e.KeyCode = Keys.Enter Then
            CloseExtraCars()
        End If
    End Sub

    Private Sub UpdateExtraCars(ByVal extraCars() As String)
        ' Count is the LINQ extension here. The empty branch runs only for Nothing or a
        ' zero-length array, which CloseExtraCars never passes, because Split always returns at
        ' least one element.
        If extraCars IsNot Nothing AndAlso extraCars.Count > 0 Then
            Me.lbl_ShowExtra.Text = String.Join(", ", extraCars)
            Me.tb_ShowExtra.Text = String.Join(", ", extraCars)
        Else
            Me.lbl_ShowExtra.Text = ""
            Me.tb_ShowExtra.Text = ""
        End If
        ' The array itself is stored, and UpdateClassHighlight runs only after this assignment, so
        ' it sees the new list.
        myExtraCars = extraCars
        Me.UpdateClassHighlight()

        ' Refresh invalidates the control and repaints it at once.
        Me.Refresh()
    End Sub


End Class
