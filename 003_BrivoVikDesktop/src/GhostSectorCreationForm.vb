''' <summary>
''' Dialog that builds one row per timeline name, with a start radio button, an end radio button and
''' a label side by side in three panels. It returns the chosen pair through StartTimeline and
''' EndTimeline. The OK handler needs a sector name and two different checked timelines before it
''' sets DialogResult to OK. Every other exit keeps the Cancel result set in the constructor, so
''' callers should read the two properties only after an OK result.
''' </summary>
Public Class GhostSectorCreationForm

    Private myListOfTimelines As New List(Of String)


    Property StartTimeline As String = ""
    Property EndTimeline As String = ""

    Public Sub New(ByVal listOfTimelines As List(Of String))


        ' This call is required by the designer.
        InitializeComponent()
        Me.Icon = My.Resources._1335921394_stop_watch_time

        ' Add any initialization after the InitializeComponent() call.
        DialogResult = Windows.Forms.DialogResult.Cancel
        ' Each row is 25 pixels, so three timelines give panels 75 pixels tall and a form of 75 +
        ' 141 = 216 pixels.
        Me.Panel1.Height = listOfTimelines.Count * 25
        Me.Panel2.Height = listOfTimelines.Count * 25
        Me.Panel3.Height = listOfTimelines.Count * 25
        Me.Height = Me.Panel1.Height + 31 + 30 + 80
        Me.btn_Ok.Location = New Point(Me.btn_Ok.Location.X, Me.Panel1.Height + 31 + 40)
        Me.btn_Cancel.Location = New Point(Me.btn_Cancel.Location.X, Me.Panel1.Height + 31 + 40)

        ' Controls docked to the top stack with the last one added at the top, so looping
        ' backwards shows the timelines in list order.
        For ti As Integer = listOfTimelines.Count - 1 To 0 Step -1

            'Radio Buttons A
            Dim aRadio As New RadioButton
            aRadio.Dock = DockStyle.Top
            aRadio.Text = ""
            aRadio.Tag = listOfTimelines.Item(ti)
            aRadio.CheckAlign = ContentAlignment.MiddleCenter
            aRadio.Name = listOfTimelines.Item(ti) + "a"
            ' Panel1 and Panel2 are separate containers, so each forms its own exclusive radio
            ' group, allowing one start and one end choice.
            Me.Panel1.Controls.Add(aRadio)

            'Radio Buttons B
            aRadio = New RadioButton
            aRadio.Dock = DockStyle.Top
            aRadio.Text = ""
            aRadio.Tag = listOfTimelines.Item(ti)
            aRadio.CheckAlign = ContentAlignment.MiddleCenter
            aRadio.Name = listOfTimelines.Item(ti) + "b"
            Me.Panel2.Controls.Add(aRadio)

            'Label
            Dim aLabel As New Label
            aLabel.AutoSize = False
            aLabel.Text = listOfTimelines.Item(ti)
            aLabel.Dock = DockStyle.Top
            ' Matching the radio height keeps each label level with its row in the neighbouring
            ' panels.
            aLabel.Height = aRadio.Height
            aLabel.TextAlign = ContentAlignment.MiddleCenter
            Me.Panel3.Controls.Add(aLabel)

        Next

    End Sub

    Private Sub btn_Ok_Click(sender As Object, e As EventArgs) Handles btn_Ok.Click

        If tb_GhostSectorName.Text = "" Then
            MessageBox.Show("Please Enter a Sector Name")
            Exit Sub
        End If


        For Each aControl As Control In Me.Panel1.Controls
            If TypeOf aControl Is RadioButton Then
                Dim anRB As RadioButton = aControl
                If anRB.Checked Then
                    Me.StartTimeline = aControl.Tag
                End If
            End If
        Next

        For Each aControl As Control In Me.Panel2.Controls
            If TypeOf aControl Is RadioButton Then
                Dim anRB As RadioButton = aControl
                If anRB.Checked Then
                    Me.EndTimeline = aControl.Tag
                End If
            End If
        Next

        ' Or evaluates both sides. Either empty string means no button in that panel was checked.
        If StartTimeline = "" Or EndTimeline = "" Then
            MessageBox.Show("Must select a start and end timeline")
            Exit Sub
        End If

        If StartTimeline = EndTimeline Then
            MessageBox.Show("Must select two unique timelines")
            Exit Sub
        End If


        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.Close()
    End Sub


End Class
