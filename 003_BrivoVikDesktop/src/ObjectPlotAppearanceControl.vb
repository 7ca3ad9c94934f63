' Shows and edits the line and marker appearance of one plot object. Assigning ClientObject binds
' six editor controls two-way to that object's properties, so edits are written back as soon as a
' control changes. It also watches the object's PropertyChanged notifications. A preview panel
' redraws the chosen marker from the controls' current values whenever the marker style, colour or
' size changes, whether in the controls or on the object. The two Apply buttons edit nothing
' themselves: they raise events carrying the selected marker style or size, and a subscriber
' applies the value to other plots.
Imports System.ComponentModel

Public Class ObjectPlotAppearanceControl
#Region " Private Members "
    ''' <summary>
    ''' Backing store for ClientObject; it should be set only through the property so bindings and
    ''' change watching stay in step with it.
    ''' </summary>
    Private myObject As IObjectPlotAppearance

    ' Events for applying settings to all plots
    Public Delegate Sub ApplyMarkerSizeEventHandler(ByVal sender As Object, ByVal markerSize As Integer)
    Public Delegate Sub ApplyMarkerStyleEventHandler(ByVal sender As Object, ByVal markerStyle As Object)

    ''' <summary>
    ''' Raised only from the Apply button clicks; the style argument is the combo's SelectedItem and
    ''' may be Nothing when no item is selected.
    ''' </summary>
    Public Event ApplyMarkerStyleToAll As ApplyMarkerStyleEventHandler
    Public Event ApplyMarkerSizeToAll As ApplyMarkerSizeEventHandler
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' This routine sets the databindings for the object.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetBindings()
        ' Clear existing bindings
        cmb_LineStyle.DataBindings.Clear()
        ' Every binding is cleared first so that a new client object replaces, rather than adds
        ' to, the bindings held against the previous one.
        cpb_Colour.DataBindings.Clear()
        ini_LineWidth.DataBindings.Clear()
        cmb_MarkerStyle.DataBindings.Clear()
        cpb_MarkerColour.DataBindings.Clear()
        ini_MarkerSize.DataBindings.Clear()

        ' Remove event handlers
        RemoveHandler cmb_MarkerStyle.SelectedIndexChanged, AddressOf cmb_MarkerStyle_SelectedIndexChanged
        ' Handlers are removed before the Nothing check, so clearing the client leaves the marker
        ' controls both unbound and detached.
        RemoveHandler cpb_MarkerColour.SelectedColorChanged, AddressOf cpb_MarkerColour_SelectedColorChanged
        RemoveHandler ini_MarkerSize.ValueChanged, AddressOf ini_MarkerSize_ValueChanged

        ' With no client object the controls stay unbound and keep whatever values they last
        ' showed.
        If (ClientObject Is Nothing) Then
            Exit Sub
        End If

        ' OnPropertyChanged writes each control edit straight back to the object, not only on
        ' validation; formatting is enabled so values convert between the control and object
        ' types.
        cmb_LineStyle.DataBindings.Add(New Binding("SelectedItem", ClientObject, "LineStyle", True, DataSourceUpdateMode.OnPropertyChanged))
        cpb_Colour.DataBindings.Add(New Binding("SelectedColor", ClientObject, "LineColour", True, DataSourceUpdateMode.OnPropertyChanged))
        ini_LineWidth.DataBindings.Add(New Binding("Value", ClientObject, "LineWidth", True, DataSourceUpdateMode.OnPropertyChanged))

        cmb_MarkerStyle.DataBindings.Add(New Binding("SelectedItem", ClientObject, "MarkerStyle", True, DataSourceUpdateMode.OnPropertyChanged))
        cpb_MarkerColour.DataBindings.Add(New Binding("SelectedColor", ClientObject, "MarkerColour", True, DataSourceUpdateMode.OnPropertyChanged))
        ini_MarkerSize.DataBindings.Add(New Binding("Value", ClientObject, "MarkerSize", True, DataSourceUpdateMode.OnPropertyChanged))

        ' These extra bindings push the line colour and width, and the marker colour, into
        ' same-named properties on the style combos, keeping them in step with the object.
        cmb_LineStyle.DataBindings.Add(New Binding("LineColour", ClientObject, "LineColour", True, DataSourceUpdateMode.OnPropertyChanged))
        cmb_LineStyle.DataBindings.Add(New Binding("LineWidth", ClientObject, "LineWidth", True, DataSourceUpdateMode.OnPropertyChanged))
        cmb_MarkerStyle.DataBindings.Add(New Binding("MarkerColour", ClientObject, "MarkerColour", True, DataSourceUpdateMode.OnPropertyChanged))

        ' Add event handlers
        AddHandler cmb_MarkerStyle.SelectedIndexChanged, AddressOf cmb_MarkerStyle_SelectedIndexChanged
        AddHandler cpb_MarkerColour.SelectedColorChanged, AddressOf cpb_MarkerColour_SelectedColorChanged
        AddHandler ini_MarkerSize.ValueChanged, AddressOf ini_MarkerSize_ValueChanged

        ' Forces the preview to repaint with the newly bound values.
        markerPreviewPanel.Invalidate()
    End Sub

