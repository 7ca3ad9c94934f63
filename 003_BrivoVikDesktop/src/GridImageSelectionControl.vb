' Edits a grid cell whose value is an image held as a string, showing it as a picture in
' PictureBox1. The grid drives the control through IGridCellEditControl: InitializeContext binds
' the cell and syncs the picture, painting and mouse and key events are forwarded, and the
' edit-session operations do nothing. Choosing a file with the button loads it, copies it into a
' new Bitmap, converts it to a PNG-format string with ImageHelpers and writes that string back to
' the cell. myImageString is the one store that every path reads and writes, and each swap of
' PictureBox1.Image disposes the previous image.
Imports System.IO
Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.DotNetBar.SuperGrid.Style
Imports BeldeVel.Core.WinForms.Helpers

Public Class GridImageSelectionControl : Implements IGridCellEditControl

    ''' <summary>
    ''' Current string value; incoming values are compared against it so the picture is rebuilt only
    ''' when the string differs.
    ''' </summary>
    Private myImageString As String

    Public Sub New()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Cell being edited; it must be set, by InitializeContext or EditorCell, before CellRender,
    ''' EditorValueChanged or the file button run, since they use it directly.
    ''' </summary>
    Private _Cell As GridCell

    Public ReadOnly Property CanInterrupt() As Boolean Implements IGridCellEditControl.CanInterrupt
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property CellEditMode() As CellEditMode Implements IGridCellEditControl.CellEditMode
        Get
            Return CellEditMode.NonModal
        End Get
    End Property
    Public Property EditorCell() As GridCell Implements IGridCellEditControl.EditorCell
        Get
            Return _Cell
        End Get
        Set(ByVal Value As GridCell)
            _Cell = Value
        End Set
    End Property

    Private _EditorCellBitmap As Bitmap
    Public Property EditorCellBitmap() As Bitmap Implements IGridCellEditControl.EditorCellBitmap
        Get
            Return _EditorCellBitmap
        End Get
        Set(ByVal Value As Bitmap)
            ' Bitmaps are a resource - dispose of previous.
            If _EditorCellBitmap IsNot Nothing Then
                _EditorCellBitmap.Dispose()
            End If
            _EditorCellBitmap = Value
        End Set
    End Property
    ''' <summary>
    ''' A leading space plus the control's Text reduced to a bare file name; for example, Text
    ''' "C:\img\logo.png" gives " logo", and empty Text gives "".
    ''' </summary>
    Public Overridable ReadOnly Property EditorFormattedValue As String Implements IGridCellEditControl.EditorFormattedValue
        Get
            If String.IsNullOrEmpty(Me.Text) Then
                Return ""
            Else
                Return " " & Path.GetFileNameWithoutExtension(Me.Text)
            End If
        End Get
    End Property

    Private _EditorPanel As EditorPanel
    Public Property EditorPanel() As EditorPanel Implements IGridCellEditControl.EditorPanel
        Get
            Return _EditorPanel
        End Get
        Set(ByVal Value As EditorPanel)
            _EditorPanel = Value
        End Set
    End Property
    Public Overridable Property EditorValue() As Object Implements IGridCellEditControl.EditorValue
        Get
            Return myImageString
        End Get
        Set(ByVal Value As Object)
            ' On a new string only: store it, build the picture through ImageHelpers, and assign
            ' the new image before disposing the old one, so PictureBox1 never shows a disposed
            ' image.
            If Value <> myImageString Then

                myImageString = Value

                Dim newImg As Image = ImageHelpers.Base64ToImage(myImageString)

                Dim oldImg As Image = PictureBox1.Image
                PictureBox1.Image = newImg
                If oldImg IsNot Nothing Then oldImg.Dispose()

            End If
        End Set
    End Property

    Private _ValueChanged As Boolean
    ''' <summary>
    ''' Returns whether the value of the editing control has changed.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' Once the value is changed, the _Cell.Value will not take effect until this
    ''' property is set to True and EditorValueChanged() is called on the IGridCellEditControl 
    ''' interface pointer.
    ''' </remarks>
    Public Overridable Property EditorValueChanged() As Boolean Implements IGridCellEditControl.EditorValueChanged
        Get
            Return _ValueChanged
        End Get
        Set(ByVal Value As Boolean)
            ' SetEditorDirty runs only on a False-to-True change; setting True twice calls it
            ' once, and setting False just clears the flag.
            If _ValueChanged <> Value Then
                _ValueChanged = Value
                If Value Then
                    _Cell.SetEditorDirty(Me)
                End If
            End If
        End Set
    End Property
    Public Overridable ReadOnly Property EditorValueType() As System.Type Implements IGridCellEditControl.EditorValueType
        Get
            Return GetType(String)
        End Get
    End Property
    Public Overridable ReadOnly Property StretchBehavior() As StretchBehavior Implements IGridCellEditControl.StretchBehavior
        Get
            Return StretchBehavior.Both
        End Get
    End Property
    Private _SuspendUpdate As Boolean
    Public Property SuspendUpdate() As Boolean Implements IGridCellEditControl.SuspendUpdate
        Get
            Return _SuspendUpdate
        End Get
        Set(ByVal Value As Boolean)
            _SuspendUpdate = Value
        End Set
    End Property
    Public Overridable ReadOnly Property ValueChangeBehavior() As ValueChangeBehavior Implements IGridCellEditControl.ValueChangeBehavior
        Get
            Return Global.DevComponents.DotNetBar.SuperGrid.ValueChangeBehavior.InvalidateRender
        End Get
    End Property
    ''' <summary>
    ''' The grid calls this when binding the editor to a cell. It syncs the picture the same way as
    ''' the EditorValue setter, copies the cell's read-only state, font and text colour, and clears
    ''' the changed flag without notifying the cell.
    ''' </summary>
    Public Overridable Sub InitializeContext(ByVal cell As GridCell, ByVal style As CellVisualStyle) Implements IGridCellEditControl.InitializeContext
        _Cell = cell

        If myImageString <> _Cell.Value Then

            myImageString = _Cell.Value
            Dim newImg As Image = ImageHelpers.Base64ToImage(myImageString)

            Dim oldImg As Image = PictureBox1.Image
            PictureBox1.Image = newImg
            If oldImg IsNot Nothing Then oldImg.Dispose()
        End If

        Me.Enabled = Not _Cell.ReadOnly

        Me.Font = style.Font
        Me.ForeColor = style.TextColor

        _ValueChanged = False
    End Sub
    Public Overridable Function GetProposedSize(ByVal g As Graphics, ByVal cell As GridCell, _
            ByVal style As CellVisualStyle, ByVal constraintSize As Size) As Size Implements IGridCellEditControl.GetProposedSize
        ' Ignores the constraint and reports the control's current size.
        Return Me.Size
    End Function

    ' Cell Edit Operations
    Public Overridable Function BeginEdit(ByVal selectAll As Boolean) As Boolean Implements IGridCellEditControl.BeginEdit
        ' Changes are committed by the file button rather than through an edit session, so
        ' BeginEdit, EndEdit and CancelEdit all report False.
        Return False
    End Function

    Public Overridable Function EndEdit() As Boolean Implements IGridCellEditControl.EndEdit
        Return False
    End Function

    Public Overridable Function CancelEdit() As Boolean Implements IGridCellEditControl.CancelEdit
        Return False
    End Function

    ' Cell Painting and Events
    Public Overridable Sub CellRender(ByVal g As Graphics) Implements IGridCellEditControl.CellRender
        ' Painting is handed back to the cell, which draws using this control.
        _Cell.CellRender(Me, g)
    End Sub

    Public Overridable Sub CellKeyDown(ByVal e As KeyEventArgs) Implements IGridCellEditControl.CellKeyDown
        ' Takes focus before forwarding the key to the control's own KeyDown handling.
        Focus()

        Dim key As Keys
        With e
            key = .KeyData
        End With

        ' NOTE: Not all keyboard events are forwarded to this method.
        ' If the grid owns some keystrokes, like arrow keys, those
        ' keys must be handled by WantsInputKey() below.
        OnKeyDown(e)
    End Sub

    Public Overridable Function WantsInputKey(ByVal key As Keys, ByVal gridWantsKey As Boolean) As Boolean Implements IGridCellEditControl.WantsInputKey
        ' Modifiers are masked off, so Shift+Up still matches Up. Space, Up and Down are always
        ' claimed; any other key is claimed only when the grid does not want it.
        Select Case key And Not Keys.Modifiers
            Case Keys.Space, Keys.Up, Keys.Down
                Return True
        End Select
        Return Not gridWantsKey
    End Function

    Public Overridable Sub OnCellMouseMove(ByVal e As MouseEventArgs) Implements IGridCellEditControl.OnCellMouseMove
        OnMouseMove(e)
    End Sub

    Public Overridable Sub OnCellMouseEnter(ByVal e As EventArgs) Implements IGridCellEditControl.OnCellMouseEnter
        OnMouseEnter(e)
    End Sub

    Public Overridable Sub OnCellMouseLeave(ByVal e As EventArgs) Implements IGridCellEditControl.OnCellMouseLeave
        ' Unlike the other mouse handlers, this one only repaints and raises no MouseLeave event.
        Me.Refresh()
    End Sub

    Public Overridable Sub OnCellMouseUp(ByVal e As MouseEventArgs) Implements IGridCellEditControl.OnCellMouseUp
        OnMouseUp(e)
    End Sub

    Public Overridable Sub OnCellMouseDown(ByVal e As MouseEventArgs) Implements IGridCellEditControl.OnCellMouseDown
        OnMouseDown(e)
    End Sub

    Private Sub btn_SelectImageFile_Click(sender As Object, e As EventArgs) Handles btn_SelectImageFile.Click


        Dim file As String = FileHelperFunctionsWinForms.GetLoadFilePathWithSafetyTest("Images (*.jpeg, *.jpg, *.png)|*.jpeg;*.jpg;*.png", "")

        ' An empty path means no file was chosen, so nothing changes.
        If file = "" Then Exit Sub

        Dim newImg As Image
        ' Copying into a new Bitmap and disposing the loaded image releases the file
        ' Image.FromFile keeps open, while the copy stays usable.
        Using loadedImg As Image = Image.FromFile(file)
            newImg = New Bitmap(loadedImg)
        End Using

        ' The stored string is always PNG data, whatever the source format, so a JPEG file becomes
        ' PNG in the cell.
        Dim imageString As String = ImageHelpers.ImageToBase64(newImg, Imaging.ImageFormat.Png)

        ' Set directly rather than through EditorValue, so the picture is not rebuilt from the
        ' string a second time.
        Me.myImageString = imageString

        ' Update the control display.
        Dim oldImg As Image = PictureBox1.Image
        PictureBox1.Image = newImg
        If oldImg IsNot Nothing Then oldImg.Dispose()
        ' With SuspendUpdate set, the picture and myImageString still change, but the cell value
        ' is not written and the grid is not told.
        If Not _SuspendUpdate Then
            _Cell.Value = imageString
            _Cell.EditorValueChanged(Me)
        End If

    End Sub
End Class
