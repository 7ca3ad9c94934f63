Imports BeldeVel.Core.WinForms.Controls
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums

Public Class TrackTemperaturesDisplay

    Private _numberOfTrackTemps As Integer = -1
    Private _titleLabels As New List(Of LabelWithAutoSizeText)
    Private _temperatureLabels As New List(Of LabelWithAutoSizeText)
    Private _trackTemps As New List(Of Double?)

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        SetupEmptyDisplay()


    End Sub

    Public Sub SetupDisplay(trackTemps As List(Of TrackLineTemperatureItem))
        ' rebuild the display if the incoming track temps is different than our present array
        If _numberOfTrackTemps<>trackTemps.Count Then
            ' Only a change in count triggers a rebuild, so renamed lines with the same count keep
            ' their old titles.
            _numberOfTrackTemps = trackTemps.Count
            _titleLabels.Clear()
            _temperatureLabels.Clear()
            _trackTemps.Clear()

            ' allocate a equal amount of the height to the track temp plus the sum air track label
            Dim equalPercent As Double = 100/(trackTemps.Count+1)

            ' clear out the display
            TableLayoutPanel1.Controls.Clear()
            TableLayoutPanel1.RowStyles.Clear()

            For labelIndex As Integer = 0 To trackTemps.Count-1
                CreateLabels(trackTemps(labelIndex).Name, labelIndex, equalPercent)
                _trackTemps.Add(Nothing)
            Next

            ' add time sum temperature
            CreateLabels("Sum AT", trackTemps.Count, equalPercent)
        End If
    End Sub

    ''' <summary>
    ''' Leaves just the Sum AT row, so _temperatureLabels.Last always exists for UpdateSumAirTrack.
    ''' </summary>
    Public Sub SetupEmptyDisplay()
        _numberOfTrackTemps = 0
        _titleLabels.Clear()
        _temperatureLabels.Clear()
        _trackTemps.Clear()

        ' allocate a equal amount of the height to the track temp plus the sum air track label
        Dim equalPercent As Double = 100

        ' clear out the display
        TableLayoutPanel1.Controls.Clear()
        TableLayoutPanel1.RowStyles.Clear()

        ' add time sum temperature
        CreateLabels("Sum AT", 0, equalPercent)

    End Sub


    ''' <summary>
    ''' Adds one row; both label lists grow together, so list index equals row index.
    ''' </summary>
    Private Sub CreateLabels(title As String, index As Integer, rowHeightPercent As Double)

        ' add a row to hold the labels
        TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.Percent, CSng(rowHeightPercent)))

        ' add the title
        Dim titleLabel As New LabelWithAutoSizeText
        titleLabel.AutoSize = True
        titleLabel.Dock = DockStyle.Fill
        titleLabel.TextAlign = Drawing.ContentAlignment.MiddleCenter
        titleLabel.Text = title
        titleLabel.ReferenceText = "Sum AT"
        _titleLabels.Add(titleLabel)
        TableLayoutPanel1.Controls.Add(titleLabel)
        TableLayoutPanel1.SetRow(titleLabel, index)
        TableLayoutPanel1.SetColumn(titleLabel, 0)

        ' add the temperature - being 100 be just set a dummy temperatue
        Dim temperatureLabel As New LabelWithAutoSizeText
        temperatureLabel.AutoSize = True
        temperatureLabel.Dock = DockStyle.Fill
        temperatureLabel.TextAlign = Drawing.ContentAlignment.MiddleCenter
        temperatureLabel.ReferenceText = "100 °F"
        _temperatureLabels.Add(temperatureLabel)
        TableLayoutPanel1.Controls.Add(temperatureLabel)
        TableLayoutPanel1.SetRow(temperatureLabel, index)
        TableLayoutPanel1.SetColumn(temperatureLabel, 1)
    End Sub


    Public Sub UpdateTrackTemperatures(trackTemps As List(Of TrackLineTemperatureItem))

        ' Labels are matched by position, so the list must be the one last passed to SetupDisplay;
        ' an index equal to the line count would write into the Sum AT label.
        For i As Integer = 0 To trackTemps.Count-1

            If (UserOptions.GetInstance().UnitsScheme=eUnitsScheme.Metric) Then
                _temperatureLabels(i).Text = $"{trackTemps(i).Value.ToString("0.0")} °C"
            Else
                _temperatureLabels(i).Text = $"{WeatherDisplay.GetDegFFromDegC(trackTemps(i).Value).ToString("0.0")} °F"
            End If
        Next

    End Sub

    Public Sub UpdateSumAirTrack(airTemp As Double, trackTemp As Double)

        Dim sum As Double

        If (UserOptions.GetInstance().UnitsScheme=eUnitsScheme.Metric) Then
            sum = airTemp+trackTemp
        Else
            ' In Fahrenheit each reading is converted before adding, so 20 °C and 30 °C give 68 +
            ' 86 = 154 °F, not the 122 °F that converting the 50 °C sum would give.
            sum = WeatherDisplay.GetDegFFromDegC(airTemp)+WeatherDisplay.GetDegFFromDegC(trackTemp)
        End If

        If (UserOptions.GetInstance().UnitsScheme=eUnitsScheme.Metric) Then
            _temperatureLabels.Last.Text = $"{sum.ToString("0.0")} °C"
        Else
            _temperatureLabels.Last.Text = $"{sum.ToString("0.0")} °F"
        End If

    End Sub


End Class
