/*
 * Extends DataGridView in two ways. At construction, its two built-in scroll bars are replaced
 * with DGVScrollBar and DGHScrollBar instances, found by reflection through private base-class
 * fields. Column header cells are painted by hand in a black or white scheme, with an optional
 * sort arrow. BlackBackground is the shared switch: it recolours the grid background, the header
 * cells and both replacement bars. OnScroll keeps the replacement bars in step after each scroll,
 * and the mouse handlers turn double buffering off while a header is pressed and back on at mouse
 * up or drop.
 */
#region Using Directives


using BrivoVik.WinFormsControls.ScrollBars;

using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;



#endregion

namespace BrivoVik.WinFormsControls
{
	public class HHDataGridView : DataGridView
	{
		#region Public Properties

		// following two attributes used to manage displayin of sorting indicators
		public int SortColumnIndex { get; set; } = -1;

		/// <summary>
		/// Header painting draws the arrow only when this is true and SortColumnIndex names the
		/// column being painted; a SortColumnIndex of -1 turns the arrow off whatever this holds.
		/// </summary>
		public bool DrawSortGlyph { get; set; } = true;

		/// <summary>
		/// Ascending selects the SortArrowDown images and any other value the SortArrowUp images.
		/// Nothing in this class sets these three properties; callers update them and header
		/// painting reads them.
		/// </summary>
		public SortOrder DGVSortDirection { get; set; } = SortOrder.Ascending;

		#endregion

		#region Private Storage

		/// <summary>
		/// Read by header painting and by SetupScrollBars. It is still false when the constructor
		/// copies it into the new bars, so only the BlackBackground setter gives them a true value.
		/// </summary>
		private bool _blackBackground;
		#endregion

		#region Private Class Constructors

		public HHDataGridView()
		{
			// Runs first, so the bars are replaced before styles are set; if any private member it
			// looks up is missing, its exception leaves the constructor.
			SetupScrollBars();
			SetStyle(ControlStyles.AllPaintingInWmPaint |
			         ControlStyles.ResizeRedraw |
			         ControlStyles.OptimizedDoubleBuffer,
				true);
			this.DoubleBuffered = true;
		}

		#endregion

		#region Public Properties

		#endregion

		#region Private Methods
		private DGVScrollBar GetVScrollBar()
		{
			// The as cast yields null when the bar is not the replacement type. OnScroll allows
			// for that; the BlackBackground setter needs both bars to be the replacement types.
			return VerticalScrollBar as DGVScrollBar;
		}
		private DGHScrollBar GetHScrollBar()
		{
			return HorizontalScrollBar as DGHScrollBar;
		}
		#endregion

		#region Public / Protected Methods

		protected override void OnScroll(ScrollEventArgs e)
		{
			// The base class handles the scroll first, and only then are visible replacement bars
			// told to update their values from the state it leaves.
			base.OnScroll(e);
			var appStyled = GetVScrollBar();
			if (appStyled != null && appStyled.Visible)
			{
				appStyled.UpdateScrollValues();
			}
			var appStyledHorizontal = GetHScrollBar();
			if (appStyledHorizontal != null && appStyledHorizontal.Visible)
			{
				appStyledHorizontal.UpdateScrollValues();
			}
		}