#Region " Apply Marker Style/Size to All"
    ''' <summary>
    ''' This routine applies the current marker style to all plots.
    ''' </summary>
    Private Sub btn_ApplyMarkerStyle_Click(sender As Object, e As EventArgs) Handles btn_ApplyMarkerStyle.Click
        ' The control does not change any plot itself; a subscriber decides what "all" covers.
        RaiseEvent ApplyMarkerStyleToAll(Me, cmb_MarkerStyle.SelectedItem)
    End Sub

    ''' <summary>
    ''' This routine applies the current marker size to all plots.
    ''' </summary>
    Private Sub btn_ApplyMarkerSize_Click(sender As Object, e As EventArgs) Handles btn_ApplyMarkerSize.Click
        RaiseEvent ApplyMarkerSizeToAll(Me, ini_MarkerSize.Value)
    End Sub
#End Region

#Region " Marker Preview Panel "
    ''' <summary>
    ''' This routine paints an image of the current marker style on the marker preview panel.
    ''' </summary>
    Private Sub markerPreviewPanel_Paint(sender As Object, e As PaintEventArgs) Handles markerPreviewPanel.Paint
        ' No marker is drawn until a client object is set, even if the controls hold values.
        If (ClientObject Is Nothing) Then
            Exit Sub
        End If

        ' Get the current marker style selection
        Dim markerStyle As Object = cmb_MarkerStyle.SelectedItem
        ' Values come from the controls rather than from ClientObject, so the preview follows
        ' edits as the controls show them.
        Dim markerColour As Color = cpb_MarkerColour.SelectedColor
        Dim markerSize As Integer = ini_MarkerSize.Value

        ' With nothing selected the name is an empty string, which falls to Case Else and draws a
        ' circle.
        Dim markerName As String = If(markerStyle IsNot Nothing, markerStyle.ToString(), "")

        ' Example: a 60 by 40 panel with size 10 gives a centre of (30, 20) and a box with left
        ' 25, top 15, right 35 and bottom 25.
        Dim centerX As Single = CSng(markerPreviewPanel.Width / 2)
        Dim centerY As Single = CSng(markerPreviewPanel.Height / 2)

        ' Calculate the edges of the marker
        Dim left As Single = CSng(centerX - markerSize / 2)
        Dim top As Single = CSng(centerY - markerSize / 2)
        Dim right As Single = left + markerSize
        Dim bottom As Single = top + markerSize

        ' The brush is disposed when painting ends; the pens below get their own Using blocks.
        Using markerBrush As New SolidBrush(markerColour)
        Select Case markerName
            ' "None" deliberately draws nothing.
            Case "None"
            Case "Circle"
                e.Graphics.FillEllipse(markerBrush, left, top, CSng(markerSize), CSng(markerSize))
            Case "Square"
                e.Graphics.FillRectangle(markerBrush, left, top, CSng(markerSize), CSng(markerSize))
            Case "Diamond"
                ' Half-widths are rounded by CInt, so the diamond is wider than it is tall. With
                ' size 10 at (30, 20), the points are x 36 and 24 at y 20, and y 15 and 25 at x
                ' 30. CInt rounds halves to even, so size 9 gives sideLen 4.
                Dim sideLen As Integer = CInt(markerSize / 2)
                Dim points As Point() = {New Point(CInt(centerX + (markerSize / 1.8)), CInt(centerY)),
                                         New Point(CInt(centerX), CInt(centerY - sideLen)),
                                         New Point(CInt(centerX - (markerSize / 1.8)), CInt(centerY)),
                                         New Point(CInt(centerX), CInt(centerY + sideLen)),
                                         New Point(CInt(centerX + (markerSize / 1.8)), CInt(centerY))}
                e.Graphics.FillPolygon(markerBrush, points)
            Case "Triangle"
                ' The base sits size/2 below the centre and the apex size/1.5 above it. With size
                ' 10 at (30, 20), the base runs from (36, 25) to (24, 25) and the apex is at (30,
                ' 13).
                Dim points As Point() = {New Point(CInt(centerX + (markerSize / 1.8)), CInt(centerY + (markerSize / 2))),
                                         New Point(CInt(centerX), CInt(centerY - (markerSize / 1.5))),
                                         New Point(CInt(centerX - (markerSize / 1.8)), CInt(centerY + (markerSize / 2)))}
                e.Graphics.FillPolygon(markerBrush, points)
            Case "Cross"
                ' Cross, Plus and Star are drawn as 2-pixel lines across the marker box rather
                ' than filled.
                Using myPen = New Pen(markerColour, 2)
                    e.Graphics.DrawLine(myPen, New PointF(left, top), New PointF(right, bottom))
                    e.Graphics.DrawLine(myPen, New PointF(left, bottom), New PointF(right, top))
                End Using
            Case "Plus"
                Using myPen = New Pen(markerColour, 2)
                    e.Graphics.DrawLine(myPen, New PointF(centerX, top), New PointF(centerX, bottom))
                    e.Graphics.DrawLine(myPen, New PointF(left, centerY), New PointF(right, centerY))
                End Using
            ' Star is the Cross diagonals and the Plus axes drawn together.
            Case "Star"
                Using myPen = New Pen(markerColour, 2)
                    e.Graphics.DrawLine(myPen, New PointF(left, top), New PointF(right, bottom))
                    e.Graphics.DrawLine(myPen, New PointF(left, bottom), New PointF(right, top))

                    e.Graphics.DrawLine(myPen, New PointF(centerX, top), New PointF(centerX, bottom))
                    e.Graphics.DrawLine(myPen, New PointF(left, centerY), New PointF(right, centerY))
                End Using
            Case Else
                ' Any name not listed above, including the empty one, is drawn as a circle.
                e.Graphics.FillEllipse(markerBrush, left, top, CSng(markerSize), CSng(markerSize))
        End Select
        End Using
    End Sub
#End Region

#End Region

#Region " Public Methods/Properties "
    Public Property ClientObject As IObjectPlotAppearance
        Get
            Return myObject
        End Get

        Set(value As IObjectPlotAppearance)
            ' Assigning the same instance again does nothing, so it does not rebind. Assigning
            ' Nothing clears the bindings and stops change watching.
            If (Not Object.ReferenceEquals(myObject, value)) Then
                myObject = value
                SetBindings()
                ' This must follow the assignment to myObject, because it reads ClientObject to
                ' pick the object to watch.
                SetupPropertyChangedHandlers()
                markerPreviewPanel.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' These three redraw handlers keep the preview in step with the control values.
    ''' </summary>
    Private Sub ini_MarkerSize_ValueChanged(sender As Object, e As EventArgs) Handles ini_MarkerSize.ValueChanged
        markerPreviewPanel.Invalidate()
    End Sub

    Private Sub cmb_MarkerStyle_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb_MarkerStyle.SelectedIndexChanged
        markerPreviewPanel.Invalidate()
    End Sub

    Private Sub cpb_MarkerColour_SelectedColorChanged(sender As Object, e As EventArgs) Handles cpb_MarkerColour.SelectedColorChanged
        markerPreviewPanel.Invalidate()
    End Sub

#End Region

#Region " Object Change Event Handlers "
    ''' <summary>
    ''' Assigning this WithEvents field detaches PropertyChanged from the old object and attaches it
    ''' to the new one.
    ''' </summary>
    Private WithEvents objectProperties As INotifyPropertyChanged

    Private Sub SetupPropertyChangedHandlers()
        ' Objects that do not raise PropertyChanged are still bound, but changes made outside this
        ' control do not redraw the preview.
        If TypeOf ClientObject Is INotifyPropertyChanged Then
            objectProperties = DirectCast(ClientObject, INotifyPropertyChanged)
        Else
            objectProperties = Nothing
        End If
    End Sub

    Private Sub ClientObject_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles objectProperties.PropertyChanged
        ' Only marker properties matter here because the preview panel draws only the marker; line
        ' changes are ignored.
        If (e.PropertyName = "MarkerStyle" OrElse
            e.PropertyName = "MarkerColour" OrElse
            e.PropertyName = "MarkerSize") Then

            ' Redraw the marker preview panel
            markerPreviewPanel.Invalidate()
        End If
    End Sub

#End Region

End Class
