/*
 * A DataGridViewX that swallows any exception thrown while painting, so a failure in the base
 * OnPaint ends that paint pass instead of reaching the caller. The rest is designer plumbing: an
 * optional container registration and a components container disposed with the control.
 */
using System;
using System.Windows.Forms;
using DevComponents.DotNetBar.Controls;

namespace BrivoVik.WinFormsControls
{
  public class SafeDataGridViewX : DataGridViewX
  {
    private System.ComponentModel.IContainer components;

    public SafeDataGridViewX()
    {
      InitializeComponent();
    }

    public SafeDataGridViewX(System.ComponentModel.IContainer container)
    {
      ///
      /// Required for Windows.Forms Class Composition Designer support
      ///
      container.Add(this);

      InitializeComponent();
    }

    protected override void OnPaint(PaintEventArgs e)
    {
      try
      {
        base.OnPaint(e);
      }
      catch (Exception)
      {
        // ignored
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
      components = new System.ComponentModel.Container();
    }
  }
}
