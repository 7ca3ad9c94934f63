/*
 * A user control with hour and minute text boxes separated by a colon, read and written together
 * as a total number of seconds through Seconds.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using DevComponents.DotNetBar.Controls;

namespace BrivoVik.WinFormsControls
{
  public class TimeSelector : UserControl
  {
    private int myHours = 0;
    private int myMinutes = 0;

    private System.ComponentModel.IContainer components;
    private Label label1;
    private TableLayoutPanel tableLayoutPanel1;
    private TextBoxX tbxHour;
    private TextBoxX tbxMinute;

    public TimeSelector()
    {
      InitializeComponent();
    }

    public int Seconds
    {
      // Text that Convert.ToInt32 rejects, such as empty or non-numeric input, falls back to the
      // part last set through the setter; nothing is range-checked, so a minute entry of 90 adds
      // 5400.
      get
      {
        int aHours = 0;
        try { aHours = Convert.ToInt32(tbxHour.Text); } catch (Exception) { aHours = myHours; }
        int aMinutes = 0;
        try { aMinutes = Convert.ToInt32(tbxMinute.Text); } catch (Exception) { aMinutes = myMinutes; }
        return (aHours * 3600) + (aMinutes * 60);
      }
      set
      {
        // Keeps whole hours and minutes only: 3725 gives 1 and 2, shown as 01 and 02, and the 5
        // leftover seconds are lost, so reading back yields 3720.
        myHours = (value) / (3600);
        myMinutes = (value - (myHours * 3600)) / 60;

        tbxHour.Text = myHours.ToString("00");
        tbxMinute.Text = myMinutes.ToString("00");
      }
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
        components.Dispose();
      base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
      label1 = new Label();
      tableLayoutPanel1 = new TableLayoutPanel();
      tbxHour = new TextBoxX();
      tbxMinute = new TextBoxX();
      tableLayoutPanel1.SuspendLayout();
      SuspendLayout();

      label1.AutoSize = true;
      label1.Dock = DockStyle.Fill;
      label1.Location = new Point(86, 0);
      label1.Margin = new Padding(0);
      label1.Name = "label1";
      label1.Size = new Size(3, 226);
      label1.TabIndex = 2;
      label1.Text = ":";
      label1.TextAlign = ContentAlignment.MiddleCenter;

      tableLayoutPanel1.ColumnCount = 3;
      tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
      tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 3F));
      tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
      tableLayoutPanel1.Controls.Add(label1, 1, 0);
      tableLayoutPanel1.Controls.Add(tbxHour, 0, 0);
      tableLayoutPanel1.Controls.Add(tbxMinute, 2, 0);
      tableLayoutPanel1.Dock = DockStyle.Fill;
      tableLayoutPanel1.Location = new Point(0, 0);
      tableLayoutPanel1.Margin = new Padding(0);
      tableLayoutPanel1.Name = "tableLayoutPanel1";
      tableLayoutPanel1.RowCount = 1;
      tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
      tableLayoutPanel1.Size = new Size(175, 226);
      tableLayoutPanel1.TabIndex = 3;

      tbxHour.BackColor = Color.White;
      tbxHour.Border.Class = "TextBoxBorder";
      tbxHour.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      tbxHour.DisabledBackColor = Color.White;
      tbxHour.Dock = DockStyle.Fill;
      tbxHour.ForeColor = Color.Black;
      tbxHour.Location = new Point(3, 3);
      tbxHour.Name = "tbxHour";
      tbxHour.PreventEnterBeep = true;
      tbxHour.Size = new Size(80, 20);
      tbxHour.TabIndex = 0;
      tbxHour.TextAlign = HorizontalAlignment.Center;

      tbxMinute.BackColor = Color.White;
      tbxMinute.Border.Class = "TextBoxBorder";
      tbxMinute.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
      tbxMinute.DisabledBackColor = Color.White;
      tbxMinute.Dock = DockStyle.Fill;
      tbxMinute.ForeColor = Color.Black;
      tbxMinute.Location = new Point(92, 3);
      tbxMinute.Name = "tbxMinute";
      tbxMinute.PreventEnterBeep = true;
      tbxMinute.Size = new Size(80, 20);
      tbxMinute.TabIndex = 1;
      tbxMinute.TextAlign = HorizontalAlignment.Center;

      AutoScaleDimensions = new SizeF(6F, 13F);
      AutoScaleMode = AutoScaleMode.Font;
      Controls.Add(tableLayoutPanel1);
      Margin = new Padding(0);
      Name = "TimeSelector";
      Size = new Size(175, 226);
      tableLayoutPanel1.ResumeLayout(false);
      tableLayoutPanel1.PerformLayout();
      ResumeLayout(false);
    }
  }
}
