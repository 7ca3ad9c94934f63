using System.Windows.Forms;


namespace BrivoVik.WinFormsControls.Graphing;

/// <summary>
/// All grid behaviour comes from OptionsDGV. This class adds only designer support.
/// </summary>
public class ReferenceTimesDgv : OptionsDGV<GapGraphSectorTime>
{
	private System.ComponentModel.IContainer components;

	public ReferenceTimesDgv()
	{
		InitializeComponent();
	}

	/// <summary>
	/// Adding to the container ties this grid's disposal to it.
	/// </summary>
	public ReferenceTimesDgv(System.ComponentModel.IContainer container)
	{
		// Required for Windows.Forms Class Composition Designer support
		container.Add(this);
		InitializeComponent();
	}

	/// <summary> 
	/// Clean up any resources being used.
	/// </summary>
	protected override void Dispose(bool disposing)
	{
		if (disposing && (components != null))
		{
			components.Dispose();
		}
		base.Dispose(disposing);
	}

	#region Component Designer generated code

	/// <summary> 
	/// Required method for Designer support - do not modify 
	/// the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{
		this.components = new System.ComponentModel.Container();
	}

	#endregion
}
