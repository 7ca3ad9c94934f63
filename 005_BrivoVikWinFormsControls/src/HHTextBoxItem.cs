/*
 * Extends the DevComponents TextBoxItem with key filtering on KeyPress. Enter can release focus
 * instead of reaching the box. In numeric mode, only digits, control keys, one decimal separator
 * of the current culture and, when allowed, a leading negative sign get through.
 */
using DevComponents.DotNetBar;

using System.Globalization;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls
{
	public class HHTextBoxItem : TextBoxItem
	{
		private System.ComponentModel.IContainer components;

		// public default constructor is required for windows forms designer to work
		public HHTextBoxItem()
		{
			InitializeComponent();
			this.KeyPress += new KeyPressEventHandler(HandleKeyPress);
		}

		public HHTextBoxItem(System.ComponentModel.IContainer container)
		{
			container.Add(this);
			InitializeComponent();
			this.KeyPress += new KeyPressEventHandler(HandleKeyPress);
		}

		public bool ValidateOnEnterPress { get; set; }

		public bool NumericValuesOnly { get; set; }

		public bool AllowNegativeValues { get; set; }

		#region Private methods
		/// <summary>
		/// Setting Handled to true drops the key. The separator is refused only when the text
		/// already holds one and the selection does not, since typing over a selected separator
		/// replaces it. With a '.' separator and text "3.5", a second '.' is dropped, but with ".5"
		/// selected it is accepted. The negative sign passes only when SelectionStart is 0.
		/// </summary>
		private void HandleKeyPress(object sender, KeyPressEventArgs e)
		{
			if (e.KeyChar == '\r' && ValidateOnEnterPress)
			{
				ReleaseFocus();
				e.Handled = true;
			}
			else if (this.NumericValuesOnly)
			{
				e.Handled = false;
				if (!char.IsControl(e.KeyChar))
				{
					if (char.IsDigit(e.KeyChar))
					{
						//Nothing to do
					}
					else
					{
						NumberFormatInfo NumberSeperatorFormat =
							CultureInfo.CurrentCulture.NumberFormat;
						if (e.KeyChar.ToString() == NumberSeperatorFormat.NumberDecimalSeparator)
						{
							if (this.Text.Contains(NumberSeperatorFormat.NumberDecimalSeparator) & !SelectedText.Contains(NumberSeperatorFormat.NumberDecimalSeparator))
							{
								e.Handled = true;
							}
						}
						else if ((e.KeyChar.ToString() == NumberSeperatorFormat.NegativeSign) && (this.SelectionStart == 0) && (AllowNegativeValues))
						{
							// "-" accepted and we allow negative numbers
						}
						else
						{
							e.Handled = true;
						}
					}
				}
				else
				{
					//Nothing to do
				}
			}
			else
			{
				e.Handled = false;
			}
		}
		#endregion

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}

	}
}
