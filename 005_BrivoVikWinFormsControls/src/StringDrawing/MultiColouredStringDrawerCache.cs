/*
 * Keeps a string as a row of separately coloured text elements, each with its own
 * StringDrawerCache, plus one cache for the concatenated string. UpdateTextElements resizes the
 * element list to match its input, then copies each element's text and colour and rebuilds the
 * whole string. Width, MeasureString and drawing come from the element caches. Height and the
 * FontSize getter come from the whole-string cache. FontSize, RecalculationRequired and
 * SetDimensions push their value to every element cache and to the whole-string cache, and
 * DrawString lays the elements out left to right using each element cache's Width.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace BrivoVik.WinFormsControls.StringDrawing
{
	public class MultiColouredStringDrawerCache : IStringDrawerCache
	{
		/// <summary>
		/// This is the cache of the complete string (required so that the "Changes Required" functions work)
		/// </summary>
		private readonly StringDrawerCache myWholeStringCache = new StringDrawerCache();

		/// <summary>
		/// Existing element objects are reused rather than rebuilt: with 5 held and 3 given, the
		/// last two are removed and elements 0 to 2 are overwritten in place.
		/// </summary>
		public void UpdateTextElements(List<MultiColouredTextElement> aListOfTextElements)
		{
			///No List => Clear our elements
			if (aListOfTextElements == null)
			{
				myTextElements.Clear();
				// A null list empties the elements, so Width becomes 0 and DrawString draws no
				// text.
				myWholeStringCache.StringValue = null;
				return;
			}

			///Bring our text elements list down to the required size
			while (aListOfTextElements.Count() < myTextElements.Count())
			{
				this.myTextElements.RemoveAt(this.myTextElements.Count()-1);
			}

			///Bring our text elements list up to the required size
			while (aListOfTextElements.Count() > myTextElements.Count())
			{
				this.myTextElements.Add(new MultiColouredTextElementInternal());
			}

			// The whole string is the plain concatenation of the texts, so "Ab" and "cd" give
			// "Abcd"; a null text adds nothing.
			string wholeString = "";

			for (int i=0; i<aListOfTextElements.Count; i++)
			{
				wholeString += aListOfTextElements[i].Text;

				this.myTextElements[i].Cache.StringValue = aListOfTextElements[i].Text;
				this.myTextElements[i].TextColour = aListOfTextElements[i].Colour;
			}

			this.myWholeStringCache.StringValue = wholeString;
		}

		/// <summary>
		/// Pre-creates aCapacity blank white elements with no spacing between them;
		/// UpdateTextElements later grows or shrinks this count anyway.
		/// </summary>
		public MultiColouredStringDrawerCache(int aCapacity, Color aBackgroundColour)
		{
			this.myBackgroundColour = aBackgroundColour;
			for (int i=0; i<aCapacity; i++)
			{
				this.myTextElements.Add(new MultiColouredTextElementInternal());
			}
		}

		/// <summary>
		/// Same as the other constructor, but anElementSpacing pixels are added after each element
		/// when drawing.
		/// </summary>
		public MultiColouredStringDrawerCache(int aCapacity, int anElementSpacing, Color aBackgroundColour)
		{
			this.myElementSpacing = anElementSpacing;
			this.myBackgroundColour = aBackgroundColour;
			for (int i = 0; i < aCapacity; i++)
			{
				this.myTextElements.Add(new MultiColouredTextElementInternal());
			}
		}

		/// <summary>
		/// This is the whole string being displayed
		/// </summary>
		public string StringValue
		{
			get { return myWholeStringCache.StringValue; }
			// Setting this changes only the whole-string cache; the element texts, which drive
			// Width and DrawString, stay as they were.
			set { myWholeStringCache.StringValue = value; }
		}

		/// <summary>
		/// The sum of the element widths, without myElementSpacing: widths 30 and 40 with spacing 5
		/// give 70.
		/// </summary>
		public int Width
		{
			get
			{
				int width = 0;

				foreach (var textElement in this.myTextElements)
				{
					width += textElement.Cache.Width;
				}

				return width;
			}
		}

		public int Height
		{
			get { return myWholeStringCache.Height; }
		}


		public float FontSize
		{
			get { return myWholeStringCache.FontSize; }
			set
			{
				myWholeStringCache.FontSize = value;

				foreach (var textElement in this.myTextElements)
				{
					textElement.Cache.FontSize = value;
				}
			}
		}

		/// <summary>
		/// True as soon as any element cache or the whole-string cache reports it, and setting it
		/// applies to all of them.
		/// </summary>
		public bool RecalculationRequired
		{
			get
			{
				foreach (var textElement in this.myTextElements)
				{
					if (textElement.Cache.RecalculationRequired == true)
					{
						return true;
					}
				}

				return myWholeStringCache.RecalculationRequired;
			}
			set
			{
				foreach (var textElement in this.myTextElements)
				{
					textElement.Cache.RecalculationRequired = value;
				}

				myWholeStringCache.RecalculationRequired = value;
			}
		}

		/// <summary>
		/// Draw the string at the specified location using the specified font and colour
		/// </summary>
		/// <param name="aGraphics"></param>
		/// <param name="aFont"></param>
		/// <param name="aLocation"></param>
		/// <param name="aTextColour"></param>
		public void DrawString(Graphics aGraphics, Font aFont, Point aLocation, Color aTextColour)
		{
			int xOffset = 0;
			
			// Color.Empty means no background fill; otherwise a Width by Height rectangle is
			// filled before the text is drawn.
			if (this.myBackgroundColour != Color.Empty)
			{
				using System.Drawing.Brush myBgBrush = new System.Drawing.SolidBrush(this.myBackgroundColour);
				aGraphics.FillRectangle(myBgBrush, new Rectangle(aLocation, new Size(this.Width, this.Height)));
			}


			// aTextColour is not used here; each element is drawn in its own TextColour. With
			// widths 30 and 40 and spacing 5, they are drawn at X+0 and X+35.
			foreach (var textElement in this.myTextElements)
			{
				textElement.Cache.DrawString(aGraphics, aFont, 
												new Point(aLocation.X + xOffset, aLocation.Y), 
												textElement.TextColour);

				xOffset += (textElement.Cache.Width + myElementSpacing);
			}
		}

		public void SetDimensions(Graphics aGraphics, Font aFont)
		{
			foreach (var textElement in this.myTextElements)
			{
				textElement.Cache.SetDimensions(aGraphics, aFont);
			}

			myWholeStringCache.SetDimensions(aGraphics, aFont);
		}

		/// <summary>
		/// Widths add up and the tallest height wins, with no spacing: (30,12) and (40,14) give
		/// (70,14), and an empty list gives (0,0).
		/// </summary>
		public SizeF MeasureString(Graphics aGraphics, Font aFont)
		{
			float totalWidth = 0;
			SizeF widthOfElement = new SizeF();
			float maxHeight = 0;

			foreach (var textElement in this.myTextElements)
			{
				widthOfElement = textElement.Cache.MeasureString(aGraphics, aFont);
				totalWidth += widthOfElement.Width;
				maxHeight = Math.Max(widthOfElement.Height, maxHeight);
			}

			return new SizeF(totalWidth, maxHeight);
		}

		/// <summary>
		/// One drawable element: its text lives in Cache.StringValue, and its colour defaults to
		/// white until UpdateTextElements sets it.
		/// </summary>
		private class MultiColouredTextElementInternal
		{
			public Color TextColour { get; set; } = Color.White;
			public StringDrawerCache Cache { get; set; } = new StringDrawerCache();
		}

		private List<MultiColouredTextElementInternal> myTextElements = new List<MultiColouredTextElementInternal>();
		private int myElementSpacing = 0;
		private Color myBackgroundColour;
	}

	/// <summary>
	/// Input pair of text and colour handed to UpdateTextElements.
	/// </summary>
	public class MultiColouredTextElement
	{
		public string Text { get; set; }
		public Color Colour { get; set; }

		public MultiColouredTextElement(string aText, Color aColour)
		{
			this.Text = aText;
			this.Colour = aColour;
		}
	}
}
