/*
 * Specialises DictionaryDGV with string as its type argument and adds only designer plumbing: an
 * optional IContainer registration and a components container disposed along with the control.
 */
namespace BrivoVik.WinFormsControls
{
  public class StringDictionaryDGV : DictionaryDGV<string>
  {
    private System.ComponentModel.IContainer components;

    public StringDictionaryDGV()
    {
      InitializeComponent();
    }

    public StringDictionaryDGV(System.ComponentModel.IContainer container)
    {
      ///
      /// Required for Windows.Forms Class Composition Designer support
      ///
      container.Add(this);

      InitializeComponent();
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
