/*
 * Fits a string cache into a box by choosing a font size, places it by horizontal justification,
 * and draws it, returns its rectangle, or only sizes it. Each public method first looks up or
 * creates a container for the requested FontStyle. The container holds an Arial 10 reference font
 * and dictionaries of that font's measured width and height per string. The method then forwards
 * to a private overload. The overload measures the string at the reference size, or takes that
 * size from the dictionaries, and scales 10 points so the text fits 95% of the box. It clamps the
 * result to between 0.1 and the maximum, gets a shared font of that size and calls SetDimensions
 * on the cache. When the cache needs no recalculation and has a positive width, its stored
 * FontSize is used instead.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.Linq;
using BeldeVel.Core.NETStandard.Logging;
using NLog;
using System.Windows.Forms;
using BeldeVel.Core.WinForms.Helpers;

namespace BrivoVik.WinFormsControls.StringDrawing
{
	public class StringWritingFunctions
	{
		/// <summary>
		/// Per-style reference data: the sizes are measured once at Arial 10 and then scaled, so
		/// each call avoids measuring at every candidate size.
		/// </summary>
		private class DictionaryContainer
		{
			public Font DefaultFont { get; set; }
			public Dictionary<string, float> DictionaryForFontWidths { get; set; } = new Dictionary<string, float>();
			public Dictionary<string, float> DictionaryForFontHeights { get; set; } = new Dictionary<string, float>();

			public DictionaryContainer(FontStyle aFontStyle)
			{
				DefaultFont = new Font("Arial", 10, aFontStyle);
			}
		}
		private static readonly ExtendedLogger logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
		/// <summary>
		/// Shared by all calls and keyed by FontStyle; the methods here only ever add containers
		/// and dictionary entries.
		/// </summary>
		private static Dictionary<FontStyle, DictionaryContainer> DictionaryOfContainers = new Dictionary<FontStyle, DictionaryContainer>();

		/// <summary>
		/// Works out where the text would go and how big it is, without drawing it.
		/// </summary>
		public static Rectangle GetTextRectangle(float aWidthAvailable, IStringDrawerCache aStringCache, double aHeightForText,
										Graphics g, float anXOffsetForText, float aYOffsetForText, Color aTextColour,
										float aMaxFontSize, HorizontalAlignment aTextJustification, FontStyle aFontStyle)
		{
			DictionaryContainer containerToUse = null;
			// Creates the container for this style the first time the style is seen.
			if (!DictionaryOfContainers.TryGetValue(aFontStyle, out containerToUse))
			{
				containerToUse = new DictionaryContainer(aFontStyle);
				DictionaryOfContainers.Add(aFontStyle, containerToUse);
			}
			
			return GetTextRectangle(aWidthAvailable, aStringCache, aHeightForText, g, anXOffsetForText, aYOffsetForText, aTextColour,
										aMaxFontSize, aTextJustification, containerToUse.DictionaryForFontWidths, containerToUse.DictionaryForFontHeights, containerToUse.DefaultFont, aFontStyle);
		}

		private static Rectangle GetTextRectangle(float aWidthAvailable, IStringDrawerCache aStringCache, double aHeightForText,
													Graphics g, float anXOffsetForText, float aYOffsetForText, Color aTextColour,
													float aMaxFontSize, HorizontalAlignment aTextJustification,
													Dictionary<string, float> aDictionaryForWidths, Dictionary<string, float> aDictionaryForHeights,
													Font aDefaultFont, FontStyle aFontStyle)
		{
			// A non-positive width or an empty string returns an empty Rectangle before any
			// measuring or caching.
			if (aWidthAvailable <= 0 || string.IsNullOrEmpty(aStringCache.StringValue))
			{
				return new Rectangle();
			}

			Font fontToUse = null;
			
			// Resizing happens only when the cache asks for it or has no width yet; otherwise its
			// current size stands.
			if (aStringCache.RecalculationRequired || aStringCache.Width <=0)
			{
				double fontSizeToUse = 10;

				float defaultWidth = 0;
				float defaultHeight = 0;

				//Get the default width so we can scale up or down
				if (aDictionaryForWidths.TryGetValue(aStringCache.StringValue, out defaultWidth) == false || aDictionaryForHeights.TryGetValue(aStringCache.StringValue, out defaultHeight) == false)
				{
					// Measures with Graphics.MeasureString on the raw string, while the other two
					// overloads call the cache's own MeasureString; all three share the same
					// dictionaries.
					var defaultSize = g.MeasureString(aStringCache.StringValue, aDefaultFont);
					defaultWidth = defaultSize.Width;
					defaultHeight = defaultSize.Height;

					// Add throws if the string is already present in this dictionary, for example
					// when the width is cached but the height is not. The error is logged and the
					// fresh measurement is still used.
					try
					{
						aDictionaryForWidths.Add(aStringCache.StringValue, defaultWidth);
					}
					catch (Exception theException)
					{
						logger.Error(theException, "{45BFA899-606E-47DE-8608-0F73452F1F37}", "Error adding defualt font width to dictionary");
					}

					try
					{
						aDictionaryForHeights.Add(aStringCache.StringValue, defaultHeight);
					}
					catch (Exception theException)
					{
						logger.Error(theException, "{DD247B4D-3266-4314-A468-C95A45D532EF}", "Error adding defualt font height to dictionary");
					}
				}

				// Example: a reference size of 200x16 in a 100x20 box gives a width ratio of
				// 200/95 ≈ 2.105 and a height ratio of 16/19 ≈ 0.842. The larger ratio sets the
				// size, so 10/2.105 ≈ 4.75 points.
				double required = defaultWidth / (aWidthAvailable * 0.95);
				// A zero aHeightForText makes this ratio infinite, so the font size comes out as 0
				// and is then raised to 0.1.
				double requiredHeight = defaultHeight/(aHeightForText * 0.95);

				fontSizeToUse /=  Math.Max(required, requiredHeight);

				if (fontSizeToUse < 0.1)
				{
					fontSizeToUse = 0.1;
				}

				// The maximum is applied after the minimum, so it wins if aMaxFontSize is below
				// 0.1.
				if (fontSizeToUse > aMaxFontSize)
				{
					fontSizeToUse = aMaxFontSize;
				}

				fontToUse = DrawingFunctions.GetSharedFont((float)fontSizeToUse, aFontStyle);

				// Stores the new font's dimensions in the cache, so the Width and Height used
				// below reflect the chosen size.
				aStringCache.SetDimensions(g, fontToUse);
			}
			else
			{
				fontToUse = DrawingFunctions.GetSharedFont(aStringCache.FontSize, aFontStyle);
			}
			
			double width = aStringCache.Width;
			Point point = new Point();

			try
			{
				switch (aTextJustification)
				{
					case HorizontalAlignment.Center:
						// Centred in the box: an offset of 10, a box of 100 and a text width of 40
						// give x = 10 + 50 - 20 = 40. Vertically, the text is centred the same way
						// in aHeightForText.
						point = new Point((int)(anXOffsetForText + (aWidthAvailable / 2) - (width / 2)), (int)(aYOffsetForText + ((aHeightForText / 2) - (aStringCache.Height / 2))));
						break;

					case HorizontalAlignment.Left:
						// Left-justified text starts at the x offset and is centred vertically.
						point = new Point((int)(anXOffsetForText), (int)(aYOffsetForText + ((aHeightForText / 2) - (aStringCache.Height / 2))));
						break;

					case HorizontalAlignment.Right:
						throw new NotImplementedException("Cannot currently justify text to the right");
				}
			}
			catch (Exception 
			theException)
			{
				// If anything throws here, the error is logged and point keeps its default (0,0).
				logger.Error(theException, "{E8451AAC-66E7-4662-9696-3FDEF3837B69}", "Error rendering text for String Cache");
			}

			// The size always comes from the cache, whatever font path was taken.
			return new Rectangle(point, new Size(aStringCache.Width, aStringCache.Height));
		}

		/// <summary>
		/// Sizes, places and draws the text; the font style defaults to Regular.
		/// </summary>
		public static Rectangle WriteStringToStint(float aWidthAvailable, IStringDrawerCache aStringCache, double aHeightForText,
										Graphics g, float anXOffsetForText, float aYOffsetForText, Color aTextColour,
										float aMaxFontSize, HorizontalAlignment aTextJustification, FontStyle aFontStyle = FontStyle.Regular)
		{
			DictionaryContainer containerToUse = null;
			if (!DictionaryOfContainers.TryGetValue(aFontStyle, out containerToUse))
			{
				containerToUse = new DictionaryContainer(aFontStyle);
				DictionaryOfContainers.Add(aFontStyle, containerToUse);
			}

			return WriteStringToStint(aWidthAvailable, aStringCache, aHeightForText, g, anXOffsetForText, aYOffsetForText, aTextColour,
										aMaxFontSize, aTextJustification, containerToUse.DictionaryForFontWidths, containerToUse.DictionaryForFontHeights, containerToUse.DefaultFont, aFontStyle);
		}

		/// <summary>
		/// Runs only the font sizing and SetDimensions step, with no placement or drawing.
		/// </summary>
		public static void SetDimensionsOfStringCache(float aWidthAvailable, IStringDrawerCache aStringCache, double aHeightForText,
										Graphics g, float aMaxFontSize, FontStyle aFontStyle)
		{
			DictionaryContainer containerToUse = null;
			if (!DictionaryOfContainers.TryGetValue(aFontStyle, out containerToUse))
			{
				containerToUse = new DictionaryContainer(aFontStyle);
				DictionaryOfContainers.Add(aFontStyle, containerToUse);
			}

			SetDimensionsOfStringCache(aWidthAvailable, aStringCache, aHeightForText, g, aMaxFontSize,
										containerToUse.DictionaryForFontWidths, containerToUse.DictionaryForFontHeights, containerToUse.DefaultFont, aFontStyle);
		}

		private static void SetDimensionsOfStringCache(float aWidthAvailable, IStringDrawerCache aStringCache, double aHeightForText,
													Graphics g, float aMaxFontSize, 
													Dictionary<string, float> aDictionaryForWidths, Dictionary<string, float> aDictionaryForHeights,
													Font aDefaultFont, FontStyle aFontStyle)
		{
			if (aStringCache.RecalculationRequired || aStringCache.Width <= 0)
			{
				double fontSizeToUse = 10;

				float defaultWidth = 0;
				float defaultHeight = 0;

				//Get the default width so we can scale up or down
				if (aDictionaryForWidths.TryGetValue(aStringCache.StringValue, out defaultWidth) == false || aDictionaryForHeights.TryGetValue(aStringCache.StringValue, out defaultHeight) == false)
				{
					// The cache's own MeasureString is used, so a multi-coloured cache is measured
					// element by element.
					var defaultSize = aStringCache.MeasureString(g, aDefaultFont);
					defaultWidth = defaultSize.Width;
					defaultHeight = defaultSize.Height;

					try
					{
						aDictionaryForWidths.Add(aStringCache.StringValue, defaultWidth);
					}
					catch (Exception theException)
					{
						logger.Error(theException, "{587728E6-838C-41CD-98DF-DBBB9F9BAFFC}", "Error addint defualt font width to dictionary");
					}

					try
					{
						aDictionaryForHeights.Add(aStringCache.StringValue, defaultHeight);
					}
					catch (Exception theException)
					{
						logger.Error(theException, "{5E256CC8-7CBC-445D-B188-82CB425198E4}", "Error addint defualt font height to dictionary");
					}
				}
				
				double required = defaultWidth / (aWidthAvailable * 0.95);
				double requiredHeight = defaultHeight / (aHeightForText * 0.95);
				fontSizeToUse /= Math.Max(required, requiredHeight);

				if (fontSizeToUse < 0.1)
				{
					fontSizeToUse = 0.1;
				}

				if (fontSizeToUse > aMaxFontSize)
				{
					fontSizeToUse = aMaxFontSize;
				}

				Font fontToUse = DrawingFunctions.GetSharedFont((float)fontSizeToUse, aFontStyle);

				aStringCache.SetDimensions(g, fontToUse);
			}
		}

			/// <summary>
			/// The same sizing and placement as GetTextRectangle, but the text is also drawn at the
			/// computed point.
			/// </summary>
			private static Rectangle WriteStringToStint(float aWidthAvailable, IStringDrawerCache aStringCache, double aHeightForText,
													Graphics g, float anXOffsetForText, float aYOffsetForText, Color aTextColour, 
													float aMaxFontSize, HorizontalAlignment aTextJustification,
													Dictionary<string, float> aDictionaryForWidths, Dictionary<string, float> aDictionaryForHeights,
													Font aDefaultFont, FontStyle aFontStyle)
		{
			if (aWidthAvailable <= 0 || string.IsNullOrEmpty(aStringCache.StringValue))
			{
				return new Rectangle();
			}

			Font fontToUse = null;
			
			if (aStringCache.RecalculationRequired || aStringCache.Width <=0)
			{
				double fontSizeToUse = 10;

				float defaultWidth = 0;
				float defaultHeight = 0;

				//Get the default width so we can scale up or down
				if (aDictionaryForWidths.TryGetValue(aStringCache.StringValue, out defaultWidth) == false || aDictionaryForHeights.TryGetValue(aStringCache.StringValue, out defaultHeight) == false)
				{
					var defaultSize = aStringCache.MeasureString(g, aDefaultFont);
					defaultWidth = defaultSize.Width;
					defaultHeight = defaultSize.Height;

					try
					{
						aDictionaryForWidths.Add(aStringCache.StringValue, defaultWidth);
					}
					catch (Exception theException)
					{
						logger.Error(theException, "{143B6443-B508-4080-BF85-51FBDFBDBB37}", "Error addint defualt font width to dictionary");
					}

					try
					{
						aDictionaryForHeights.Add(aStringCache.StringValue, defaultHeight);
					}
					catch (Exception theException)
					{
						logger.Error(theException, "{1646DF35-7F4B-4423-9C66-FD37D09E0E04}", "Error addint defualt font height to dictionary");
					}
				}

				double required = defaultWidth / (aWidthAvailable * 0.95);
				double requiredHeight = defaultHeight / (aHeightForText * 0.95);

				fontSizeToUse /= Math.Max(required, requiredHeight);

				if (fontSizeToUse < 0.1)
				{
					fontSizeToUse = 0.1;
				}

				if (fontSizeToUse > aMaxFontSize)
				{
					fontSizeToUse = aMaxFontSize;
				}

				fontToUse = DrawingFunctions.GetSharedFont((float)fontSizeToUse, aFontStyle);

				aStringCache.SetDimensions(g, fontToUse);
			}
			else
			{
				fontToUse = DrawingFunctions.GetSharedFont(aStringCache.FontSize, aFontStyle);
			}

			double width = aStringCache.Width;
			Point point = new Point();

			try
			{
				switch (aTextJustification)
				{
					case HorizontalAlignment.Center:
						point = new Point((int)(anXOffsetForText + (aWidthAvailable / 2) - (width / 2)), (int)(aYOffsetForText + ((aHeightForText / 2) - (aStringCache.Height / 2))));
						break;

					case HorizontalAlignment.Left:
						point = new Point((int)(anXOffsetForText), (int)(aYOffsetForText + ((aHeightForText / 2) - (aStringCache.Height / 2))));
						break;

					case HorizontalAlignment.Right:
						// Right-justified text ends at the box edge: an offset of 10, a box of 100
						// and a width of 40 give x = 70.
						point = new Point((int)(anXOffsetForText + aWidthAvailable - width ), (int)(aYOffsetForText + ((aHeightForText / 2) - (aStringCache.Height / 2))));
						break;
				}

				// Drawing happens inside the try, so a failure while drawing is logged and the
				// rectangle is still returned.
				aStringCache.DrawString(g, fontToUse, point, aTextColour);
			}
			catch (Exception theException)
			{
				logger.Error(theException, "{9C40CD2D-C0D5-4F2E-817F-880E7B1CEA3D}", "Error rendering text for String Cache");
			}

			return new Rectangle(point, new Size(aStringCache.Width, aStringCache.Height));
		}
	}
}