		/// <summary>
		/// For each direction, reads the private bar field and the matching private scroll handler
		/// from DataGridView. It then builds a replacement bar with the old bar's range, step
		/// sizes, position, accessible name and visibility, subscribes the handler to its Scroll
		/// event, stores it in the field and swaps it into Controls. A plain Exception is thrown
		/// when the field, its value or the handler is not found.
		/// </summary>
		private void SetupScrollBars()
		{
			var dgvType = typeof(DataGridView);
			// variables are using in reflection methods
			ScrollBar oldBar;
			var fieldInfo = dgvType.GetField("verticalScrollBar", BindingFlags.NonPublic | BindingFlags.Instance);
			if (fieldInfo == null)
			{
				throw new Exception("Could not get vertScrollBar field");
			}
			oldBar = fieldInfo.GetValue(this) as ScrollBar;
			if (oldBar == null)
			{
				throw new Exception("Could not get vertScrollBar value");
			}
			var eventInf = dgvType.GetMethod("OnVScrollBarScroll", BindingFlags.NonPublic | BindingFlags.Instance);
			if (eventInf == null)
			{
				throw new Exception("Could not get DataGridViewVScrolled method");
			}
			var newBar = new DGVScrollBar();
			newBar.AppStyleScrollBar = false;
			newBar.Minimum = oldBar.Minimum;
			newBar.Maximum = oldBar.Maximum;
			newBar.SmallChange = oldBar.SmallChange;
			newBar.LargeChange = oldBar.LargeChange;
			newBar.Top = oldBar.Top;
			newBar.AccessibleName = oldBar.AccessibleName;
			newBar.Left = oldBar.Left;
			newBar.Visible = oldBar.Visible;
			// CreateDelegate binds the private base method to this grid, so the new bar's Scroll
			// events call that method on this instance.
			newBar.Scroll += (ScrollEventHandler)Delegate.CreateDelegate(typeof(ScrollEventHandler), this, eventInf);
			newBar.IsBlackBackground = _blackBackground;
			// The field is repointed before the old bar is disposed and removed, so later reads of
			// the field get the new bar.
			fieldInfo.SetValue(this, newBar);
			oldBar.Dispose();
			Controls.Remove(oldBar);
			Controls.Add(newBar);

			fieldInfo = dgvType.GetField("horizontalScrollBar", BindingFlags.NonPublic | BindingFlags.Instance);
			if (fieldInfo == null)
			{
				throw new Exception("Could not get horizScrollBar field");
			}
			oldBar = fieldInfo.GetValue(this) as ScrollBar;
			if (oldBar == null)
			{
				throw new Exception("Could not get horizScrollBar value");
			}
			eventInf = dgvType.GetMethod("OnHScrollBarScroll", BindingFlags.NonPublic | BindingFlags.Instance);
			if (eventInf == null)
			{
				throw new Exception("Could not get DataGridViewHScrolled method");
			}
			var newHorizBar = new DGHScrollBar();
			newHorizBar.AppStyleScrollBar = false;
			newHorizBar.Minimum = oldBar.Minimum;
			newHorizBar.Maximum = oldBar.Maximum;
			newHorizBar.SmallChange = oldBar.SmallChange;
			newHorizBar.LargeChange = oldBar.LargeChange;
			newHorizBar.Top = oldBar.Top;
			newHorizBar.AccessibleName = oldBar.AccessibleName;
			newHorizBar.Left = oldBar.Left;
			newHorizBar.Visible = oldBar.Visible;
			// Only the horizontal bar copies RightToLeft from the old one.
			newHorizBar.RightToLeft = oldBar.RightToLeft;
			newHorizBar.Scroll += (ScrollEventHandler)Delegate.CreateDelegate(typeof(ScrollEventHandler), this, eventInf);
			newHorizBar.IsBlackBackground = _blackBackground;
			fieldInfo.SetValue(this, newHorizBar);
			oldBar.Dispose();
			Controls.Remove(oldBar);
			Controls.Add(newHorizBar);
			// Lays the grid out again so the newly added bars are positioned.
			PerformLayout();
		}

