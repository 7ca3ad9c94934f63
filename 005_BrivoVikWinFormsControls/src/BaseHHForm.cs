/*
 * Base Metro-styled form applying a shared look: Segoe UI 8.25pt font, black text, double
 * buffering, centred on its parent, and the icon from its resources.
 */
using System.ComponentModel;
using DevComponents.DotNetBar.Metro;

namespace BrivoVik.WinFormsControls;

public class BaseHHForm : MetroForm
{
    private IContainer components;

    public BaseHHForm()
    {
        InitializeComponent();
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }

        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        ComponentResourceManager Resources = new ComponentResourceManager(typeof(BaseHHForm));
        SuspendLayout();
        AutoScaleDimensions = new SizeF(6F, 13F);
        AutoScaleMode = AutoScaleMode.Font;
        ClientSize = new Size(538, 386);
        DoubleBuffered = true;
        Font = new Font("Segoe UI", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
        ForeColor = Color.Black;
        Icon = ((Icon)Resources.GetObject("$this.Icon"));
        Name = "BaseHHForm";
        StartPosition = FormStartPosition.CenterParent;
        Text = "MetroForm";
        ResumeLayout(false);
    }
}
