/*
 * A combo box bound to the values of eMarkerStyle that owner-draws each entry as a marker shape
 * centred in its item, using MarkerSize (4 by default) and MarkerColour (red by default). Set-up
 * matches the line-style box: both constructors skip it in design mode, and the size and colour
 * setters repaint only on change. HandleDrawItem fills the background for the Office 2007 style,
 * then draws the shape for e.Index with anti-aliasing. None draws nothing, and the stroked shapes
 * use a 2-pixel pen.
 */
#region Using Directives

using DevComponents.DotNetBar;

using BeldeVel.Core.WinForms;
using static BeldeVel.ReportGeneration.Globals;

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
	public class MarkerStyleComboBoxEx : BindableComboBoxEx
	{
		int myMarkerSize = 4;
		System.Drawing.Color myMarkerColour = System.Drawing.Color.Red;
		private System.ComponentModel.IContainer components;

		public MarkerStyleComboBoxEx()
		{
			InitializeComponent();
			// This is added by me to help the control work properly in the designer
			if (DesignMode)
				return;
			if (BeldeVel.Core.WinForms.WinFormsDesignerFunctions.IsInDesignMode())
				return;

			DropDownStyle = ComboBoxStyle.DropDownList;
			this.DisableInternalDrawing = true;
			this.DataSource = Enum.GetValues(typeof(eMarkerStyle));
			this.DrawMode = DrawMode.OwnerDrawFixed;
			DrawItem += HandleDrawItem;
		}

		public MarkerStyleComboBoxEx(System.ComponentModel.IContainer container)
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
			this.DataSource = Enum.GetValues(typeof(eMarkerStyle));
			this.DrawMode = DrawMode.OwnerDrawFixed;
			DrawItem += HandleDrawItem;
		}

		public int MarkerSize
		{
			set
			{
				if (myMarkerSize != value)
				{
					myMarkerSize = value;
					this.Refresh();
				}
			}
			get
			{
				return myMarkerSize;
			}
		}

		public System.Drawing.Color MarkerColour
		{
			set
			{
				if (myMarkerColour != value)
				{
					myMarkerColour = value;
					this.Refresh();
				}
			}
			get
			{
				return myMarkerColour;
			}
		}

		public void HandleDrawItem(object sender, DrawItemEventArgs e)
		{
			// Focused items use the colour table's start colour and others BackColor; nothing is
			// filled outside the Office 2007 style.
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
			// Every item, the edit area included, is drawn from e.Index; an index outside Items
			// draws no marker.
			if ((e.Index >= 0) && (e.Index < Items.Count))
			{
				eMarkerStyle selValue = (eMarkerStyle)Items[e.Index];
				e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
				switch (selValue)
				{
					case eMarkerStyle.None:
						{
							break;
						}
					// Circle and square fill a MarkerSize box centred by integer division. Bounds
					// X 0, Width 100, Y 16, Height 16 and size 4 give left 0 + 50 - 2 = 48 and top
					// 16 + 8 - 2 = 22. An odd size such as 5 still subtracts 2, so the shape sits
					// half a pixel right of and below centre.
					case eMarkerStyle.Circle:
						e.Graphics.FillEllipse(new SolidBrush(myMarkerColour),
							   Convert.ToInt32(e.Bounds.X + (e.Bounds.Width / 2) - (myMarkerSize / 2)),
							   Convert.ToInt32(e.Bounds.Y + (e.Bounds.Height / 2) - (myMarkerSize / 2)),
							   myMarkerSize, myMarkerSize);
						break;
					case eMarkerStyle.Square:
						e.Graphics.FillRectangle(new SolidBrush(myMarkerColour),
							   Convert.ToInt32(e.Bounds.X + (e.Bounds.Width / 2) - (myMarkerSize / 2)),
							   Convert.ToInt32(e.Bounds.Y + (e.Bounds.Height / 2) - (myMarkerSize / 2)),
							   myMarkerSize, myMarkerSize);
						break;
					case eMarkerStyle.Rhombus:  // Diamond :-)
						{
							// The height reaches size/2 (integer division) each way and the width
							// size/1.8 rounded, so the diamond is wider than tall. Size 9 at
							// centre (50, 24) gives (55,24), (50,20), (45,24), (50,28) and back to
							// (55,24), closing the outline.
							int l = myMarkerSize / 2;
							int m = Convert.ToInt32(e.Bounds.Y + (e.Bounds.Height / 2));
							Point[] arrow = new Point[] {new Point(Convert.ToInt32(e.Bounds.X + (e.Bounds.Width / 2) + (myMarkerSize/1.8)), m),
														  new Point(Convert.ToInt32(e.Bounds.X + (e.Bounds.Width / 2)), m-l),
														  new Point(Convert.ToInt32(e.Bounds.X + (e.Bounds.Width / 2) - (myMarkerSize/1.8)), m),
														  new Point(Convert.ToInt32(e.Bounds.X + (e.Bounds.Width / 2)), m+l),
														  new Point(Convert.ToInt32(e.Bounds.X + (e.Bounds.Width / 2) + (myMarkerSize/1.8)), m),
													
							};
							e.Graphics.FillPolygon(new SolidBrush(myMarkerColour), arrow);
						}
						break;
					case eMarkerStyle.Triangle:
						{
							// The base lies size/2 below centre, the apex size/1.5 above, and the
							// half-width is size/1.8. Size 9 at centre (50, 24) gives (55,28),
							// (50,18), (45,28).
							Point[] arrow = new Point[] {new Point(Convert.ToInt32(e.Bounds.X + (e.Bounds.Width / 2) + (myMarkerSize/1.8)), Convert.ToInt32(e.Bounds.Y + (e.Bounds.Height / 2) + (myMarkerSize/2))),
														  new Point(Convert.ToInt32(e.Bounds.X + (e.Bounds.Width / 2)), Convert.ToInt32(e.Bounds.Y + (e.Bounds.Height / 2) - (myMarkerSize/1.5))),
														  new Point(Convert.ToInt32(e.Bounds.X + (e.Bounds.Width / 2) - (myMarkerSize/1.8)), Convert.ToInt32(e.Bounds.Y + (e.Bounds.Height / 2) + (myMarkerSize/2))),
													
							};
							e.Graphics.FillPolygon(new SolidBrush(myMarkerColour), arrow);
						}
						break;
					case eMarkerStyle.Cross:
						using (Pen markerPen = new Pen(myMarkerColour, 2))
						{
							// Stroked markers use float maths for a size-square box about the
							// centre: size 4 at centre (50, 24) gives left 48, top 22, right 52,
							// bottom 26. Cross draws that box's two diagonals.
							float left = e.Bounds.X + (e.Bounds.Width / 2f) - (myMarkerSize / 2f);
							float top = e.Bounds.Y + (e.Bounds.Height / 2f) - (myMarkerSize / 2f);
							float right = left + myMarkerSize;
							float bottom = top + myMarkerSize;
							e.Graphics.DrawLine(markerPen, new PointF(left, top), new PointF(right, bottom));
							e.Graphics.DrawLine(markerPen, new PointF(left, bottom), new PointF(right, top));
						}
						break;
					case eMarkerStyle.PlusSign:
						using (Pen markerPen = new Pen(myMarkerColour, 2))
						{
							float left = e.Bounds.X + (e.Bounds.Width / 2f) - (myMarkerSize / 2f);
							float top = e.Bounds.Y + (e.Bounds.Height / 2f) - (myMarkerSize / 2f);
							float right = left + myMarkerSize;
							float bottom = top + myMarkerSize;
							// Vertical and horizontal strokes through the box centre.
							e.Graphics.DrawLine(markerPen, new PointF(left + (myMarkerSize / 2f), top), new PointF(left + (myMarkerSize / 2f), bottom));
							e.Graphics.DrawLine(markerPen, new PointF(left, top + (myMarkerSize / 2f)), new PointF(right, top + (myMarkerSize / 2f)));
						}
						break;
					case eMarkerStyle.Xor:
						using (Pen markerPen = new Pen(myMarkerColour, 2))
						{
							float left = e.Bounds.X + (e.Bounds.Width / 2f) - (myMarkerSize / 2f);
							float top = e.Bounds.Y + (e.Bounds.Height / 2f) - (myMarkerSize / 2f);
							float right = left + myMarkerSize;
							float bottom = top + myMarkerSize;
							// Xor draws both the diagonals and the plus strokes, four lines
							// through the centre.
							e.Graphics.DrawLine(markerPen, new PointF(left, top), new PointF(right, bottom));
							e.Graphics.DrawLine(markerPen, new PointF(left, bottom), new PointF(right, top));
							e.Graphics.DrawLine(markerPen, new PointF(left + (myMarkerSize / 2f), top), new PointF(left + (myMarkerSize / 2f), bottom));
							e.Graphics.DrawLine(markerPen, new PointF(left, top + (myMarkerSize / 2f)), new PointF(right, top + (myMarkerSize / 2f)));
						}
						break;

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
