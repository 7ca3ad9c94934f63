''' <summary>
''' Lets the user type the numbers of the cars to add, separated by commas, spaces or new lines.
''' After OK, Cars holds each number once, in the order typed.
''' </summary>
Public Class AddNewCarDialog
    Inherits Form

    Public Enum eAddNewMode
        Car
    End Enum

    ''' <summary>
    ''' Within this class, myMode is set once by the constructor and is only read back through Mode;
    ''' Car is the only value eAddNewMode has.
    ''' </summary>
    Private myMode As eAddNewMode
    Private myTextBox As TextBox
    ''' <summary>
    ''' Cars hands out this same list instance, so it stays empty until OK is clicked and is
    ''' refilled in place on each OK.
    ''' </summary>
    Private myCars As New List(Of String)

    Public Sub New(aMode As eAddNewMode)
        myMode = aMode
        Text = "Add New Cars"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(300, 200)

        Dim aLabel As New Label With {.Text = "Car numbers (separated by commas, spaces or lines):", .Location = New Point(12, 10), .AutoSize = True}
        myTextBox = New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Location = New Point(12, 30), .Size = New Size(276, 122)}
        Dim aOKButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(132, 162), .Size = New Size(75, 25)}
        Dim aCancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(213, 162), .Size = New Size(75, 25)}
        Controls.Add(aLabel)
        Controls.Add(myTextBox)
        Controls.Add(aOKButton)
        Controls.Add(aCancelButton)
        CancelButton = aCancelButton
        ' The Click handler runs before ShowDialog returns OK, so Cars is ready when the caller
        ' checks the result; Cancel never parses the text.
        AddHandler aOKButton.Click, Sub() SetCarsFromText(myTextBox.Text)
    End Sub

    Public ReadOnly Property Mode As eAddNewMode
        Get
            Return myMode
        End Get
    End Property

    Public ReadOnly Property Cars As List(Of String)
        Get
            Return myCars
        End Get
    End Property

    Private Sub SetCarsFromText(aText As String)
        ' Clearing first makes each OK replace the earlier result rather than append to it.
        myCars.Clear()
        ' Example: "12, 7" CR LF "12" TAB "3" splits to 12, 7, 12, 3. RemoveEmptyEntries drops the
        ' gaps between adjacent separators. The second 12 is skipped, leaving 12, 7, 3. Matching
        ' is exact, so "07" and "7" count as different cars.
        For Each aCar As String In aText.Split(New Char() {","c, " "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If myCars.Contains(aCar) = False Then myCars.Add(aCar)
        Next
    End Sub

End Class