		/// <summary>
		/// Paints only column header cells (row -1, column not -1) itself; the top-left corner, row
		/// headers and data cells go straight to the base. A header gets a black or white fill,
		/// centred text in the opposite colour, an optional sort arrow and a 2-pixel bottom rule.
		/// Then CellPainting is raised through the base, and Handled is set so the grid skips its
		/// own painting.
		/// </summary>
		protected override void OnCellPainting(DataGridViewCellPaintingEventArgs e)
		{
			if (e.RowIndex == -1 && e.ColumnIndex != -1)
			{
				using SolidBrush fillBrush = new SolidBrush(_blackBackground ? Color.Black : Color.White);
				e.Graphics.FillRectangle(fillBrush, e.CellBounds);

				using SolidBrush textBrush = new SolidBrush(_blackBackground ? Color.White : Color.Black);
				string strValue = e.FormattedValue.ToString();
				// Integer centre of the cell: for Left 10 and Right 111, (101 / 2) + 10 = 60, with
				// the odd pixel dropped by integer division.
				PointF centerPoint = new PointF(((e.CellBounds.Right - e.CellBounds.Left) / 2) + e.CellBounds.Left, (e.CellBounds.Bottom - e.CellBounds.Top) / 2 + e.CellBounds.Top);
				
				if ((SortColumnIndex != -1) && (e.ColumnIndex == SortColumnIndex) && DrawSortGlyph)
				{
					// Rectangle the centred text will occupy, used to place the arrow just right
					// of it.
					RectangleF StringRect = BeldeVel.Core.WinForms.Helpers.DrawingFunctions.GetRectangleForStringFromCenter(
						centerPoint, e.Graphics, strValue, e.CellStyle.Font);
					if (DGVSortDirection == SortOrder.Ascending)
					{
						if (_blackBackground)
						{
							// The arrow's left edge is 6 pixels past the text's right edge minus
							// half the image width, centred vertically on the text. With text
							// Right 100, Top 40 and Height 14 and a 9 by 8 image, it lands at (100
							// + 6 - 4, 40 + 3) = (102, 43).
							e.Graphics.DrawImage(Properties.Resources.SortArrowDown_BlackBG, new PointF(StringRect.Right + 6f - Properties.Resources.SortArrowDown_BlackBG.Width / 2, StringRect.Top + (StringRect.Height - Properties.Resources.SortArrowDown_BlackBG.Height) / 2f));
						}
						else
						{
							e.Graphics.DrawImage(Properties.Resources.SortArrowDown_WhiteBG, new PointF(StringRect.Right + 6f - Properties.Resources.SortArrowDown_WhiteBG.Width / 2, StringRect.Top + (StringRect.Height - Properties.Resources.SortArrowDown_WhiteBG.Height) / 2f));
						}
					}
					else
					{
						if (_blackBackground)
						{
							e.Graphics.DrawImage(Properties.Resources.SortArrowUp_BlackBG, new PointF(StringRect.Right + 6f - Properties.Resources.SortArrowUp_BlackBG.Width / 2, StringRect.Top + (StringRect.Height - Properties.Resources.SortArrowUp_BlackBG.Height) / 2f));
						}
						else
						{
							e.Graphics.DrawImage(Properties.Resources.SortArrowUp_WhiteBG, new PointF(StringRect.Right + 6f - Properties.Resources.SortArrowUp_WhiteBG.Width / 2, StringRect.Top + (StringRect.Height - Properties.Resources.SortArrowUp_WhiteBG.Height) / 2f));
						}
					}

					// The arrow is drawn before the text, so the text paints over any overlap.
					BeldeVel.Core.WinForms.Helpers.DrawingFunctions.DrawCenteredString(e.Graphics, e.CellStyle.Font, strValue, textBrush, centerPoint);
				}
				else
				{
					BeldeVel.Core.WinForms.Helpers.DrawingFunctions.DrawCenteredString(e.Graphics, e.CellStyle.Font, strValue, textBrush, centerPoint);
				}
			}
			else
			{
				base.OnCellPainting(e);
				return;
			}
			
			// 2-pixel rule along the header's bottom edge, in the text colour.
			using (Pen pen = new Pen(_blackBackground? Color.White : Color.Black, 2))
			{
				e.Graphics.DrawLine(pen,
					new Point(e.CellBounds.Left, e.CellBounds.Bottom),
					new Point(e.CellBounds.Right, e.CellBounds.Bottom)
					);
			}

			// Raising the event before setting Handled lets CellPainting subscribers draw over the
			// custom header; Handled then stops the grid's default header painting.
			base.OnCellPainting(e);
			e.Handled = true;
		}

		/// <summary>
		/// Always returns true here; derived grids may override it.
		/// </summary>
		public virtual bool HandleAdditionalDrawingAfterPainting(Graphics graphics, Rectangle cellBounds, int columnIndex, object value)
		{
			return true;
		}

		protected override void OnCellMouseDown(DataGridViewCellMouseEventArgs e)
		{
			//  In case the mouse positon is on borders between columns, column headers or
			//  row headers don't do double buffering while drag column between column or resize column 
			if (e.ColumnIndex == -1 || e.RowIndex == -1)
				this.DoubleBuffered = false;
			base.OnCellMouseDown(e);
		}

		protected override void OnDragDrop(DragEventArgs drgevent)
		{
			CleanUpOnCellMouseUp();
			base.OnDragDrop(drgevent);
		}

		protected override void OnCellMouseUp(DataGridViewCellMouseEventArgs e)
		{
			CleanUpOnCellMouseUp();
			base.OnCellMouseUp(e);
		}

		/// <summary>
		/// Shared by mouse up and drop, so buffering comes back however a header drag or resize
		/// ends; it is only switched on when a header press turned it off.
		/// </summary>
		private void CleanUpOnCellMouseUp()
		{
			if (!this.DoubleBuffered)
				this.DoubleBuffered = true;
		}

		#endregion

		/// <summary>
		/// Setting it recolours the grid background, pushes the flag to both replacement bars and
		/// repaints them and the grid. Header cells pick up the new colours on that repaint.
		/// </summary>
		public bool BlackBackground
		{
			get { return _blackBackground; }
			set
			{
				_blackBackground = value;
				BackgroundColor = _blackBackground ? Color.Black : Color.White;
				GetVScrollBar().IsBlackBackground = value;
				GetHScrollBar().IsBlackBackground = value;
				GetVScrollBar().Refresh();
				GetHScrollBar().Refresh();
				this.Refresh();
			}
		}
	}
}
