''' <summary>
''' Switches the table's two columns between proportional and fixed sizing whenever the control is
''' resized, so the second column scales down only at narrow widths.
''' </summary>
Public Class ReportCreationStatus
    Private Sub ReportCreationStatus_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged
        ' At 480 wide or less, both columns are percentages, so the first always gets three times
        ' the second's share of the width.
        If Me.Size.Width <= 480 Then
            Me.TableLayoutPanel1.ColumnStyles.Item(0).Width = 75.0
            Me.TableLayoutPanel1.ColumnStyles.Item(0).SizeType = Windows.Forms.SizeType.Percent
            Me.TableLayoutPanel1.ColumnStyles.Item(1).Width = 25.0
            Me.TableLayoutPanel1.ColumnStyles.Item(1).SizeType = Windows.Forms.SizeType.Percent
        Else
            Me.TableLayoutPanel1.ColumnStyles.Item(0).Width = 100.0
            Me.TableLayoutPanel1.ColumnStyles.Item(0).SizeType = Windows.Forms.SizeType.Percent
            ' Above 480, the second column is held at 120 pixels, and the first, being the only
            ' percent column, takes all the remaining width.
            Me.TableLayoutPanel1.ColumnStyles.Item(1).Width = 120
            Me.TableLayoutPanel1.ColumnStyles.Item(1).SizeType = Windows.Forms.SizeType.Absolute
        End If
    End Sub

End Class
