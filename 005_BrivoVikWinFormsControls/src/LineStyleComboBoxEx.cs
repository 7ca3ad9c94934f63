/*
 * A combo box bound to the values of eDashStyle that owner-draws each entry as a horizontal sample
 * line in the current LineColour and LineWidth instead of text. Both constructors do the same
 * set-up and return before it in design mode. HandleDrawItem fills the item background when the
 * Office 2007 style is active, then draws the line for the selected value in the edit area or for
 * the listed item. Changing LineWidth or LineColour repaints the control.
 */
#region Using Directives

using DevComponents.DotNetBar;

using BeldeVel.Core.NETStandard.Enums;
using BeldeVel.Core.WinForms;

using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

#endregion 

namespace BrivoVik.WinFormsControls
{
	/// <summary>
	/// Represents a Windows combo box control.
	/// </summary>
	public class LineStyleComboBoxEx : BindableComboBoxEx
	{
		/// <summary>
		/// Width 0 and Color.Empty until callers set them.
		/// </summary>
		int myLineWidth = 0;
		System.Drawing.Color myLineColour;
		private System.ComponentModel.IContainer components;

		public LineStyleComboBoxEx()
		{
			InitializeComponent();
			// This is added by me to help the control work properly in the designer
			if (DesignMode)
				return;
			if (BeldeVel.Core.WinForms.WinFormsDesignerFunctions.IsInDesignMode())
				return;

			DropDownStyle = ComboBoxStyle.DropDownList;
			this.DisableInternalDrawing = true;
			// Items hold the enum values themselves, which HandleDrawItem casts back from Items.
			this.DataSource = Enum.GetValues(typeof(eDashStyle));
			this.DrawMode = DrawMode.OwnerDrawFixed;
			DrawItem += HandleDrawItem;
		}
		public LineStyleComboBoxEx(System.ComponentModel.IContainer container)
		{
			container.Add(this);
			InitializeComponent();
			// This is added by me to help the control work properly in the designer
			if (DesignMode)
				return;
			if (BeldeVel.Core.WinForms.WinFormsDesignerFunctions.IsInDesignMode())
				return;

			DropDownStyle = ComboBoxStyle.DropDownList;
			this.DisableInternalDrawing = true;
			this.DataSource = Enum.GetValues(typeof(eDashStyle));
			this.DrawMode = DrawMode.OwnerDrawFixed;
			DrawItem += HandleDrawItem;
		}

		public int LineWidth
		{
			set
			{
				// Repaints only on a real change; LineColour follows the same rule.
				if (myLineWidth != value)
				{
					myLineWidth = value;
					this.Refresh();
				}
			}
			get
			{
				return myLineWidth;
			}
		}

		public System.Drawing.Color LineColour
		{
			set
			{
				if (myLineColour != value)
				{
					myLineColour = value;
					this.Refresh();
				}
			}
			get
			{
				return myLineColour;
			}
		}



		/// <summary>
		/// Without the Office 2007 style no background is filled. In that style, the focused state
		/// uses the colour table's background start colour and other states use BackColor.
		/// </summary>
		public void HandleDrawItem(object sender, DrawItemEventArgs e)
		{
			if ((e.State & DrawItemState.Focus) != 0)
			{
				if (BarFunctions.IsOffice2007Style(Style))
				{
					var buttonItemStateColorTable = GetOffice2007StateColorTable();
					e.Graphics.FillRectangle(new SolidBrush(buttonItemStateColorTable.Background.Start),
					                 e.Bounds);
				}
			}
			else if (BarFunctions.IsOffice2007Style(Style))
			{
				GetOffice2007StateColorTable();
				e.Graphics.FillRectangle(new SolidBrush(BackColor), e.Bounds);
			}

			#region Draw Image/Text
			// The edit area draws the current SelectedIndex, while list entries use e.Index;
			// eDashStyle.None draws no line.
			if (((e.State & DrawItemState.ComboBoxEdit) == DrawItemState.ComboBoxEdit))
			{
				int selIndex = this.SelectedIndex;

				using (Pen pen = new Pen(myLineColour, myLineWidth))
				{

					if ((selIndex >= 0) && (selIndex < Items.Count))
					{
						eDashStyle selValue = (eDashStyle)Items[selIndex];
						if (selValue != eDashStyle.None)
						{

							// eDashStyle values sit one above DashStyle, so a value of 1 becomes
							// 0, Solid.
							pen.DashStyle = (DashStyle)((int)selValue - 1);
							// The line runs at the vertical middle from X + 2 to Width - 2: bounds
							// X 0, Y 20, Width 120 and Height 16 give (2, 28) to (118, 28).
							e.Graphics.DrawLine(pen,
									new Point(e.Bounds.X + 2, e.Bounds.Y + (e.Bounds.Height / 2)),
									new Point(e.Bounds.Width - 2, e.Bounds.Y + (e.Bounds.Height / 2))
									);
						}
					}
				}
			}
			else
			{
				using (Pen pen = new Pen(myLineColour, myLineWidth))
				{
					if ((e.Index >= 0) && (e.Index < Items.Count))
					{
						eDashStyle selValue = (eDashStyle)Items[e.Index];
						if (selValue != eDashStyle.None)
						{
							pen.DashStyle = (DashStyle)((int)selValue - 1);
							e.Graphics.DrawLine(pen,
									new Point(e.Bounds.X + 2, e.Bounds.Y + (e.Bounds.Height / 2)),
									new Point(e.Bounds.Width - 2, e.Bounds.Y + (e.Bounds.Height / 2))
									);
						}
					}
				}
			}
			#endregion
		}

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
