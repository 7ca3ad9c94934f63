/*
 * Gives DictionaryDGV<int> its two constructors, the second adding the control to a container
 * before InitializeComponent runs.
 */
namespace BrivoVik.WinFormsControls
{

	public partial class IntegerDictionaryDGV : DictionaryDGV<int>
	{
		public IntegerDictionaryDGV()
		{
			InitializeComponent();
		}

		public IntegerDictionaryDGV(System.ComponentModel.IContainer container)
		{
			container.Add(this);
			InitializeComponent();
		}
	}
}
